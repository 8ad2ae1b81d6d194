''' <summary>
''' Событие Editor.OnKey
''' </summary>
Public Delegate Sub EditorOnKeyDelegate(ByVal Editor As Object, ByVal Key As Object)

''' <summary>
''' Событие Editor.OnMouse
''' </summary>
Public Delegate Sub EditorOnMouseDelegate(ByVal Editor As Object, ByVal Mouse As Object)

''' <summary>
''' Событие Editor.OnRedraw
''' </summary>
Public Delegate Sub EditorOnRedrawDelegate(ByVal Editor As Object, ByVal Mode As Integer)

''' <summary>
''' Событие Editor.BeforeSave
''' </summary>
Public Delegate Sub EditorBeforeSaveDelegate(ByVal Editor As Object)

''' <summary>
''' Событие Editor.AfterOpen
''' </summary>
Public Delegate Sub EditorAfterOpenDelegate(ByVal Editor As Object)

''' <summary>
''' Событие Editor.BeforeClose
''' </summary>
Public Delegate Sub EditorBeforeCloseDelegate(ByVal Editor As Object)

''' <summary>
''' Событие при выполнении команды скрипта
''' </summary>
Public Delegate Sub FarOnPrefixDelegate(ByVal Command As String)

''' <summary>
''' Обработчик события Item.OnOpen
''' </summary>
Public Delegate Sub PluginsMenuItemOnOpenDelegate(ByVal anItem As Object, ByVal From As Integer)

''' <summary>
''' Скрипт запущен
''' </summary>
Public Delegate Sub ScriptOnBegin()
