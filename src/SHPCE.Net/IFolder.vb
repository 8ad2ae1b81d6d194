''' <summary>
''' Wraps a host folder; callers only pass it on through _genuine.
''' </summary>
Public Class IFolder
    Private genuine As Object
    Public Sub New(ByVal __IFolder As Object)
        Me.genuine = __IFolder
    End Sub
    Public Overridable ReadOnly Property _genuine() As Object
        Get
            Return Me.genuine
        End Get
    End Property
End Class
