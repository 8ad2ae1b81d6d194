''' <summary>
''' Wraps a menu object given at construction and forwards its position, text, flag and selection
''' properties to same-named members resolved at run time. OnClick can only be set, and each set
''' calls Add on the wrapped object's OnClick, so assigning twice registers both handlers and
''' nothing here removes one. BreakKeys and Items build a new List or IMenuItems around the wrapped
''' object's current value on every read. Their setters store the argument's _genuine, so the
''' wrapped object receives underlying objects rather than these wrappers. Show returns the wrapped
''' object's Show result as a Boolean.
''' </summary>
Public Class IMenu
    Private genuine
    Public Sub New(ByVal __IMenu)
        Me.genuine = __IMenu
    End Sub
    Public Overridable ReadOnly Property _genuine()
        Get
            Return genuine
        End Get
    End Property
    Public Overridable WriteOnly Property OnClick() As HandlerWithOneArg
        Set(ByVal Value As HandlerWithOneArg)
            genuine.OnClick.Add(Value)
        End Set
    End Property
    Public Overridable Property X() As Integer
        Get
            Return genuine.X
        End Get
        Set(ByVal Value As Integer)
            genuine.X = Value
        End Set
    End Property
    Public Overridable Property Y() As Integer
        Get
            Return genuine.Y
        End Get
        Set(ByVal Value As Integer)
            genuine.Y = Value
        End Set
    End Property
    Public Overridable Property MaxHeight() As Integer
        Get
            Return genuine.MaxHeight
        End Get
        Set(ByVal Value As Integer)
            genuine.MaxHeight = Value
        End Set
    End Property
    Public Overridable Property Title() As String
        Get
            Return genuine.Title
        End Get
        Set(ByVal Value As String)
            genuine.Title = Value
        End Set
    End Property
    Public Overridable Property Bottom() As String
        Get
            Return genuine.Bottom
        End Get
        Set(ByVal Value As String)
            genuine.Bottom = Value
        End Set
    End Property
    Public Overridable Property BreakKeys() As List
        Get
            Return New List(genuine.BreakKeys)
        End Get
        Set(ByVal Value As List)
            genuine.BreakKeys = Value._genuine
        End Set
    End Property
    Public Overridable Property Items() As IMenuItems
        Get
            Return New IMenuItems(genuine.Items)
        End Get
        Set(ByVal Value As IMenuItems)
            genuine.Items = Value._genuine
        End Set
    End Property
    Public Overridable Property Selected() As Integer
        Get
            Return genuine.Selected
        End Get
        Set(ByVal Value As Integer)
            genuine.Selected = Value
        End Set
    End Property
    Public Overridable Property BreakCode() As Integer
        Get
            Return genuine.BreakCode
        End Get
        Set(ByVal Value As Integer)
            genuine.BreakCode = Value
        End Set
    End Property
    Public Overridable Property ShowAmpersands() As Boolean
        Get
            Return genuine.ShowAmpersands
        End Get
        Set(ByVal Value As Boolean)
            genuine.ShowAmpersands = Value
        End Set
    End Property
    Public Overridable Property WrapCursor() As Boolean
        Get
            Return genuine.WrapCursor
        End Get
        Set(ByVal Value As Boolean)
            genuine.WrapCursor = Value
        End Set
    End Property
    Public Overridable Property AutoAssignHotkeys() As Boolean
        Get
            Return genuine.AutoAssignHotkeys
        End Get
        Set(ByVal Value As Boolean)
            genuine.AutoAssignHotkeys = Value
        End Set
    End Property
    Public Overridable Property ReverseAutoAssign() As Boolean
        Get
            Return genuine.ReverseAutoAssign
        End Get
        Set(ByVal Value As Boolean)
            genuine.ReverseAutoAssign = Value
        End Set
    End Property
    Public Overridable Function Show() As Boolean
        Return genuine.Show()
    End Function
End Class
