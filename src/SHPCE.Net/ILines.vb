''' <summary>
''' Wraps the lines of an editor. ISelection derives from it and overrides _genuine.
''' </summary>
Public Class ILines
    Private genuine As Object
    Public Sub New(ByVal __ILines As Object)
        Me.genuine = __ILines
    End Sub
    Public Overridable ReadOnly Property _genuine() As Object
        Get
            Return Me.genuine
        End Get
    End Property
End Class
