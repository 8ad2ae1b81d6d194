Imports System.Runtime.InteropServices

''' <summary>
''' Обертка для стандартных COM делегатов, получающих два параметра
''' </summary>
Partial Public Class HandlerWithTwoArg
    Inherits MarshalByRefObject

    Public Sub New(ByVal ref As PluginsMenuItemOnOpenDelegate)

        m_delegate = ref

    End Sub

    Public Sub New(ByVal ref As EditorOnKeyDelegate)

        m_delegate = ref

    End Sub

    ''' <summary>
    ''' Held as Object so either constructor's delegate type fits, leaving Invoke to late binding at
    ''' run time.
    ''' </summary>
    Private m_delegate As Object

    ''' <summary>
    ''' DispId 0 makes this the default member, so COM callers invoking the object itself reach
    ''' DefProc.
    ''' </summary>
    <DispId(0)> _
    Public Sub DefProc(ByVal arg1 As Object, ByVal arg2 As Object)

        m_delegate.Invoke(arg1, arg2)

    End Sub

End Class
