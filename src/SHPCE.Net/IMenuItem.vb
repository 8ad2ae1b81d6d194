''' <summary>
''' Wraps a single menu item object and forwards its Text, Selected, Checked and IsSeparator
''' properties to the same-named members on it, resolved at run time. Checked is exposed as Integer
''' while Selected and IsSeparator are Boolean. Nothing is cached here, so every read reflects the
''' wrapped item's current value, and _genuine returns that item.
''' </summary>
Public Class IMenuItem
    Private genuine
    Public Sub New(ByVal __IMenuItem)
        Me.genuine = __IMenuItem
    End Sub
    Public Overridable ReadOnly Property _genuine()
        Get
            Return genuine
        End Get
    End Property
    Public Overridable Property Text() As String
        Get
            Return genuine.Text
        End Get
        Set(ByVal Value As String)
            genuine.Text = Value
        End Set
    End Property
    Public Overridable Property Selected() As Boolean
        Get
            Return genuine.Selected
        End Get
        Set(ByVal Value As Boolean)
            genuine.Selected = Value
        End Set
    End Property
    Public Overridable Property Checked() As Integer
        Get
            Return genuine.Checked
        End Get
        Set(ByVal Value As Integer)
            genuine.Checked = Value
        End Set
    End Property
    Public Overridable Property IsSeparator() As Boolean
        Get
            Return genuine.IsSeparator
        End Get
        Set(ByVal Value As Boolean)
            genuine.IsSeparator = Value
        End Set
    End Property
End Class
