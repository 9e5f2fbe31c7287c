Imports EnumWindows
Imports EnumWindows.SelravioWindows

Public Class EngineTests
    ''' <summary>
    ''' One engine serves every test, so whatever it has loaded or saved outlives a single test; the
    ''' constructor below therefore empties its folders first.
    ''' </summary>
    Private Shared ReadOnly Engine As New SelravioWindows()

    Public Sub New()
        ' xUnit builds a new instance for each test, so this runs before every test and deletes
        ' the *.xml files in the template, SSO data and user data folders; the Single() in
        ' FingerprintSavesAndLoadsBack and the count of 4 in EditorKeepsFourEntriesWithoutLicence
        ' rely on starting from none.
        For Each Folder As String In {Engine.TemplatePath, Engine.SSODataPath, GalveVo.PlainHelper.UserDataPath()}
            If IO.Directory.Exists(Folder) Then
                For Each File As String In IO.Directory.GetFiles(Folder, "*.xml")
                    IO.File.Delete(File)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' A login window: two fields and a button that notes what the fields held when clicked.
    ''' </summary>
    Private Class LoginForm
        Inherits Form
        Public ReadOnly UserBox As New TextBox With {.Left = 10, .Top = 10, .Width = 120}
        ''' <summary>
        ''' The mask character makes this box the password field, which
        ''' PasswordFieldsAreMarkedAndMaskedInEditor expects the engine to flag.
        ''' </summary>
        Public ReadOnly PassBox As New TextBox With {.Left = 10, .Top = 40, .Width = 120, .PasswordChar = "*"c}
        Public ReadOnly LoginButton As New Button With {.Left = 10, .Top = 70, .Text = "Login"}
        Public Clicks As New List(Of String)
        Public Sub New(Optional ByVal Title As String = "Login")
            Text = Title
            Controls.AddRange({UserBox, PassBox, LoginButton})
            ' The handler records "user/password" as the fields stand at click time, so a test can
            ' tell the fields were filled before the button was pressed: one click after filling
            ' gives {"zoe/Secr3t"}.
            AddHandler LoginButton.Click, Sub() Clicks.Add(UserBox.Text & "/" & PassBox.Text)
            ' Showing in the constructor creates the handles and puts the form among the open
            ' forms before any test inspects it.
            Show()
        End Sub
    End Class

    Private Shared Function SaveData(ByVal Item As ItemFingerPrint, ByVal Value As String, Optional ByVal Folder As String = "") As ItemFingerPrint
        ' Nothing keeps the text captured by Fingerprint; any other value replaces the text of
        ' path entry 0, the field itself, since the path runs from the field up to its form.
        If Value IsNot Nothing Then Item.ItemPath(0).Text = {Value}
        ' Each save gets a new file named by a dashless 32-digit GUID, so several fingerprints of
        ' one control never overwrite each other; an empty Folder means the SSO data folder.
        Engine.SaveFingerPrint(Item, If(Folder = "", Engine.SSODataPath, Folder) & "\" & Guid.NewGuid().ToString("N") & ".xml")
        Return Item
    End Function

    Private Shared Sub CloseMessageBoxes(ByVal Until As Threading.ManualResetEvent)
        ' A background thread checks every 200 ms, until Until is set, for open forms whose type
        ' name contains "MessageBox" and closes them, so a box raised by the code under test
        ' cannot block the test; IsBackground keeps the thread from holding the process open.
        Dim Closer As New Threading.Thread(Sub()
                                               Do Until Until.WaitOne(200)
                                                   ' ToArray takes a snapshot, because closing a form
                                                   ' changes OpenForms while it would be enumerated.
                                                   For Each Open As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                                       ' Close goes through BeginInvoke because the box
                                                       ' belongs to the UI thread, not to this polling
                                                       ' thread.
                                                       If Open.GetType().Name.Contains("MessageBox") Then Open.BeginInvoke(New Action(AddressOf Open.Close))
                                                   Next
                                               Loop
                                           End Sub)
        Closer.IsBackground = True
        Closer.Start()
    End Sub

    <Fact>
    Public Sub FingerprintSavesAndLoadsBack()
        UI.Run(Sub()
                   Dim Login As New LoginForm()
                   Login.UserBox.Text = "typed"
                   Dim Item As ItemFingerPrint = Engine.Fingerprint(Login.UserBox.Handle)
                   ' Fingerprint records the chain from the control up to its top-level form:
                   ' classes {"Edit", "LoginForm"} and texts {"typed", "Login"}, index 0 being the
                   ' control itself.
                   Assert.Equal({"Edit", "LoginForm"}, Item.ItemPath.Select(Function(i) i.ClassName(0)).ToArray())
                   Assert.Equal({"typed", "Login"}, Item.ItemPath.Select(Function(i) i.Text(0)).ToArray())
                   Assert.Equal(Process.GetCurrentProcess().ProcessName, Item.ProcessName)
                   Assert.True(Item.Top >= 10 AndAlso Item.Left >= 10 AndAlso Item.Width = 120)
                   Assert.False(Item.isButton)
                   ' An empty path lets the engine choose the file: it lands in TemplatePath and
                   ' its name is written back to DataFilePath.
                   Engine.SaveFingerPrint(Item, "")
                   Assert.StartsWith(Engine.TemplatePath, Item.DataFilePath)
                   ' Loading templates must find exactly the one file just saved, which holds only
                   ' because the constructor cleared the folder.
                   Assert.True(Engine.fillItems2Monitor(True))
                   Dim Loaded As ItemFingerPrint = Engine.ItemsTemplates.Single()
                   Assert.Equal(Item.DataFilePath, Loaded.DataFilePath)
                   Assert.Equal(Item.Top, Loaded.Top)
                   Assert.Equal("typed", Loaded.ItemPath(0).Text(0))
                   Login.Close()
               End Sub)
    End Sub

    <Fact>
    Public Sub HandlesGivenAsDecimalTextReachTheWindow()
        UI.Run(Sub()
                   Dim Login As New LoginForm()
                   ' The handle goes in as the decimal text of its 32-bit value; the form's three
                   ' controls come back as children, the button recognised by class "Button" and
                   ' its caption.
                   Dim Children As ApiWindow() = New WindowsEnumerator().GetChildWindows(CStr(Login.Handle.ToInt32()))
                   Assert.Equal(3, Children.Length)
                   Assert.Contains(Children, Function(c) c.ClassName = "Button" AndAlso c.MainWindowTitle = "Login")
                   Assert.Equal("LoginForm", New WindowsEnumerator().GetWindowIdentification(CStr(Login.Handle.ToInt32())).ClassName)
                   Login.Close()
               End Sub)
    End Sub

    <Fact>
    Public Sub EditorSavesAnEditedComment()
        Dim Item As ItemFingerPrint = Nothing
        UI.Run(Sub()
                   Dim Login As New LoginForm()
                   Item = Engine.Fingerprint(Login.UserBox.Handle)
                   Engine.SaveFingerPrint(Item, "")
                   Login.Close()
                   Dim Screen As New Editor()
                   Screen.Show()
                   Dim Root As TreeNode = Screen.TreeViewEx1.Nodes.Cast(Of TreeNode).Single()
                   ' The tree has a single root for the single saved item, labelled with the
                   ' process name, "/", and the control's class.
                   Assert.Equal(Item.ProcessName & "/Edit", Root.Text)
                   ' The first child node holds the comment: typing into Simpleval and pressing
                   ' Button1 stores it, and the root then shows the comment in place of the
                   ' process/class label.
                   Screen.TreeViewEx1.SelectedNode = Root.Nodes(0)
                   Screen.Simpleval.Text = "Company login"
                   Screen.Button1.PerformClick()
                   Assert.Equal("Company login", Root.Text)
                   Screen.TreeViewEx1.SelectedNode = Root.Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "Is Button")
                   ' On the "Is Button" node the first ComboBox1 entry stands for true, as the
                   ' file check below shows with <isButton>true</isButton>.
                   Screen.ComboBox1.SelectedIndex = 0
                   Screen.Button1.PerformClick()
                   Screen.Close()
               End Sub)
        ' These checks read the file after the editor has closed, so the edits must have reached
        ' disk and not just the tree.
        Assert.Contains("<Comment>Company login</Comment>", IO.File.ReadAllText(Item.DataFilePath))
        Assert.Contains("<isButton>true</isButton>", IO.File.ReadAllText(Item.DataFilePath))
    End Sub

    <Fact>
    Public Sub EditorSaveAsActiveCopiesTemplateToDataFolder()
        UI.Run(Sub()
                   Dim Login As New LoginForm()
                   Dim Item As ItemFingerPrint = Engine.Fingerprint(Login.UserBox.Handle)
                   Engine.SaveFingerPrint(Item, "")
                   Login.Close()
                   Dim Screen As New Editor()
                   Screen.Show()
                   Screen.TreeViewEx1.SelectedNode = Screen.TreeViewEx1.Nodes(0).Nodes(0)
                   Screen.Button5.PerformClick()
                   ' DataFilePath is built with backslashes; turning them into "/" lets
                   ' GetFileName split it on runtimes where only "/" is a separator, and still
                   ' works on Windows. The copy must keep the template's file name.
                   Dim Copy As String = IO.Path.Combine(Engine.SSODataPath, IO.Path.GetFileName(Item.DataFilePath.Replace("\", "/")))
                   Assert.True(IO.File.Exists(Copy), "the template is saved as active data")
                   ' Saving as active data must not add a second root to the tree.
                   Assert.Equal(1, Screen.TreeViewEx1.Nodes.Count)
                   Screen.Close()
               End Sub)
    End Sub

    <Fact>
    Public Sub EditorDeletesAUserEntry()
        Dim Item As ItemFingerPrint = Nothing
        UI.Run(Sub()
                   Dim Login As New LoginForm()
                   ' Saved to the user data folder with the text "bob", so the editor lists it as
                   ' a user entry.
                   Item = SaveData(Engine.Fingerprint(Login.UserBox.Handle), "bob", GalveVo.PlainHelper.UserDataPath())
                   Login.Close()
                   Dim Screen As New Editor()
                   Screen.Show()
                   Dim Root As TreeNode = Screen.TreeViewEx1.Nodes(0)
                   Dim Args As New MouseEventArgs(MouseButtons.Right, 1, Root.Bounds.X + 5, Root.Bounds.Y + 3, 0)
                   ' OnMouseUp is protected on Control, so reflection calls it directly with a
                   ' right-button release 5 px right of and 3 px below the root node's top-left
                   ' corner, inside its bounds, as a real right-click there would.
                   GetType(Control).GetMethod("OnMouseUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Screen.TreeViewEx1, {Args})
                   Screen.DeleteNoteToolStripMenuItem.PerformClick()
                   Assert.Equal(0, Screen.TreeViewEx1.Nodes.Count)
                   Screen.Close()
               End Sub)
        ' Deleting the node must also remove the file behind it.
        Assert.False(IO.File.Exists(Item.DataFilePath))
    End Sub

    <Fact>
    Public Sub EditorKeepsFourEntriesWithoutLicence()
        Dim Done As New Threading.ManualResetEvent(False)
        ' The closer runs for the whole test and is stopped in Finally, so its thread ends even
        ' when an assertion fails.
        CloseMessageBoxes(Done)
        Try
            UI.Run(Sub()
                       Dim Login As New LoginForm()
                       For Count As Integer = 1 To 5
                           ' Five fingerprints of the same box become five template files with
                           ' distinct names; the editor must list only four without a licence, and
                           ' any message box it shows meanwhile is closed by CloseMessageBoxes.
                           Engine.SaveFingerPrint(Engine.Fingerprint(Login.UserBox.Handle), "")
                       Next
                       Login.Close()
                       Dim Screen As New Editor()
                       Screen.Show()
                       Assert.Equal(4, Screen.TreeViewEx1.Nodes.Count)
                       Screen.Close()
                   End Sub)
        Finally
            Done.Set()
        End Try
    End Sub

    <Fact>
    Public Sub TemplateCreatorSendsReadsAndClicks()
        UI.Run(Sub()
                   Dim Creator As New TemplateCreator()
                   Creator.Show()
                   Dim Login As New LoginForm("Login: staff")
                   Creator.CheckBox1.Checked = True
                   ' ComboBox2 lists windows as decimal handle, ": ", then title; with a handle of
                   ' 1234 the entry sought here would read "1234: Login: staff".
                   Assert.Contains(Login.Handle.ToInt32() & ": Login: staff", Creator.ComboBox2.Items.Cast(Of String)())
                   ' TextBox1 names the target by its decimal handle: Button1 writes "Hello World"
                   ' into it, Button3 reads the target's text into its own caption, and Button2,
                   ' once aimed at the button, clicks it once.
                   Creator.TextBox1.Text = CStr(Login.UserBox.Handle.ToInt32())
                   Creator.Button1.PerformClick()
                   Assert.Equal("Hello World", Login.UserBox.Text)
                   Login.UserBox.Text = "read me"
                   Creator.Button3.PerformClick()
                   Assert.Equal("read me", Creator.Button3.Text)
                   Creator.TextBox1.Text = CStr(Login.LoginButton.Handle.ToInt32())
                   Creator.Button2.PerformClick()
                   Assert.Equal(1, Login.Clicks.Count)
                   Creator.Close()
                   Login.Close()
               End Sub)
    End Sub

    ''' <summary>
    ''' Pumps the UI thread's messages until Condition holds or about two seconds pass.
    ''' </summary>
    Private Shared Function PumpUntil(ByVal Condition As Func(Of Boolean)) As Boolean
        ' The condition is checked once more after the loop, so the result is False only if it
        ' still fails after the roughly two-second limit; each round pumps messages, then waits 50
        ' ms.
        Dim Watch = Stopwatch.StartNew()
        Do Until Condition() OrElse Watch.ElapsedMilliseconds > 2000
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        Return Condition()
    End Function

    <Fact>
    Public Sub TemplateCreatorLogsTheFocusedWindowUnlessEventsAreDisabled()
        UI.Run(Sub()
                   Dim Login As New LoginForm("Focus target")
                   Dim Creator As New TemplateCreator()
                   Creator.Show()
                   Login.UserBox.Focus()
                   ' A log line names the focused window's title and class between commas, e.g. ",
                   ' Focus target, LoginForm, ", once focus moves into the login window.
                   Assert.True(PumpUntil(Function() Creator.ListBox1.Items.Cast(Of String).Any(Function(l) l.Contains(", Focus target, LoginForm, "))))
                   Creator.CheckBox1.Checked = True
                   Creator.TextBox1.Focus()
                   ' The result is ignored: this only lets pending messages be handled, for up to
                   ' two seconds while the list stays empty, before the final check, which needs
                   ' ListBox1 to be empty.
                   PumpUntil(Function() Creator.ListBox1.Items.Count > 0)
                   Login.PassBox.Focus()
                   ' With events disabled, moving focus into the login window must add nothing
                   ' within the two-second wait.
                   Assert.False(PumpUntil(Function() Creator.ListBox1.Items.Count > 0))
                   Login.Close()
                   Creator.Close()
               End Sub)
    End Sub

    <Fact>
    Public Sub AutoFillFillsFieldsThenClicksInPriorityOrder()
        UI.Run(Sub()
                   Dim Login As New LoginForm()
                   Dim Clicked As New List(Of Integer)
                   ' Records each handle the engine reports clicking, to prove it pressed the
                   ' login button and nothing else.
                   AddHandler Engine.ClickedButton, Sub(pID, hWnd, Main, Item) Clicked.Add(hWnd.ToInt32())
                   ' The button is saved first, keeping its captured text, yet must be clicked
                   ' last: the order comes from Priority, which is higher for the button than for
                   ' a field, not from save order.
                   SaveData(Engine.Fingerprint(Login.LoginButton.Handle), Nothing)
                   SaveData(Engine.Fingerprint(Login.UserBox.Handle), "zoe")
                   SaveData(Engine.Fingerprint(Login.PassBox.Handle), "Secr3t")
                   Login.UserBox.Text = ""
                   ' One pass over the open windows fills both fields and then clicks, so the
                   ' click records "zoe/Secr3t".
                   Engine.ProcessWindows(Nothing)
                   Assert.Equal("zoe", Login.UserBox.Text)
                   Assert.Equal("Secr3t", Login.PassBox.Text)
                   Assert.Equal({"zoe/Secr3t"}, Login.Clicks)
                   Assert.Equal({Login.LoginButton.Handle.ToInt32()}, Clicked)
                   Login.Close()
               End Sub)
    End Sub

    <Fact>
    Public Sub AutoFillMatchesChainTitlePositionAndProcess()
        UI.Run(Sub()
                   Dim Login As New LoginForm()
                   Dim Other As New LoginForm("Other window")
                   Dim Pass As ItemFingerPrint = Engine.Fingerprint(Login.PassBox.Handle)
                   SaveData(Pass, "bypos")
                   Dim Foreign As ItemFingerPrint = Engine.Fingerprint(Login.UserBox.Handle)
                   ' The user box fingerprint now claims another process, so its value "foreign"
                   ' must not be filled; only the password fingerprint matches this process.
                   Foreign.ProcessName = "someotherprogram"
                   SaveData(Foreign, "foreign")
                   Engine.ProcessWindows(Nothing)
                   Assert.Equal("bypos", Login.PassBox.Text)
                   Assert.Equal("", Login.UserBox.Text)
                   ' The second form has the same fields at the same places but another title, so
                   ' none of the saved fingerprints may fill it.
                   Assert.Equal("", Other.PassBox.Text)
                   Assert.Equal("", Other.UserBox.Text)
                   Other.Close()
                   Login.Close()
               End Sub)
    End Sub

    <Fact>
    Public Sub PasswordFieldsAreMarkedAndMaskedInEditor()
        UI.Run(Sub()
                   Dim Login As New LoginForm()
                   Dim Item As ItemFingerPrint = Engine.Fingerprint(Login.PassBox.Handle)
                   Assert.True(Item.isPassword)
                   Assert.False(Engine.Fingerprint(Login.UserBox.Handle).isPassword)
                   Assert.True(Engine.Fingerprint(Login.LoginButton.Handle).Priority > Item.Priority)
                   SaveData(Item, "hidden", Engine.TemplatePath)
                   Login.Close()
                   Dim Screen As New Editor()
                   Screen.Show()
                   ' The root's last child is taken, and below its first node, where the editor
                   ' shows the saved text "hidden" masked with '*' because the field is a password
                   ' field.
                   Dim Controls As TreeNode = Screen.TreeViewEx1.Nodes(0).Nodes.Cast(Of TreeNode).Last()
                   Screen.TreeViewEx1.SelectedNode = Controls.Nodes(0)
                   Assert.Equal("hidden", Screen.classtext.Text)
                   Assert.Equal("*"c, Screen.classtext.PasswordChar)
                   Screen.Close()
               End Sub)
    End Sub
End Class
