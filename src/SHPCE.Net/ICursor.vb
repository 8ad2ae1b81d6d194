''' <summary>
''' Wraps an editor's cursor; callers only pass it on through _genuine.
''' </summary>
Public Class ICursor
    Private genuine As Object
    Public Sub New(ByVal __ICursor As Object)
        Me.genuine = __ICursor
    End Sub
    Public Overridable ReadOnly Property _genuine() As Object
        Get
            Return Me.genuine
        End Get
    End Property
End Class
