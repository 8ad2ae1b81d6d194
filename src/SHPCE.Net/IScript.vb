''' <summary>
''' Wraps a script object and exposes its handler lists and path strings through forwarding resolved
''' at run time. OnBegin, OnEnd, OnOpen, OnConfigure and OnOpenFromEditor are write-only. Each set
''' calls Add on the wrapped object's member of the same name, so handlers accumulate and cannot be
''' read back or removed through this class. OnOpen and OnConfigure take handlers with one argument,
''' and the others take handlers with none. Name, Path and Home read and write the wrapped object's
''' strings directly, and _genuine returns the wrapped object itself.
''' </summary>
Public Class IScript
    Private genuine
    Public Sub New(ByVal __IScript)
        Me.genuine = __IScript
    End Sub
    Public Overridable ReadOnly Property _genuine()
        Get
            Return genuine
        End Get
    End Property
    Public Overridable WriteOnly Property OnBegin() As HandlerWithNoArg
        Set(ByVal Value As HandlerWithNoArg)
            genuine.OnBegin.Add(Value)
        End Set
    End Property
    Public Overridable WriteOnly Property OnEnd() As HandlerWithNoArg
        Set(ByVal Value As HandlerWithNoArg)
            genuine.OnEnd.Add(Value)
        End Set
    End Property
    Public Overridable WriteOnly Property OnOpen() As HandlerWithOneArg
        Set(ByVal Value As HandlerWithOneArg)
            genuine.OnOpen.Add(Value)
        End Set
    End Property
    Public Overridable WriteOnly Property OnConfigure() As HandlerWithOneArg
        Set(ByVal Value As HandlerWithOneArg)
            genuine.OnConfigure.Add(Value)
        End Set
    End Property
    Public Overridable WriteOnly Property OnOpenFromEditor() As HandlerWithNoArg
        Set(ByVal Value As HandlerWithNoArg)
            genuine.OnOpenFromEditor.Add(Value)
        End Set
    End Property
    Public Overridable Property Name() As String
        Get
            Return genuine.Name
        End Get
        Set(ByVal Value As String)
            genuine.Name = Value
        End Set
    End Property
    Public Overridable Property Path() As String
        Get
            Return genuine.Path
        End Get
        Set(ByVal Value As String)
            genuine.Path = Value
        End Set
    End Property
    Public Overridable Property Home() As String
        Get
            Return genuine.Home
        End Get
        Set(ByVal Value As String)
            genuine.Home = Value
        End Set
    End Property
End Class
