''' <summary>
''' Wraps a host collection; callers only pass it on through _genuine.
''' </summary>
Public Class Collection
    Private genuine As Object
    Public Sub New(ByVal __Collection As Object)
        Me.genuine = __Collection
    End Sub
    Public Overridable ReadOnly Property _genuine() As Object
        Get
            Return Me.genuine
        End Get
    End Property
End Class
