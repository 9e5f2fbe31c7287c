Imports GalveVo

Public Class IniTests
    ''' <summary>
    ''' IniFile saves only to a full Windows-style path (with ":" and a backslash); this folder's
    ''' name has a colon, and MONO_IOMAP maps the backslash.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Path.GetTempPath() & Guid.NewGuid().ToString("N") & ":ini"
    Private ReadOnly Path As String

    ''' <summary>
    ''' xUnit makes a new instance per test, so each test gets its own GUID-named folder and no file
    ''' is shared between tests.
    ''' </summary>
    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
        Path = Folder & "\settings.ini"
        ' Unicode is not forced, so files are written in the plain mode unless a call asks
        ' otherwise, as UnicodeModeKeepsNonAsciiText does with "1".
        IniFileCache.DoForceUniCode = False
    End Sub

    <Fact>
    Public Sub WrittenValueIsReadBackByANewInstance()
        Dim Ini As New INIDatei(Path)
        Ini.WertSchreiben("Server", "Host", "alpha.example")
        Ini.WertSchreiben("Server", "Port", "3389")
        ' A fresh instance has to read from the file, so the values must have been written to
        ' disk.
        Dim Again As New INIDatei(Path)
        Assert.Equal("alpha.example", Again.WertLesen("Server", "Host"))
        Assert.Equal("3389", Again.WertLesen("Server", "Port"))
    End Sub

    <Fact>
    Public Sub EnumWindowsCopyWritesAndReads()
        Dim Ini As New EnumWindows.INIDatei(Path)
        Ini.WertSchreiben("Window", "Title", "RDP Password")
        Assert.Equal("RDP Password", New EnumWindows.INIDatei(Path).WertLesen("Window", "Title"))
        Dim NoCache As EnumWindows.INIDatei.Win32Cache = Nothing
        ' With a Nothing cache the model is used only through its own methods; the checks show
        ' keys are kept per section, since setting A's k to "a2" leaves B's k at "b".
        Dim Model As New EnumWindows.INIDatei.IniFile(NoCache)
        Model.SetKeyValue("A", "k", "a")
        Model.SetKeyValue("B", "k", "b")
        Assert.Equal("a", Model.GetKeyValue("A", "k"))
        Assert.Equal("b", Model.GetKeyValue("B", "k"))
        Model.SetKeyValue("A", "k", "a2")
        Assert.Equal("b", Model.GetKeyValue("B", "k"))
        Model.RemoveKey("B", "k")
        Assert.Equal("", Model.GetKeyValue("B", "k"))
    End Sub

    <Fact>
    Public Sub SectionListAndValuePairs()
        IO.File.WriteAllText(Path, "[B]" & vbCrLf & "y=2" & vbCrLf & "x=1" & vbCrLf & "[A]" & vbCrLf & "k=v" & vbCrLf)
        Dim Ini As New INIDatei(Path)
        ' The file lists B before A and y before x, yet sections, pairs and keys all come back
        ' sorted.
        Assert.Equal({"A", "B"}, Ini.SectionList())
        Assert.Equal({"x=1", "y=2"}, Ini.ValuePairs("B"))
        Assert.Equal({"x", "y"}, Ini.ValueList("B"))
    End Sub

    <Fact>
    Public Sub KeyAndSectionDeletion()
        IO.File.WriteAllText(Path, "[A]" & vbCrLf & "one=1" & vbCrLf & "two=2" & vbCrLf & "[B]" & vbCrLf & "k=v" & vbCrLf)
        Dim Ini As New INIDatei(Path)
        Ini.SchlüsselLöschen("A", "one")
        Ini.SektionLöschen("B")
        Dim Again As New INIDatei(Path)
        ' A deleted key may read as Nothing or "", so either is accepted.
        Assert.True(String.IsNullOrEmpty(Again.WertLesen("A", "one")))
        Assert.Equal("2", Again.WertLesen("A", "two"))
        Assert.Equal({"A"}, Again.SectionList())
    End Sub

    <Fact>
    Public Sub BackupCopiesTheFile()
        Dim Ini As New INIDatei(Path)
        Ini.WertSchreiben("A", "k", "v")
        Dim Backup As String = Folder & "\backup.ini"
        Ini.BackupAnlegen(Backup)
        ' The backup is read through a separate instance, so it must be a full copy on disk.
        Assert.Equal("v", New INIDatei(Backup).WertLesen("A", "k"))
    End Sub

    <Fact>
    Public Sub IniFileModelLoadsChangesAndSaves()
        IO.File.WriteAllText(Path, "[Old]" & vbCrLf & "name=first" & vbCrLf & "gone=x" & vbCrLf)
        Dim Model As New INIDatei.IniFile()
        Model.Load(Path)
        Assert.Equal("first", Model.GetKeyValue("Old", "name"))
        Model.RenameSection("Old", "New")
        Model.RenameKey("New", "name", "title")
        Model.RemoveKey("New", "gone")
        Model.SetKeyValue("New", "added", "yes")
        Assert.Equal("yes", Model.GetKeyValue("New", "added"))
        ' The same key name in another section must not overwrite the value in "New".
        Model.SetKeyValue("Other", "added", "no")
        Assert.Equal("yes", Model.GetKeyValue("New", "added"))
        Assert.Equal("no", Model.GetKeyValue("Other", "added"))
        Model.RemoveKey("Other", "added")
        Assert.Equal("", Model.GetKeyValue("Other", "added"))
        ' A non-ASCII value must survive the Save and Load below.
        Model.SetKeyValue("New", "city", "Köln")
        Model.Save(Path)
        Dim Loaded As New INIDatei.IniFile()
        Loaded.Load(Path)
        ' After the renames the old section is gone and its keys, the renamed one included, live
        ' on under "New".
        Assert.Contains("New", Loaded.SectionsARR)
        Assert.DoesNotContain("Old", Loaded.SectionsARR)
        Assert.Equal("first", Loaded.GetKeyValue("New", "title"))
        Assert.Equal("yes", Loaded.GetKeyValue("New", "added"))
        Assert.Equal("Köln", Loaded.GetKeyValue("New", "city"))
        ' A removed key is absent: GetKey gives Nothing for it rather than an empty entry.
        Assert.Null(Loaded.GetSection("New").GetKey("gone"))
    End Sub

    <Fact>
    Public Sub CachePassesAValueBetweenInstances()
        ' Two caches with the same prefix see each other's values: the reader observes every
        ' assignment by the writer without reloading, and after Remove a read throws IOException
        ' rather than returning a default.
        Dim Writer As New INIDatei.Win32Cache("TestCache_")
        Writer.Assign("Colour", "blue")
        Dim Reader As New INIDatei.Win32Cache("TestCache_")
        Assert.Equal("blue", Reader.Contents("Colour"))
        Writer.Assign("Colour", "green")
        Assert.Equal("green", Reader.Contents("Colour"))
        Writer.Remove("Colour")
        Assert.Throws(Of IO.IOException)(Function() Reader.Contents("Colour"))
        ' Many assignments to one name in a row must still leave the latest one readable.
        For Round As Integer = 1 To 2100
            Writer.Assign("Colour", "shade " & Round)
        Next
        Assert.Equal("shade 2100", Reader.Contents("Colour"))
    End Sub

    <Fact>
    Public Sub NamesIgnoreCaseAndMissingKeysGiveTheDefault()
        IO.File.WriteAllText(Path, "[Server]" & vbCrLf & "Host=alpha" & vbCrLf)
        Dim Ini As New INIDatei(Path)
        Ini.DoNotRetryWhenRead = True
        ' Section and key names match regardless of case.
        Assert.Equal("alpha", Ini.WertLesen("SERVER", "host"))
        Assert.Equal("fallback", Ini.WertLesen("Server", "Missing", "fallback"))
        Ini.WertSchreiben("server", "HOST", "beta")
        ' Writing with other casing replaces the existing entry: the header keeps its spelling
        ' "[Server]", the key takes the new spelling "HOST", and no second section or key is
        ' added.
        Assert.Equal({"[Server]", "HOST=beta"}, IO.File.ReadAllLines(Path))
    End Sub

    <Fact>
    Public Sub UnicodeModeKeepsNonAsciiText()
        Dim Ini As New INIDatei(Path)
        Ini.WertSchreiben("Grüße", "Straße", "Ünïcødé ✓", "1")
        Dim Bytes As Byte() = IO.File.ReadAllBytes(Path)
        ' FF FE is the UTF-16 little-endian byte order mark, so the fourth argument "1" made the
        ' file Unicode.
        Assert.Equal({CByte(&HFF), CByte(&HFE)}, Bytes.Take(2).ToArray())
        ' Reading passes the same "1" so the file is read in Unicode mode; the text must come back
        ' unchanged.
        Assert.Equal("Ünïcødé ✓", New INIDatei(Path).WertLesen("Grüße", "Straße", "", 1024, Nothing, "1"))
    End Sub
End Class
