''' <summary>
''' Wraps a host list. IColumns and IMenuItems derive from it and override _genuine.
''' </summary>
Public Class List
    Private genuine As Object
    Public Sub New(ByVal __List As Object)
        Me.genuine = __List
    End Sub
    Public Overridable ReadOnly Property _genuine() As Object
        Get
            Return Me.genuine
        End Get
    End Property
End Class
