' Wraps late-bound host objects in typed classes so callers get named properties and methods
' instead of calls on plain Object. Each wrapper keeps the host object it was built with in a
' private field. Every member forwards its get, set or call by name at run time, so a member the
' host object lacks raises MissingMemberException only when it is used. Getters whose type is
' another wrapper build a new wrapper around whatever the host returns. Setters and methods that
' take a wrapper pass its _genuine value back to the host, so the host only ever sees raw host
' objects.
Imports System.Runtime.Remoting

Public Class IMessage
	''' <summary>
	''' The host object every member forwards to; only the constructor assigns it, so if Nothing is
	''' passed in, every later member call fails.
	''' </summary>
	Private genuine As Object
	Sub New(ByVal __IMessage As Object)
		genuine = __IMessage
	End Sub
	''' <summary>
	''' Other wrappers read this when an IMessage is handed to one of their setters; it is
	''' Overridable so derived wrappers can return their own field.
	''' </summary>
	Public Overridable ReadOnly Property _genuine() As Object
		Get
			Return genuine
		End Get
	End Property
	Public Overridable Property Body() As IStrings
		Get
			' Each read builds a separate IStrings, so two reads are never the same wrapper
			' instance; compare their _genuine values instead.
			Return New IStrings(genuine.Body)
		End Get
		Set(ByVal Value As IStrings)
			' Value must not be Nothing, because its _genuine is read to get the raw object given
			' to the host.
			genuine.Body = Value._genuine
		End Set
	End Property
	Public Overridable Property Buttons() As IStrings
		Get
			Return New IStrings(genuine.Buttons)
		End Get
		Set(ByVal Value As IStrings)
			genuine.Buttons = Value._genuine
		End Set
	End Property
	Public Overridable Property Header() As String
		Get
			Return genuine.Header
		End Get
		Set(ByVal Value As String)
			genuine.Header = Value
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
	Public Overridable Property IsWarning() As Boolean
		Get
			Return genuine.IsWarning
		End Get
		Set(ByVal Value As Boolean)
			genuine.IsWarning = Value
		End Set
	End Property
	Public Overridable Property IsError() As Boolean
		Get
			Return genuine.IsError
		End Get
		Set(ByVal Value As Boolean)
			genuine.IsError = Value
		End Set
	End Property
	Public Overridable Property KeepBackground() As Boolean
		Get
			Return genuine.KeepBackground
		End Get
		Set(ByVal Value As Boolean)
			genuine.KeepBackground = Value
		End Set
	End Property
	Public Overridable Property LeftAligned() As Boolean
		Get
			Return genuine.LeftAligned
		End Get
		Set(ByVal Value As Boolean)
			genuine.LeftAligned = Value
		End Set
	End Property
	Public Overridable Function Show() As Boolean
		' The host's return value is converted to Boolean at run time, so a result that cannot be
		' converted raises InvalidCastException here.
		Return genuine.Show()
	End Function
	Public Overridable Sub Reset()
		genuine.Reset()
	End Sub
End Class
Public Class Script
	Private genuine As Object
	Sub New(ByVal __Script As Object)
		genuine = __Script
	End Sub
	Public Overridable ReadOnly Property _genuine() As Object
		Get
			Return genuine
		End Get
	End Property
End Class
''' <summary>
''' Forwards a line's number, text, colour and selection to the host object; Color and Selection
''' come back wrapped in new objects on each read.
''' </summary>
Public Class ILine
	Private genuine As Object
	Sub New(ByVal __ILine As Object)
		genuine = __ILine
	End Sub
	Public Overridable ReadOnly Property _genuine() As Object
		Get
			Return genuine
		End Get
	End Property
	Public Overridable Property No() As Integer
		Get
			Return genuine.No
		End Get
		Set(ByVal Value As Integer)
			genuine.No = Value
		End Set
	End Property
	Public Overridable Property Text() As String
		Get
			Return genuine.Text
		End Get
		Set(ByVal Value As String)
			genuine.Text = Value
		End Set
	End Property
	Public Overridable Property RawText() As String
		Get
			Return genuine.RawText
		End Get
		Set(ByVal Value As String)
			genuine.RawText = Value
		End Set
	End Property
	Public Overridable Property Color() As ILineColor
		Get
			Return New ILineColor(genuine.Color)
		End Get
		Set(ByVal Value As ILineColor)
			genuine.Color = Value._genuine
		End Set
	End Property
	Public Overridable Property Selection() As ILineSelection
		Get
			' The ILineSelection built here also passes the same host object to ILineRegion, so
			' the region members read the same host selection.
			Return New ILineSelection(genuine.Selection)
		End Get
		Set(ByVal Value As ILineSelection)
			genuine.Selection = Value._genuine
		End Set
	End Property
End Class
Public Class ILineSelection
	Inherits ILineRegion
	Private genuine As Object
	Sub New(ByVal __ILineSelection As Object)
		' The base class gets the same object, so the inherited Left, Right and Length go through
		' ILineRegion's private field, which refers to the same host object as this class's field.
		MyBase.New(__ILineSelection)
		genuine = __ILineSelection
	End Sub
	''' <summary>
	''' Overrides the base accessor so both classes report the same object when unwrapped.
	''' </summary>
	Public Overrides ReadOnly Property _genuine() As Object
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
	Public Overridable Property RawText() As String
		Get
			Return genuine.RawText
		End Get
		Set(ByVal Value As String)
			genuine.RawText = Value
		End Set
	End Property
End Class
Public Class IDispatch
	Private genuine As Object
	Sub New(ByVal __IDispatch As Object)
		genuine = __IDispatch
	End Sub
	Public Overridable ReadOnly Property _genuine() As Object
		Get
			Return genuine
		End Get
	End Property
End Class
Public Class IPlugin
	Private genuine As Object
	Sub New(ByVal __IPlugin As Object)
		genuine = __IPlugin
	End Sub
	Public Overridable ReadOnly Property _genuine() As Object
		Get
			Return genuine
		End Get
	End Property
	Public Overridable Property Far() As Collection
		Get
			' The host's Far value is wrapped in a new Collection on every read.
			Return New Collection(genuine.Far)
		End Get
		Set(ByVal Value As Collection)
			genuine.Far = Value._genuine
		End Set
	End Property
End Class
Public Class IPluginMenuItem
	Private genuine As Object
	Sub New(ByVal __IPluginMenuItem As Object)
		genuine = __IPluginMenuItem
	End Sub
	Public Overridable ReadOnly Property _genuine() As Object
		Get
			Return genuine
		End Get
	End Property
	Public Overridable Property Name() As String
		Get
			Return genuine.Name
		End Get
		Set(ByVal Value As String)
			genuine.Name = Value
		End Set
	End Property
	Public Overridable WriteOnly Property OnOpen() As HandlerWithTwoArg
		Set(ByVal Value As HandlerWithTwoArg)
			' Assigning calls Add on the host's OnOpen list and does not replace it, so each
			' assignment registers another handler; with no getter, nothing here can remove one.
			genuine.OnOpen.Add(Value)
		End Set
	End Property
	Public Overridable Sub Dispose()
		' Only forwards the call; this wrapper keeps its reference to the host object after the
		' call.
		genuine.Dispose()
	End Sub
End Class
Public Class IPostParams
	Private genuine As Object
	Sub New(ByVal __IPostParams As Object)
		genuine = __IPostParams
	End Sub
	Public Overridable ReadOnly Property _genuine() As Object
		Get
			Return genuine
		End Get
	End Property
	Public Overridable Property IsOk() As Boolean
		Get
			Return genuine.IsOk
		End Get
		Set(ByVal Value As Boolean)
			genuine.IsOk = Value
		End Set
	End Property
	Public Overridable Property Sequence() As List
		Get
			' A new List wrapper is built around the host's Sequence on every read, and Value must
			' not be Nothing when setting.
			Return New List(genuine.Sequence)
		End Get
		Set(ByVal Value As List)
			genuine.Sequence = Value._genuine
		End Set
	End Property
	Public Overridable Property DisableOutput() As Boolean
		Get
			Return genuine.DisableOutput
		End Get
		Set(ByVal Value As Boolean)
			genuine.DisableOutput = Value
		End Set
	End Property
End Class
Public Class IDiskMenuItem
	Private genuine As Object
	Sub New(ByVal __IDiskMenuItem As Object)
		genuine = __IDiskMenuItem
	End Sub
	Public Overridable ReadOnly Property _genuine() As Object
		Get
			Return genuine
		End Get
	End Property
	Public Overridable Property Name() As String
		Get
			Return genuine.Name
		End Get
		Set(ByVal Value As String)
			genuine.Name = Value
		End Set
	End Property
	Public Overridable Property Number() As Integer
		Get
			Return genuine.Number
		End Get
		Set(ByVal Value As Integer)
			genuine.Number = Value
		End Set
	End Property
	Public Overridable WriteOnly Property OnOpen() As HandlerWithOneArg
		Set(ByVal Value As HandlerWithOneArg)
			' Works like IPluginMenuItem.OnOpen: each assignment adds one more one-argument
			' handler to the host's list.
			genuine.OnOpen.Add(Value)
		End Set
	End Property
End Class
Public Class IVersion
	Private genuine As Object
	Sub New(ByVal __IVersion As Object)
		genuine = __IVersion
	End Sub
	Public Overridable ReadOnly Property _genuine() As Object
		Get
			Return genuine
		End Get
	End Property
	Public Overridable Property Major() As Integer
		Get
			Return genuine.Major
		End Get
		Set(ByVal Value As Integer)
			genuine.Major = Value
		End Set
	End Property
	Public Overridable Property Minor() As Integer
		Get
			Return genuine.Minor
		End Get
		Set(ByVal Value As Integer)
			genuine.Minor = Value
		End Set
	End Property
	Public Overridable Property Build() As Integer
		Get
			Return genuine.Build
		End Get
		Set(ByVal Value As Integer)
			genuine.Build = Value
		End Set
	End Property
End Class
Public Class IShape
	Private genuine As Object
	Sub New(ByVal __IShape As Object)
		genuine = __IShape
	End Sub
	Public Overridable ReadOnly Property _genuine() As Object
		Get
			Return genuine
		End Get
	End Property
	Public Overridable Function Contains(ByVal point As IPoint) As Boolean
		' point is unwrapped before the call, so it must not be Nothing.
		Return genuine.Contains(point._genuine)
	End Function
	''' <summary>
	''' The host result is wrapped in a new ILineRegion on every call.
	''' </summary>
	Public Overridable Function RegionsOf(ByVal Line As Integer) As ILineRegion
		Return New ILineRegion(genuine.RegionsOf(Line))
	End Function
	Public Overridable Function IsA(ByVal [Class] As IClass) As Boolean
		' Class is bracketed because it is a keyword; the argument is unwrapped the same way as
		' point in Contains.
		Return genuine.IsA([Class]._genuine)
	End Function
End Class
Public Class IPoint
	Private genuine As Object
	Sub New(ByVal __IPoint As Object)
		genuine = __IPoint
	End Sub
	Public Overridable ReadOnly Property _genuine() As Object
		Get
			Return genuine
		End Get
	End Property
	Public Overridable Property Pos() As Integer
		Get
			Return genuine.Pos
		End Get
		Set(ByVal Value As Integer)
			genuine.Pos = Value
		End Set
	End Property
	Public Overridable Property Line() As Integer
		Get
			Return genuine.Line
		End Get
		Set(ByVal Value As Integer)
			genuine.Line = Value
		End Set
	End Property
End Class
Public Class ILineRegion
	Private genuine As Object
	Sub New(ByVal __ILineRegion As Object)
		genuine = __ILineRegion
	End Sub
	Public Overridable ReadOnly Property _genuine() As Object
		Get
			Return genuine
		End Get
	End Property
	Public Overridable Property Left() As Integer
		Get
			Return genuine.Left
		End Get
		Set(ByVal Value As Integer)
			genuine.Left = Value
		End Set
	End Property
	Public Overridable Property Right() As Integer
		Get
			Return genuine.Right
		End Get
		Set(ByVal Value As Integer)
			genuine.Right = Value
		End Set
	End Property
	''' <summary>
	''' Length is read and written as a separate host property; nothing here derives it from Left
	''' and Right.
	''' </summary>
	Public Overridable Property Length() As Integer
		Get
			Return genuine.Length
		End Get
		Set(ByVal Value As Integer)
			genuine.Length = Value
		End Set
	End Property
End Class
Public Class ITwoPoint
	Inherits IShape
	Private genuine As Object
	Sub New(ByVal __ITwoPoint As Object)
		' IRect passes its object through here to IShape, so all three levels hold the same host
		' object and IShape's methods work on it.
		MyBase.New(__ITwoPoint)
		genuine = __ITwoPoint
	End Sub
	Public Overrides ReadOnly Property _genuine() As Object
		Get
			Return genuine
		End Get
	End Property
	Public Overridable Property First() As IPoint
		Get
			' Writes to the returned IPoint go to whatever object the host returned for First; the
			' host decides whether that is the shape's own point.
			Return New IPoint(genuine.First)
		End Get
		Set(ByVal Value As IPoint)
			genuine.First = Value._genuine
		End Set
	End Property
	Public Overridable Property Last() As IPoint
		Get
			Return New IPoint(genuine.Last)
		End Get
		Set(ByVal Value As IPoint)
			genuine.Last = Value._genuine
		End Set
	End Property
End Class
Public Class IRect
	Inherits ITwoPoint
	Private genuine As Object
	Sub New(ByVal __IRect As Object)
		' Same chain as ITwoPoint, so First, Last, Contains and RegionsOf all forward to this
		' rectangle's host object.
		MyBase.New(__IRect)
		genuine = __IRect
	End Sub
	Public Overrides ReadOnly Property _genuine() As Object
		Get
			Return genuine
		End Get
	End Property
	''' <summary>
	''' Width and Height are forwarded as separate host properties; this wrapper does not compute
	''' them from the edges or the two points.
	''' </summary>
	Public Overridable Property Width() As Integer
		Get
			Return genuine.Width
		End Get
		Set(ByVal Value As Integer)
			genuine.Width = Value
		End Set
	End Property
	Public Overridable Property Height() As Integer
		Get
			Return genuine.Height
		End Get
		Set(ByVal Value As Integer)
			genuine.Height = Value
		End Set
	End Property
	Public Overridable Property Top() As Integer
		Get
			Return genuine.Top
		End Get
		Set(ByVal Value As Integer)
			genuine.Top = Value
		End Set
	End Property
	''' <summary>
	''' Left and Right here belong to IRect and have no link to ILineRegion's members of the same
	''' name, because IRect does not derive from ILineRegion.
	''' </summary>
	Public Overridable Property Left() As Integer
		Get
			Return genuine.Left
		End Get
		Set(ByVal Value As Integer)
			genuine.Left = Value
		End Set
	End Property
	Public Overridable Property Bottom() As Integer
		Get
			Return genuine.Bottom
		End Get
		Set(ByVal Value As Integer)
			genuine.Bottom = Value
		End Set
	End Property
	Public Overridable Property Right() As Integer
		Get
			Return genuine.Right
		End Get
		Set(ByVal Value As Integer)
			genuine.Right = Value
		End Set
	End Property
End Class
Public Class IClass
	Private genuine As Object
	Sub New(ByVal __IClass As Object)
		genuine = __IClass
	End Sub
	Public Overridable ReadOnly Property _genuine() As Object
		Get
			Return genuine
		End Get
	End Property
	Public Overridable Function Create() As Object
		' The created host object comes back raw as Object, without a wrapper; callers must wrap
		' it themselves.
		Return genuine.Create()
	End Function
	Public Overridable Function ImplementedBy(ByVal [object] As Object) As Boolean
		' The argument is passed on as it is, with no _genuine unwrapping, unlike the typed
		' parameters elsewhere, so callers holding a wrapper must pass its _genuine value.
		Return genuine.ImplementedBy([object])
	End Function
End Class
