''' <summary>
''' Md5Checker through its prefix md5n and its plugins-menu entry.
''' </summary>
Public Class Md5CheckerTests
    ' MD5 of "abc".
    Private Const AbcSum As String = "900150983cd24fb0d6963f7d28e17f72"

    Public Sub New()
        Session.Reset()
        ' Every test starts with a.txt holding abc, whose digest is AbcSum.
        File.WriteAllText(Path.Combine(Session.Panel, "a.txt"), "abc")
    End Sub

    <Fact>
    Public Sub CreatesTheDigestFileSaysSoAndPutsTheSumOnTheClipboard()
        Dim s = Session.Run("md5n:a.txt", "clipboard")
        ' The digest file is named by appending .md5dig and must hold exactly the hex sum, with
        ' nothing after it.
        Assert.Equal(AbcSum, File.ReadAllText(Path.Combine(Session.Panel, "a.txt.md5dig")))
        Assert.Contains("== md5.NET ==" & vbLf & "File [a.txt.md5dig] created" & vbLf & AbcSum & vbLf, s.Output)
    End Sub

    <Fact>
    Public Sub VerifiesADigestFileAgainstItsFile()
        ' The first check runs right after the digest is created; the Action then changes a.txt to
        ' abd, so the same digest must fail the second check.
        Dim s = Session.Run("md5n:a.txt", "md5n:a.txt.md5dig", New Action(Sub() File.WriteAllText(Path.Combine(Session.Panel, "a.txt"), "abd")), "md5n:a.txt.md5dig")
        Assert.Contains("Test for file [a.txt] successful", s.Output)
        Assert.Contains("Test for file [a.txt] failed", s.Output)
    End Sub

    <Fact>
    Public Sub ReportsMissingFilesAndEmptyDigests()
        File.WriteAllText(Path.Combine(Session.Panel, "gone.txt.md5dig"), AbcSum)
        ' An empty digest file next to an existing a.txt gets its own message, separate from the
        ' missing-file message.
        File.WriteAllText(Path.Combine(Session.Panel, "a.txt.md5dig"), "")
        Dim s = Session.Run("md5n:none.txt", "md5n:gone.txt.md5dig", "md5n:a.txt.md5dig")
        Assert.Contains("File [none.txt] not found", s.Output)
        Assert.Contains("File [gone.txt] not found", s.Output)
        Assert.Contains("File [a.txt.md5dig] contains no digest", s.Output)
    End Sub

    <Fact>
    Public Sub WorksOnTheSelectedFilesOrElseOnTheCurrentFile()
        File.WriteAllText(Path.Combine(Session.Panel, "b.txt"), "abc")
        Directory.CreateDirectory(Path.Combine(Session.Panel, "folder"))
        ' When files are selected, md5n: with no name ignores the current file b.txt, so only
        ' a.txt gets a digest.
        Session.Run("select a.txt folder", "current b.txt", "md5n:")
        Assert.True(File.Exists(Path.Combine(Session.Panel, "a.txt.md5dig")))
        Assert.False(File.Exists(Path.Combine(Session.Panel, "b.txt.md5dig")))
        Dim s = Session.Run("current b.txt", "F11", Session.Choose("Md5.net-checksum!+"))
        Assert.Equal(AbcSum, File.ReadAllText(Path.Combine(Session.Panel, "b.txt.md5dig")))
        ' Neither run makes a digest for the folder.
        Assert.False(File.Exists(Path.Combine(Session.Panel, "folder.md5dig")))
    End Sub
End Class
