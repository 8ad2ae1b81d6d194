''' <summary>
''' Wraps a late-bound editor object and forwards each member to it. The handler properties append
''' callbacks to lists on the wrapped object. The simple properties read and write its values
''' directly. Properties of wrapper types build a new wrapper around the wrapped value on each read,
''' and pass back that wrapper's _genuine object on each write. All calls resolve at run time, so a
''' member the wrapped object lacks fails only when it is used.
''' </summary>
Public Class IEditor

    ''' <summary>
    ''' Typed As Object, so every member access below is bound at run time, not checked at compile
    ''' time. Only the constructor assigns it.
    ''' </summary>
    Private genuine As Object

    ''' <summary>
    ''' The parameter has no declared type and is stored unchecked. If it is Nothing, each later
    ''' member call fails at run time.
    ''' </summary>
    Public Sub New(ByVal __IEditor)
        genuine = __IEditor
    End Sub

    ''' <summary>
    ''' Exposes the wrapped object so that setters taking a wrapper, like the ones below that read
    ''' Value._genuine, can hand the raw object back.
    ''' </summary>
    Public Overridable ReadOnly Property _genuine()
        Get
            Return genuine
        End Get
    End Property

    ''' <summary>
    ''' Each assignment calls Add on the wrapped OnKey collection, so assigning twice registers two
    ''' handlers rather than replacing the first. There is no getter, so handlers cannot be read or
    ''' removed through this wrapper. The other handler properties below follow the same rule.
    ''' </summary>
    Public Overridable WriteOnly Property OnKey() As HandlerWithTwoArg
        Set(ByVal value As HandlerWithTwoArg)
            genuine.OnKey.Add(value)
        End Set
    End Property

    Public Overridable WriteOnly Property OnRedraw() As HandlerWithTwoArg
        Set(ByVal value As HandlerWithTwoArg)
            genuine.OnRedraw.Add(value)
        End Set
    End Property

    Public Overridable WriteOnly Property AfterOpen() As HandlerWithOneArg
        Set(ByVal value As HandlerWithOneArg)
            genuine.AfterOpen.Add(value)
        End Set
    End Property

    Public Overridable WriteOnly Property BeforeSave() As HandlerWithOneArg
        Set(ByVal value As HandlerWithOneArg)
            genuine.BeforeSave.Add(value)
        End Set
    End Property

    Public Overridable WriteOnly Property AfterClose() As HandlerWithOneArg
        Set(ByVal value As HandlerWithOneArg)
            genuine.AfterClose.Add(value)
        End Set
    End Property

    Public Overridable WriteOnly Property OnMouse() As HandlerWithTwoArg
        Set(ByVal value As HandlerWithTwoArg)
            genuine.OnMouse.Add(value)
        End Set
    End Property

    Public Overridable Property TabSize() As Integer
        Get
            Return genuine.TabSize
        End Get
        Set(ByVal Value As Integer)
            genuine.TabSize = Value
        End Set
    End Property

    Public Overridable Property ExpandTabs() As Boolean
        Get
            Return genuine.ExpandTabs
        End Get
        Set(ByVal Value As Boolean)
            genuine.ExpandTabs = Value
        End Set
    End Property

    Public Overridable Property Async() As Boolean
        Get
            Return genuine.Async
        End Get
        Set(ByVal Value As Boolean)
            genuine.Async = Value
        End Set
    End Property

    Public Overridable Property DeleteOnClose() As Boolean
        Get
            Return genuine.DeleteOnClose
        End Get
        Set(ByVal Value As Boolean)
            genuine.DeleteOnClose = Value
        End Set
    End Property

    Public Overridable Property DeleteOnlyFileOnClose() As Boolean
        Get
            Return genuine.DeleteOnlyFileOnClose
        End Get
        Set(ByVal Value As Boolean)
            genuine.DeleteOnlyFileOnClose = Value
        End Set
    End Property

    Public Overridable Property EnableSwitch() As Boolean
        Get
            Return genuine.EnableSwitch
        End Get
        Set(ByVal Value As Boolean)
            genuine.EnableSwitch = Value
        End Set
    End Property

    Public Overridable Property DisableHistory() As Boolean
        Get
            Return genuine.DisableHistory
        End Get
        Set(ByVal Value As Boolean)
            genuine.DisableHistory = Value
        End Set
    End Property

    Public Overridable Property Lines() As ILines
        Get
            ' Each read builds a fresh ILines around the current value, so two reads give distinct
            ' wrapper objects over the same underlying lines.
            Return New ILines(genuine.Lines)
        End Get
        Set(ByVal Value As ILines)
            ' Unwraps Value first, so assigning Nothing raises a NullReferenceException before the
            ' wrapped object is touched.
            genuine.Lines = Value._genuine
        End Set
    End Property

    Public Overridable Property FileName() As String
        Get
            Return genuine.FileName
        End Get
        Set(ByVal Value As String)
            genuine.FileName = Value
        End Set
    End Property

    Public Overridable Property Window() As IRect
        Get
            ' Follows the same wrap-on-read, unwrap-on-write pattern as Lines. The cursor,
            ' selection, color and text properties below do the same.
            Return New IRect(genuine.Window)
        End Get
        Set(ByVal Value As IRect)
            genuine.Window = Value._genuine
        End Set
    End Property

    Public Overridable Property Cursor() As ICursor
        Get
            Return New ICursor(genuine.Cursor)
        End Get
        Set(ByVal Value As ICursor)
            genuine.Cursor = Value._genuine
        End Set
    End Property

    Public Overridable Property Selection() As ISelection
        Get
            Return New ISelection(genuine.Selection)
        End Get
        Set(ByVal Value As ISelection)
            genuine.Selection = Value._genuine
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

    Public Overridable Property IsModal() As Boolean
        Get
            Return genuine.IsModal
        End Get
        Set(ByVal Value As Boolean)
            genuine.IsModal = Value
        End Set
    End Property

    Public Overridable Property IsNew() As Boolean
        Get
            Return genuine.IsNew
        End Get
        Set(ByVal Value As Boolean)
            genuine.IsNew = Value
        End Set
    End Property

    Public Overridable Property Text() As IStrings
        Get
            Return New IStrings(genuine.Text)
        End Get
        Set(ByVal Value As IStrings)
            genuine.Text = Value._genuine
        End Set
    End Property

    ''' <summary>
    ''' Passes the string straight to the wrapped editor. Any effect on cursor or lines comes from
    ''' that object, not from this wrapper.
    ''' </summary>
    Public Overridable Sub Insert(ByVal str As String)
        genuine.Insert(str)
    End Sub

    Public Overridable Sub Redraw()
        genuine.Redraw()
    End Sub

    Public Overridable Sub DeleteChar()
        genuine.DeleteChar()
    End Sub

    Public Overridable Sub DeleteLine()
        genuine.DeleteLine()
    End Sub

    Public Overridable Sub Close()
        genuine.Close()
    End Sub

    ''' <summary>
    ''' Passes the argument as given and does not read or set this wrapper's FileName property.
    ''' </summary>
    Public Overridable Sub Save(ByVal FileName As String)
        genuine.Save(FileName)
    End Sub

    ''' <summary>
    ''' The Indent flag is handed through unchanged for the wrapped editor to interpret.
    ''' </summary>
    Public Overridable Sub Cr(ByVal Indent As Boolean)
        genuine.Cr(Indent)
    End Sub

    Public Overridable Sub Open()
        genuine.Open()
    End Sub

    ''' <summary>
    ''' Compares the wrapped objects, not the wrappers, so two IEditor instances built around the
    ''' same object are equal here. It overloads rather than overrides, so it is chosen only when
    ''' the argument's static type is IEditor. A call through Object.Equals does not reach it. A
    ''' Nothing argument raises a NullReferenceException.
    ''' </summary>
    Public Overridable Overloads Function Equals(ByVal anotherEditor As IEditor) As Boolean
        Return genuine.Equals(anotherEditor._genuine)
    End Function

End Class
