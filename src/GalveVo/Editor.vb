Namespace GalveVo
Public Class Editor
    ''' <summary>
    ''' Single helper object used for all data access. It loads the fingerprint lists, reports the
    ''' licence count, saves one fingerprint to a file and exposes the template and active data
    ''' directories.
    ''' </summary>
    Dim WinAPI As New EnumWindows.SelravioWindows
    ''' <summary>
    ''' Fingerprints shown in the tree. A top-level node's Tag is its index in this array, so save
    ''' relies on the tree and the array keeping the same order. fillItems2Monitor replaces the
    ''' array on every FillTreeView.
    ''' </summary>
    Dim Items2Monitor() As EnumWindows.SelravioWindows.ItemFingerPrint
    ''' <summary>
    ''' Set only by TreeViewEx1_AfterSelect. ButtonClick, save and the ComboBox1 handlers all write
    ''' through it, so they act on whatever node was selected last.
    ''' </summary>
    Dim SelectedNode As EnumWindows.TreeNodeEx = Nothing
    ''' <summary>
    ''' True while AfterSelect copies node values into the editors. The ComboBox1 change handlers
    ''' check it so that setting SelectedIndex programmatically does not write back into the node.
    ''' </summary>
    Dim AfterSelectLock As Boolean = False
    ''' <summary>
    ''' True means template mode and False means active data. Button4Click toggles it. save only
    ''' redirects to the user data directory when it is False.
    ''' </summary>
    Dim UseTemplateFiles As Boolean = True
    ''' <summary>
    ''' Never placed on the form. It collects every process name seen by FillTreeView, and ComboBox3
    ''' is rebuilt from it without duplicates.
    ''' </summary>
    Dim filter As New ComboBox
    ''' <summary>
    ''' Reentry guard for FillTreeView. ComboBox3_SelectedIndexChanged also checks it, so the index
    ''' changes caused by refilling ComboBox3 do not start another fill.
    ''' </summary>
    Dim FillTreeViewLock As Boolean = False
    ''' <summary>
    ''' Empty means no filtering. ComboBox3 sets it, and fillItems2Monitor keeps only fingerprints
    ''' whose ProcessName equals it exactly.
    ''' </summary>
    Dim ProcessFilter As String = ""
    ''' <summary>
    ''' One-shot target directory for save. SaveToOtherMode sets it, save may set it to the user
    ''' data path, and save always clears it at Exitsub.
    ''' </summary>
    Dim forcedSaveDir As String = ""
    ''' <summary>
    ''' Starts at -1 as "not read yet". Any value below 1 makes fillItems2Monitor cap the list at
    ''' four fingerprints.
    ''' </summary>
    Dim Licenses As Integer = -1
    Private Sub Editor_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
        Dim Regvalue As String = ""

        ' StartPosition must be Manual before Location is assigned, otherwise the saved position
        ' would be overridden by the default placement.
        Me.StartPosition = FormStartPosition.Manual
        My.Settings.Reload()
        Me.Location = My.Settings.EditorLocation

        Err.Clear()

        Regvalue = ""
        ' Only the exact value "1" disables templates, and anything else is treated as unset. HKCU
        ' is consulted only when HKLM is not "1", so the machine setting wins.
        Regvalue = Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSO\DisableTemplates", True, False))

        If Regvalue <> "1" Then
            Regvalue = ""
        End If

        If Regvalue = "" Then
            Regvalue = Trim(PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\SSO\DisableTemplates", True, False))

            If Regvalue <> "1" Then
                Regvalue = ""
            End If
        End If
        ' When neither hive says "1", both values are written as "0", so the setting is present in
        ' the registry from then on.
        If Regvalue = "" Then
            PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSO\DisableTemplates", True, False) = "0"
            PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\SSO\DisableTemplates", True, False) = "0"
        End If
        ' NoTemplates is acted on at the end of Load, after the first fill, by forcing active-data
        ' mode.
        If Regvalue = "1" Then
            NoTemplates = True
            UseTemplateFiles = False
        End If

        filter.Items.Clear()
        filter.Sorted = False
        ' The translated "none" is always the first filter entry. Choosing it sets ProcessFilter
        ' to a name no process matches, so fillItems2Monitor finds nothing to keep and shows the
        ' full list.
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
        CheckBox1.Text = PlainHelper.Translate("Unmask Password")
        CheckBox1.Visible = False

        ' The Save buttons stay disabled until AfterSelect picks an editable node.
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

        ComboBox1.Visible = False
        ComboBox2.Visible = False

        GroupBox1.Enabled = False
        GroupBox1.Visible = True
        GroupBox2.Enabled = False
        GroupBox2.Visible = False
        GroupBox3.Enabled = True
        GroupBox3.Visible = True


        ' Vertical layout: GroupBox3 aligns with the tree top and GroupBox1 sits 20 px below it.
        ' GroupBox1 fills the remaining height minus Button3 and two 20 px gaps, for example a
        ' tree of 400, GroupBox3 of 60 and Button3 of 30 gives 400-60-20-30-20 = 270.
        GroupBox3.Top = TreeViewEx1.Top
        GroupBox1.Top = GroupBox3.Top + GroupBox3.Height + 20
        GroupBox1.Height = TreeViewEx1.Height - GroupBox3.Height - 20 - Button3.Height - 20

        ' GroupBox2 lies exactly over GroupBox1. AfterSelect shows one or the other depending on
        ' the node level.
        GroupBox2.Left = GroupBox1.Left
        GroupBox2.Top = GroupBox1.Top
        GroupBox2.Height = GroupBox1.Height
        GroupBox2.Width = GroupBox1.Width

        ClassName.Left = Simpleval.Left
        ClassName.Top = Simpleval.Top
        ClassName.Height = Simpleval.Height
        ClassName.Width = Simpleval.Width

        ' ComboBox1 takes Simpleval's place for the true/false "Is Button" choice. ComboBox2 is
        ' positioned over classtext but stays hidden.
        ComboBox1.Left = Simpleval.Left
        ComboBox2.Left = classtext.Left
        ComboBox1.Top = Simpleval.Top
        ComboBox2.Top = classtext.Top
        ComboBox1.Width = Simpleval.Width
        ComboBox2.Width = classtext.Width

        Label2.Left = Label1.Left
        Label2.Top = Label1.Top
        Label2.Height = Label1.Height
        Label2.Width = Label1.Width

        ' Button1 copies Button2's bounds so each group box shows its Save button in the same
        ' spot.
        Button1.Left = Button2.Left
        Button1.Height = Button2.Height
        Button1.Width = Button2.Width
        Button1.Top = Button2.Top

        Button5.Top = Button2.Top

        openfolder.Width = Button1.Width
        ' openfolder is right-aligned under Simpleval and dropped 1.5 field heights below its top.
        ' With a top of 20 and a height of 20 it lands at 50.
        openfolder.Left = Simpleval.Left + Simpleval.Width - openfolder.Width
        openfolder.Top = Simpleval.Top + (Simpleval.Height * 1.5)
        openfolder.Visible = False


        Button6.Left = Button5.Left
        Button6.Height = Button5.Height
        Button6.Width = Button5.Width
        Button6.Top = Button5.Top

        ' The licence count is read before the first fill so fillItems2Monitor can apply the
        ' four-item cap.
        Licenses = WinAPI.LicensedHighestCount

        TreeViewEx1.Refresh()
        ' The first fill uses the current mode. If the tree comes back empty, Button4_Click
        ' switches mode and refills. A second empty result toggles again, so with both lists empty
        ' the form ends in the mode it started in.
        FillTreeView(UseTemplateFiles)

        If TreeViewEx1.Nodes.Count = 0 Then
            Button4_Click(sender, e)
        End If

        If TreeViewEx1.Nodes.Count = 0 Then
            Button4_Click(sender, e)
        End If

        Err.Clear()
        Regvalue = ""
        ' Same "1"-only check for hiding the template creator button. HKLM is read first and HKCU
        ' is the fallback, and the missing value is written as "0" to both hives.
        Regvalue = Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSO\DisableTemplateCreator", True, False))

        If Regvalue <> "1" Then
            Regvalue = ""
        End If
        If Regvalue = "" Then
            Regvalue = Trim(PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\SSO\DisableTemplateCreator", True, False))
        End If

        If Regvalue <> "1" Then
            Regvalue = ""
        End If

        If Regvalue = "" Then
            PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSO\DisableTemplateCreator", True, False) = "0"
            PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\SSO\DisableTemplateCreator", True, False) = "0"
        End If

        If Regvalue = "1" Then
            Button3.Visible = False
        End If

        ' UseTemplateFiles is forced to True so that Button4Click flips it to False and loads
        ' active data. The mode and cross-save buttons are then hidden, so the user cannot reach
        ' templates.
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
    ''' Rebuilds the whole tree from a fresh fingerprint load. Each fingerprint becomes a level-0
    ''' node with fixed level-1 property nodes and a "Controls" node holding one level-2 node per
    ''' control-chain entry. ComboBox3 is then rebuilt from the accumulated process names.
    ''' </summary>
    Private Sub FillTreeView(Optional ByVal UseTemplates As Boolean = True)
        On Error Resume Next
        If FillTreeViewLock = False Then FillTreeViewLock = True Else Exit Sub
        TreeViewEx1.Nodes.Clear()
        Dim ItemExists As Boolean = False
        Dim Nodes() As EnumWindows.TreeNodeEx = Nothing
        Dim Node As EnumWindows.TreeNodeEx = Nothing
        Dim NodeA As EnumWindows.TreeNodeEx = Nothing
        Dim NodeI As EnumWindows.TreeNodeEx = Nothing
        Dim NodeC As EnumWindows.TreeNodeEx = Nothing
        Dim NodeB As EnumWindows.TreeNodeEx = Nothing
        Dim NodeP As EnumWindows.TreeNodeEx = Nothing
        Dim FilterSelIndex As Integer = -1
        Dim NodeCI As EnumWindows.TreeNodeEx = Nothing
        Dim NodePA As EnumWindows.TreeNodeEx = Nothing
        Dim NodePS As EnumWindows.TreeNodeEx = Nothing

        Dim Item As New EnumWindows.SelravioWindows.ItemID

        Dim Count As Integer = 0
        Dim CountItem As Integer = 0

        Dim ItemName As String = ""

        ' BeginUpdate and disabling the tree suppress repainting and user clicks while nodes are
        ' cleared and re-added.
        TreeViewEx1.BeginUpdate()
        TreeViewEx1.Enabled = False
        fillItems2Monitor(UseTemplates)

        Err.Clear()
        ' An empty list, a blank first process name or an error reading the array jumps to done
        ' and leaves the tree empty. The filter combo is still rebuilt in that case.
        If Items2Monitor.Length <= 0 Then
            GoTo done
        End If

        If Items2Monitor(0).ProcessName = "" Then GoTo done

        If Err.Number <> 0 Then
            GoTo done
        End If

        ' Nodes only gives the For Each one pass per fingerprint. Count is the real index into
        ' Items2Monitor and becomes each top node's Tag.
        ReDim Nodes(UBound(Items2Monitor))

        For Each Node In Nodes

            ItemName = Trim(Items2Monitor(Count).Comment)

            ' With no comment the label falls back to process and first class. For example,
            ' process "app.exe" with class "Edit" gives "app.exe/Edit".
            If ItemName = "" Then
                ItemName = Trim(Items2Monitor(Count).ProcessName) & "/" & Trim(Items2Monitor(Count).ItemPath(0).ClassName(0))
            End If
            Node = Nothing
            ' The index is passed as the node value as well as set as Tag. save recognises a top
            ' node by checking that Tag equals CInt(NodeValue).
            Node = New EnumWindows.TreeNodeEx(ItemName, Count)
            Node.Tag = Count
            Node.ToolTipText = PlainHelper.Translate("Every node represents one text field or button")
            Node.FilePath = Trim(Items2Monitor(Count).DataFilePath)

            NodeA = Nothing
            ' Level-1 nodes carry the same string in Text and VariableName. save matches on either
            ' one case-insensitively, so renaming one still lets the other match.
            NodeA = New EnumWindows.TreeNodeEx("Comment", Trim(Items2Monitor(Count).Comment))
            NodeA.VariableName = "Comment"
            NodeA.ToolTipText = PlainHelper.Translate("Comment")
            Node.Nodes.Add(NodeA)

            NodeA = Nothing
            NodeA = New EnumWindows.TreeNodeEx("Question", Trim(Items2Monitor(Count).Question))
            NodeA.VariableName = "Question"
            NodeA.ToolTipText = PlainHelper.Translate("If a value is not set Selravio will ask on first use for the value. Please define the text for the dialog here.")
            Node.Nodes.Add(NodeA)

            NodeI = Nothing
            NodeI = New EnumWindows.TreeNodeEx("Process Name", Trim(Items2Monitor(Count).ProcessName))
            NodeI.VariableName = "Process Name"
            NodeI.ToolTipText = PlainHelper.Translate("Name of process to trigger this event")
            ' Duplicates are allowed here and dropped when ComboBox3 is rebuilt. filter is cleared
            ' only in Editor_Load, so names accumulate across refills.
            filter.Items.Add(Trim(Items2Monitor(Count).ProcessName))
            Node.Nodes.Add(NodeI)

            NodeC = Nothing
            NodeC = New EnumWindows.TreeNodeEx("XML Path", Trim(Items2Monitor(Count).DataFilePath))
            NodeC.VariableName = "XML Path"
            NodeC.ToolTipText = PlainHelper.Translate("Path of data file")
            Node.Nodes.Add(NodeC)

            NodeB = Nothing
            NodeB = New EnumWindows.TreeNodeEx("Is Button", Trim(Items2Monitor(Count).isButton))
            NodeB.VariableName = "Is Button"
            NodeB.ToolTipText = PlainHelper.Translate("Defines if control is a button or not. Usually should not be changed")
            Node.Nodes.Add(NodeB)

            NodePA = Nothing
            NodePA = New EnumWindows.TreeNodeEx("Process Priority", Trim(Items2Monitor(Count).Priority))
            NodePA.VariableName = "Process Priority"
            NodePA.ToolTipText = PlainHelper.Translate("Priority from 0 to 100. Defines in which order the events are called. Button priorities should be higher that text field priorities")
            Node.Nodes.Add(NodePA)

            NodeP = Nothing
            ' Shown only, never saved. It has no VariableName and its Text matches none of save's
            ' cases. Example text: "T: 10, L:20, W:100, H:25".
            NodeP = New EnumWindows.TreeNodeEx("Control Position", "T: " & Trim(Items2Monitor(Count).Top) & ", L:" & Trim(Items2Monitor(Count).Left) & ", W:" & Trim(Items2Monitor(Count).Width) & ", H:" & Trim(Items2Monitor(Count).Height))
            NodeP.ToolTipText = PlainHelper.Translate("Position of the control. Must not be changed!")
            Node.Nodes.Add(NodeP)

            NodeCI = Nothing
            ' Container at level 1. Its children are the level-2 chain nodes that save writes back
            ' into ItemPath.
            NodeCI = New EnumWindows.TreeNodeEx("Controls", "")
            NodeCI.ToolTipText = PlainHelper.Translate("Control Chain")

            CountItem = 0

            For Each Item In Items2Monitor(Count).ItemPath
                Dim NodePath As String = ""
                Dim NodeTypeInfo As String = ""
                ' Index 0 is labelled as the form field and the last index as the process item,
                ' while middle entries show only their number. A three-entry chain gives "0 -
                ' Control Item", "1", "2 - Process Item". A one-entry chain takes the index-0
                ' label.
                If CountItem = 0 Then
                    NodePath = "0 - Control Item"
                    NodeTypeInfo = PlainHelper.Translate("Define here the content of your form field")
                ElseIf CountItem = UBound(Items2Monitor(Count).ItemPath) Then
                    NodePath = UBound(Items2Monitor(Count).ItemPath) & " - Process Item"
                    NodeTypeInfo = PlainHelper.Translate("Change or delete value if event is not triggert. The class should not be changed")
                Else
                    NodePath = CountItem
                    NodeTypeInfo = PlainHelper.Translate("Change or delete value if event is not triggert. The class should not be changed")
                End If

                NodePS = Nothing
                ' Only the first ClassName and Text element of each chain entry is shown, and only
                ' that element is written back by save.
                NodePS = New EnumWindows.TreeNodeEx(NodePath, Items2Monitor(Count).ItemPath(CountItem).ClassName(0), Items2Monitor(Count).ItemPath(CountItem).Text(0), CountItem)

                If CountItem = 0 Then
                    ' This marker lets AfterSelect mask only the form-value node of a password
                    ' item, not the rest of its chain.
                    NodePS.Tag = "isformvalue"
                End If

                ' save splits this on ":" to recover the ItemPath index. For example,
                ' "ControlItem:2" maps to index 2.
                NodePS.VariableName = "ControlItem:" & CountItem
                NodePS.ToolTipText = NodeTypeInfo

                If Items2Monitor(Count).isPassword Then
                    NodePS.isPassword = True
                End If

                NodeCI.Nodes.Add(NodePS)
                CountItem += 1
            Next
            Node.Nodes.Add(NodeCI)
            TreeViewEx1.Nodes.Add(Node)
            Count += 1

        Next
done:
        TreeViewEx1.Enabled = True

        ' Distinct names keep their first-occurrence order, and filter only ever grows at the end.
        ' That keeps the restored index pointing at the same name.
        FilterSelIndex = ComboBox3.SelectedIndex
        ComboBox3.Items.Clear()
        Err.Clear()
        If filter.Items.Count > 0 Then
        Else
            GoTo done2
        End If

        If Err.Number <> 0 Then
            GoTo done2
        End If
        ItemExists = False
        For Each item2f As Object In filter.Items
            ItemExists = False
            Err.Clear()
            If ComboBox3.Items.Count > 0 Then
                If Err.Number <> 0 Then GoTo Filter_readd
                For Each item2f2 As Object In ComboBox3.Items
                    ' Duplicates are detected by comparing ToString values.
                    If item2f.ToString = item2f2.ToString Then ItemExists = True : Exit For
                Next
            End If
Filter_readd:
            If ItemExists = False Then ComboBox3.Items.Add(item2f)
        Next
        ' Restoring the index raises SelectedIndexChanged, which exits because FillTreeViewLock is
        ' still True.
        ComboBox3.SelectedIndex = FilterSelIndex

done2:
        ' The lock is released only after DoEvents. Any events processed during DoEvents still see
        ' the fill in progress.
        TreeViewEx1.EndUpdate()
        TreeViewEx1.Refresh()
        Application.DoEvents()
        FillTreeViewLock = False
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Reloads fingerprints through WinAPI, then picks the template or active list and applies the
    ''' licence cap and the process filter. The return value is WinAPI's own result. The flag is
    ''' raised only around the load call.
    ''' </summary>
    Private Function fillItems2Monitor(Optional ByVal UseTemplates As Boolean = True) As Boolean
        On Error Resume Next
        Dim NewItems() As EnumWindows.SelravioWindows.ItemFingerPrint = Nothing
        WinAPI.IgnoreHardCodedTemplates = True
        fillItems2Monitor = WinAPI.fillItems2Monitor(UseTemplates)
        WinAPI.IgnoreHardCodedTemplates = False

        If UseTemplates = True Then
            Items2Monitor = WinAPI.ItemsTemplates
        Else
            Items2Monitor = WinAPI.Items2Monitor
        End If
        ' Licenses is re-read while it stays below 1. With seven items and no licence, ReDim
        ' Preserve keeps indexes 0 to 3 and the message appears on every fill.
        If Licenses < 1 Then Licenses = WinAPI.LicensedHighestCount
        If Items2Monitor.Length > 4 Then
            If Licenses < 1 Then
                ReDim Preserve Items2Monitor(3)
                MsgBox(PlainHelper.Translate("Only 4 Items allowed in Free Edition of Selravio SSO!"), MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, PlainHelper.Translate("Licensing"))
            End If
        End If
        Dim NewCount As Integer
        ' The filter runs after the cap, so a capped list is filtered only within its first four
        ' items.
        If ProcessFilter <> "" Then
            For Each Item In Items2Monitor
                If Item.ProcessName <> "" Then
                    If Item.ProcessName = ProcessFilter Then
                        ReDim Preserve NewItems(NewCount)
                        NewItems(NewCount) = Item
                        NewCount += 1
                    End If
                End If
            Next
        End If
        ' When nothing matched, NewItems stays Nothing and the unfiltered list is kept. This is
        ' how the "none" entry shows everything.
        If NewItems Is Nothing Then
        Else
            Err.Clear()
            If NewItems.Length > -1 Then
                If NewItems(0).ProcessName <> "" Then
                    If Err.Number = 0 Then
                        Items2Monitor = NewItems
                    End If
                End If
            End If

        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' Loads the selected node into the editors. Level 0 disables editing, level 1 uses GroupBox1's
    ''' single value and level 2 uses GroupBox2's class name and text. Read-only, checkbox and
    ''' file-path handling is chosen from the node text.
    ''' </summary>
    Private Sub TreeViewEx1_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeViewEx1.AfterSelect
        On Error Resume Next
        Dim NodeA As EnumWindows.TreeNodeEx = e.Node
        Dim isReadOnly As Boolean = False
        Dim isCheckbox As Boolean = False
        Dim isFilepath As Boolean = False

        If AfterSelectLock Then Exit Sub
        ' The mask and the unmask checkbox are reset on every selection. Only a password item's
        ' form-value node turns them back on.
        openfolder.Visible = False
        CheckBox1.Visible = False
        classtext.PasswordChar = ""
        If NodeA.isPassword And CStr(NodeA.Tag) = "isformvalue" Then
            classtext.PasswordChar = "*"
            CheckBox1.Visible = True
        End If
        ' The lock is set before the editors are filled, so ComboBox1's index assignment below
        ' does not write back into the node.
        AfterSelectLock = True
        Simpleval.Text = NodeA.NodeValue
        ClassName.Text = NodeA.ClassName
        classtext.Text = NodeA.ClassText
        isFilepath = False
        ' The cross-save buttons become enabled on any selection, including read-only nodes where
        ' the Save buttons stay off.
        Button5.Enabled = True
        Button6.Enabled = True

        If NodeA.Level < 1 Then
            GroupBox1.Enabled = False
            GroupBox2.Enabled = False
            GroupBox1.Text = ""
            GroupBox2.Text = ""
        Else
            GroupBox1.Text = NodeA.Text
            GroupBox2.Text = NodeA.Text
            If NodeA.Level < 2 Then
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
        SelectedNode = NodeA
        ' Read-only status comes from the node's display text. Process name, XML path and control
        ' position therefore cannot be saved through Button1 or Button2.
        If LCase(Trim(SelectedNode.Text)) = "process name" Then isReadOnly = True
        If LCase(Trim(SelectedNode.Text)) = "xml path" Then isReadOnly = True
        If LCase(Trim(SelectedNode.Text)) = "control position" Then isReadOnly = True
        If LCase(Trim(SelectedNode.Text)) = "is button" Then isCheckbox = True
        If LCase(Trim(SelectedNode.Text)) = "xml path" Then
            Err.Clear()
            If Not Simpleval.Text = "" Then
                ' openfolder appears only when the XML path names an existing file.
                If IO.File.Exists(Simpleval.Text) Then
                    If Err.Number = 0 Then
                        isFilepath = True
                        openfolder.Visible = True
                    End If
                End If
            End If
        End If
        Err.Clear()
        If isCheckbox Then
            ComboBox1.Items.Clear()
            ComboBox1.Items.Add(CStr(True))
            ComboBox1.Items.Add(CStr(False))
            Err.Clear()
            ' The value is compared case-insensitively with "true". "TRUE" selects index 0, and
            ' any other text, such as "yes", selects index 1 ("False").
            If LCase(Trim(SelectedNode.NodeValue)) = LCase(Trim(True)) Then ComboBox1.SelectedIndex = 0 Else ComboBox1.SelectedIndex = 1
            Simpleval.Visible = False
            ComboBox1.Visible = True
        Else
            Simpleval.Visible = True
            ComboBox1.Visible = False
        End If

        If isReadOnly Then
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
        ' Button1 and Button2 share one spot, one per group box, and both go through ButtonClick.
        ButtonClick(sender, e)
        Err.Clear()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        On Error Resume Next
        ButtonClick(sender, e)
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Copies the visible editor back into SelectedNode, relabels the top node when a comment
    ''' changes, then calls save for nodes below level 0. With no selection, or at level 0, nothing
    ''' is written to disk.
    ''' </summary>
    Private Sub ButtonClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        On Error Resume Next
        If SelectedNode Is Nothing Then
        ElseIf GroupBox1.Visible And GroupBox2.Visible = False Then
            SelectedNode.NodeValue = Simpleval.Text
        Else
            If GroupBox1.Visible = False And GroupBox2.Visible Then
                SelectedNode.ClassName = ClassName.Text
                SelectedNode.ClassText = classtext.Text
            End If
        End If
        ' GroupBox1.Text holds the selected node's text. A non-blank new comment becomes the
        ' parent fingerprint's label, for example "Login" replacing "app.exe/Edit".
        If LCase(Trim(GroupBox1.Text)) = "comment" Then
            If Not Trim(Simpleval.Text) = "" Then
                If SelectedNode.Parent.Level = 0 Then
                    SelectedNode.Parent.Text = Trim(Simpleval.Text)
                End If
            End If
        End If
        ' Level-1 nodes store Simpleval. Level-2 chain nodes store the text-box contents into
        ' their class fields before save rebuilds the fingerprint.
        If SelectedNode.Level = 1 Then
            SelectedNode.NodeValue = Simpleval.Text
            save()
        Else
            If SelectedNode.Level > 1 Then
                SelectedNode.ClassText = ClassName.Text
                SelectedNode.ClassText = classtext.Text
                save()
            End If
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Cached once True. After one save turns it on, the registry is not read again while the form
    ''' is open.
    ''' </summary>
    Private SaveUserBased As Boolean = False
    ''' <summary>
    ''' Finds the owning top node and its Items2Monitor entry, then walks that node's subtree and
    ''' writes each node's value into the entry. Next it chooses a directory from the forced,
    ''' original and user data paths and hands the result to WinAPI.SaveFingerPrint.
    ''' </summary>
    Private Sub save()
        On Error Resume Next
        Dim NodeA As EnumWindows.TreeNodeEx = Nothing
        Dim NodeF As EnumWindows.TreeNodeEx = Nothing
        Dim NodeT As EnumWindows.TreeNodeEx = Nothing
        Dim CP As Integer = 0
        Dim ProcessItemID As Integer = -1
        Dim ItemId As Integer = -1
        Dim DataFileName As String = ""
        Dim DataFileDir As String = ""
        Dim UserData As String = PlainHelper.UserDataPath
        Dim ForceSaveUser As String = ""
        Dim Item As EnumWindows.SelravioWindows.ItemFingerPrint

        If SelectedNode Is Nothing Then GoTo Exitsub
        If SelectedNode.Level > 0 Then

        Else
            GoTo Exitsub
        End If

        If Not Err.Number = 0 Then GoTo Exitsub

        NodeA = SelectedNode

        ' Climbs one parent per level to the top node. From a level-2 chain node that takes two
        ' steps: Controls, then the fingerprint node.
        For CP = NodeA.Level To 1 Step -1
            If NodeA.Parent.Level > -1 Then
                NodeA = NodeA.Parent
                Err.Clear()
                If NodeA.Level = 0 And NodeA.Tag = CInt(NodeA.NodeValue) Then
                    ProcessItemID = NodeA.Tag
                End If
            Else
                Exit For
            End If
        Next
        If ProcessItemID <= -1 Then
            GoTo Exitsub
        End If

        Item = Items2Monitor(ProcessItemID)
        ' Only fingerprints whose data file already exists are saved. Otherwise the method leaves
        ' without writing.
        If Item.DataFilePath = "" Then GoTo Exitsub
        If Not IO.File.Exists(Item.DataFilePath) Then GoTo Exitsub
        If Not Err.Number = 0 Then GoTo Exitsub

        ' Depth-first walk from the top node. FirstNode descends and a non-top leaf moves to
        ' NextNode, and the loop stops at a leaf with no next sibling. For a tree from
        ' FillTreeView the 100 steps cover the eight level-1 nodes plus up to 92 chain nodes.
        For CP = 1 To 100
            If NodeA.FirstNode Is Nothing And Not NodeA.Level = 0 Then
                If NodeA.NextNode Is Nothing Then
                    Exit For
                Else
                    NodeA = NodeA.NextNode
                End If
            Else
                NodeA = NodeA.FirstNode
            End If
            If NodeA.Level = 1 Then
                ' Level-1 nodes are matched by Text or VariableName, compared lower-case.
                If LCase(NodeA.Text) = "comment" Or LCase(NodeA.VariableName) = "comment" Then
                    Item.Comment = NodeA.NodeValue
                End If
                If LCase(NodeA.Text) = "question" Or LCase(NodeA.VariableName) = "question" Then
                    Item.Question = NodeA.NodeValue
                End If
                If LCase(NodeA.Text) = "process priority" Or LCase(NodeA.VariableName) = "process priority" Then
                    ' A blank priority is stored as 0. Text that CInt cannot convert raises an
                    ' error and leaves the previous priority in place.
                    If Trim(NodeA.NodeValue) = "" Then
                        NodeA.NodeValue = 0
                    End If
                    Err.Clear()
                    If CInt(NodeA.NodeValue) <> 98761 Then
                        If Err.Number = 0 Then
                            Item.Priority = CInt(NodeA.NodeValue)
                        End If
                    End If
                End If
                Err.Clear()
                If LCase(NodeA.Text) = "process name" Or LCase(NodeA.VariableName) = "process name" Then
                    Item.ProcessName = NodeA.NodeValue
                End If
                If LCase(NodeA.Text) = "xml path" Or LCase(NodeA.VariableName) = "xml path" Then
                    Item.DataFilePath = NodeA.NodeValue
                    ' NodeF remembers the XML Path node so its displayed value can be updated to
                    ' the final save path below.
                    NodeF = NodeA
                End If
                If LCase(NodeA.Text) = "is button" Or LCase(NodeA.VariableName) = "is button" Then
                    Err.Clear()
                    ' CBool raises on text other than a boolean, and the Err check then keeps the
                    ' previous isButton.
                    If CBool(NodeA.NodeValue) = True Or CBool(NodeA.NodeValue) = False Then
                        If Err.Number = 0 Then
                            Item.isButton = CBool(NodeA.NodeValue)
                        End If
                    End If
                End If
            Else
                ItemId = -1
                Err.Clear()
                ' Level-2 nodes take their ItemPath index from the part after ":" in VariableName.
                ' A missing or non-numeric part leaves ItemId at -1, and the node is skipped.
                ItemId = CInt(Trim(Split(NodeA.VariableName, ":")(1)))
                If Err.Number = 0 And ItemId > -1 Then
                    Err.Clear()
                    ' Reading Length on a Nothing array raises, and the Err branch then allocates
                    ' a one-element array. Element 0 therefore exists before it is written.
                    If Item.ItemPath(ItemId).ClassName.Length > -1 Then
                        If Not Err.Number = 0 Then
                            ReDim Item.ItemPath(ItemId).ClassName(0)
                        End If
                    Else
                        ReDim Item.ItemPath(ItemId).ClassName(0)
                    End If
                    Err.Clear()
                    If Item.ItemPath(ItemId).Text.Length > -1 Then
                        If Not Err.Number = 0 Then
                            ReDim Item.ItemPath(ItemId).Text(0)
                        End If
                    Else
                        ReDim Item.ItemPath(ItemId).Text(0)
                    End If
                    Item.ItemPath(ItemId).ClassName(0) = NodeA.ClassName
                    Item.ItemPath(ItemId).Text(0) = NodeA.ClassText
                End If
            End If

        Next

        ' Splits the stored path into name and directory. For "D:\Data\a.xml" that gives "a.xml"
        ' and "D:\Data\".
        DataFileName = Split(Item.DataFilePath, "\")(UBound(Split(Item.DataFilePath, "\")))
        DataFileDir = Strings.Left(Item.DataFilePath, Len(Item.DataFilePath) - Len(DataFileName))
        ' A forced or original directory that no longer exists is discarded. A surviving forced
        ' directory replaces the original.
        If Trim(forcedSaveDir) <> "" Then
            Err.Clear()
            If IO.Directory.Exists(forcedSaveDir) = False Then
                forcedSaveDir = ""
            End If
        End If

        If Trim(DataFileDir) <> "" Then
            Err.Clear()
            If IO.Directory.Exists(DataFileDir) = False Then
                DataFileDir = ""
            End If
        End If
        If forcedSaveDir <> "" Then
            DataFileDir = forcedSaveDir
        End If

        Err.Clear()

        ' Reads HKLM first and HKCU only when HKLM is "0". A missing or invalid value is written
        ' as "1" and switches user-based saving on, so it stays off only when both hives hold "0".
        If SaveUserBased = False Then
            ForceSaveUser = ""
            ForceSaveUser = PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSO\SaveUserBased", True, False)
            If Not ForceSaveUser = "1" And Not ForceSaveUser = "0" Then ForceSaveUser = ""
            If Trim(ForceSaveUser) = "" Then
                ForceSaveUser = "1"
                SaveUserBased = True
                PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSO\SaveUserBased", True, False) = ForceSaveUser
            End If
            If Not ForceSaveUser = "1" And Not ForceSaveUser = "0" Then ForceSaveUser = ""
            If ForceSaveUser = "1" Then
                SaveUserBased = True
            End If
        End If
        If SaveUserBased = False Then
            ForceSaveUser = PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\SSO\SaveUserBased", True, False)
            If Not ForceSaveUser = "1" And Not ForceSaveUser = "0" Then ForceSaveUser = ""
            If Trim(ForceSaveUser) = "" Then
                ForceSaveUser = "1"
                SaveUserBased = True
                PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\SSO\SaveUserBased", True, False) = ForceSaveUser
            End If
            If ForceSaveUser = "1" Then
                SaveUserBased = True
            End If
        End If

        Err.Clear()
        ' In active-data mode with no forced directory, user-based saving sends the file to the
        ' user data path. forcedSaveDir is set too and is cleared at Exitsub.
        If Trim(forcedSaveDir) = "" Then
            If UseTemplateFiles = False Then
                If Not UserData = "" And SaveUserBased Then
                    If IO.Directory.Exists(UserData) Then
                        If Err.Number = 0 Then
                            forcedSaveDir = UserData
                            DataFileDir = UserData
                        End If
                    End If
                End If
            End If
        End If
        ' When no directory survived, the user data path is the last fallback. If that is also
        ' empty, nothing is saved.
        If DataFileDir = "" Then DataFileDir = UserData
        If Not DataFileDir = "" Then
            If IO.Directory.Exists(DataFileDir) Then
                If Err.Number = 0 Then
                    If Strings.Right(DataFileDir, 1) <> "\" Then DataFileDir &= "\"
                    Item.DataFilePath = DataFileDir & DataFileName
                    ' The XML Path node is updated only when its text already contains the file
                    ' name and differs from the new full path. This keeps the tree showing where
                    ' the file went.
                    If NodeF Is Nothing Then
                    ElseIf InStr(LCase(Trim(NodeF.NodeValue)), LCase(Trim(DataFileName))) > 0 Then
                        If Not LCase(Trim(NodeF.NodeValue)) = LCase(Trim(DataFileDir & DataFileName)) Then
                            NodeF.NodeValue = DataFileDir & DataFileName
                            NodeF.FilePath = DataFileDir & DataFileName
                        End If
                    End If
                    If NodeT Is Nothing Then
                    ElseIf InStr(LCase(Trim(NodeT.FilePath)), LCase(Trim(DataFileName))) > 0 Then
                        If Not LCase(Trim(NodeT.FilePath)) = LCase(Trim(DataFileDir & DataFileName)) Then
                            NodeT.FilePath = DataFileDir & DataFileName
                        End If
                    End If
                    WinAPI.SaveFingerPrint(Item, DataFileDir & DataFileName)
                End If
            End If
        End If

Exitsub:
        ' Cleared on every exit, success or not, so a cross-mode target never leaks into the next
        ' ordinary save.
        forcedSaveDir = ""
        Err.Clear()

    End Sub
    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        On Error Resume Next
        If AfterSelectLock Then Exit Sub
        ' Updates only the node and the hidden text box that Save takes. Nothing is written to
        ' disk until Save.
        SelectedNode.NodeValue = ComboBox1.Items(ComboBox1.SelectedIndex)
        Simpleval.Text = SelectedNode.NodeValue
        Err.Clear()
    End Sub

    ''' <summary>
    ''' This handler fires alongside SelectedIndexChanged and writes the same value. The shared lock
    ''' keeps both quiet during AfterSelect.
    ''' </summary>
    Private Sub ComboBox1_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedValueChanged
        On Error Resume Next
        If AfterSelectLock Then Exit Sub
        SelectedNode.NodeValue = ComboBox1.Items(ComboBox1.SelectedIndex)
        Err.Clear()
    End Sub
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        On Error Resume Next
        ' After the creator returns, the tree is reloaded in the current mode so newly created
        ' templates appear.
        WinAPI.ShowTemplateCreator(Me)
        TreeViewEx1.Refresh()
        FillTreeView(UseTemplateFiles)
        TreeViewEx1.Refresh()
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Toggles between template and active-data mode, updates captions and tooltips, and refills
    ''' the tree. Button4 is disabled during the refill so it cannot be clicked again mid-load.
    ''' </summary>
    Private Sub Button4Click()
        On Error Resume Next
        Dim Regvalue As String = ""

        Button4.Enabled = False
        If UseTemplateFiles = True Then

            ' Only HKLM is consulted here. A missing or invalid value is written as "0". "1" hides
            ' the save-as-template buttons while editing active data.
            Regvalue = Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSO\DisableSaveAsTemplate", True, False))

            If Not Regvalue = "1" And Not Regvalue = "0" Then
                Regvalue = ""
            End If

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
            ' Leaving active mode always shows Button5 and Button6 again. Editor_Load hides them
            ' afterwards when templates are off.
            UseTemplateFiles = True
            Button4.Text = PlainHelper.Translate("Use data files")
            Me.Text = PlainHelper.Translate("Selravio SSO Template Editor")
            Button5.Visible = True
            Button5.Text = PlainHelper.Translate("Save as active")
            Button6.Visible = True
            Button6.Text = PlainHelper.Translate("Save as active")

            ToolTip1.SetToolTip(Button4, PlainHelper.Translate("Currently you are editing templates. To switch to active data please click here"))
        End If

        ' The editors are disabled because the tree is about to be rebuilt and the old selection
        ' will no longer be in it.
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

    Private Sub ComboBox3_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox3.SelectedIndexChanged
        On Error Resume Next
        Dim SelProcess As String = ""
        ' Ignored during a fill. Otherwise ProcessFilter and the tree change only when a
        ' different, non-empty name is picked.
        If FillTreeViewLock Then Exit Sub
        SelProcess = ComboBox3.Items(ComboBox3.SelectedIndex)
        If Not SelProcess = "" Then
            If Not ProcessFilter = SelProcess And Not SelProcess = "" Then
                ProcessFilter = SelProcess
                FillTreeView(UseTemplateFiles)
            End If
        End If

        Err.Clear()
    End Sub
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        On Error Resume Next
        SaveToOtherMode(sender, e)
        Err.Clear()
    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        On Error Resume Next
        SaveToOtherMode(sender, e)
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Saves the selected fingerprint into the opposite mode's directory, then switches mode so the
    ''' editor shows the copy's destination list. For example, in template mode the target is
    ''' SSODataPath and the form then moves to active data. Both directory properties must be
    ''' non-empty or nothing is saved, but the mode still switches.
    ''' </summary>
    Private Sub SaveToOtherMode(ByVal sender As System.Object, ByVal e As System.EventArgs)
        On Error Resume Next
        If Not WinAPI.TemplatePath = "" And Not WinAPI.SSODataPath = "" Then

            If UseTemplateFiles = False Then
                forcedSaveDir = WinAPI.TemplatePath
            Else
                forcedSaveDir = WinAPI.SSODataPath
            End If
            If forcedSaveDir <> "" Then
                ' save appends the file name directly, so the directory needs a trailing
                ' backslash.
                If Strings.Right(forcedSaveDir, 1) <> "\" Then forcedSaveDir &= "\"
                ButtonClick(sender, e)
            End If
        End If
        forcedSaveDir = ""
        Button4_Click(sender, e)
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Set by Editor_Load from the DisableTemplates value. It is read only at the end of Load.
    ''' </summary>
    Dim NoTemplates As Boolean = False
    Private Sub Editor_Move(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Move
        On Error Resume Next
        ' Setting Location in Editor_Load raises Move. The lock stops reentry while settings are
        ' saved.
        If Editor_MoveLock = True Then Exit Sub
        Editor_MoveLock = True
        ' Every move writes the position to user settings, and Editor_Load reads it back next
        ' time.
        My.Settings.EditorLocation = Me.Location
        My.Settings.Save()
        Editor_MoveLock = False
        Err.Clear()
    End Sub
    Private Editor_MoveLock As Boolean = False
    ''' <summary>
    ''' Remembered from the right-click so the Delete menu item knows which fingerprint's file to
    ''' remove.
    ''' </summary>
    Private node2delete As EnumWindows.TreeNodeEx = Nothing
    ''' <summary>
    ''' Offers the delete menu only for top-level nodes. The node's file must lie under the user
    ''' configuration path, or node deletion must be allowed in the registry.
    ''' </summary>
    Private Sub TreeViewEx1_MouseUp(sender As Object, e As MouseEventArgs) Handles TreeViewEx1.MouseUp
        On Error Resume Next
        'Show context menu
        If e.Button = MouseButtons.Right Then
            Dim p As Point = New Point(e.X, e.Y)
            Dim tnGetNodeAt As EnumWindows.TreeNodeEx = Me.TreeViewEx1.GetNodeAt(p)
            Dim tnAktuelle As EnumWindows.TreeNodeEx = Me.TreeViewEx1.SelectedNode
            If tnGetNodeAt Is Nothing Then
                tnGetNodeAt = tnAktuelle
            End If
            Err.Clear()
            ' Level 0 is the fingerprint node. Property and chain nodes never get the menu.
            If tnGetNodeAt.Level = 0 Then
                If Err.Number = 0 Then
                    Dim UserConfig As String
                    UserConfig = PlainHelper.UserConfigPath
                    ' Resolves the user configuration path by trying UserConfigPath, then
                    ' UserDataPath, then WriteableApplicationPath. The first non-empty fallback is
                    ' stored back into UserConfigPath when that was empty.
                    If UserConfig = "" Then
                        UserConfig = PlainHelper.UserDataPath()
                        If Not UserConfig = "" And PlainHelper.UserConfigPath = "" Then
                            PlainHelper.UserConfigPath = UserConfig
                        End If
                    End If
                    If UserConfig = "" Then
                        UserConfig = PlainHelper.WriteableApplicationPath
                        If Not UserConfig = "" And PlainHelper.UserConfigPath = "" Then
                            PlainHelper.UserConfigPath = UserConfig
                        End If
                        If UserConfig = "" Then
                            UserConfig = PlainHelper.UserConfigPath
                        End If
                    End If
                    If Not UserConfig = "" Then
                        ' The match is a case-insensitive substring test. The registry is read
                        ' only for files outside the user path.
                        If InStr(LCase(tnGetNodeAt.FilePath), LCase(UserConfig)) = 0 Then
                            Err.Clear()
                            ReadAllowNodeDeletion()
                            Err.Clear()
                        End If
                        If InStr(LCase(tnGetNodeAt.FilePath), LCase(UserConfig)) > 0 Or AllowNodeDeletion = "1" Then
                            node2delete = tnGetNodeAt
                            ContextMenuStrip1.Show(TreeViewEx1, p)
                            ' Restores the selection from before the right-click, so the editors
                            ' keep showing the node the user was working on.
                            TreeViewEx1.SelectedNode = tnAktuelle
                        End If
                    End If
                End If
            End If
        End If
        Err.Clear()
    End Sub
    Private AllowNodeDeletion As String = ""
    ''' <summary>
    ''' Leaves AllowNodeDeletion as "1" or "0". A cached "1" is kept, while "0" makes the next call
    ''' skip HKLM and re-read HKCU. When neither hive holds "1" or "0", "0" is written to both.
    ''' </summary>
    Private Sub ReadAllowNodeDeletion()
        On Error Resume Next
        If AllowNodeDeletion = "" Then
            AllowNodeDeletion = Trim(PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSO\AllowNodeDeletion", False, False))
        End If
        If AllowNodeDeletion <> "1" Then
            AllowNodeDeletion = ""
        End If
        If AllowNodeDeletion = "" Then
            AllowNodeDeletion = Trim(PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\SSO\AllowNodeDeletion", False, False))
        End If

        If Not AllowNodeDeletion = "1" And Not AllowNodeDeletion = "0" Then
            AllowNodeDeletion = ""
        End If
        If AllowNodeDeletion = "" Then
            AllowNodeDeletion = "0"
            PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\SSO\AllowNodeDeletion", False, False) = AllowNodeDeletion
            PlainHelper.RegistryRW_STR("HKLM\Software\Selravio\SSO\AllowNodeDeletion", False, False) = AllowNodeDeletion
        End If
        Err.Clear()
    End Sub
    ''' <summary>
    ''' Repeats the menu's permission check at click time, deletes the fingerprint's data file and
    ''' reloads the tree so the entry disappears. Nothing happens without a remembered node or a
    ''' usable configuration path.
    ''' </summary>
    Private Sub DeleteNoteToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteNoteToolStripMenuItem.Click
        On Error Resume Next
        Dim UserConfig As String
        UserConfig = PlainHelper.UserConfigPath
        If node2delete Is Nothing Then Exit Sub
        If node2delete.FilePath = "" Then Exit Sub
        If UserConfig = "" Then
            UserConfig = PlainHelper.UserDataPath()
            If Not UserConfig = "" And PlainHelper.UserConfigPath = "" Then
                PlainHelper.UserConfigPath = UserConfig
            End If
        End If
        If UserConfig = "" Then
            UserConfig = PlainHelper.WriteableApplicationPath
            If Not UserConfig = "" And PlainHelper.UserConfigPath = "" Then
                PlainHelper.UserConfigPath = UserConfig
            End If
            If UserConfig = "" Then
                UserConfig = PlainHelper.UserConfigPath
            End If
        End If
        If UserConfig = "" Then Exit Sub

        If InStr(LCase(node2delete.FilePath), LCase(UserConfig)) = 0 Then
            Err.Clear()
            ReadAllowNodeDeletion()
            Err.Clear()
        End If

        ' A file under the user configuration path can always be deleted. Anywhere else requires
        ' AllowNodeDeletion to be "1".
        If InStr(LCase(node2delete.FilePath), LCase(UserConfig)) = 0 Then
            If Not AllowNodeDeletion = "1" Then
                Exit Sub
            End If
        End If
        If IO.File.Exists(node2delete.FilePath) Then
            If Err.Number = 0 Then
                IO.File.Delete(node2delete.FilePath)
                TreeViewEx1.Refresh()
                FillTreeView(UseTemplateFiles)
                TreeViewEx1.Refresh()
            End If
        End If
        Err.Clear()
    End Sub
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        On Error Resume Next
        ' Clearing PasswordChar shows the form value as plain text, and unchecking masks it again
        ' with "*".
        If CheckBox1.Checked Then
            classtext.PasswordChar = ""
        Else
            classtext.PasswordChar = "*"
        End If
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Re-checks the path at click time and hides the button if the file has gone. Otherwise it
    ''' opens the containing directory in Explorer, quoted so paths with spaces stay one argument.
    ''' </summary>
    Private Sub openfolder_Click(sender As Object, e As EventArgs) Handles openfolder.Click
        On Error Resume Next
        Dim Dir2open As String = ""

        Err.Clear()
        If Not Simpleval.Text = "" Then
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
            Dir2open = IO.Path.GetDirectoryName(Simpleval.Text)
            If Not Dir2open = "" Then
                Process.Start("explorer.exe", """" & Dir2open & """")
            End If
        End If
        Err.Clear()

    End Sub
End Class
End Namespace
