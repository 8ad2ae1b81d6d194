' Wraps a column object and forwards Width and Property to it through late-bound calls on the held
' object, wrapping and unwrapping property descriptions so callers work with typed wrappers.
Imports System.Runtime.Remoting
Public Class IColumn
    Private genuine As Object
    Public Sub New(ByVal __IColumn As Object)
        Me.genuine = __IColumn
    End Sub
    Public Overridable ReadOnly Property _genuine() As Object
        Get
            Return Me.genuine
        End Get
    End Property
    Public Overridable Property Width() As Integer
        Get
            ' CType converts at run time, so a returned Double 80.5 becomes 80 by banker's
            ' rounding, and Nothing becomes 0.
            Return CType(Me.genuine.Width, Integer)
        End Get
        Set(ByVal value As Integer)
            Me.genuine.Width = value
        End Set
    End Property
    Public Overridable Property [Property]() As IPropertyDescription
        Get
            Return New IPropertyDescription(Me.genuine.[Property])
        End Get
        Set(ByVal value As IPropertyDescription)
            ' A Nothing value throws here, because _genuine is read from it.
            Me.genuine.[Property] = value._genuine
        End Set
    End Property
End Class
