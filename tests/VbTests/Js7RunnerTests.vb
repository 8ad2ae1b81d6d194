''' <summary>
''' js7 runs JScript code or a script file with the host in scope as Far.
''' </summary>
Public Class Js7RunnerTests
    Public Sub New()
        Session.Reset()
    End Sub

    <Fact>
    Public Sub RunsCodeAndFilesWithFarInScopeAndShowsParseAndRunErrors()
        File.WriteAllText(Path.Combine(Session.Panel, "s.js"), "Far.Msg('from file', 'js');")
        Dim s = Session.Run("js7:Far.Msg('sum ' + (1 + 2), 'js')", "js7:s.js", "js7:Far.Msg(", "js7:Far.Nope()", "js7:Far.Msg('still here', 'js')")
        Assert.Contains("== js ==" & vbLf & "sum 3" & vbLf, s.Output)
        Assert.Contains("== js ==" & vbLf & "from file" & vbLf, s.Output)
        Assert.Matches("== Error! ==\n[^\n]*JavaScriptException(.|\n)*\[ Ob \]\n== Error! ==\n[^\n]*Nope(.|\n)*\[ Ob \]\n== js ==\nstill here\n", s.Output)
    End Sub
End Class
