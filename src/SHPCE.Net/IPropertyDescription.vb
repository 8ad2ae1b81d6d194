' Wraps a property-description object and forwards Type, Width and Description by name; IColumn,
' IProperty and IPropertyOrder return instances of it and pass its _genuine back when assigning
' one.
Imports System.Runtime.Remoting

Public Class IPropertyDescription
    Private genuine As Object
    Public Sub New(ByVal __IPropertyDescription As Object)
        Me.genuine = __IPropertyDescription
    End Sub
    Public Overridable ReadOnly Property _genuine() As Object
        Get
            Return Me.genuine
        End Get
    End Property
    Public Overridable Property Type() As String
        Get
            ' Type is read as a string, so a numeric result such as 8 arrives as the text 8.
            Return CType(Me.genuine.Type, String)
        End Get
        Set(ByVal value As String)
            Me.genuine.Type = value
        End Set
    End Property
    Public Overridable Property Width() As Integer
        Get
            ' Width uses the same Integer conversion as IColumn.Width, so 12.5 reads as 12 and
            ' Nothing reads as 0.
            Return CType(Me.genuine.Width, Integer)
        End Get
        Set(ByVal value As Integer)
            Me.genuine.Width = value
        End Set
    End Property
    Public Overridable Property Description() As String
        Get
            Return CType(Me.genuine.Description, String)
        End Get
        Set(ByVal value As String)
            Me.genuine.Description = value
        End Set
    End Property
End Class
