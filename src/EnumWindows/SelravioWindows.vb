Imports System.Xml.Serialization

Namespace EnumWindows
''' <summary>
''' The SSO window engine: fingerprints controls of other programs' windows, keeps them as XML data
''' files, watches the foreground window and fills in the stored values.
''' </summary>
Public Class SelravioWindows

    ''' <summary>
    ''' One window of a control chain: its class and its text.
    ''' </summary>
    Public Structure ItemID
        ''' <summary>
        ''' Both fields are arrays, but this class writes a single element and reads only the first
        ''' one through First, so a missing or empty array reads as "".
        ''' </summary>
        Public ClassName() As String
        Public Text() As String
    End Structure

    ''' <summary>
    ''' One stored control, serialized whole into an XML data file. Top and Left are offsets from
    ''' its top-level window, and FindControl uses them to choose among matching controls. Priority
    ''' sets the fill order in ProcessWindows.
    ''' </summary>
    Public Structure ItemFingerPrint
        Public ProcessName As String
        Public Comment As String
        Public Question As String
        Public DataFilePath As String
        Public isButton As Boolean
        Public isPassword As Boolean
        Public Priority As Integer
        Public Top As Integer
        Public Left As Integer
        Public Width As Integer
        Public Height As Integer
        ''' <summary>
        ''' Index 0 is the control itself, then each parent up to the top-level window.
        ''' </summary>
        Public ItemPath() As ItemID
    End Structure

    Public Structure ProcessesProps
        Public pID As Integer
        Public Name As String
        Public Window As IntPtr
        Public WindowTitle As String
    End Structure

    ''' <summary>
    ''' WindowStructureXY fills this from the control under the mouse: Trigger_hWnd is that control
    ''' and Top_hWnd is the end of its parent chain.
    ''' </summary>
    Public Structure CompleteStructure
        Public pID As Integer
        Public ThreadID As Integer
        Public Top_hWnd As IntPtr
        Public Trigger_hWnd As IntPtr
        Public TriggerProcess As Process
        Public Windows As ApiWindow
    End Structure

    ''' <summary>
    ''' MainWindowHandle carries the top-level window handle, cut to Integer by ToInt32.
    ''' </summary>
    Public Event ClickedButton(ByVal pID As Integer, ByVal hWnd As IntPtr, ByVal MainWindowHandle As Integer, ByVal Item As ItemFingerPrint)
    ''' <summary>
    ''' In this class, the WParam argument of both activation events is always WA_ACTIVE.
    ''' </summary>
    Public Event WindowActivated(ByVal WindowTitle As String, ByVal WindowClass As String, ByVal WindowshWnd As IntPtr, ByVal pID As Integer, ByVal ThreadID As Integer, ByVal CurrentProcess As Process, ByVal TopWindow As ApiWindow, ByVal WParam As Integer)
    Public Event WindowActivatedbutDisabled(ByVal WindowTitle As String, ByVal WindowClass As String, ByVal WindowshWnd As IntPtr, ByVal pID As Integer, ByVal ThreadID As Integer, ByVal CurrentProcess As Process, ByVal TopWindow As ApiWindow, ByVal WParam As Integer)
    ''' <summary>
    ''' Raised with True once, on the watcher's first tick.
    ''' </summary>
    Public Event HookActivated(ByVal HookActivated As Boolean)

    ''' <summary>
    ''' These start as empty arrays rather than Nothing, so they can be read before
    ''' fillItems2Monitor runs. Each load replaces the whole array.
    ''' </summary>
    Public ItemsTemplates() As ItemFingerPrint = New ItemFingerPrint() {}
    Public Items2Monitor() As ItemFingerPrint = New ItemFingerPrint() {}
    ''' <summary>
    ''' This program has no built-in templates, so the flag changes nothing else.
    ''' </summary>
    Public IgnoreHardCodedTemplates As Boolean = False

    Private Const WA_ACTIVE As Integer = 1
    ''' <summary>
    ''' ProcessWindows sorts ascending, so fields come before buttons: with 10 and 90, a login form
    ''' gets its user name and password set before its button is clicked.
    ''' </summary>
    Private Const FieldPriority As Integer = 10
    Private Const ButtonPriority As Integer = 90
    Private WithEvents Watcher As New Timer()
    ''' <summary>
    ''' The foreground handle last reported. Only a change of foreground raises an activation event.
    ''' </summary>
    Private LastForeground As IntPtr = IntPtr.Zero
    Private HookReported As Boolean = False

    ''' <summary>
    ''' Ticks every 250 ms from construction on. This class has no call that stops it.
    ''' </summary>
    Public Sub New()
        Watcher.Interval = 250
        Watcher.Start()
    End Sub

#Region "Data files"
    Public ReadOnly Property TemplatePath() As String
        Get
            ' Each read runs Folder, so the folder exists whenever this path is handed out.
            Return Folder("Templates")
        End Get
    End Property

    Public ReadOnly Property SSODataPath() As String
        Get
            Return Folder("SSOData")
        End Get
    End Property

    Private Shared Function Folder(ByVal Name As String) As String
        Dim Path As String = PlainHelper.WriteableApplicationPath & "\" & Name
        ' CreateDirectory does nothing when the folder already exists, so repeating it on every
        ' read is harmless.
        IO.Directory.CreateDirectory(Path)
        Return Path
    End Function

    ''' <summary>
    ''' The licence source's count of licensed items; 0 is the free edition.
    ''' </summary>
    Public ReadOnly Property LicensedHighestCount() As Integer
        Get
            Return LicenceSource.HighestCount()
        End Get
    End Property

    ''' <summary>
    ''' Writes one XML data file; with Path "" a new file in TemplatePath, whose path is set as the
    ''' item's DataFilePath.
    ''' </summary>
    Public Sub SaveFingerPrint(ByRef Item As ItemFingerPrint, ByVal Path As String)
        ' With no path given, the name is the process name plus a fresh GUID, e.g. notepad_<32 hex
        ' digits>.xml, so two saves never overwrite each other.
        If Path = "" Then Path = TemplatePath & "\" & Item.ProcessName & "_" & Guid.NewGuid().ToString("N") & ".xml"
        ' This is set before serializing, so the path is also written into the file. Because Item
        ' is ByRef, the caller sees the new path too.
        Item.DataFilePath = Path
        ' False overwrites an existing file instead of appending to it.
        Using Writer As New IO.StreamWriter(Path, False)
            Dim Serializer As New XmlSerializer(GetType(ItemFingerPrint))
            Serializer.Serialize(Writer, Item)
        End Using
    End Sub

    ''' <summary>
    ''' Loads the templates into ItemsTemplates, or the active data (the user's own folder first,
    ''' then the shared one) into Items2Monitor. Says whether any was found.
    ''' </summary>
    Public Function fillItems2Monitor(Optional ByVal UseTemplates As Boolean = True) As Boolean
        ' With UseTemplates, only the template folder is read. Otherwise the user's folder comes
        ' first, so its files win over same-named files in the shared folder.
        Dim Folders As String() = If(UseTemplates, {TemplatePath}, {PlainHelper.UserDataPath(), SSODataPath})
        Dim Loaded As New List(Of ItemFingerPrint)
        ' File names, not full paths, are compared without case, so a file in the user folder
        ' hides a file of the same name in SSOData.
        Dim Names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim Serializer As New XmlSerializer(GetType(ItemFingerPrint))
        For Each Path As String In Folders
            ' The user folder is not created here and may be missing. The two folder properties
            ' create their own folders.
            If Not IO.Directory.Exists(Path) Then Continue For
            Dim Files As String() = IO.Directory.GetFiles(Path, "*.xml")
            ' Sorting fixes the load order, and with it the order of equal priorities in
            ' ProcessWindows, so it is the same on every run.
            Array.Sort(Files, StringComparer.OrdinalIgnoreCase)
            For Each File As String In Files
                Dim Name As String = IO.Path.GetFileName(File)
                If Not Names.Add(Name) Then Continue For
                Try
                    Using Reader As New IO.StreamReader(File)
                        ' XmlSerializer throws InvalidOperationException for XML that is not an
                        ' ItemFingerPrint, and such files are skipped. I/O errors are not caught
                        ' and reach the caller.
                        Dim Item As ItemFingerPrint = DirectCast(Serializer.Deserialize(Reader), ItemFingerPrint)
                        ' The stored path is replaced by the place the file was actually found, so
                        ' a copied or moved file saves back to where it now is.
                        Item.DataFilePath = Path & "\" & Name
                        Loaded.Add(Item)
                    End Using
                Catch ex As InvalidOperationException
                    ' Not a data file of this program.
                End Try
            Next
        Next
        ' When no file is found, the target becomes an empty array and the function returns False.
        If UseTemplates Then ItemsTemplates = Loaded.ToArray() Else Items2Monitor = Loaded.ToArray()
        Return Loaded.Count > 0
    End Function
#End Region

#Region "Fingerprints"
    ''' <summary>
    ''' Describes a control; IntPtr.Zero takes the control under the mouse.
    ''' </summary>
    Public Function Fingerprint(ByVal hWnd As IntPtr) As ItemFingerPrint
        If hWnd = IntPtr.Zero Then hWnd = WindowHandlyFromMousePos()
        Dim Item As New ItemFingerPrint()
        Dim pID As Integer = 0
        ' Fills pID by reference; the returned thread ID is not needed here.
        User32.GetWindowThreadProcessId(hWnd, pID)
        Item.ProcessName = NameOfProcess(pID)
        Item.Comment = ""
        Item.Question = ""
        Item.DataFilePath = ""
        Dim Path As New List(Of ItemID)
        Dim Top As IntPtr = hWnd
        Dim Current As IntPtr = hWnd
        ' Climbs GetParent until it returns zero. Level 0 is the control and the last level is the
        ' top-level window, which Top keeps. A button inside a group box inside a dialog gives
        ' three levels.
        Do While Current <> IntPtr.Zero
            Dim Level As New ItemID()
            Level.ClassName = {Win32.ClassOf(Current)}
            Level.Text = {Win32.TextOf(Current)}
            Path.Add(Level)
            Top = Current
            Current = User32.GetParent(Current)
        Loop
        Item.ItemPath = Path.ToArray()
        ' Offsets are taken from Top rather than the screen, so a match still works after the
        ' window has moved.
        Dim Position As Rectangle = PositionIn(hWnd, Top)
        Item.Top = Position.Top
        Item.Left = Position.Left
        Item.Width = Position.Width
        Item.Height = Position.Height
        ' Only the Button class counts as a button; a control of any other class is stored as a
        ' field.
        Item.isButton = String.Equals(Win32.ClassOf(hWnd), "Button", StringComparison.OrdinalIgnoreCase)
        ' ES_PASSWORD is one bit of the window style, so it is tested with And on the GWL_STYLE
        ' value.
        Item.isPassword = (User32.GetWindowLong(hWnd, Win32.GWL_STYLE) And Win32.ES_PASSWORD) <> 0
        Item.Priority = If(Item.isButton, ButtonPriority, FieldPriority)
        Return Item
    End Function

    ''' <summary>
    ''' The control's place relative to its top-level window.
    ''' </summary>
    Private Shared Function PositionIn(ByVal hWnd As IntPtr, ByVal Top As IntPtr) As Rectangle
        ' GetWindowRect returns screen coordinates, and subtracting the window's corner gives the
        ' offset. Example: a control at (130, 250) in a window at (100, 200) gives Left 30 and Top
        ' 50. Width and height come from the control's own corners.
        Dim Control As New RECT(), Window As New RECT()
        User32.GetWindowRect(hWnd, Control)
        User32.GetWindowRect(Top, Window)
        Return New Rectangle(Control.Left - Window.Left, Control.Top - Window.Top, Control.Right - Control.Left, Control.Bottom - Control.Top)
    End Function

    ''' <summary>
    ''' A process that has ended gives "" instead of an exception, and "" never equals a stored
    ''' non-empty name.
    ''' </summary>
    Private Shared Function NameOfProcess(ByVal pID As Integer) As String
        Try
            Return Process.GetProcessById(pID).ProcessName
        Catch ex As ArgumentException
            Return ""
        End Try
    End Function
#End Region

#Region "Windows of running programs"
    Private Shared Function TopLevelWindows() As List(Of IntPtr)
        Dim Found As New List(Of IntPtr)
        ' The callback returns True so enumeration runs over every top-level window. The list is
        ' complete once EnumWindows returns.
        User32.EnumWindows(Function(hWnd As IntPtr, lParam As IntPtr)
                               Found.Add(hWnd)
                               Return True
                           End Function, IntPtr.Zero)
        Return Found
    End Function

    ''' <summary>
    ''' Each process with a visible top-level window: that window and its title.
    ''' </summary>
    Public Function EnumProcesses() As ProcessesProps()
        Dim Found As New List(Of ProcessesProps)
        For Each hWnd As IntPtr In TopLevelWindows()
            ' Hidden windows are skipped. For each process, only the first visible window in
            ' enumeration order is kept, because the check below drops any later ones.
            If Not User32.IsWindowVisible(hWnd) Then Continue For
            Dim pID As Integer = 0
            User32.GetWindowThreadProcessId(hWnd, pID)
            If Found.Exists(Function(p) p.pID = pID) Then Continue For
            Dim Entry As New ProcessesProps()
            Entry.pID = pID
            Entry.Name = NameOfProcess(pID)
            Entry.Window = hWnd
            Entry.WindowTitle = Win32.TextOf(hWnd)
            Found.Add(Entry)
        Next
        Return Found.ToArray()
    End Function

    ''' <summary>
    ''' Unlike EnumProcesses, this includes hidden windows. The dictionary is keyed by handle, so
    ''' each window appears once.
    ''' </summary>
    Public Function GetOpenWindowsFromPID(ByVal pID As Integer) As IDictionary(Of IntPtr, String)
        Dim Windows As New Dictionary(Of IntPtr, String)
        For Each hWnd As IntPtr In TopLevelWindows()
            Dim Owner As Integer = 0
            User32.GetWindowThreadProcessId(hWnd, Owner)
            If Owner = pID Then Windows(hWnd) = Win32.TextOf(hWnd)
        Next
        Return Windows
    End Function

    Public Function WindowsVisible(ByVal hWnd As IntPtr) As Boolean
        Return User32.IsWindowVisible(hWnd)
    End Function

    Public Function GetText(ByVal hWnd As IntPtr) As String
        Return Win32.TextOf(hWnd)
    End Function

    Public Sub SetText(ByVal hWnd As IntPtr, ByVal Text As String)
        ' The String overload of SendMessage passes the text for the control to take as its own.
        User32.SendMessage(hWnd, Win32.WM_SETTEXT, 0, Text)
    End Sub

    Public Sub ClickButton(ByVal hWnd As IntPtr)
        ' BM_CLICK makes the button behave as if the user had clicked it.
        User32.SendMessage(hWnd, Win32.BM_CLICK, 0, 0)
    End Sub

    Public Function WindowHandlyFromMousePos() As IntPtr
        Dim Mouse As New POINTAPI()
        User32.GetCursorPos(Mouse)
        Return User32.WindowFromPoint(Mouse)
    End Function

    ''' <summary>
    ''' What is under the mouse: the control, its top-level window and their process.
    ''' </summary>
    Public Function WindowStructureXY() As CompleteStructure
        Dim Structure1 As New CompleteStructure()
        Structure1.Trigger_hWnd = WindowHandlyFromMousePos()
        Structure1.Top_hWnd = TopOf(Structure1.Trigger_hWnd)
        ' Returns the thread ID and writes the process ID into the structure field by reference.
        Structure1.ThreadID = User32.GetWindowThreadProcessId(Structure1.Trigger_hWnd, Structure1.pID)
        ' Unlike NameOfProcess, this does not catch ArgumentException, so a process that has ended
        ' throws to the caller.
        Structure1.TriggerProcess = Process.GetProcessById(Structure1.pID)
        ' ToInt32 is used because WindowsEnumerator takes handles as Integer.
        Structure1.Windows = New WindowsEnumerator().GetWindowIdentification(Structure1.Top_hWnd.ToInt32())
        Return Structure1
    End Function

    Private Shared Function TopOf(ByVal hWnd As IntPtr) As IntPtr
        ' The same upward walk as in Fingerprint: it climbs until GetParent returns zero.
        Do While User32.GetParent(hWnd) <> IntPtr.Zero
            hWnd = User32.GetParent(hWnd)
        Loop
        Return hWnd
    End Function

    Public Sub ShowTemplateCreator(ByVal Owner As IWin32Window)
        ' The dialog is modal and is disposed when it returns.
        Using Creator As New TemplateCreator()
            Creator.ShowDialog(Owner)
        End Using
    End Sub
#End Region

#Region "Watching"
    Private Sub Watcher_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Watcher.Tick
        If Not HookReported Then
            HookReported = True
            RaiseEvent HookActivated(True)
        End If
        Dim Foreground As IntPtr = User32.GetForegroundWindow()
        ' Nothing happens while the same window stays in front. A zero handle is ignored and does
        ' not reset LastForeground.
        If Foreground = IntPtr.Zero OrElse Foreground = LastForeground Then Exit Sub
        ' Stored before the process lookup, so a window whose process cannot be found is not
        ' retried on later ticks.
        LastForeground = Foreground
        Dim pID As Integer = 0
        Dim ThreadID As Integer = User32.GetWindowThreadProcessId(Foreground, pID)
        Dim Owner As Process = Nothing
        Try
            Owner = Process.GetProcessById(pID)
        Catch ex As ArgumentException
            Exit Sub
        End Try
        Dim TopWindow As ApiWindow = New WindowsEnumerator().GetWindowIdentification(Foreground.ToInt32())
        ' An enabled foreground window and a disabled one raise different events, with the same
        ' arguments.
        If User32.IsWindowEnabled(Foreground) Then
            RaiseEvent WindowActivated(TopWindow.MainWindowTitle, TopWindow.ClassName, Foreground, pID, ThreadID, Owner, TopWindow, WA_ACTIVE)
        Else
            RaiseEvent WindowActivatedbutDisabled(TopWindow.MainWindowTitle, TopWindow.ClassName, Foreground, pID, ThreadID, Owner, TopWindow, WA_ACTIVE)
        End If
    End Sub
#End Region

#Region "Auto fill"
    ''' <summary>
    ''' Fills every open window that matches the active data: values into fields, clicks on
    ''' buttons, in Priority order. TriggerProcess, when given, limits it to that process.
    ''' </summary>
    Public Sub ProcessWindows(ByVal TriggerProcess As Process)
        ' The active data is reloaded on each call, so edits to the files take effect at once.
        ' Templates are not used here.
        fillItems2Monitor(False)
        ' OrderBy is stable, so items with equal priority keep the sorted file order.
        Dim Items As List(Of ItemFingerPrint) = Items2Monitor.OrderBy(Function(i) i.Priority).ToList()
        For Index As Integer = 0 To Items.Count - 1
            Dim Item As ItemFingerPrint = Items(Index)
            ' An item without a chain cannot be matched, so it is skipped.
            If Item.ItemPath Is Nothing OrElse Item.ItemPath.Length = 0 Then Continue For
            ' Each item is tried in every top-level window of its process. With two windows of one
            ' program, both are filled and the button is clicked in each.
            For Each Top As IntPtr In TopLevelWindows()
                Dim pID As Integer = 0
                User32.GetWindowThreadProcessId(Top, pID)
                ' TriggerProcess narrows the search by process ID, and the process name is still
                ' compared afterwards.
                If TriggerProcess IsNot Nothing AndAlso TriggerProcess.Id <> pID Then Continue For
                If Not String.Equals(NameOfProcess(pID), Item.ProcessName, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim Target As IntPtr = FindControl(Top, Item)
                If Target = IntPtr.Zero Then Continue For
                If Item.isButton Then
                    ClickButton(Target)
                    RaiseEvent ClickedButton(pID, Target, Top.ToInt32(), Item)
                Else
                    ' For a field, the level-0 text is the value to fill in. If it is empty,
                    ' AskQuestion is called; because Item is passed ByRef, the answer is used on
                    ' the next line in the same pass.
                    If First(Item.ItemPath(0).Text) = "" Then AskQuestion(Item)
                    ' If the value is still empty (no question, or no answer), the control is left
                    ' unchanged.
                    If First(Item.ItemPath(0).Text) <> "" Then SetText(Target, First(Item.ItemPath(0).Text))
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' A field with no value but a Question asks once and keeps the answer in its data file.
    ''' </summary>
    Private Sub AskQuestion(ByRef Item As ItemFingerPrint)
        ' Nothing happens when the question is blank or another question is already open.
        If Trim(Item.Question) = "" Or SSOMod.QuestionActive Then Exit Sub
        SSOMod.QuestionActive = True
        Try
            ' InputBox returns "" both for Cancel and for an empty entry, so either one leaves the
            ' item unchanged.
            Dim Answer As String = InputBox(Item.Question, PlainHelper.Translate("Selravio SSO"))
            If Answer <> "" Then
                Item.ItemPath(0).Text = {Answer}
                ' The answer is saved only for an item loaded from a file. Since ProcessWindows
                ' reloads the files, the saved answer is used next time without asking.
                If Item.DataFilePath <> "" Then SaveFingerPrint(Item, Item.DataFilePath)
            End If
        Finally
            ' Finally clears the flag even if InputBox or the save throws, so later questions are
            ' not blocked.
            SSOMod.QuestionActive = False
        End Try
    End Sub

    Private Shared Function First(ByVal Values() As String) As String
        If Values Is Nothing OrElse Values.Length = 0 OrElse Values(0) Is Nothing Then Return ""
        Return Values(0)
    End Function

    ''' <summary>
    ''' The control in Top whose chain of classes matches the item's; a non-empty stored text must
    ''' match too (but a field's own text, which is its value); the nearest position wins.
    ''' </summary>
    Private Shared Function FindControl(ByVal Top As IntPtr, ByVal Item As ItemFingerPrint) As IntPtr
        Dim Best As IntPtr = IntPtr.Zero
        Dim BestDistance As Integer = Integer.MaxValue
        ' Top itself is a candidate, so an item whose chain has one level can match the top-level
        ' window.
        Dim Candidates As New List(Of IntPtr) From {Top}
        ' EnumChildWindows reaches all descendants, not only direct children.
        User32.EnumChildWindows(Top, Function(Child As IntPtr, lParam As IntPtr)
                                         Candidates.Add(Child)
                                         Return True
                                     End Function, IntPtr.Zero)
        For Each Candidate As IntPtr In Candidates
            If Not ChainMatches(Candidate, Item) Then Continue For
            Dim Position As Rectangle = PositionIn(Candidate, Top)
            ' Only the top and left offsets are compared; size is not. Example: with a stored Top
            ' 50 and Left 30, a candidate at (52, 31) scores 3 and beats one at (90, 30), which
            ' scores 40.
            Dim Distance As Integer = Math.Abs(Position.Top - Item.Top) + Math.Abs(Position.Left - Item.Left)
            ' Strict less-than keeps the first of two candidates at equal distance.
            If Distance < BestDistance Then
                Best = Candidate
                BestDistance = Distance
            End If
        Next
        Return Best
    End Function

    Private Shared Function ChainMatches(ByVal hWnd As IntPtr, ByVal Item As ItemFingerPrint) As Boolean
        Dim Current As IntPtr = hWnd
        ' The check starts at the control and moves one level up per step, in the same order as
        ' the stored chain.
        For Level As Integer = 0 To Item.ItemPath.Length - 1
            If Current = IntPtr.Zero Then Return False
            If Not String.Equals(First(Item.ItemPath(Level).ClassName), Win32.ClassOf(Current), StringComparison.OrdinalIgnoreCase) Then Return False
            Dim Stored As String = First(Item.ItemPath(Level).Text)
            ' Text is compared only above level 0 or for a button, since a field's own text is its
            ' value, and only when the stored text is non-empty. For example, a button "OK" in a
            ' dialog "Login" must match both texts.
            If (Level > 0 Or Item.isButton) AndAlso Stored <> "" AndAlso Stored <> Win32.TextOf(Current) Then Return False
            Current = User32.GetParent(Current)
        Next
        ' After the last level, the walk must have reached the top exactly, so a control nested
        ' one level deeper or shallower fails.
        Return Current = IntPtr.Zero
    End Function
#End Region

End Class
End Namespace
