' Lets the user view and edit stored item fingerprints, switching between template files and
' active data files. FillTreeView loads items through fillItems2Monitor and turns each one into a
' top-level tree node. That node gets one child per field and a Controls node with one child per
' control-path entry. Selecting a node fills the edit boxes; the Save buttons copy the boxes back
' into the node, and save rebuilds the whole fingerprint and writes it to its file. Items2Monitor,
' SelectedNode, UseTemplateFiles, ProcessFilter and forcedSaveDir are shared by several handlers,
' and registry values turn features off or pick the save folder. Nearly every method runs under On
' Error Resume Next, so a failing statement is skipped and only explicit Err.Number checks stop a
' step.
Imports EnumWindows.SelravioWindows.ItemID
Imports EnumWindows.SelravioWindows
Imports System.Runtime.InteropServices

Namespace EnumWindows
Public Class Editor

    ''' <summary>
    ''' Supplies the item lists, the template and data folders, the licence count, and the save and
    ''' template-creator calls used throughout the form.
    ''' </summary>
    Dim WinAPI As New SelravioWindows
    ''' <summary>
    ''' Items currently shown in the tree. The top-level node built from entry n carries n in its
    ''' Tag, and save uses that index to pick the fingerprint it rewrites.
    ''' </summary>
    Dim Items2Monitor() As ItemFingerPrint
    ''' <summary>
    ''' Node last chosen in the tree. ButtonClick and save write into it and work out its item from
    ''' it, and the ComboBox1 handlers store the Is Button choice in it.
    ''' </summary>
    Dim SelectedNode As TreeNodeEx = Nothing
    ''' <summary>
    ''' Set while TreeViewEx1_AfterSelect loads the edit controls. The ComboBox1 change events fired
    ''' by that loading then do not write back into the node, and a nested selection event is
    ''' ignored.
    ''' </summary>
    Dim AfterSelectLock As Boolean = False
    ''' <summary>
    ''' True while template files are edited and False while active data files are. Button4Click
    ''' flips it, and every reload and save reads it.
    ''' </summary>
    Dim UseTemplateFiles As Boolean = True
    ''' <summary>
    ''' Never shown; used only as a list of process names. Editor_Load resets it to the translated
    ''' none entry, and each FillTreeView appends one name per item, duplicates included, before
    ''' ComboBox3 receives the distinct ones.
    ''' </summary>
    Dim filter As New ComboBox
    ''' <summary>
    ''' Guards FillTreeView against re-entry and makes ComboBox3_SelectedIndexChanged ignore the
    ''' index changes caused by clearing and refilling ComboBox3.
    ''' </summary>
    Dim FillTreeViewLock As Boolean = False
    ''' <summary>
    ''' Process name the item list is narrowed to; empty means no narrowing. Once set it is never
    ''' emptied again, and a value that no item matches brings back the full list.
    ''' </summary>
    Dim ProcessFilter As String = ""
    ''' <summary>
    ''' Folder, ending in a backslash, that save writes into instead of the item's own folder.
    ''' SaveToOtherMode sets it around a single save.
    ''' </summary>
    Dim forcedSaveDir As String = ""
    ''' <summary>
    ''' Licence count from WinAPI. -1 means not read yet, and any value below 1 cuts the item list
    ''' to four entries.
    ''' </summary>
    Dim Licenses As Integer = -1
    Dim Editor_MoveLock As Boolean = False
    ''' <summary>
    ''' Top-level node picked by the last right-click; DeleteNoteToolStripMenuItem_Click deletes its
    ''' file.
    ''' </summary>
    Dim node2delete As TreeNodeEx = Nothing
    ''' <summary>
    ''' Once save has found this True through the registry, it stays True for the life of the form.
    ''' While True, active data is sent to the user data folder.
    ''' </summary>
    Dim SaveUserBased As Boolean = False
    ''' <summary>
    ''' True when DisableTemplates is 1 in either hive; Editor_Load then locks the form into active
    ''' data mode.
    ''' </summary>
    Dim NoTemplates As Boolean = False
    ''' <summary>
    ''' AllowNodeDeletion value as cached by ReadAllowNodeDeletion. Empty means unread, and 1 allows
    ''' deleting files outside the user config folder.
    ''' </summary>
    Dim AllowNodeDeletion As String = ""

    Private Sub Editor_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A failing statement anywhere in the load is skipped and the load goes on, so the form
        ' still opens.
        On Error Resume Next
        Dim tempstring As String = ""
        Me.StartPosition = FormStartPosition.Manual
        My.Settings.Reload()
        ' Restores the position saved by Editor_Move. StartPosition must be Manual first,
        ' otherwise the form would choose its own location.
        Me.Location = My.Settings.EditorLocation

        Err.Clear()
        tempstring = ""
        ' HKLM is read first and only a value of exactly 1 counts there; otherwise HKCU is
        ' consulted the same way.
        tempstring = Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSO\DisableTemplates", True, False))
        If Not (tempstring = "1") Then tempstring = ""
        If tempstring = "" Then
            tempstring = Trim(PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\SSO\DisableTemplates", True, False))
            If Not (tempstring = "1") Then tempstring = ""
        End If
        ' When neither hive says 1, both are written as 0 so the setting exists for later editing.
        ' A 1 in either hive leaves both untouched.
        If tempstring = "" Then
            PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSO\DisableTemplates", True, False) = "0"
            PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\SSO\DisableTemplates", True, False) = "0"
        End If
        If tempstring = "1" Then
            NoTemplates = True
            UseTemplateFiles = False
        End If
        ' The filter list starts with the translated none entry, which FillTreeView copies to
        ' ComboBox3 first. Choosing it sets ProcessFilter to that text, which matches no item
        ' unless a process has that name, so fillItems2Monitor keeps the full list.
        filter.Items.Clear()
        filter.Sorted = False
        filter.Items.Add(PlainHelper.Translate("none"))

        ToolTip1.SetToolTip(filter, PlainHelper.Translate("Show only selected process"))
        ToolTip1.SetToolTip(ComboBox3, PlainHelper.Translate("Show only selected process"))
        ToolTip1.SetToolTip(GroupBox3, PlainHelper.Translate("Show only selected process"))

        ToolTip1.SetToolTip(GroupBox1, PlainHelper.Translate("Change value and do not forget to press save button"))
        ToolTip1.SetToolTip(GroupBox2, PlainHelper.Translate("Change value and do not forget to press save button"))
        ToolTip1.SetToolTip(Simpleval, PlainHelper.Translate("Change value and do not forget to press save button"))
        ToolTip1.SetToolTip(ClassName, PlainHelper.Translate("Change value and do not forget to press save button"))
        ToolTip1.SetToolTip(classtext, PlainHelper.Translate("Change value and do not forget to press save button"))
        ToolTip1.SetToolTip(CheckBox1, PlainHelper.Translate("Show password in clear text"))

        ' The unmask box stays hidden until a password control node is selected.
        CheckBox1.Text = PlainHelper.Translate("Unmask Password")
        CheckBox1.Visible = False

        ' Both save pairs start disabled; TreeViewEx1_AfterSelect enables them once a node is
        ' chosen.
        Button1.Enabled = False
        Button2.Enabled = False

        Button5.Enabled = False
        Button6.Enabled = False
        Button3.Text = PlainHelper.Translate(Button3.Text)
        Button4.Text = PlainHelper.Translate(Button4.Text)
        Label1.Text = PlainHelper.Translate(Label1.Text)
        Label2.Text = PlainHelper.Translate(Label2.Text)
        Label3.Text = PlainHelper.Translate(Label3.Text)

        Button1.Text = PlainHelper.Translate("Save")
        Button2.Text = PlainHelper.Translate("Save")

        ToolTip1.SetToolTip(Button1, PlainHelper.Translate("Save data to XML Path"))
        ToolTip1.SetToolTip(Button2, PlainHelper.Translate("Save data to XML Path"))
        ToolTip1.SetToolTip(Button3, PlainHelper.Translate("Launch tool to create template"))
        ToolTip1.SetToolTip(Button4, PlainHelper.Translate("Currently you are editing templates. To switch to active data please click here"))
        Button5.Text = PlainHelper.Translate("Save as active")
        Button6.Text = PlainHelper.Translate("Save as active")
        ToolTip1.SetToolTip(Button5, PlainHelper.Translate("Save data activated"))
        ToolTip1.SetToolTip(Button6, PlainHelper.Translate("Save data activated"))

        ' Only GroupBox1 is shown at first, and both edit groups stay disabled until a field node
        ' is selected.
        ComboBox1.Visible = False
        ComboBox2.Visible = False
        GroupBox1.Enabled = False
        GroupBox1.Visible = True
        GroupBox2.Enabled = False
        GroupBox2.Visible = False
        GroupBox3.Enabled = True
        GroupBox3.Visible = True

        ' GroupBox3 sits level with the tree, and GroupBox1 fills the height left below it, less
        ' two 20-pixel gaps and room for Button3. For example, a tree of 400 with GroupBox3 at 60
        ' and Button3 at 30 gives 400 - 60 - 20 - 30 - 20 = 270.
        GroupBox3.Top = TreeViewEx1.Top
        GroupBox1.Top = GroupBox3.Top + GroupBox3.Height + 20
        GroupBox1.Height = TreeViewEx1.Height - GroupBox3.Height - 20 - Button3.Height - 20
        ' GroupBox2 is laid exactly over GroupBox1 and ClassName over Simpleval.
        ' TreeViewEx1_AfterSelect therefore only has to switch visibility to change which editor
        ' appears.
        GroupBox2.Left = GroupBox1.Left
        GroupBox2.Top = GroupBox1.Top
        GroupBox2.Height = GroupBox1.Height
        GroupBox2.Width = GroupBox1.Width
        ClassName.Left = Simpleval.Left
        ClassName.Top = Simpleval.Top
        ClassName.Height = Simpleval.Height
        ClassName.Width = Simpleval.Width

        ' ComboBox1 covers Simpleval for the Is Button choice, and ComboBox2 covers classtext.
        ComboBox1.Left = Simpleval.Left
        ComboBox2.Left = classtext.Left
        ComboBox1.Top = Simpleval.Top
        ComboBox2.Top = classtext.Top
        ComboBox1.Width = Simpleval.Width
        ComboBox2.Width = classtext.Width

        ' Label2 and Label1 share one spot, as do Button1 and Button2 and, further down, Button6
        ' and Button5.
        Label2.Left = Label1.Left
        Label2.Top = Label1.Top

        Label2.Height = Label1.Height

        Label2.Width = Label1.Width

        Button1.Left = Button2.Left
        Button1.Height = Button2.Height
        Button1.Width = Button2.Width
        Button1.Top = Button2.Top

        Button5.Top = Button2.Top

        ' The open-folder button is as wide as Button1, right-aligned with Simpleval and placed
        ' half a box height below it. With Simpleval at top 20 and height 20, its top is 20 + 30 =
        ' 50.
        openfolder.Width = Button1.Width
        openfolder.Left = Simpleval.Left + Simpleval.Width - openfolder.Width
        openfolder.Top = Simpleval.Top + (Simpleval.Height * 1.5)
        openfolder.Visible = False

        Button6.Left = Button5.Left
        Button6.Height = Button5.Height
        Button6.Width = Button5.Width
        Button6.Top = Button5.Top

        ' Read before the first fill so fillItems2Monitor can apply the four-item limit.
        Licenses = WinAPI.LicensedHighestCount

        TreeViewEx1.Refresh()

        ' Templates are tried first. If none load, the view switches to active data; if that is
        ' empty too, the second call switches back to templates.
        FillTreeView(UseTemplateFiles)
        If TreeViewEx1.Nodes.Count = 0 Then
            Button4_Click(sender, e)
        End If
        If TreeViewEx1.Nodes.Count = 0 Then
            Button4_Click(sender, e)
        End If


        Err.Clear()
        tempstring = ""
        ' Same HKLM-then-HKCU lookup for DisableTemplateCreator. A 1 in either hive hides Button3;
        ' otherwise both hives are written as 0.
        tempstring = Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSO\DisableTemplateCreator", True, False))
        If Not (tempstring = "1") Then tempstring = ""
        If tempstring = "" Then
            tempstring = Trim(PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\SSO\DisableTemplateCreator", True, False))
        End If
        If Not (tempstring = "1") Then tempstring = ""
        If tempstring = "" Then
            PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSO\DisableTemplateCreator", True, False) = "0"
            PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\SSO\DisableTemplateCreator", True, False) = "0"
        End If

        If tempstring = "1" Then
            Button3.Visible = False
        End If

        ' With templates disabled, UseTemplateFiles is set True so that Button4Click flips it to
        ' active data. All mode and template buttons are then hidden so the form cannot leave that
        ' mode.
        If NoTemplates Then
            UseTemplateFiles = True
            Button4Click()
            Button3.Visible = False
            Button4.Visible = False
            Button5.Visible = False
            Button6.Visible = False
        End If


        Err.Clear()

    End Sub
    ''' <summary>
    ''' Rebuilds the whole tree from a fresh item list for the given mode, then refreshes the
    ''' distinct process names in ComboBox3. It runs after mode switches, filter changes, template
    ''' creation and deletions.
    ''' </summary>
    Private Sub FillTreeView(Optional ByVal UseTemplates As Boolean = True)
        On Error Resume Next

        ' Stops a nested call, such as one from ComboBox3 events raised while ComboBox3 is
        ' refilled below.
        If FillTreeViewLock = True Then Exit Sub
        FillTreeViewLock = True

        TreeViewEx1.Nodes.Clear()

        Dim already_defined As Boolean = False
        Dim MainNode() As TreeNodeEx = Nothing
        Dim MainX As TreeNodeEx = Nothing
        Dim MainXComment As TreeNodeEx = Nothing
        Dim MainXQuestion As TreeNodeEx = Nothing
        Dim MainXProcessName As TreeNodeEx = Nothing
        Dim MainIsButton As TreeNodeEx = Nothing
        Dim MainXDataFile As TreeNodeEx = Nothing
        Dim MainXControls As TreeNodeEx = Nothing
        Dim MainXPos As TreeNodeEx = Nothing
        Dim MainXPriority As TreeNodeEx = Nothing
        Dim Item As ItemID = Nothing

        Dim counter As Integer = 0
        Dim NodeSubCounter As Integer = 0
        Dim TextFeldTMP As String = ""
        Dim TextFeldTMP2 As String = ""
        Dim SelectedFilter As Integer = -1
        Dim ControlItem As TreeNodeEx = Nothing
        ' Drawing is suspended and the tree disabled while nodes are added; both are undone at the
        ' end, even when no items loaded.
        TreeViewEx1.BeginUpdate()
        TreeViewEx1.Enabled = False
        ' Replaces Items2Monitor with the list already limited by licence and narrowed by
        ' ProcessFilter.
        fillItems2Monitor(UseTemplates)
        Err.Clear()
        If Items2Monitor.Length > 0 Then
            If Not (Items2Monitor(0).ProcessName = "") Then
                ' If Items2Monitor is Nothing, the two conditions above fail and Resume Next
                ' carries on inside their bodies. This Err.Number check is what skips the build in
                ' that case.
                If Err.Number = 0 Then

                    ' MainNode holds one empty slot per item. The For Each only counts through
                    ' them, with counter as the item index and MainX rebuilt each pass.
                    ReDim MainNode(UBound(Items2Monitor))

                    For Each MainX In MainNode

                        Dim Textfeld As String = Trim(Items2Monitor(counter).Comment)

                        ' A blank comment falls back to the process name and the class of the
                        ' first control entry, joined by a slash.
                        If Textfeld = "" Then
                            Textfeld = Trim(Items2Monitor(counter).ProcessName) & "/" & Trim(Items2Monitor(counter).ItemPath(0).ClassName(0))
                        End If

                        MainX = Nothing
                        ' Tag holds the item index that save reads back to find the fingerprint.
                        ' FilePath lets the right-click menu and deletion test which folder the
                        ' file is in.
                        MainX = New TreeNodeEx(Textfeld, counter)
                        MainX.Tag = counter
                        MainX.ToolTipText = PlainHelper.Translate("Every node represents one text field or button")
                        MainX.FilePath = Trim(Items2Monitor(counter).DataFilePath)

                        MainXComment = Nothing
                        ' Each field node gets a VariableName equal to its label, and save matches
                        ' a field by either its text or this name.
                        MainXComment = New TreeNodeEx(("Comment"), Trim(Items2Monitor(counter).Comment))
                        MainXComment.VariableName = "Comment"
                        MainXComment.ToolTipText = PlainHelper.Translate("Comment")
                        MainX.Nodes.Add(MainXComment)

                        MainXQuestion = Nothing
                        MainXQuestion = New TreeNodeEx(("Question"), Trim(Items2Monitor(counter).Question))
                        MainXQuestion.VariableName = "Question"
                        MainXQuestion.ToolTipText = PlainHelper.Translate("If a value is not set Selravio will ask on first use for the value. Please define the text for the dialog here.")
                        MainX.Nodes.Add(MainXQuestion)

                        MainXProcessName = Nothing
                        MainXProcessName = New TreeNodeEx(("Process Name"), Trim(Items2Monitor(counter).ProcessName))
                        MainXProcessName.VariableName = "Process Name"
                        MainXProcessName.ToolTipText = PlainHelper.Translate("Name of process to trigger this event")
                        ' Every item adds its process name here, duplicates included; they are
                        ' removed when ComboBox3 is filled.
                        filter.Items.Add(Trim(Items2Monitor(counter).ProcessName))
                        MainX.Nodes.Add(MainXProcessName)

                        MainXDataFile = Nothing
                        MainXDataFile = New TreeNodeEx(("XML Path"), Trim(Items2Monitor(counter).DataFilePath))
                        MainXDataFile.VariableName = "XML Path"
                        MainXDataFile.ToolTipText = PlainHelper.Translate("Path of data file")
                        MainX.Nodes.Add(MainXDataFile)

                        MainIsButton = Nothing
                        MainIsButton = New TreeNodeEx(("Is Button"), Trim(Items2Monitor(counter).isButton))
                        MainIsButton.VariableName = "Is Button"
                        MainIsButton.ToolTipText = PlainHelper.Translate("Defines if control is a button or not. Usually should not be changed")
                        MainX.Nodes.Add(MainIsButton)

                        MainXPriority = Nothing
                        MainXPriority = New TreeNodeEx(("Process Priority"), Trim(Items2Monitor(counter).Priority))

                        MainXPriority.VariableName = "Process Priority"
                        MainXPriority.ToolTipText = PlainHelper.Translate("Priority from 0 to 100. Defines in which order the events are called. Button priorities should be higher that text field priorities")
                        MainX.Nodes.Add(MainXPriority)


                        MainXPos = Nothing
                        ' Position is shown as text in the form T: top, L: left, W: width, H:
                        ' height. It has no VariableName and no label save looks for, so save
                        ' never writes it back.
                        MainXPos = New TreeNodeEx(("Control Position"), "T: " & Trim(Items2Monitor(counter).Top) & ", L:" & Trim(Items2Monitor(counter).Left) & ", W:" & Trim(Items2Monitor(counter).Width) & ", H:" & Trim(Items2Monitor(counter).Height))

                        MainXPos.ToolTipText = PlainHelper.Translate("Position of the control. Must not be changed!")
                        MainX.Nodes.Add(MainXPos)

                        MainXControls = Nothing
                        MainXControls = New TreeNodeEx(("Controls"), "")
                        MainXControls.ToolTipText = PlainHelper.Translate("Control Chain")
                        ' Control entries are numbered from 0: entry 0 is the form value, the last
                        ' is labelled the process item, and those between are labelled by number
                        ' alone. With four entries the labels are 0 - Control Item, 1, 2 and 3 -
                        ' Process Item; a single entry only gets the Control Item label.
                        NodeSubCounter = 0
                        For Each Item In Items2Monitor(counter).ItemPath
                            If (NodeSubCounter = 0) Then
                                TextFeldTMP = "0 - Control Item"
                                TextFeldTMP2 = PlainHelper.Translate("Define here the content of your form field")
                            Else
                                If NodeSubCounter = UBound(Items2Monitor(counter).ItemPath) Then
                                    TextFeldTMP = UBound(Items2Monitor(counter).ItemPath) & " - Process Item"
                                    TextFeldTMP2 = PlainHelper.Translate("Change or delete value if event is not triggert. The class should not be changed")
                                Else
                                    TextFeldTMP = NodeSubCounter
                                    TextFeldTMP2 = PlainHelper.Translate("Change or delete value if event is not triggert. The class should not be changed")
                                End If
                            End If

                            ControlItem = Nothing
                            ControlItem = New TreeNodeEx(TextFeldTMP, Items2Monitor(counter).ItemPath(NodeSubCounter).ClassName(0), Items2Monitor(counter).ItemPath(NodeSubCounter).Text(0), NodeSubCounter)
                            ' Only entry 0 is tagged isformvalue, which TreeViewEx1_AfterSelect
                            ' requires before it masks the text as a password.
                            If NodeSubCounter = 0 Then
                                ControlItem.Tag = "isformvalue"
                            End If
                            ' save splits this ControlItem:n name to find which ItemPath entry the
                            ' node rewrites.
                            ControlItem.VariableName = "ControlItem:" & NodeSubCounter
                            ControlItem.ToolTipText = TextFeldTMP2
                            If Items2Monitor(counter).isPassword = True Then
                                ControlItem.isPassword = True
                            End If
                            MainXControls.Nodes.Add(ControlItem)

                            NodeSubCounter += 1
                        Next
                        MainX.Nodes.Add(MainXControls)
                        TreeViewEx1.Nodes.Add(MainX)
                        counter = counter + 1
                    Next
                End If
            End If
        End If

        TreeViewEx1.Enabled = True

        ' The selected process is restored by position, not by text, after ComboBox3 is refilled.
        SelectedFilter = ComboBox3.SelectedIndex
        ComboBox3.Items.Clear()
        Err.Clear()
        If filter.Items.Count > 0 Then
            If Err.Number = 0 Then
                already_defined = False
                Dim filterItem As New Object
                ' An entry of filter is added to ComboBox3 only if no entry with the same text is
                ' there yet. Repeated process names therefore appear once, and the none entry
                ' stays first.
                For Each filterItem In filter.Items
                    already_defined = False
                    Err.Clear()
                    If Not (ComboBox3.Items.Count < 1) Then
                        If Not (Err.Number = 0) Then
                        Else
                            Dim filterItem2 As New Object
                            For Each filterItem2 In ComboBox3.Items
                                If filterItem.ToString = filterItem2.ToString Then
                                    already_defined = True
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    If already_defined = False Then
                        ComboBox3.Items.Add(filterItem)
                    End If
                Next
                ComboBox3.SelectedIndex = SelectedFilter
            End If
        End If
        TreeViewEx1.EndUpdate()
        TreeViewEx1.Refresh()
        ' Lets queued messages run while FillTreeViewLock is still set, so ComboBox3 events they
        ' raise are ignored.
        Application.DoEvents()

        FillTreeViewLock = False
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Loads the item list for the given mode into Items2Monitor, cuts it to four items without a
    ''' licence, and narrows it to ProcessFilter when that matches anything. Returns WinAPI's load
    ''' result, which FillTreeView does not use.
    ''' </summary>
    Private Function fillItems2Monitor(Optional ByVal UseTemplates As Boolean = True) As Boolean
        On Error Resume Next
        Dim allFilteredItems() As ItemFingerPrint = Nothing
        ' The hard-coded-template switch is on only for this load call and is turned off right
        ' after it.
        WinAPI.IgnoreHardCodedTemplates = True
        fillItems2Monitor = WinAPI.fillItems2Monitor(UseTemplates)
        WinAPI.IgnoreHardCodedTemplates = False
        If UseTemplates Then
            Items2Monitor = WinAPI.ItemsTemplates
        Else
            Items2Monitor = WinAPI.Items2Monitor
        End If
        ' The licence count is read again only while it is still below 1.
        If Licenses < 1 Then
            Licenses = WinAPI.LicensedHighestCount
        End If
        ' Without a licence, a list of more than four items keeps indices 0 to 3, so six items
        ' become four. The message appears on every reload that cuts the list.
        If Items2Monitor.Length > 4 Then
            If Licenses < 1 Then
                ReDim Preserve Items2Monitor(3)
                MsgBox(PlainHelper.Translate("Only 4 Items allowed in Free Edition of Selravio SSO!"), MsgBoxStyle.Critical Or MsgBoxStyle.SystemModal, PlainHelper.Translate("Licensing"))
            End If
        End If
        ' Items whose process name equals ProcessFilter exactly are copied in order, and
        ' allFilteredItems grows by one slot per match.
        If Not (ProcessFilter = "") Then
            Dim Item As ItemFingerPrint
            Dim x As Integer = Nothing
            For Each Item In Items2Monitor
                If Not (Item.ProcessName = "") Then
                    If (Item.ProcessName = ProcessFilter) Then
                        ReDim Preserve allFilteredItems(x)
                        allFilteredItems(x) = Item
                        x = x + 1
                    End If
                End If
            Next
        End If
        ' No match leaves allFilteredItems as Nothing and the full list in place, so an unknown
        ' filter shows everything.
        If allFilteredItems Is Nothing Then Exit Function
        Err.Clear()
        If allFilteredItems.Length < 0 Then Exit Function
        If allFilteredItems(0).ProcessName = "" Then Exit Function
        If Not (Err.Number = 0) Then Exit Function
        Items2Monitor = allFilteredItems

        Err.Clear()
    End Function

    ''' <summary>
    ''' Loads the selected node into the edit controls and picks the editor. Level 0 item nodes are
    ''' not editable, level 1 field nodes use GroupBox1 with a single value, and deeper control
    ''' nodes use GroupBox2 with class name and class text.
    ''' </summary>
    Private Sub TreeViewEx1_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeViewEx1.AfterSelect
        On Error Resume Next
        Dim node As TreeNodeEx = e.Node
        Dim is_const As Boolean = False
        Dim is_buttonchoice As Boolean = False
        Dim is_file As Boolean = False
        If AfterSelectLock = True Then Exit Sub
        ' The open-folder button, the unmask box and masking are reset first so nothing from the
        ' previously selected node carries over.
        openfolder.Visible = False
        CheckBox1.Visible = False
        classtext.PasswordChar = ""

        ' Masking applies only to the form-value entry of an item flagged as a password.
        If (node.isPassword = True) And (CStr(node.Tag) = "isformvalue") Then
            classtext.PasswordChar = "*"
            CheckBox1.Visible = True
        End If
        AfterSelectLock = True
        Simpleval.Text = node.NodeValue
        ClassName.Text = node.ClassName
        classtext.Text = node.ClassText
        is_file = False

        ' The save-to-other-mode buttons are enabled for every node, including ones whose Save
        ' buttons stay disabled below.
        Button5.Enabled = True
        Button6.Enabled = True


        If node.Level < 1 Then
            GroupBox1.Enabled = False
            GroupBox2.Enabled = False
            GroupBox1.Text = ""
            GroupBox2.Text = ""

        Else

            GroupBox1.Text = node.Text
            GroupBox2.Text = node.Text
            If node.Level < 2 Then
                GroupBox1.Enabled = True
                GroupBox1.Visible = True
                GroupBox2.Enabled = False
                GroupBox2.Visible = False
            Else
                GroupBox1.Enabled = False
                GroupBox1.Visible = False
                GroupBox2.Enabled = True
                GroupBox2.Visible = True
            End If

        End If
        SelectedNode = node
        ' Process Name, XML Path and Control Position are treated as fixed and their Save buttons
        ' are disabled. They are matched by the trimmed, lower-cased node text.
        If LCase(Trim(SelectedNode.Text)) = "process name" Then
            is_const = True
        End If
        If LCase(Trim(SelectedNode.Text)) = "xml path" Then
            is_const = True
        End If
        If LCase(Trim(SelectedNode.Text)) = "control position" Then
            is_const = True
        End If

        If LCase(Trim(SelectedNode.Text)) = "is button" Then
            is_buttonchoice = True
        End If

        ' The open-folder button appears only when the XML Path value names an existing file.
        If LCase(Trim(SelectedNode.Text)) = "xml path" Then
            Err.Clear()
            If Not (Simpleval.Text = "") Then
                If IO.File.Exists(Simpleval.Text) Then
                    If Err.Number = 0 Then
                        is_file = True
                        openfolder.Visible = True
                    End If
                End If
            End If
        End If
        Err.Clear()

        ' Is Button is edited through ComboBox1 with True and False. The current value selects
        ' index 0 when it equals True ignoring case, and index 1 for anything else.
        If is_buttonchoice Then
            ComboBox1.Items.Clear()
            ComboBox1.Items.Add(CStr(True))
            ComboBox1.Items.Add(CStr(False))
            Err.Clear()
            If LCase(Trim(SelectedNode.NodeValue)) = LCase(Trim(True)) Then
                ComboBox1.SelectedIndex = 0
            Else
                ComboBox1.SelectedIndex = 1
            End If
            Simpleval.Visible = False
            ComboBox1.Visible = True
        Else
            Simpleval.Visible = True
            ComboBox1.Visible = False
        End If


        If is_const = True Then
            Button1.Enabled = False
            Button2.Enabled = False
        Else
            Button1.Enabled = True
            Button2.Enabled = True
            Button5.Enabled = True
            Button6.Enabled = True
        End If

        AfterSelectLock = False
        Err.Clear()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        On Error Resume Next
        ButtonClick(sender, e)
        Err.Clear()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        On Error Resume Next
        ButtonClick(sender, e)
        Err.Clear()
    End Sub


    ''' <summary>
    ''' Shared by both Save buttons and SaveToOtherMode. It copies the visible editor into
    ''' SelectedNode, renames the item node when its comment changed, then calls save for any node
    ''' below the top level.
    ''' </summary>
    Private Sub ButtonClick(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error Resume Next
        If (SelectedNode Is Nothing) Then
        ElseIf GroupBox1.Visible = True And GroupBox2.Visible = False Then
            SelectedNode.NodeValue = Simpleval.Text
        ElseIf GroupBox1.Visible = False And GroupBox2.Visible = True Then
            SelectedNode.ClassName = ClassName.Text
            SelectedNode.ClassText = classtext.Text
        End If
        ' A non-blank comment also becomes the label of the top-level item node, matching the
        ' label FillTreeView builds from the comment.
        If LCase(Trim(GroupBox1.Text)) = "comment" Then
            If Not (Trim(Simpleval.Text) = "") Then
                If SelectedNode.Parent.Level = 0 Then
                    SelectedNode.Parent.Text = Trim(Simpleval.Text)
                End If
            End If
        End If
        ' Top-level nodes are never saved. Level 1 stores Simpleval as the value, and deeper nodes
        ' end up with classtext as their class text before save runs.
        If SelectedNode.Level = 1 Then
            SelectedNode.NodeValue = Simpleval.Text
            save()
        ElseIf SelectedNode.Level > 1 Then
            SelectedNode.ClassText = ClassName.Text
            SelectedNode.ClassText = classtext.Text
            save()

        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Rebuilds the fingerprint of the item containing SelectedNode from the current tree and
    ''' writes it with WinAPI.SaveFingerPrint. It climbs to the item node to get its index, walks
    ''' the descendants to copy field and control values, then picks the target folder while keeping
    ''' the original file name.
    ''' </summary>
    Private Sub save()
        On Error Resume Next
        Dim MainTreeNodeEx As TreeNodeEx = Nothing
        Dim FilePathNode As TreeNodeEx = Nothing
        Dim PriorityNode As TreeNodeEx = Nothing
        Dim counter As Integer = 0
        Dim positions As Integer = -1
        Dim positions2 As Integer = -1
        Dim file As String = ""
        Dim path As String = ""
        ' User data folder: the target for active data when user-based saving is on, and the last
        ' fallback folder otherwise.
        Dim forcedTrimmedSaveDir As String = PlainHelper.UserDataPath()
        Dim ForceSaveUser As String = ""
        If (SelectedNode Is Nothing) Then
        ElseIf SelectedNode.Level > 0 Then
            If Err.Number = 0 Then
                MainTreeNodeEx = SelectedNode
                counter = MainTreeNodeEx.Level
                ' Climbs one parent per level. At the top-level node whose Tag equals its
                ' NodeValue as an integer, that Tag becomes the index into Items2Monitor; a
                ' selected control node at level 2 takes two steps.
                While counter >= 1
                    If MainTreeNodeEx.Parent.Level > -1 Then
                        MainTreeNodeEx = MainTreeNodeEx.Parent
                        Err.Clear()
                        If (MainTreeNodeEx.Level = 0) And (MainTreeNodeEx.Tag = CInt(MainTreeNodeEx.NodeValue)) Then
                            positions = CInt(MainTreeNodeEx.Tag)
                        End If

                    Else
                        Exit While
                    End If
                    counter -= 1
                End While
            End If
        End If
        If positions > -1 Then
            Dim ItemFingerPrintTMP As ItemFingerPrint = Items2Monitor(positions)
            ' Nothing is saved unless the item's current data file exists.
            If Not (ItemFingerPrintTMP.DataFilePath = "") Then
                If IO.File.Exists(ItemFingerPrintTMP.DataFilePath) Then
                    If Err.Number = 0 Then
                        counter = 1
                        ' Depth-first walk of the item: it descends into the first child where
                        ' there is one and otherwise moves to the next sibling, stopping at a leaf
                        ' with no next sibling. From the top it visits Comment, Question and the
                        ' other fields, then enters Controls and runs through its entries. The
                        ' 100-step limit bounds the loop.
                        While counter <= 100
                            If ((MainTreeNodeEx.FirstNode Is Nothing) And Not (MainTreeNodeEx.Level = 0)) Then
                                If (MainTreeNodeEx.NextNode Is Nothing) Then
                                    Exit While
                                End If
                                MainTreeNodeEx = MainTreeNodeEx.NextNode
                            Else
                                MainTreeNodeEx = MainTreeNodeEx.FirstNode
                            End If
                            ' Level 1 nodes are fields matched by text or VariableName, ignoring
                            ' case. Control Position and the Controls node match nothing and are
                            ' skipped.
                            If (MainTreeNodeEx.Level = 1) Then
                                If LCase(MainTreeNodeEx.Text) = "comment" Or LCase(MainTreeNodeEx.VariableName) = "comment" Then
                                    ItemFingerPrintTMP.Comment = MainTreeNodeEx.NodeValue
                                End If
                                If LCase(MainTreeNodeEx.Text) = "question" Or LCase(MainTreeNodeEx.VariableName) = "question" Then
                                    ItemFingerPrintTMP.Question = MainTreeNodeEx.NodeValue
                                End If
                                If LCase(MainTreeNodeEx.Text) = "process priority" Or LCase(MainTreeNodeEx.VariableName) = "process priority" Then
                                    ' An empty priority is stored as 0. Text that is not a number
                                    ' makes CInt fail, and the old priority is kept.
                                    If Trim(MainTreeNodeEx.NodeValue) = "" Then
                                        MainTreeNodeEx.NodeValue = "0"
                                    End If
                                    Err.Clear()
                                    If Not (CInt(MainTreeNodeEx.NodeValue) = 98761) Then
                                        If Err.Number = 0 Then
                                            ItemFingerPrintTMP.Priority = CInt(MainTreeNodeEx.NodeValue)
                                        End If
                                    End If
                                End If
                                Err.Clear()
                                If LCase(MainTreeNodeEx.Text) = "process name" Or LCase(MainTreeNodeEx.VariableName) = "process name" Then
                                    ItemFingerPrintTMP.ProcessName = MainTreeNodeEx.NodeValue
                                End If
                                ' The XML Path node is remembered so its value can be updated
                                ' below if the file ends up in another folder.
                                If LCase(MainTreeNodeEx.Text) = "xml path" Or LCase(MainTreeNodeEx.VariableName) = "xml path" Then
                                    ItemFingerPrintTMP.DataFilePath = MainTreeNodeEx.NodeValue
                                    FilePathNode = MainTreeNodeEx
                                End If
                                If LCase(MainTreeNodeEx.Text) = "is button" Or LCase(MainTreeNodeEx.VariableName) = "is button" Then
                                    Err.Clear()
                                    ' CBool fails for text that is not a boolean, which leaves
                                    ' isButton unchanged.
                                    If CBool(MainTreeNodeEx.NodeValue) = True Or CBool(MainTreeNodeEx.NodeValue) = False Then
                                        If Err.Number = 0 Then
                                            ItemFingerPrintTMP.isButton = CBool(MainTreeNodeEx.NodeValue)
                                        End If
                                    End If
                                End If
                            Else
                                ' Control nodes carry names like ControlItem:2, so the part after
                                ' the colon, here 2, is the ItemPath index. A name without a colon
                                ' raises an error and the node is skipped.
                                positions2 = -1
                                Err.Clear()
                                positions2 = Trim(Split(MainTreeNodeEx.VariableName, ":")(1))
                                If ((Err.Number = 0) And (positions2 > -1)) Then
                                    Err.Clear()
                                    ' Where the ClassName or Text array of that entry is missing,
                                    ' reading its Length fails and the array is created with one
                                    ' slot before slot 0 is written.
                                    If ItemFingerPrintTMP.ItemPath(positions2).ClassName.Length > -1 Then
                                        If Not (Err.Number = 0) Then
                                            ReDim ItemFingerPrintTMP.ItemPath(positions2).ClassName(0)
                                        End If
                                    Else
                                        ReDim ItemFingerPrintTMP.ItemPath(positions2).ClassName(0)
                                    End If
                                    Err.Clear()
                                    If ItemFingerPrintTMP.ItemPath(positions2).Text.Length > -1 Then
                                        If Not (Err.Number = 0) Then
                                            ReDim ItemFingerPrintTMP.ItemPath(positions2).Text(0)
                                        End If
                                    Else
                                        ReDim ItemFingerPrintTMP.ItemPath(positions2).Text(0)
                                    End If

                                    ItemFingerPrintTMP.ItemPath(positions2).ClassName(0) = MainTreeNodeEx.ClassName
                                    ItemFingerPrintTMP.ItemPath(positions2).Text(0) = MainTreeNodeEx.ClassText

                                End If
                            End If
                            counter += 1
                        End While
                        ' Splits the old path at the last backslash: D:\x\item.xml gives file
                        ' item.xml and path D:\x\ with its trailing backslash.
                        file = Split(ItemFingerPrintTMP.DataFilePath, "\")(UBound(Split(ItemFingerPrintTMP.DataFilePath, "\")))
                        path = Microsoft.VisualBasic.Left(ItemFingerPrintTMP.DataFilePath, Len(ItemFingerPrintTMP.DataFilePath) - Len(file))

                        ' A forced folder that no longer exists, or an original folder that is
                        ' gone, is reset to empty. A valid forced folder then replaces the
                        ' original.
                        If Not (Trim(forcedSaveDir) = "") Then
                            Err.Clear()
                            If Not (IO.Directory.Exists(forcedSaveDir)) Then
                                forcedSaveDir = ""
                            End If
                        End If
                        If Not (Trim(path) = "") Then
                            Err.Clear()
                            If Not (IO.Directory.Exists(path)) Then path = ""
                        End If
                        If Not (forcedSaveDir = "") Then
                            path = forcedSaveDir
                        End If

                        Err.Clear()
                        ' SaveUserBased is read from HKLM and then HKCU. A hive holding neither 0
                        ' nor 1 is written as 1 and turns user-based saving on, so only an
                        ' explicit 0 in HKLM followed by an explicit 0 in HKCU keeps it off.
                        If SaveUserBased = False Then
                            ForceSaveUser = ""
                            ForceSaveUser = PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSO\SaveUserBased", True, False)
                            If Not (ForceSaveUser = "1") And Not (ForceSaveUser = "0") Then ForceSaveUser = ""
                            If Trim(ForceSaveUser) = "" Then
                                ForceSaveUser = "1"
                                SaveUserBased = True
                                PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSO\SaveUserBased", True, False) = ForceSaveUser
                            End If
                            If Not (ForceSaveUser = "1") And Not (ForceSaveUser = "0") Then ForceSaveUser = ""
                            If ForceSaveUser = "1" Then SaveUserBased = True
                        End If
                        If SaveUserBased = False Then
                            ForceSaveUser = PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\SSO\SaveUserBased", True, False)
                            If Not (ForceSaveUser = "1") And Not (ForceSaveUser = "0") Then ForceSaveUser = ""
                            If Trim(ForceSaveUser) = "" Then
                                ForceSaveUser = "1"
                                SaveUserBased = True
                                PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\SSO\SaveUserBased", True, False) = ForceSaveUser
                            End If
                            If ForceSaveUser = "1" Then SaveUserBased = True
                        End If

                        Err.Clear()
                        ' Without a forced folder, active data goes to the existing user data
                        ' folder when user-based saving is on.
                        If Trim(forcedSaveDir) = "" Then
                            If Not (UseTemplateFiles) Then
                                If Not (forcedTrimmedSaveDir = "") And SaveUserBased = True Then
                                    If IO.Directory.Exists(forcedTrimmedSaveDir) Then
                                        If Err.Number = 0 Then
                                            forcedSaveDir = forcedTrimmedSaveDir
                                            path = forcedTrimmedSaveDir
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' If every other choice left the path empty, the user data folder is used.
                        If path = "" Then
                            path = forcedTrimmedSaveDir
                        End If
                        ' The folder must exist. A trailing backslash is added and the file name
                        ' joined, so item.xml saved to D:\y becomes D:\y\item.xml.
                        If Not (path = "") Then
                            If IO.Directory.Exists(path) Then
                                If Err.Number = 0 Then
                                    If Not (Microsoft.VisualBasic.Right(path, 1) = "\") Then path &= "\"
                                    ItemFingerPrintTMP.DataFilePath = path & file
                                    If (FilePathNode Is Nothing) Then
                                    Else
                                        ' The XML Path node is updated only when its value already
                                        ' contains the file name and differs from the new full
                                        ' path, so the tree shows where the file was written.
                                        If InStr(LCase(Trim(FilePathNode.NodeValue)), LCase(Trim(file))) > 0 Then
                                            If Not (LCase(Trim(FilePathNode.NodeValue)) = LCase(Trim(path & file))) Then
                                                FilePathNode.NodeValue = path & file
                                                FilePathNode.FilePath = path & file
                                            End If
                                        End If
                                    End If
                                    If (PriorityNode Is Nothing) Then
                                    Else
                                        If InStr(LCase(Trim(PriorityNode.FilePath)), LCase(Trim(file))) > 0 Then
                                            If Not (LCase(Trim(PriorityNode.FilePath)) = LCase(Trim(path & file))) Then
                                                PriorityNode.FilePath = path & file
                                            End If
                                        End If
                                    End If

                                    ' Writes the rebuilt fingerprint to the chosen folder under
                                    ' its original file name.
                                    WinAPI.SaveFingerPrint(ItemFingerPrintTMP, path & file)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' Cleared after every save, so a folder chosen by SaveToOtherMode applies to that one save only.
        forcedSaveDir = ""
        Err.Clear()
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        On Error Resume Next
        If AfterSelectLock = False Then
            SelectedNode.NodeValue = ComboBox1.Items(ComboBox1.SelectedIndex)
            ' Save takes the hidden text box, so it must hold the choice too.
            Simpleval.Text = SelectedNode.NodeValue
        End If
        Err.Clear()
    End Sub


    ''' <summary>
    ''' Same write-back as the index handler, for the value-changed event; AfterSelectLock blocks
    ''' both while a node is being loaded.
    ''' </summary>
    Private Sub ComboBox1_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedValueChanged
        On Error Resume Next
        If AfterSelectLock = False Then
            SelectedNode.NodeValue = ComboBox1.Items(ComboBox1.SelectedIndex)
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Opens the template creator with this form as owner, then rebuilds the tree in the current
    ''' mode so new templates appear.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        On Error Resume Next
        WinAPI.ShowTemplateCreator(Me)
        TreeViewEx1.Refresh()
        FillTreeView(UseTemplateFiles)
        TreeViewEx1.Refresh()
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Switches between template mode and active data mode, updates captions and tooltips to match,
    ''' and reloads the tree. Button4 stays disabled while the switch runs.
    ''' </summary>
    Private Sub Button4Click()
        On Error Resume Next
        Dim Regvalue As String = ""

        Button4.Enabled = False
        If UseTemplateFiles Then

            ' On entering active data mode, DisableSaveAsTemplate is read from HKLM. A missing or
            ' invalid value is written as 0, and a 1 hides both save-as-template buttons.
            Regvalue = Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSO\DisableSaveAsTemplate", True, False))
            If Not (Regvalue = "1") And Not (Regvalue = "0") Then Regvalue = ""
            If Regvalue = "" Then
                Regvalue = "0"
                PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSO\DisableSaveAsTemplate", True, False) = Regvalue
            End If
            If Regvalue = "1" Then
                Button5.Visible = False
                Button6.Visible = False
            End If

            UseTemplateFiles = False
            Button4.Text = PlainHelper.Translate("Use template files")
            Me.Text = PlainHelper.Translate("Selravio SSO Data Editor")
            Button5.Text = PlainHelper.Translate("Save as template")
            Button6.Text = PlainHelper.Translate("Save as template")
            ToolTip1.SetToolTip(Button4, PlainHelper.Translate("Currently you are editing active data. To switch to template data please click here"))
        Else
            ' Returning to templates always shows Button5 and Button6 again.
            UseTemplateFiles = True
            Button4.Text = PlainHelper.Translate("Use data files")
            Me.Text = PlainHelper.Translate("Selravio SSO Template Editor")
            Button5.Visible = True
            Button5.Text = PlainHelper.Translate("Save as active")
            Button6.Visible = True
            Button6.Text = PlainHelper.Translate("Save as active")
            ToolTip1.SetToolTip(Button4, PlainHelper.Translate("Currently you are editing templates. To switch to active data please click here"))
        End If
        ' Both edit groups are disabled because the rebuild discards the selected node.
        GroupBox1.Enabled = False
        GroupBox2.Enabled = False
        FillTreeView(UseTemplateFiles)

        Button4.Enabled = True
        Err.Clear()
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        On Error Resume Next
        Button4Click()
        Err.Clear()
    End Sub


    ''' <summary>
    ''' Applies the chosen process as ProcessFilter and rebuilds the tree, but only when it differs
    ''' from the current filter. Changes during FillTreeView are ignored through the lock.
    ''' </summary>
    Private Sub ComboBox3_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox3.SelectedIndexChanged
        On Error Resume Next
        Dim SelProcess As String = ""
        If FillTreeViewLock = True Then Exit Sub
        SelProcess = ComboBox3.Items(ComboBox3.SelectedIndex)
        If Not (SelProcess = "") Then
            If Not (ProcessFilter = SelProcess) And Not (SelProcess = "") Then
                ProcessFilter = SelProcess
                FillTreeView(UseTemplateFiles)
            End If
        End If

        Err.Clear()
    End Sub

    Private Sub Button5_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button5.Click
        On Error Resume Next
        SaveToOtherMode(sender, e)
        Err.Clear()
    End Sub

    Private Sub Button6_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button6.Click
        On Error Resume Next
        SaveToOtherMode(sender, e)
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Saves the selected item into the other mode's folder: the template folder while editing
    ''' active data, the data folder while editing templates. Both folders must be known; a trailing
    ''' backslash is added before ButtonClick runs save. Afterwards the mode is toggled through
    ''' Button4_Click whether or not anything was saved.
    ''' </summary>
    Private Sub SaveToOtherMode(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error Resume Next
        If Not (WinAPI.TemplatePath = "") And Not (WinAPI.SSODataPath = "") Then
            If Not (UseTemplateFiles) Then
                forcedSaveDir = WinAPI.TemplatePath
            Else
                forcedSaveDir = WinAPI.SSODataPath
            End If
            If Not (forcedSaveDir = "") Then
                If Not (Microsoft.VisualBasic.Right(forcedSaveDir, 1) = "\") Then forcedSaveDir &= "\"
                ButtonClick(sender, e)
            End If
        End If
        forcedSaveDir = ""
        Button4_Click(sender, e)
        Err.Clear()
    End Sub

    ''' <summary>
    ''' The lock stops the settings save from re-entering this handler. The position is saved on
    ''' every move and read back in Editor_Load.
    ''' </summary>
    Private Sub Editor_Move(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Move
        On Error Resume Next
        If Editor_MoveLock = True Then Exit Sub
        Editor_MoveLock = True


        My.Settings.EditorLocation = Me.Location
        My.Settings.Save()
        Editor_MoveLock = False
        Err.Clear()
    End Sub

    ''' <summary>
    ''' On a right-click over a top-level item node, or over empty space while one is selected,
    ''' shows the delete menu. The menu appears only if the item's file lies under the user config
    ''' folder or node deletion is allowed by setting.
    ''' </summary>
    Private Sub TreeViewEx1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TreeViewEx1.MouseUp
        On Error Resume Next
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Dim point As New Point(e.X, e.Y)
            Dim nodeUnderMouse As TreeNodeEx = TreeViewEx1.GetNodeAt(point)
            Dim actualnode As TreeNodeEx = TreeViewEx1.SelectedNode
            Dim configpath As String = ""

            If nodeUnderMouse Is Nothing Then nodeUnderMouse = actualnode
            Err.Clear()
            If (nodeUnderMouse.Level = 0) Then
                If Not (Err.Number = 0) Then Exit Sub
                ' The config folder falls back to the user data folder and then to the writable
                ' application folder. The first one found is also stored as UserConfigPath if that
                ' was empty.
                configpath = PlainHelper.UserConfigPath
                If configpath = "" Then
                    configpath = PlainHelper.UserDataPath()
                    If Not (configpath = "") And PlainHelper.UserConfigPath = "" Then
                        PlainHelper.UserConfigPath = configpath
                    End If
                End If
                If configpath = "" Then
                    configpath = PlainHelper.WriteableApplicationPath
                    If Not (configpath = "") And PlainHelper.UserConfigPath = "" Then
                        PlainHelper.UserConfigPath = configpath
                    End If
                    If configpath = "" Then
                        configpath = PlainHelper.UserConfigPath
                    End If
                End If
                If Not (configpath = "") Then
                    ' The test is a case-insensitive substring match of the folder within the
                    ' node's file path; the setting is read only for files outside it.
                    If InStr(LCase(nodeUnderMouse.FilePath), LCase(configpath)) = 0 Then
                        Err.Clear()
                        ReadAllowNodeDeletion()
                        Err.Clear()
                    End If

                    If InStr(LCase(nodeUnderMouse.FilePath), LCase(configpath)) > 0 Or (AllowNodeDeletion = "1") Then
                        node2delete = nodeUnderMouse
                        ContextMenuStrip1.Show(TreeViewEx1, point)
                        ' Restores the selection that was active before the click.
                        TreeViewEx1.SelectedNode = actualnode
                    End If
                End If
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Reads AllowNodeDeletion, accepting 1 from HKLM and 0 or 1 from HKCU; if neither gives a
    ''' value, 0 is written to both and cached. A cached 1 is kept on later calls, while a cached 0
    ''' is cleared and HKCU is read again.
    ''' </summary>
    Private Sub ReadAllowNodeDeletion()
        On Error Resume Next
        If AllowNodeDeletion = "" Then AllowNodeDeletion = Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSO\AllowNodeDeletion", False, False))
        If AllowNodeDeletion <> "1" Then AllowNodeDeletion = ""
        If AllowNodeDeletion = "" Then AllowNodeDeletion = Trim(PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\SSO\AllowNodeDeletion", False, False))
        If AllowNodeDeletion <> "1" And AllowNodeDeletion <> "0" Then AllowNodeDeletion = ""
        If AllowNodeDeletion = "" Then
            AllowNodeDeletion = "0"
            PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\SSO\AllowNodeDeletion", False, False) = AllowNodeDeletion
            PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSO\AllowNodeDeletion", False, False) = AllowNodeDeletion
        End If

        Err.Clear()
    End Sub
    ''' <summary>
    ''' Deletes the data file of the right-clicked item node after repeating the folder and setting
    ''' checks from TreeViewEx1_MouseUp, then rebuilds the tree. A node without a file path, or
    ''' whose file no longer exists, is ignored.
    ''' </summary>
    Private Sub DeleteNoteToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteNoteToolStripMenuItem.Click
        On Error Resume Next

        Dim configpath As String = PlainHelper.UserConfigPath
        If node2delete Is Nothing Then Exit Sub

        If Not (node2delete.FilePath = "") Then


            If configpath = "" Then
                configpath = PlainHelper.UserDataPath()
                If Not (configpath = "") And PlainHelper.UserConfigPath = "" Then
                    PlainHelper.UserConfigPath = configpath
                End If
            End If
            If configpath = "" Then
                configpath = PlainHelper.WriteableApplicationPath
                If Not (configpath = "") And PlainHelper.UserConfigPath = "" Then
                    PlainHelper.UserConfigPath = configpath
                End If
                If configpath = "" Then
                    configpath = PlainHelper.UserConfigPath
                End If
            End If
            If Not (configpath = "") Then


                If InStr(LCase(node2delete.FilePath), LCase(configpath)) = 0 Then
                    Err.Clear()
                    ReadAllowNodeDeletion()
                    Err.Clear()
                End If

                If InStr(LCase(node2delete.FilePath), LCase(configpath)) > 0 Or (AllowNodeDeletion = "1") Then
                    If IO.File.Exists(node2delete.FilePath) Then
                        If Err.Number = 0 Then
                            IO.File.Delete(node2delete.FilePath)
                            TreeViewEx1.Refresh()
                            FillTreeView(UseTemplateFiles)
                            TreeViewEx1.Refresh()
                        End If
                    End If
                End If
            End If
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Checked shows the password text in classtext; unchecked masks it with asterisks again.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        On Error Resume Next
        If CheckBox1.Checked Then
            classtext.PasswordChar = ""
        Else
            classtext.PasswordChar = "*"
        End If

        Err.Clear()
    End Sub

    ''' <summary>
    ''' Checks again that Simpleval names an existing file, hiding the button if not, and opens
    ''' Explorer on that file's folder.
    ''' </summary>
    Private Sub openfolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles openfolder.Click
        On Error Resume Next
        Dim tmppath As String = ""
        Err.Clear()
        If Not (Simpleval.Text = "") Then
            If IO.File.Exists(Simpleval.Text) Then
                If Err.Number = 0 Then
                    openfolder.Visible = True
                Else
                    openfolder.Visible = False
                End If
            Else
                openfolder.Visible = False
            End If
        Else
            openfolder.Visible = False
        End If
        If openfolder.Visible = True Then
            tmppath = IO.Path.GetDirectoryName(Simpleval.Text)
            If Not (tmppath = "") Then
                System.Diagnostics.Process.Start("explorer.exe", tmppath)
            End If

        End If

        Err.Clear()
    End Sub


End Class
End Namespace
