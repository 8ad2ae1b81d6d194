' Wraps a single property object and exposes its value as text through AsString, plus its
' description as an IPropertyDescription wrapper that is built anew on each read.
Imports System.Runtime.Remoting
Public Class IProperty
    Private genuine As Object
    Public Sub New(ByVal __IProperty As Object)
        Me.genuine = __IProperty
    End Sub
    Public Overridable ReadOnly Property _genuine() As Object
        Get
            Return Me.genuine
        End Get
    End Property
    Public Overridable Property AsString() As String
        Get
            Return CType(Me.genuine.AsString, String)
        End Get
        Set(ByVal value As String)
            ' The string is passed on as it is; this wrapper does no parsing or validation.
            Me.genuine.AsString = value
        End Set
    End Property
    Public Overridable Property Description() As IPropertyDescription
        Get
            Return New IPropertyDescription(Me.genuine.Description)
        End Get
        Set(ByVal value As IPropertyDescription)
            Me.genuine.Description = value._genuine
        End Set
    End Property
End Class
