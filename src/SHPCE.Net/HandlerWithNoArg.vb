' Wraps a no-argument callback in an object that remoting can reach across boundaries, where
' calling the member with dispatch ID 0 runs the stored delegate, and gives it its own lease
' timings instead of the default ones.
Imports System.Runtime.Remoting.Lifetime
Imports System.Runtime.InteropServices
Public Class HandlerWithNoArg
    Inherits System.MarshalByRefObject

    Private m_delegate As Object

    Public Sub New(ByVal ref As ScriptOnBegin)
        m_delegate = ref
    End Sub

    ''' <summary>
    ''' DISPID 0 marks the default member, so a late-bound caller that invokes the object itself
    ''' reaches DefProc.
    ''' </summary>
    <DispId(0)> _
    Public Sub DefProc()
        ' m_delegate is typed Object, so Invoke is resolved by name at run time.
        m_delegate.Invoke()
    End Sub

    Public Overrides Function InitializeLifetimeService() As Object
        Dim lease As ILease = CType(MyBase.InitializeLifetimeService(), ILease)
        ' Lease times can only be changed while the lease is still Initial; after activation they
        ' stay fixed.
        If lease.CurrentState = LeaseState.Initial Then
            lease.InitialLeaseTime = TimeSpan.FromMinutes(13)
            lease.SponsorshipTimeout = TimeSpan.FromMinutes(3)
            lease.RenewOnCallTime = TimeSpan.FromSeconds(25)
        End If
        Return lease
    End Function
End Class
