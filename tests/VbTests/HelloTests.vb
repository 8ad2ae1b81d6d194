''' <summary>
''' HelloFromNet in the plugins menu, Hello2FromNet in the .NET Plugins menu.
''' </summary>
Public Class HelloTests
    Private ReadOnly User As String = Environment.UserName

    Public Sub New()
        ' Each test starts from a reset Session, and test parallelization is off for the assembly,
        ' so the tests share Session one at a time.
        Session.Reset()
    End Sub

    <Fact>
    Public Sub HelloFromNetShowsTheUserInAMessageTitledWithFrom()
        Dim s = Session.Run("F11", Session.Choose("Hello from VB.NET, " & User & "!"))
        Assert.Contains("== .NET (1) ==" & vbLf & "Hello from VB.NET, " & User & "!" & vbLf, s.Output)
    End Sub

    <Fact>
    Public Sub Hello2FromNetTellsTheTimeFromPanelsAndFromTheEditor()
        Dim Hello2 = Session.Choose("Hello from VB.NET, " & User & "!!")
        Dim s = Session.Run("F11", Session.Choose(".NET Plugins"), Hello2, "F11 editor", Session.Choose(".NET Plugins"), Hello2)
        ' The second message comes after "F11 editor" in the output and must be titled (5)++
        ' rather than (1)++.
        Assert.Matches("== \.NET \(1\)\+\+ ==\nNow is [^\n]+\n(.|\n)*== \.NET \(5\)\+\+ ==\nNow is ", s.Output)
    End Sub
End Class
