Namespace EnumWindows
''' <summary>
''' Picks a target control in four levels: process (ComboBox1), its visible windows (ComboBox2), and
''' two levels of visible child windows (ComboBox3, ComboBox4). TextBox1 holds the chosen handle as
''' a decimal number, which is what Send, Click, Read and Make Template act on.
''' </summary>
Public Class TemplateCreator

    Private WithEvents APIWin As New SelravioWindows
    ''' <summary>
    ''' Snapshot taken when CheckBox1 is checked. SelectedProcess indexes into it until the next
    ''' enumeration.
    ''' </summary>
    Private Processes() As SelravioWindows.ProcessesProps
    ''' <summary>
    ''' CheckBox1locked guards the check handler against re-entry. The combo handlers also ignore
    ''' changes while it is set, so filling ComboBox1 does not trigger cascading reloads.
    ''' </summary>
    Private CheckBox1locked As Boolean = False
    Private SelectedProcess As Integer = 0
    ''' <summary>
    ''' Set while ComboBox1 is cleared and refilled, so those changes do not reload ComboBox2.
    ''' </summary>
    Private ComboBox1Lock As Boolean = False
    ''' <summary>
    ''' Shared by the ComboBox2 and ComboBox3 handlers. The ComboBox4 handler only reads it.
    ''' </summary>
    Private ComboBox2Lock As Boolean = False
    ''' <summary>
    ''' Set by the double-click and by the cross while they check CheckBox1 themselves, so the check
    ''' does not enumerate processes.
    ''' </summary>
    Private ListBox1lock As Boolean = False
    Private TemplateCreator_MoveLock As Boolean = False


    ''' <summary>
    ''' Disposed and FormClosing both reset SSOMod.StopAll, so the flag is cleared whichever of the
    ''' two runs.
    ''' </summary>
    Private Sub TemplateCreator_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        On Error Resume Next
        SSOMod.StopAll = False
        Err.Clear()
    End Sub
    Private Sub TemplateCreator_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        On Error Resume Next
        SSOMod.StopAll = False
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Reload rereads the stored settings before TemplateLocation is applied. GroupBox1 stays
    ''' disabled until CheckBox1 is checked.
    ''' </summary>
    Private Sub TemplateCreator_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
        Me.StartPosition = FormStartPosition.Manual
        My.Settings.Reload()
        Me.Location = My.Settings.TemplateLocation
        Me.ListBox1.Items.Clear()
        Me.ListBox1.Text = ""
        Me.CheckBox1.Checked = False
        Me.GroupBox1.Enabled = False
        Me.ToolTip1.SetToolTip(Me.CheckBox1, PlainHelper.Translate("Define if new windows are listed automatically above"))
        Me.ToolTip1.SetToolTip(Me.PictureBox1, PlainHelper.Translate("Drag and drop the cross to the formfield"))
        Me.CheckBox1.Text = PlainHelper.Translate(Me.CheckBox1.Text)
        ' Built from two translated parts so the quotes around the phrase stay outside the
        ' translation.
        Me.Button1.Text = PlainHelper.Translate("Send") & " """ & PlainHelper.Translate("Hello World") & """"
        Me.Button2.Text = PlainHelper.Translate(Me.Button2.Text)
        Me.Button3.Text = PlainHelper.Translate(Me.Button3.Text)
        Me.Button4.Text = PlainHelper.Translate(Me.Button4.Text)
        Me.Button5.Text = PlainHelper.Translate(Me.Button5.Text)
        Me.Button6.Text = PlainHelper.Translate(Me.Button6.Text)
        Err.Clear()
    End Sub
    ''' <summary>
    ''' The title shows the hook state and is left unchanged while SSOMod.StopAll is set.
    ''' </summary>
    Private Sub APIWin_HookActivated(ByVal HookActivated As Boolean) Handles APIWin.HookActivated
        On Error Resume Next
        If SSOMod.StopAll = False Then
            If HookActivated = True Then
                Me.Text = "Activated"
            Else
                Me.Text = "Not Activated"
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Logs each activated window as "pID, hWnd, process, title, class, WParam", but only while
    ''' CheckBox1 is unchecked. Checking it freezes the log while a target is chosen.
    ''' </summary>
    Private Sub APIWin_WindowActivated(ByVal WindowTitle As String, ByVal WindowClass As String, ByVal WindowshWnd As System.IntPtr, ByVal pID As Integer, ByVal ThreadID As Integer, ByVal CurrentProcess As System.Diagnostics.Process, ByVal TopWindow As ApiWindow, ByVal WParam As Integer) Handles APIWin.WindowActivated
        On Error Resume Next
        Dim EditText As String = ""
        Dim Content As String = ""
        If Me.CheckBox1.Checked = False And SSOMod.StopAll = False Then
            Content = Content & pID & ", "
            Content = Content & CInt(WindowshWnd) & ", "
            Content = Content & CurrentProcess.ProcessName & ", "
            Content = Content & WindowTitle & ", "
            Content = Content & WindowClass & ", "
            Content = Content & WParam
            ' The clear happens before the add, so a list holding 26 entries drops to 1. The log
            ' therefore never shows more than 26 lines.
            If Me.ListBox1.Items.Count > 25 Then
                Me.ListBox1.Items.Clear()
            End If
            Me.ListBox1.Items.Add(Content)
            If CurrentProcess.ProcessName = "notddddepad" Then
                Err.Clear()
                Dim ChildList As ApiWindow() = TopWindow.Children
                For Each Child As ApiWindow In ChildList
                    If LCase(Child.ClassName) = LCase("Edit") Then
                        EditText = APIWin.GetText(Child.hWnd)
                        EditText = "Hello World" & vbNewLine & vbNewLine & EditText
                        APIWin.SetText(Child.hWnd, EditText)
                    End If
                Next
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Disabled windows are logged like normal activations, and the title is set as if the hook had
    ''' fired.
    ''' </summary>
    Private Sub APIWin_WindowActivatedbutDisabled(ByVal WindowTitle As String, ByVal WindowClass As String, ByVal WindowshWnd As System.IntPtr, ByVal pID As Integer, ByVal ThreadID As Integer, ByVal CurrentProcess As System.Diagnostics.Process, ByVal TopWindow As ApiWindow, ByVal WParam As Integer) Handles APIWin.WindowActivatedbutDisabled
        On Error Resume Next
        If Me.CheckBox1.Checked = False And SSOMod.StopAll = False Then
            APIWin_WindowActivated(WindowTitle, WindowClass, WindowshWnd, pID, ThreadID, CurrentProcess, TopWindow, WParam)
            APIWin_HookActivated(True)
        End If
        Err.Clear()
    End Sub

    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        On Error Resume Next
        ' ListBox1 is cleared on every change of the box, including when the double-click, the
        ' cross or Button5 set it from code.
        Me.ListBox1.Items.Clear()
        If Me.CheckBox1locked = False Then
            Me.CheckBox1locked = True
            If Me.CheckBox1.Checked = False Then
                Me.GroupBox1.Enabled = False
            Else
                Me.GroupBox1.Enabled = True
                If Me.ListBox1lock = False Then
                    Processes = APIWin.EnumProcesses
                    Me.ComboBox1.Items.Clear()
                    Me.ComboBox2.Items.Clear()
                    Me.ComboBox3.Items.Clear()
                    Me.ComboBox4.Items.Clear()
                    Me.ComboBox1.Text = ""
                    Me.ComboBox2.Text = ""
                    Me.ComboBox3.Text = ""
                    Me.ComboBox4.Text = ""
                    Me.ComboBox1.Enabled = True
                    Me.ComboBox1.Sorted = True
                    Me.ComboBox2.Sorted = True
                    Me.ComboBox3.Sorted = True
                    Me.ComboBox4.Sorted = True
                    Err.Clear()
                    ' If Processes is Nothing, Length throws and On Error Resume Next continues
                    ' inside this If. Clearing Err just before lets the Err.Number test skip the
                    ' loop in that case.
                    If Processes.Length > 0 Then
                        If Err.Number = 0 Then
                            For Each Process As SelravioWindows.ProcessesProps In Processes
                                ' Entries with pID 0 or without a main window are left out.
                                If Not Process.pID = 0 And Not Process.Window.ToInt32 = 0 Then
                                    Me.ComboBox1.Items.Add(Process.Name & ": " & Process.pID & ": " & Process.WindowTitle)
                                End If
                            Next
                            ' CheckBox1locked is lifted first, so ComboBox1_SelectedIndexChanged
                            ' loads the windows of the preselected process. With an empty list
                            ' this line throws and is skipped.
                            Me.CheckBox1locked = False
                            Me.ComboBox1.SelectedIndex = 0
                        End If
                    End If
                End If
            End If
            Me.CheckBox1locked = False
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' ComboBox1 entries have the form "name: pID: title" (for example "notepad: 4312: Untitled").
    ''' The entry is matched back to Processes by pID and name, and the title must be empty or equal
    ''' after trimming.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        On Error Resume Next
        Dim SelectedText As String = ""
        Dim SelectedName As String = ""
        Dim SelectedPID As String = ""
        Dim SelectedTitle As String = ""
        Dim SelectedProcessNumber As Integer = 0
        If Me.ComboBox1Lock = False Then
            Me.ComboBox1Lock = True
            ' Reset on every change, so the window list below only loads when an entry was matched
            ' again.
            SelectedProcess = -1
            If Me.ComboBox1.SelectedIndex > -1 And Me.CheckBox1.Checked = True And Me.CheckBox1locked = False Then
                Me.ComboBox2.Items.Clear()
                Me.ComboBox3.Items.Clear()
                Me.ComboBox4.Items.Clear()
                Me.ComboBox2.Text = ""
                Me.ComboBox3.Text = ""
                Me.ComboBox4.Text = ""
                Me.TextBox1.Text = ""
                SelectedText = Me.ComboBox1.Items.Item(Me.ComboBox1.SelectedIndex)
                If SelectedText <> "" Then
                    If InStr(SelectedText, ":") > 0 Then
                        SelectedName = Trim(Split(SelectedText, ":")(0))
                        SelectedPID = Trim(Split(SelectedText, ":")(1))
                        SelectedTitle = Trim(Split(SelectedText, ":", 3)(2))
                        If SelectedName <> "" And SelectedPID <> "" Then
                            For Each Process As SelravioWindows.ProcessesProps In Processes
                                If CStr(Process.pID) = SelectedPID Then
                                    If SelectedName = Process.Name Then
                                        If Trim(SelectedTitle) = "" Or Trim(SelectedTitle) = Trim(Process.WindowTitle) Then
                                            SelectedProcess = SelectedProcessNumber
                                            Me.TextBox1.Text = CInt(Process.Window)
                                            Exit For
                                        End If
                                    End If
                                End If
                                ' The counter advances for every entry of Processes, including
                                ' those left out of ComboBox1, so SelectedProcess is an index into
                                ' Processes and not into the sorted ComboBox1.
                                SelectedProcessNumber = SelectedProcessNumber + 1
                            Next
                        End If
                    End If
                End If
            End If
            If SelectedProcess > -1 Then
                Me.ComboBox2.Text = ""
                Me.ComboBox2.Items.Clear()
                Me.ComboBox2.Sorted = True
                Err.Clear()
                Dim Windows As IDictionary(Of IntPtr, String) = APIWin.GetOpenWindowsFromPID(Processes(SelectedProcess).pID)
                ' The same Err pattern applies here: a failed lookup leaves Windows as Nothing,
                ' Count throws, and the Err.Number test skips filling ComboBox2.
                If Windows.Count > 0 Then
                    If Err.Number = 0 Then
                        For Each Item As KeyValuePair(Of IntPtr, String) In Windows
                            If APIWin.WindowsVisible(Item.Key) Then
                                Me.ComboBox2.Items.Add(CInt(Item.Key) & ": " & Item.Value)
                            End If
                        Next
                    End If
                End If
            End If
            Me.ComboBox1Lock = False
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Copies the text before the first ":" into TextBox1. Text without a colon is copied whole.
    ''' </summary>
    Private Sub ComboBox2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox2.Click
        On Error Resume Next
        Dim Selhwnd As String = ""
        Selhwnd = Split(Me.ComboBox2.Text, ":")(0)
        If Selhwnd <> "" Then
            Me.TextBox1.Text = Selhwnd
        End If
    End Sub

    Private Sub ComboBox2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox2.SelectedIndexChanged
        On Error Resume Next
        Dim WinEnum As New WindowsEnumerator
        If Me.ComboBox2Lock = False Then
            Me.ComboBox3.Items.Clear()
            Me.ComboBox3.Text = ""
            Me.ComboBox3.Sorted = True
            Me.ComboBox2Lock = True
            If Me.ComboBox2.SelectedIndex > -1 And Me.CheckBox1.Checked = True And Me.CheckBox1locked = False Then
                Dim SelectedText As String = Me.ComboBox2.Items.Item(Me.ComboBox2.SelectedIndex)
                If SelectedText <> "" Then
                    If InStr(SelectedText, ":") > 0 Then
                        Dim Selhwnd As String = Trim(Split(SelectedText, ":")(0))
                        If Selhwnd <> "" Then
                            Me.TextBox1.Text = Trim(Selhwnd)
                            Err.Clear()
                            For Each ChildWindow As ApiWindow In WinEnum.GetChildWindows(Selhwnd)
                                If APIWin.WindowsVisible(ChildWindow.hWnd) Then
                                    ' Child entries read "hWnd: class: title". Only the part
                                    ' before the first colon is used later.
                                    Me.ComboBox3.Items.Add(ChildWindow.hWnd & ": " & ChildWindow.ClassName & ": " & ChildWindow.MainWindowTitle)
                                End If
                            Next
                        End If
                    End If
                End If
            End If
            Me.ComboBox2Lock = False
        End If
    End Sub
    Private Sub ComboBox3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox3.Click
        On Error Resume Next
        Dim Selhwnd As String = ""
        Selhwnd = Split(Me.ComboBox3.Text, ":")(0)
        If Selhwnd <> "" Then
            Me.TextBox1.Text = Selhwnd
        End If
    End Sub

    Private Sub ComboBox3_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox3.SelectedIndexChanged
        On Error Resume Next
        Dim WinEnum As New WindowsEnumerator
        If Me.ComboBox2Lock = False Then
            Me.ComboBox4.Text = ""
            Me.ComboBox4.Items.Clear()
            Me.ComboBox4.Sorted = True
            Me.ComboBox2Lock = True
            If Me.ComboBox3.SelectedIndex > -1 And Me.CheckBox1.Checked = True And Me.CheckBox1locked = False Then
                Dim SelectedText As String = Me.ComboBox3.Items.Item(Me.ComboBox3.SelectedIndex)
                If SelectedText <> "" Then
                    If InStr(SelectedText, ":") > 0 Then
                        Dim Selhwnd As String = Trim(Split(SelectedText, ":")(0))
                        If Selhwnd <> "" Then
                            Me.TextBox1.Text = Trim(Selhwnd)
                            Err.Clear()
                            For Each ChildWindow As ApiWindow In WinEnum.GetChildWindows(Selhwnd)
                                If APIWin.WindowsVisible(ChildWindow.hWnd) Then
                                    Me.ComboBox4.Items.Add(ChildWindow.hWnd & ": " & ChildWindow.ClassName & ": " & ChildWindow.MainWindowTitle)
                                End If
                            Next
                        End If
                    End If
                End If
            End If
            Me.ComboBox2Lock = False
        End If
    End Sub
    Private Sub ComboBox4_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox4.Click
        On Error Resume Next
        Dim Selhwnd As String = ""
        Selhwnd = Split(Me.ComboBox4.Text, ":")(0)
        If Selhwnd <> "" Then
            Me.TextBox1.Text = Selhwnd
        End If
    End Sub

    ''' <summary>
    ''' Last level: it only updates TextBox1 and lists no further children.
    ''' </summary>
    Private Sub ComboBox4_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox4.SelectedIndexChanged
        On Error Resume Next
        Dim WinEnum As New WindowsEnumerator
        If Me.ComboBox2Lock = False Then
            If Me.ComboBox4.SelectedIndex > -1 And Me.CheckBox1.Checked = True And Me.CheckBox1locked = False Then
                Dim SelectedText As String = Me.ComboBox4.Items.Item(Me.ComboBox4.SelectedIndex)
                If SelectedText <> "" Then
                    If InStr(SelectedText, ":") > 0 Then
                        Dim Selhwnd As String = Trim(Split(SelectedText, ":")(0))
                        If Selhwnd <> "" Then
                            Me.TextBox1.Text = Trim(Selhwnd)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' TextBox1 must hold a decimal handle. Text that is not a number makes CInt fail, and the
    ''' error is swallowed, so nothing is sent.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        On Error Resume Next
        Me.TextBox1.Text = Trim(Me.TextBox1.Text)
        If Me.TextBox1.Text <> "" Then
            APIWin.SetText(CInt(Me.TextBox1.Text), "Hello World")
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Field 0 of a ListBox1 entry is the pID and field 1 is the window handle. Both entry
    ''' formats (from WindowActivated and from Button5) put the handle second.
    ''' </summary>
    Private Sub ListBox1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBox1.DoubleClick
        On Error Resume Next
        Dim SelectedhWnd As String = ""
        Dim WinEnum As New WindowsEnumerator
        ' On a double-click with no selection, Item(-1) throws and SelectedText stays Nothing.
        ' Trim then gives "", so the body is skipped and the locks are only set and reset.
        Dim SelectedText As String = Me.ListBox1.Items.Item(Me.ListBox1.SelectedIndex)
        ' ListBox1lock must be set before CheckBox1 is checked below, or the check handler would
        ' replace the single chosen entry in ComboBox1 with the full process list.
        Me.ListBox1lock = True
        If Trim(SelectedText) <> "" Then
            SelectedhWnd = Trim(Split(SelectedText, ",")(1))
            Me.TextBox1.Text = SelectedhWnd
            Me.ComboBox1Lock = True
            Me.ComboBox1.Items.Clear()
            Me.ComboBox2.Items.Clear()
            Me.ComboBox3.Items.Clear()
            Me.ComboBox4.Items.Clear()
            Me.ComboBox1.Text = ""
            Me.ComboBox2.Text = ""
            Me.ComboBox3.Text = ""
            Me.ComboBox4.Text = ""
            Me.ComboBox1.Items.Add(SelectedText)
            Me.ComboBox1.Text = SelectedText
            Me.CheckBox1.Checked = True
            ' ComboBox1 now holds only the chosen line, so it is disabled to keep the user from
            ' picking from it.
            Me.ComboBox1.Enabled = False
            Me.ComboBox2.Items.Clear()
            Me.ComboBox2.Sorted = True
            If SelectedhWnd <> "" Then
                Me.TextBox1.Text = Trim(SelectedhWnd)
                Err.Clear()
                For Each ChildWindow As ApiWindow In WinEnum.GetChildWindows(SelectedhWnd)
                    If APIWin.WindowsVisible(ChildWindow.hWnd) Then
                        Me.ComboBox2.Items.Add(ChildWindow.hWnd & ": " & ChildWindow.ClassName & ": " & ChildWindow.MainWindowTitle)
                    End If
                Next
            End If
            Me.ComboBox1Lock = False
        End If
        Me.ListBox1lock = False
        Err.Clear()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        On Error Resume Next
        Me.TextBox1.Text = Trim(Me.TextBox1.Text)
        If Me.TextBox1.Text <> "" Then
            APIWin.ClickButton(CInt(Me.TextBox1.Text))
        End If
        Err.Clear()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        On Error Resume Next
        Me.TextBox1.Text = Trim(Me.TextBox1.Text)
        If Me.TextBox1.Text <> "" Then
            Me.Button3.Text = APIWin.GetText(CType(CInt(Me.TextBox1.Text), IntPtr))
        End If
        Err.Clear()
    End Sub

    Private Sub PictureBox1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click

    End Sub

    ''' <summary>
    ''' Windows Forms captures the mouse for PictureBox1 when the button is pressed, so its MouseUp
    ''' still arrives when the cross is released over another program's window. The target is then
    ''' read from the cursor position.
    ''' </summary>
    Private Sub PictureBox1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseDown
        Me.Cursor = Cursors.Cross
    End Sub

    Private Sub PictureBox1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseUp
        On Error Resume Next
        Dim WindowStruct As SelravioWindows.CompleteStructure = APIWin.WindowStructureXY
        Dim WinEnum As New WindowsEnumerator
        Dim WindowHandle As IntPtr = APIWin.WindowHandlyFromMousePos
        Dim Selhwnd As String = ""
        Dim WindowIdent As ApiWindow
        APIWin.SaveFingerPrint(APIWin.Fingerprint(IntPtr.Zero), "")
        Me.ListBox1lock = True
        Selhwnd = Trim(CStr(WindowHandle.ToInt32))
        Me.TextBox1.Text = Selhwnd
        Me.ComboBox1Lock = True
        Me.ComboBox1.Items.Clear()
        Me.ComboBox2.Items.Clear()
        Me.ComboBox3.Items.Clear()
        Me.ComboBox4.Items.Clear()
        Me.ComboBox1.Text = ""
        Me.ComboBox2.Text = ""
        Me.ComboBox3.Text = ""
        Me.ComboBox4.Text = ""
        Me.CheckBox1.Checked = True
        Me.ComboBox1.Enabled = False
        Me.ComboBox2.Items.Clear()
        Me.ComboBox2.Sorted = True
        If Selhwnd <> "" Then
            WindowIdent = WinEnum.GetWindowIdentification(Selhwnd)
            ' Written in the same "pID, hWnd, ..." style as ListBox1 entries.
            Me.ComboBox1.Text = WindowStruct.TriggerProcess.Id & ", " & Selhwnd & ", " & WindowStruct.TriggerProcess.ProcessName & ", " & WindowIdent.ClassName & ", " & WindowIdent.MainWindowTitle
            If Selhwnd <> "" Then
                ' Replaces the handle under the cursor written above with
                ' WindowStruct.Trigger_hWnd, so the buttons act on that handle.
                Me.TextBox1.Text = CInt(WindowStruct.Trigger_hWnd)
                Err.Clear()
                If WindowStruct.Windows.Children.Length > 0 Then
                    If Err.Number = 0 Then
                        For Each ChildWindow As ApiWindow In WindowStruct.Windows.Children
                            If APIWin.WindowsVisible(ChildWindow.hWnd) Then
                                Me.ComboBox2.Items.Add(ChildWindow.hWnd & ": " & ChildWindow.ClassName & ": " & ChildWindow.MainWindowTitle)
                            End If
                        Next
                    End If
                End If
            End If
        End If
        Me.ComboBox1Lock = False
        Me.ListBox1lock = False
        ' Because errors are resumed, the cursor is restored even when a step above fails.
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        On Error Resume Next
        APIWin.ProcessWindows(Nothing)
        Err.Clear()
    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        On Error Resume Next
        Dim Content As String = ""
        ' Checking CheckBox1 first stops WindowActivated from adding live entries to ListBox1
        ' while the process list is built. The combos it fills are cleared again afterwards.
        Me.CheckBox1.Checked = True
        Me.ListBox1.Items.Clear()
        Me.ComboBox1.Items.Clear()
        Me.ComboBox1.Text = ""
        Me.ComboBox2.Items.Clear()
        Me.ComboBox2.Text = ""
        Me.ComboBox3.Items.Clear()
        Me.ComboBox3.Text = ""
        Me.ComboBox4.Items.Clear()
        Me.ComboBox4.Text = ""
        Dim ProcessList As SelravioWindows.ProcessesProps() = APIWin.EnumProcesses
        If ProcessList.Length > 0 Then
            For Each Process As SelravioWindows.ProcessesProps In ProcessList
                If Not Process.pID = 0 And Not Process.Window.ToInt32 = 0 Then
                    ' The Idle process is skipped. An entry reads like "4312, 65552, notepad,
                    ' Untitled".
                    If LCase(Process.Name) <> "idle" Then
                        Content = ""
                        Content = Content & Process.pID & ", "
                        Content = Content & CInt(Process.Window) & ", "
                        Content = Content & Process.Name & ", "
                        Content = Content & Process.WindowTitle
                        Me.ListBox1.Items.Add(Content)
                    End If
                End If
            Next
        End If
        Me.ComboBox1.Items.Clear()
        Me.ComboBox1.Text = ""
        Me.ComboBox2.Items.Clear()
        Me.ComboBox2.Text = ""
        Me.ComboBox3.Items.Clear()
        Me.ComboBox3.Text = ""
        Me.ComboBox4.Items.Clear()
        Me.ComboBox4.Text = ""
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Saves the fingerprint of the handle in TextBox1. Text that is not a number makes CInt fail,
    ''' and nothing is saved.
    ''' </summary>
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        On Error Resume Next
        If Me.TextBox1.Text <> "" Then
            APIWin.SaveFingerPrint(APIWin.Fingerprint(CType(CInt(Me.TextBox1.Text), IntPtr)), "")
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Every move writes the position to the settings file, and Load restores it from there.
    ''' </summary>
    Private Sub TemplateCreator_Move(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Move
        On Error Resume Next
        If Me.TemplateCreator_MoveLock = False Then
            Me.TemplateCreator_MoveLock = True
            My.Settings.TemplateLocation = Me.Location
            My.Settings.Save()
            Me.TemplateCreator_MoveLock = False
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' ShowSmall keeps only the cross. The loop sees top-level controls only, so the controls
    ''' inside GroupBox1 are hidden by hiding GroupBox1 itself.
    ''' </summary>
    Public Sub New(Optional ByVal ShowSmall As Boolean = False)
        On Error Resume Next
        ' This call is required by the designer.
        InitializeComponent()
        If ShowSmall = True Then
            Dim Control As Control
            For Each Control In Me.Controls
                If TypeOf (Control) Is Button Then
                    Control.Visible = False
                End If
                If TypeOf (Control) Is CheckBox Then
                    Control.Visible = False
                End If
                If TypeOf (Control) Is Label Then
                    Control.Visible = False
                End If
                If TypeOf (Control) Is ListBox Then
                    Control.Visible = False
                End If
                If TypeOf (Control) Is GroupBox Then
                    Control.Visible = False
                End If
            Next
            ' With PictureBox1 at 56 × 49, the form becomes 112 wide and CaptionHeight + 98 high,
            ' and the picture then fills 112 × 98.
            Me.Height = SystemInformation.CaptionHeight + (Me.PictureBox1.Height * 2)
            Me.Width = Me.PictureBox1.Width * 2
            Me.PictureBox1.Top = 0
            Me.PictureBox1.Height = Me.Height - SystemInformation.CaptionHeight
            Me.PictureBox1.Left = 0
            Me.PictureBox1.Width = Me.Width
            Me.PictureBox1.SizeMode = PictureBoxSizeMode.CenterImage
            Me.Text = "Capture"
        End If
        Err.Clear()
    End Sub

End Class
End Namespace
