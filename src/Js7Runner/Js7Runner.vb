' Registers the "js7" command prefix with Far and hands each command typed under it to a new
' js4far.ScriptRunner, which executes it.
Option Strict On
Option Explicit On


Imports Far.Net
Imports SHPCE.Net


Public Class Js7runner
    Inherits FarNetPlugin

    ''' <summary>
    ''' One handler instance serves both RegisterPrefix and UnregisterPrefix, so both calls refer to
    ''' the same handler.
    ''' </summary>
    Dim hPrefixHandler As New HandlerWithOneArg(AddressOf ProcessJsNet)

    Public Sub New()
        sName = "JS.NET Runner"
        sPrefix = "js7"
    End Sub

    Protected Sub ProcessJsNet(ByVal Command As String)
        ' A new ScriptRunner is built for each typed command and released after Execute.
        Dim js7 As New js4far.ScriptRunner(Me.Far, Command)

        Call js7.Execute()
        js7 = Nothing
    End Sub

    Public Overrides Sub OnOpenItem(ByVal anItem As Object, ByVal From As Integer)

        ' Shows a message with the plugin name and the From value.
        oFar.Msg(Name, ".NET (" & From & ")")

    End Sub

    Public Overrides Sub RegisterPrefixes()
        oFar.RegisterPrefix(sPrefix, hPrefixHandler)
    End Sub

    Public Overrides Sub UnRegisterPrefixes()

        If Me.hPrefixHandler IsNot Nothing Then
            oFar.UnregisterPrefix(hPrefixHandler)
        End If
    End Sub

End Class
