' Two plugin classes, each setting menu flags and a name template in its constructor. Whenever
' Name is read, "###" in the template becomes the current Windows user name. Opening an item shows
' a message box. The first class targets the plugins menu; the second targets the editor and
' panels.
Imports SHPCE.Net

<Serializable()> _
Public Class HelloFromNet
    Inherits Far.Net.FarNetPlugin
    Private hPrefixHandler As HandlerWithOneArg = Nothing

    Public Sub New()
        bForPluginsMenu = True
        sName = "Hello from VB.NET, ###!"
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            ' Example: for user "ann" this returns "Hello from VB.NET, ann!". String.Replace
            ' substitutes all "###" occurrences.
            Return sName.Replace("###", Environment.UserName)
        End Get
    End Property

    Public Overrides Sub OnOpenItem(ByVal anItem As Object, ByVal From As Integer)
        ' From is turned into text inside the second string, e.g. ".NET (3)" for a value of 3.
        oFar.Msg(Name, ".NET (" & From & ")")
    End Sub

    Public Overrides Sub RegisterPrefixes()
    End Sub

    Public Overrides Sub UnRegisterPrefixes()
        ' Unregistering happens only when a handler reference is held.
        If hPrefixHandler IsNot Nothing Then
            Far.UnregisterPrefix(hPrefixHandler)
        End If
    End Sub
End Class

<Serializable()> _
Public Class Hello2FromNet
    Inherits Far.Net.FarNetPlugin
    Private hPrefixHandler As HandlerWithOneArg = Nothing

    Public Sub New()
        bForEditor = True
        bForPanel = True
        sName = "Hello from VB.NET, ###!!"
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return sName.Replace("###", Environment.UserName)
        End Get
    End Property

    Public Overrides Sub OnOpenItem(ByVal anItem As Object, ByVal From As Integer)
        ' Concatenating Date.Now formats the timestamp with the current culture's date and time
        ' pattern.
        oFar.Msg("Now is " & Date.Now, ".NET (" & From & ")++")
    End Sub

    Public Overrides Sub RegisterPrefixes()
    End Sub

    Public Overrides Sub UnRegisterPrefixes()
        If hPrefixHandler IsNot Nothing Then
            oFar.UnregisterPrefix(hPrefixHandler)
        End If
    End Sub

    Private Sub ProcessPrefix(ByVal Command As String)
    End Sub
End Class
