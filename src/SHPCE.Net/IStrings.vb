''' <summary>
''' Wraps a host list of strings, such as a message's Body and Buttons.
''' </summary>
Public Class IStrings
    Private genuine As Object
    Public Sub New(ByVal __IStrings As Object)
        Me.genuine = __IStrings
    End Sub
    Public Overridable ReadOnly Property _genuine() As Object
        Get
            Return Me.genuine
        End Get
    End Property
    Public Overridable Property Text() As String
        Get
            Return CType(Me.genuine.Text, String)
        End Get
        Set(ByVal value As String)
            Me.genuine.Text = value
        End Set
    End Property
    Public Overridable Sub Add(ByVal Text As String)
        Me.genuine.Add(Text)
    End Sub
End Class
