Imports GalveVo

Public Class RDPTests
    ''' <summary>
    ''' Searches the whole control tree, children included, and takes the first match. Find returns
    ''' an empty array when no control has that name, so indexing it throws and the test fails right
    ''' there.
    ''' </summary>
    Private Shared Function Field(ByVal Screen As Form, ByVal Name As String) As Control
        Return Screen.Controls.Find(Name, True)(0)
    End Function

    Private Shared Sub Click(ByVal Screen As Form, ByVal Name As String)
        ' PerformClick runs the Click handlers on the calling thread before returning, which is
        ' why the assertions that follow can read the results straight away.
        DirectCast(Field(Screen, Name), Button).PerformClick()
    End Sub

    Private Shared Function NewFile(ByVal Extension As String, ByVal ParamArray Lines As String()) As String
        ' A GUID in compact "N" form names each file, so runs don't collide; the calling test
        ' deletes it.
        Dim Path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & Extension)
        IO.File.WriteAllLines(Path, Lines)
        Return Path
    End Function



    ''' <summary>
    ''' From another thread: types FileName into the save dialog, presses Save and confirms
    ''' replacing a file that exists.
    ''' </summary>
    Private Shared Sub AnswerSaveDialog(ByVal FileName As String)
        ' Checked at call time, before the dialog opens. When SaveAs is clicked a second time,
        ' Copy already exists, so the thread also answers the replace prompt.
        Dim Replacing As Boolean = IO.File.Exists(FileName)
        ' The save dialog is modal and holds the UI thread inside the Click that opens it, so the
        ' answer must come from a separate thread that polls for the window.
        Dim Answer As New Threading.Thread(Sub()
                                               Dim Dialog As Form = UI.WaitForForm(Function(f) f.Text = "Save Remote Desktop File as")
                                               ' BeginInvoke moves the control changes onto the
                                               ' dialog's thread without waiting, so this thread
                                               ' can go on to look for the replace prompt.
                                               Dialog.BeginInvoke(New Action(Sub()
                                                                                 ' The file-name box is the editable combo box, the
                                                                                 ' one whose style is DropDown.
                                                                                 Dialog.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = FileName
                                                                                 UI.FindButton(Dialog, "Save").PerformClick()
                                                                             End Sub))
                                               ' With no existing file no prompt appears, and
                                               ' waiting for one would time out and throw on this
                                               ' thread.
                                               If Not Replacing Then Return
                                               Dim Prompt As Form = UI.WaitForForm(Function(f) f.GetType().Name = "MessageBoxForm")
                                               Prompt.BeginInvoke(New Action(Sub() UI.FindButton(Prompt, "OK").PerformClick()))
                                           End Sub)
        ' Background, so a thread stuck waiting for a form that never shows cannot keep the test
        ' process alive.
        Answer.IsBackground = True
        Answer.Start()
    End Sub

    Private Shared Function NewCardFolder(ByVal ParamArray Lines As String()) As String
        Dim Cards As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Cards)
        If Lines.Length > 0 Then IO.File.WriteAllLines(IO.Path.Combine(Cards, "card1"), Lines)
        Return Cards
    End Function

    <Fact>
    Public Sub SaveWritesFieldsThatReadBack()
        ' The file starts with a different address, so finding srv9 later shows Save replaced that
        ' line.
        Dim Rdp As String = NewFile(".rdp", "screen mode id:i:2", "full address:s:old")
        UI.Run(Sub()
                   Dim Screen As New RDPPassword()
                   Screen.Show()
                   Field(Screen, "TextBox1").Text = Rdp
                   Field(Screen, "host").Text = "srv9"
                   Field(Screen, "user").Text = "carol"
                   Field(Screen, "domain").Text = "CORP"
                   Field(Screen, "password").Text = "pw1"
                   Click(Screen, "Save")
                   Screen.Close()
                   ' A fresh form must show the path and fields from what was saved. The password
                   ' box isn't compared.
                   Dim Again As New RDPPassword()
                   Again.Show()
                   Assert.Equal(Rdp, Field(Again, "TextBox1").Text)
                   Assert.Equal("srv9", Field(Again, "host").Text)
                   Assert.Equal("carol", Field(Again, "user").Text)
                   Assert.Equal("CORP", Field(Again, "domain").Text)
                   Again.Close()
               End Sub)
        ' Read after UI.Run returns, because Run joins the form thread, so the write has finished.
        Dim Saved As String() = IO.File.ReadAllLines(Rdp)
        Assert.Contains("full address:s:srv9", Saved)
        Assert.Contains("username:s:carol", Saved)
        Assert.Contains("domain:s:CORP", Saved)
        ' The prefix "password 51:b:" is 14 characters and the line must be longer than 20, so at
        ' least 7 more characters follow it. The plain text pw1 itself is not looked for.
        Assert.Contains(Saved, Function(l) l.StartsWith("password 51:b:") AndAlso l.Length > 20)
        IO.File.Delete(Rdp)
    End Sub

    <Fact>
    Public Sub SaveAsCopiesTheFileAndKeepsTheCurrentOne()
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Dim Rdp As String = Folder & "\first.rdp"
        Dim Copy As String = Folder & "\second.rdp"
        IO.File.WriteAllLines(Rdp, {"full address:s:saved"})
        My.MySettings.Default.InitialDir = Folder
        UI.Run(Sub()
                   Dim Screen As New RDPPassword()
                   Screen.Show()
                   Field(Screen, "TextBox1").Text = Rdp
                   ' The answering thread has to start before the click, since the click blocks
                   ' until the dialog closes.
                   AnswerSaveDialog(Copy)
                   Click(Screen, "SaveAs")
                   ' After Save As, the path box points at the new copy.
                   Assert.Equal(Copy, Field(Screen, "TextBox1").Text)
                   ' Saved onto itself, the current file stays.
                   AnswerSaveDialog(Copy)
                   ' Copy now exists, so this round also confirms the replace prompt.
                   Click(Screen, "SaveAs")
                   Assert.Equal(Copy, Field(Screen, "TextBox1").Text)
                   Screen.Close()
               End Sub)
        ' The copy holds exactly the source's single line, and the source is unchanged.
        Assert.Equal({"full address:s:saved"}, IO.File.ReadAllLines(Copy))
        Assert.Equal({"full address:s:saved"}, IO.File.ReadAllLines(Rdp))
        IO.Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub AutoFillTakesCredentialsFromCard()
        ' Two lines on one card. The assertions expect the values from the first line, which
        ' splits at the backslash and bar into domain CORP, user and password.
        Dim Cards As String = NewCardFolder("CORP\alice|Wonder1and", "CORP\bob|B0b")
        ' The card folder is passed through this variable. The Finally block clears it so later
        ' tests start without it.
        Environment.SetEnvironmentVariable("SELRAVIO_CARDS", Cards)
        Dim Rdp As String = NewFile(".rdp", "full address:s:srv1")
        Try
            UI.Run(Sub()
                       Dim Screen As New RDPPassword()
                       Screen.Show()
                       Field(Screen, "TextBox1").Text = Rdp
                       Click(Screen, "Autofill")
                       Assert.Equal("alice", Field(Screen, "user").Text)
                       Assert.Equal("CORP", Field(Screen, "domain").Text)
                       Assert.Equal("Wonder1and", Field(Screen, "password").Text)
                       Screen.Close()
                   End Sub)
            ' Autofill also writes the filled user and domain into the file.
            Dim Saved As String() = IO.File.ReadAllLines(Rdp)
            Assert.Contains("username:s:alice", Saved)
            Assert.Contains("domain:s:CORP", Saved)
        Finally
            Environment.SetEnvironmentVariable("SELRAVIO_CARDS", Nothing)
            IO.Directory.Delete(Cards, True)
            IO.File.Delete(Rdp)
        End Try
    End Sub

    <Fact>
    Public Sub CallRDPHandsClientAFilledCopyAndDeletesIt()
        Dim Original As String() = {"full address:s:callhost", "username:s:", "password 51:b:"}
        Dim Rdp As String = NewFile(".rdp", Original)
        ' The log length before the call, so WaitForClient only searches what this launch writes.
        Dim Offset As Long = UI.ClientLog().Length
        Dim Client As Process = DPAPI.CallRDP(Rdp, "dave", "CORP", "pw2", "")
        Assert.NotNull(Client)
        Dim Seen As String = UI.WaitForClient(Offset, "mstsc: end")
        Assert.Contains("full address:s:callhost", Seen)
        Assert.Contains("username:s:dave", Seen)
        Assert.Contains("password 51:b:", Seen)
        ' The first log line names the file the client received, after a "mstsc: " prefix. It must
        ' differ from the source and be gone once the end line has appeared.
        Dim Copy As String = Seen.Split({vbLf}, StringSplitOptions.None)(0).Replace("mstsc: ", "").Trim()
        Assert.NotEqual(Rdp, Copy)
        Assert.False(IO.File.Exists(Copy), "the filled copy is deleted")
        ' The source keeps its empty username and password lines, so the filling happens only in
        ' the copy.
        Assert.Equal(Original, IO.File.ReadAllLines(Rdp))
        IO.File.Delete(Rdp)
    End Sub

    <Fact>
    Public Sub StartupLaunchStartsClient()
        ' A GUID in the address makes the line unique, so a match in the shared log can only come
        ' from this run.
        Dim Rdp As String = NewFile(".rdp", "full address:s:startup-" & Guid.NewGuid().ToString("N"))
        Dim Offset As Long = UI.ClientLog().Length
        ' Set before the program starts, because this launch is driven by the value being present
        ' at startup.
        UI.SetCspValue("RDPStartupLaunchFile", Rdp)
        ' An empty card folder, so no card is present and only the startup value can cause the
        ' launch.
        Dim Program As Process = UI.StartProgram(NewCardFolder())
        Try
            ' WaitForClient returns the log part even when it times out, so it is this Contains
            ' that fails if the client never starts.
            Assert.Contains(IO.File.ReadAllLines(Rdp)(0), UI.WaitForClient(Offset, IO.File.ReadAllLines(Rdp)(0)))
        Finally
            UI.SetCspValue("RDPStartupLaunchFile", Nothing)
            ' Killed in Finally, so a failed wait does not leave the program running into later
            ' tests.
            Program.Kill()
            IO.File.Delete(Rdp)
        End Try
    End Sub

    <Fact>
    Public Sub CardInsertStartsClient()
        Dim Rdp As String = NewFile(".rdp", "full address:s:insert-" & Guid.NewGuid().ToString("N"))
        Dim Cards As String = NewCardFolder()
        UI.SetCspValue("RDPAutoLaunchFile", Rdp)
        Dim Program As Process = UI.StartProgram(Cards)
        Try
            ' Four seconds let the program start with the empty folder. The check right after
            ' shows nothing was launched without a card.
            Threading.Thread.Sleep(4000)
            Dim Offset As Long = UI.ClientLog().Length
            Assert.DoesNotContain(IO.File.ReadAllLines(Rdp)(0), UI.ClientLog())
            ' Writing card1 is the insert that should start the client with the auto-launch file.
            IO.File.WriteAllLines(IO.Path.Combine(Cards, "card1"), {"CORP\erin|E1"})
            Assert.Contains(IO.File.ReadAllLines(Rdp)(0), UI.WaitForClient(Offset, IO.File.ReadAllLines(Rdp)(0)))
        Finally
            UI.SetCspValue("RDPAutoLaunchFile", Nothing)
            Program.Kill()
            IO.Directory.Delete(Cards, True)
            IO.File.Delete(Rdp)
        End Try
    End Sub

    <Fact>
    Public Sub CacheExpiresAndNeverStoresNotFoundMarkers()
        ' Straight after storing, a read with a second argument of 0 returns the value.
        Cache.CacheValue("expiring") = "v1"
        Assert.Equal("v1", Cache.CacheValue("expiring", 0))
        ' After waiting 2.1 seconds the entry has expired, so reads with 1 and with 0 both give an
        ' empty string.
        Threading.Thread.Sleep(2100)
        Assert.Equal("", Cache.CacheValue("expiring", 1))
        Assert.Equal("", Cache.CacheValue("expiring", 0))
        Cache.CacheValue("kept") = "CORP\u|good"
        ' Neither marker string replaces the stored value, so the read below still returns the
        ' first one.
        Cache.CacheValue("kept") = "@@!passnotfound!@@"
        Cache.CacheValue("kept") = "!@@passnotfound@@!"
        Assert.Equal("CORP\u|good", Cache.CacheValue("kept", 0))
    End Sub

    <Fact>
    Public Sub FullAddressKeepsAndAddsThePort()
        ' A port inside the address must stay in the host box as srv:3390.
        Dim Rdp As String = NewFile(".rdp", "full address:s:srv:3390")
        ' The form opens with this file through the rdpfile setting, since the test never sets the
        ' path box.
        My.MySettings.Default.rdpfile = Rdp
        UI.Run(Sub()
                   Dim Screen As New RDPPassword()
                   Screen.Show()
                   Assert.Equal("srv:3390", Field(Screen, "host").Text)
                   Screen.Close()
               End Sub)
        ' Here the port comes from a separate server port line. Saving with host newsrv gives
        ' newsrv:3391.
        IO.File.WriteAllLines(Rdp, {"full address:s:old", "server port:i:3391"})
        DPAPI.SaveRDPFile(Rdp, "u", "", "", "newsrv")
        Assert.Contains("full address:s:newsrv:3391", IO.File.ReadAllLines(Rdp))
        IO.File.Delete(Rdp)
    End Sub

    <Fact>
    Public Sub NameNotEndingInRdpIsLeftUnwritten()
        ' A .txt name, so Save must leave the file alone even though the host changed.
        Dim Other As String = NewFile(".txt", "full address:s:keep")
        UI.Run(Sub()
                   Dim Screen As New RDPPassword()
                   Screen.Show()
                   Field(Screen, "TextBox1").Text = Other
                   Field(Screen, "host").Text = "changed"
                   Click(Screen, "Save")
                   Screen.Close()
               End Sub)
        Assert.Equal({"full address:s:keep"}, IO.File.ReadAllLines(Other))
        IO.File.Delete(Other)
    End Sub

    <Fact>
    Public Sub LaunchBoxesWriteAndClearTheirValues()
        Dim Rdp As String = NewFile(".rdp", "full address:s:boxes")
        UI.Run(Sub()
                   Dim Screen As New RDPPassword()
                   Screen.Show()
                   Field(Screen, "TextBox1").Text = Rdp
                   ' Each pair links a checkbox to the registry value it controls. Checking it
                   ' writes the file path, and unchecking it deletes the value.
                   For Each Box In {New With {.Name = "CheckBox1", .Value = "RDPAutoLaunchFile"}, New With {.Name = "autolaunch", .Value = "RDPStartupLaunchFile"}}
                       DirectCast(Field(Screen, Box.Name), CheckBox).Checked = True
                       ' Read straight after setting Checked, so the value must already be written
                       ' when the property set returns.
                       Assert.Equal(Rdp, UI.GetCspValue(Box.Value))
                       DirectCast(Field(Screen, Box.Name), CheckBox).Checked = False
                       Assert.Null(UI.GetCspValue(Box.Value))
                   Next
                   Screen.Close()
               End Sub)
        IO.File.Delete(Rdp)
    End Sub
End Class
