''' <summary>
''' Wraps a late-bound host object held in an Object field and re-exposes its members with typed
''' signatures, forwarding every call through VB late binding. Getters and Create functions wrap
''' each returned object in a new wrapper instance. Setters and methods taking wrappers unwrap them
''' through `_genuine` before forwarding. `ILineColor`, `IColorItem` and `ISelection` follow the
''' same pattern: each keeps the wrapped object in a private field and returns it from `_genuine`.
''' The two derived wrappers also pass that same object to their base constructor.
''' </summary>
Public Class IFar
    ''' <summary>
    ''' Set only through `Far`, and read anew by every other member at call time. Until it is
    ''' assigned, any forwarded call runs on Nothing and throws a `NullReferenceException`.
    ''' </summary>
    Private oFar As Object

    ''' <summary>
    ''' Assigning a new object here redirects every later call made through this wrapper. Wrappers
    ''' handed out earlier keep the objects they were built around.
    ''' </summary>
    Public Overridable Property Far() As Object
        Get
            Return oFar
        End Get
        Set(ByVal Value As Object)
            oFar = Value
        End Set
    End Property


    Public Overridable Property PluginFolderPath() As String
        Get
            Return oFar.PluginFolderPath
        End Get
        Set(ByVal Value As String)
            oFar.PluginFolderPath = Value
        End Set
    End Property
    Public Overridable Property AnyEditor() As IEditor
        Get
            ' Every read builds a fresh `IEditor`, so two reads are never the same reference.
            ' Compare the objects returned by `_genuine` instead.
            Return New IEditor(oFar.AnyEditor)
        End Get
        Set(ByVal Value As IEditor)
            ' The wrapper is unwrapped first, so passing Nothing fails here and never reaches the
            ' wrapped object.
            oFar.AnyEditor = Value._genuine
        End Set
    End Property
    Public Overridable Property Ext() As IDispatch
        Get
            Return New IDispatch(oFar.Ext)
        End Get
        Set(ByVal Value As IDispatch)
            oFar.Ext = Value._genuine
        End Set
    End Property
    Public Overridable Property hWnd() As Integer
        Get
            Return oFar.hWnd
        End Get
        Set(ByVal Value As Integer)
            oFar.hWnd = Value
        End Set
    End Property
    Public Overridable Property Version() As IVersion
        Get
            Return New IVersion(oFar.Version)
        End Get
        Set(ByVal Value As IVersion)
            oFar.Version = Value._genuine
        End Set
    End Property
    Public Overridable Property Clipboard() As String
        Get
            Return oFar.Clipboard
        End Get
        Set(ByVal Value As String)
            oFar.Clipboard = Value
        End Set
    End Property
    Public Overridable Property Editor() As IEditor
        Get
            Return New IEditor(oFar.Editor)
        End Get
        Set(ByVal Value As IEditor)
            oFar.Editor = Value._genuine
        End Set
    End Property
    Public Overridable Property AnotherPanel() As IPanel
        Get
            Return New IPanel(oFar.AnotherPanel)
        End Get
        Set(ByVal Value As IPanel)
            oFar.AnotherPanel = Value._genuine
        End Set
    End Property
    Public Overridable Property Panel() As IPanel
        Get
            Return New IPanel(oFar.Panel)
        End Get
        Set(ByVal Value As IPanel)
            oFar.Panel = Value._genuine
        End Set
    End Property
    Public Overridable Property Rect() As IClass
        Get
            Return New IClass(oFar.Rect)
        End Get
        Set(ByVal Value As IClass)
            oFar.Rect = Value._genuine
        End Set
    End Property
    Public Overridable Property Stream() As IClass
        Get
            Return New IClass(oFar.Stream)
        End Get
        Set(ByVal Value As IClass)
            oFar.Stream = Value._genuine
        End Set
    End Property
    Public Overridable Property Editors() As Collection
        Get
            ' Wrapped like the other getters, so a new `Collection` wrapper is built on each read.
            Return New Collection(oFar.Editors)
        End Get
        Set(ByVal Value As Collection)
            oFar.Editors = Value._genuine
        End Set
    End Property
    Public Overridable Function CreateEditor() As IEditor
        Return New IEditor(oFar.CreateEditor)
    End Function
    Public Overridable Function Msg(ByVal Body As String, ByVal Header As String) As Boolean
        ' The late-bound result is converted to Boolean by VB on return. A result that cannot be
        ' converted throws an `InvalidCastException`.
        Return oFar.Msg(Body, Header)
    End Function
    Public Overridable Function CreateObject(ByVal Name As String) As Object
        ' The result is returned unwrapped, unlike most other Create functions here.
        Return oFar.CreateObject(Name)
    End Function
    Public Overridable Function CreateMenu() As IMenu
        Return New IMenu(oFar.CreateMenu)
    End Function
    Public Overridable Function CreateInputBox() As IInputBox
        Return New IInputBox(oFar.CreateInputBox)
    End Function
    Public Overridable Function CreateMessage() As IMessage
        Return New IMessage(oFar.CreateMessage)
    End Function
    Public Overridable Function CreateRect(ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer) As IRect
        Return New IRect(oFar.CreateRect(left, top, right, bottom))
    End Function
    Public Overridable Function CreateStream(ByVal left As Integer, ByVal top As Integer, ByVal right As Integer, ByVal bottom As Integer) As ITwoPoint
        Return New ITwoPoint(oFar.CreateStream(left, top, right, bottom))
    End Function
    Public Overridable Sub RegisterPluginsMenuItem(ByVal Item As IPluginMenuItem)
        oFar.RegisterPluginsMenuItem(Item._genuine)
    End Sub
    Public Overridable Function CreatePluginsMenuItem() As IPluginMenuItem
        Return New IPluginMenuItem(oFar.CreatePluginsMenuItem)
    End Function
    Public Overridable Sub UnregisterPluginsMenuItem(ByVal Item As IPluginMenuItem)
        oFar.UnregisterPluginsMenuItem(Item._genuine)
    End Sub
    ''' <summary>
    ''' The handler delegate is forwarded as is, without any wrapping.
    ''' </summary>
    Public Overridable Sub RegisterPrefix(ByVal Prefix As String, ByVal Handler As HandlerWithOneArg)
        oFar.RegisterPrefix(Prefix, Handler)
    End Sub
    Public Overridable Sub UnregisterPrefix(ByVal Hendler As HandlerWithOneArg)
        ' Only the handler is forwarded, so the wrapped object alone decides which registration it
        ' removes.
        oFar.UnregisterPrefix(Hendler)
    End Sub
    Public Overridable Sub Run(ByVal CmdLine As String)
        oFar.Run(CmdLine)
    End Sub
    Public Overridable Sub Register(ByVal Name As String, ByVal [Object] As IDispatch)
        ' `[Object]` is unwrapped before registration, so a Nothing argument throws here.
        oFar.Register(Name, [Object]._genuine)
    End Sub
    Public Overridable Function [Get](ByVal Name As String) As IDispatch
        ' A wrapper is returned even when the wrapped call gives Nothing. Check `_genuine` on the
        ' result to tell whether anything came back.
        Return New IDispatch(oFar.Get(Name))
    End Function
    Public Overridable Sub Unregister(ByVal Name As String)
        oFar.Unregister(Name)
    End Sub
    Public Overridable Function CreateKeySequence(ByVal KeySequenceString As String) As List
        Return New List(oFar.CreateKeySequence(KeySequenceString))
    End Function
    Public Overridable Function CreateList(ByVal ParamArray any() As Object) As List
        ' The whole ParamArray is forwarded as one array argument. For example, `CreateList(1,
        ' "a")` passes a two-element Object array.
        Return New List(oFar.CreateList(any))
    End Function
    Public Overridable Function PostKeySequence(ByVal Sequence As List, ByVal DisableOutput As Boolean) As Boolean
        ' Only the list inside `Sequence` is forwarded; the `List` wrapper itself never reaches
        ' the wrapped object.
        Return oFar.PostKeySequence(Sequence._genuine, DisableOutput)
    End Function
    Public Overridable Function NameToKey(ByVal Name As String) As Integer
        Return oFar.NameToKey(Name)
    End Function

    Public Overridable Function CreatePostParams(ByVal Sequence As String, ByVal DisableOutput As Boolean) As IPostParams
        Return New IPostParams(oFar.CreatePostParams(Sequence, DisableOutput))
    End Function
    Public Overridable Sub Post(ByVal Params As IPostParams)
        oFar.Post(Params._genuine)
    End Sub

    Public Overridable Function SaveScreen(ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer) As Integer
        Return oFar.SaveScreen(X1, Y1, X2, Y2)
    End Function
    Public Overridable Function SaveScreen() As Integer
        ' This overload forwards with no arguments, and the integer comes back exactly as the
        ' wrapped object returns it.
        Return oFar.SaveScreen
    End Function
    Public Overridable Sub RestoreScreen()
        oFar.RestoreScreen()
    End Sub
    Public Overridable Sub RestoreScreen(ByVal Scr As Integer)
        oFar.RestoreScreen(Scr)
    End Sub
    Public Overridable Function RegisterDiskMenuItem(ByVal Item As IDiskMenuItem) As IDiskMenuItem
        ' The result wraps whatever the wrapped call returns, which need not be the `Item` passed
        ' in.
        Return New IDiskMenuItem(oFar.RegisterDiskMenuItem(Item._genuine))
    End Function
    Public Overridable Sub UnregisterDiskMenuItem()
        oFar.UnregisterDiskMenuItem()
    End Sub
    Public Overridable Function CreateDiskMenuItem(ByVal Name As String, ByVal OnOpen As HandlerWithOneArg, ByVal No As Integer) As IDiskMenuItem
        ' `OnOpen` is passed through as a delegate, while the returned object is wrapped.
        Return New IDiskMenuItem(oFar.CreateDiskMenuItem(Name, OnOpen, No))
    End Function
End Class

Public Class ILineColor
    ''' <summary>
    ''' Holds the object given to the constructor; `_genuine` returns it unchanged.
    ''' </summary>
    Private genuine As Object

    Public Sub New(ByVal __ILineColor As Object)
        genuine = __ILineColor
    End Sub

    ''' <summary>
    ''' Declared Overridable so that derived wrappers can return their own field.
    ''' </summary>
    Public Overridable ReadOnly Property _genuine() As Object
        Get
            Return genuine
        End Get
    End Property

    Default Public Overridable Property Item(ByVal Index As Integer) As IColorItem
        Get
            ' Uses late-bound default-member indexing, so valid index ranges and errors come from
            ' the wrapped object. For example, `colors(0)` wraps the element at index 0.
            Return New IColorItem(genuine(Index))
        End Get
        Set(ByVal Value As IColorItem)
            genuine(Index) = Value._genuine
        End Set
    End Property
    Public Overridable Property Count() As Integer
        Get
            Return genuine.Count
        End Get
        Set(ByVal Value As Integer)
            ' The setter forwards the value, and the wrapped object decides what a new count
            ' means.
            genuine.Count = Value
        End Set
    End Property
    Public Overridable Property _NewEnum() As Object
        Get
            Return genuine._NewEnum
        End Get
        Set(ByVal Value As Object)
            genuine._NewEnum = Value
        End Set
    End Property
    Public Overridable Function Add(ByVal Color As Integer, ByVal StartPos As Integer, ByVal EndPos As Integer) As Integer
        ' Returns the integer produced by the wrapped `Add`, converted by VB.
        Return genuine.Add(Color, StartPos, EndPos)
    End Function
    Public Overridable Sub Remove(ByVal StartPos As Integer, ByVal EndPos As Integer)
        genuine.Remove(StartPos, EndPos)
    End Sub
End Class

Public Class IColorItem
    Inherits ILineRegion
    ''' <summary>
    ''' Holds the same object that is passed to `MyBase.New`, so this `_genuine` and the base's view
    ''' always refer to one wrapped object.
    ''' </summary>
    Private genuine As Object

    Public Sub New(ByVal __IColorItem As Object)
        ' The base constructor runs first, before this class's own field is assigned.
        MyBase.New(__IColorItem)
        genuine = __IColorItem
    End Sub

    Public Overrides ReadOnly Property _genuine() As Object
        Get
            Return genuine
        End Get
    End Property

    Public Overridable Property Color() As Integer
        Get
            Return genuine.Color
        End Get
        Set(ByVal Value As Integer)
            ' Forwarded late-bound, so the wrapped object decides which values it accepts.
            genuine.Color = Value
        End Set
    End Property
End Class


Public Class ISelection
    Inherits ILines
    ''' <summary>
    ''' Duplicates the reference that is also handed to the `ILines` base, so that the override
    ''' below can return it.
    ''' </summary>
    Private genuine As Object

    Public Sub New(ByVal __ISelection As Object)
        MyBase.New(__ISelection)
        genuine = __ISelection
    End Sub

    Public Overrides ReadOnly Property _genuine() As Object
        Get
            Return genuine
        End Get
    End Property

    Public Overridable Property Shape() As IShape
        Get
            ' A new `IShape` wrapper is built on every read.
            Return New IShape(genuine.Shape)
        End Get
        Set(ByVal Value As IShape)
            genuine.Shape = Value._genuine
        End Set
    End Property
    Public Overridable Function Delete() As Boolean
        ' The late-bound result is converted to Boolean on return.
        Return genuine.Delete
    End Function
End Class
