''' <summary>
''' Wraps a menu item collection as a List, handing the same object to the base constructor and
''' keeping it for _genuine. Each Add overload forwards its arguments and wraps the returned item in
''' a new IMenuItem.
''' </summary>
Public Class IMenuItems
    Inherits List
    Private genuine
    Public Sub New(ByVal __IMenuItems)
        MyBase.New(__IMenuItems)
        Me.genuine = __IMenuItems
    End Sub
    Public Overrides ReadOnly Property _genuine()
        Get
            Return genuine
        End Get
    End Property
    Public Overridable Overloads Function Add(ByVal Text As String, ByVal Selected As Boolean, ByVal Checked As Integer, ByVal isSeparator As Boolean) As IMenuItem
        Return New IMenuItem(genuine.Add(Text, Selected, Checked, isSeparator))
    End Function
    Public Overridable Overloads Function Add(ByVal Text As String) As IMenuItem
        Return New IMenuItem(genuine.Add(Text))
    End Function
End Class
