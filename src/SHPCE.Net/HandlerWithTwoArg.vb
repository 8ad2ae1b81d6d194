Imports System.Runtime.InteropServices

''' <summary>
''' Обертка для стандартных COM делегатов, получающих два параметра
''' </summary>
Public Class HandlerWithTwoArg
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

    ''' <summary>
    ''' Same as HandlerWithOneArg, for two-argument callbacks.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Dim lease As System.Runtime.Remoting.Lifetime.ILease = CType(MyBase.InitializeLifetimeService(), System.Runtime.Remoting.Lifetime.ILease)
        If (lease.CurrentState = System.Runtime.Remoting.Lifetime.LeaseState.Initial) Then
            lease.InitialLeaseTime = System.TimeSpan.FromMinutes(13)
            lease.SponsorshipTimeout = System.TimeSpan.FromMinutes(3)
            lease.RenewOnCallTime = System.TimeSpan.FromSeconds(25)
        End If
        Return lease
    End Function

End Class
