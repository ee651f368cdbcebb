Imports System.IO

Public Class FileTests

    <Fact>
    Public Sub IniWritesAndReadsKeysAcrossTwoSections()
        ' The GUID-named folder does not exist yet, so the first write must create both it and the
        ' file.
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "update.ini")
        INI.WriteINI("App", "LastVersion", "1.0", file)
        INI.WriteINI("Other", "LastVersion", "2.0", file)
        INI.WriteINI("App", "DownloadUrl", "http://a/b", file)
        ' Rewriting an existing key replaces its value where it already stands rather than adding
        ' a second line.
        INI.WriteINI("App", "LastVersion", "1.1", file)
        Assert.Equal("1.1", INI.GetINI("App", "LastVersion", "", file))
        Assert.Equal("http://a/b", INI.GetINI("App", "DownloadUrl", "", file))
        Assert.Equal("2.0", INI.GetINI("Other", "LastVersion", "", file))
        ' A key that is absent from an existing section yields the supplied default.
        Assert.Equal("none", INI.GetINI("Other", "DownloadUrl", "none", file))
        ' A key added to [App] after [Other] exists is placed inside [App], ahead of the later
        ' section, not appended at the end of the file.
        Assert.Equal({"[App]", "LastVersion=1.1", "DownloadUrl=http://a/b", "[Other]", "LastVersion=2.0"}, IO.File.ReadAllLines(file))
    End Sub

    <Fact>
    Public Sub LogWritesBannerAndEntriesAndDropsAFileOver4MB()
        Dim file = Path.GetTempFileName()
        Dim log As New Log(file, "9.8.7")
        log.i("first entry")
        Dim text = IO.File.ReadAllText(file)
        Assert.Contains("INFO : ####", text)
        Assert.Contains("Version: 9.8.7", text)
        ' Each entry names its caller as Class::Method before the text.
        Assert.Contains("INFO : FileTests::LogWritesBannerAndEntriesAndDropsAFileOver4MB: first entry", text)
        ' New Byte(n) {} holds n + 1 bytes, so this is 4096 * 1024 + 1 = 4,194,305 bytes, one byte
        ' over 4 MB, and Check is expected to delete it.
        IO.File.WriteAllBytes(file, New Byte(4096 * 1024) {})
        log.Check()
        Assert.False(IO.File.Exists(file))
    End Sub
End Class
