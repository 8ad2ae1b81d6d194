''' <summary>
''' Wraps a host input box made by IFar.CreateInputBox.
''' </summary>
Public Class IInputBox
    Private genuine As Object
    Public Sub New(ByVal __IInputBox As Object)
        Me.genuine = __IInputBox
    End Sub
End Class
