''' <summary>
''' Wraps one of two delegate kinds so a COM or remoting caller can run it: DispId 0 makes DefProc
''' the default member, which passes its one argument to the stored delegate.
''' </summary>
Public Class HandlerWithOneArg
    Inherits MarshalByRefObject
    ''' <summary>
    ''' Untyped, so either constructor's delegate fits, and Invoke is bound late.
    ''' </summary>
    Private m_delegate
    Public Sub New(ByVal ref As FarOnPrefixDelegate)
        Me.m_delegate = ref
    End Sub
    Public Sub New(ByVal ref As EditorAfterOpenDelegate)
        Me.m_delegate = ref
    End Sub

    <System.Runtime.InteropServices.DispId(0)> _
    Public Sub DefProc(ByVal arg1)
        Me.m_delegate.Invoke(arg1)
    End Sub

    Public Overrides Function InitializeLifetimeService() As Object
        Dim lease As System.Runtime.Remoting.Lifetime.ILease = CType(MyBase.InitializeLifetimeService(), System.Runtime.Remoting.Lifetime.ILease)
        ' Lease times can only be set before the lease activates.
        If (lease.CurrentState = System.Runtime.Remoting.Lifetime.LeaseState.Initial) Then
            lease.InitialLeaseTime = System.TimeSpan.FromMinutes(13)
            lease.SponsorshipTimeout = System.TimeSpan.FromMinutes(3)
            lease.RenewOnCallTime = System.TimeSpan.FromSeconds(25)
        End If
        Return lease
    End Function
End Class
