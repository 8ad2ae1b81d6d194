Public Delegate Sub ScriptOnBegin()
Public Delegate Sub FarOnPrefixDelegate(ByVal Command As String)

''' <summary>
''' Parameters without an As clause are Object, so the host may pass any COM object.
''' </summary>
Public Delegate Sub EditorBeforeCloseDelegate(ByVal Editor)
Public Delegate Sub EditorBeforeSaveDelegate(ByVal Editor)
Public Delegate Sub EditorAfterOpenDelegate(ByVal Editor)
Public Delegate Sub EditorOnRedrawDelegate(ByVal Editor As Object, ByVal Mode As Integer)
Public Delegate Sub EditorOnMouseDelegate(ByVal Editor, ByVal Mouse)
Public Delegate Sub EditorOnKeyDelegate(ByVal Editor, ByVal Key)

''' <summary>
''' Matches HandlerWithTwoArg, which passes both arguments on in order.
''' </summary>
Public Delegate Sub PluginsMenuItemOnOpenDelegate(ByVal anItem As Object, ByVal From As Integer)
