Option Explicit On
Imports System
Imports System.IO
Imports System.IO.Path
Imports Microsoft.Win32
Imports System.Security
Imports System.Security.Permissions
Imports System.IO.Pipes
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Windows.Forms
Imports System.IO.Ports

Namespace GalveVo
''' <summary>
''' Edits the connection file named in TextBox1 and stores launch-on-insert and launch-on-startup
''' choices under HKCU\Software\Selravio\CSP.
''' </summary>
Public Class RDPPassword

    ''' <summary>
    ''' Set on load when the smartcard provider is missing or reports nothing. It stops all card
    ''' lookups.
    ''' </summary>
    Private NoSmartLoginInstalled As Boolean = False
    ''' <summary>
    ''' True while the form sets checkboxes itself, so their handlers skip registry writes.
    ''' </summary>
    Private GUIUpdate As Boolean = False

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        'The OpenFileDialog option to browse for an rdp file
        On Error Resume Next
        Dim dirname As String = ""
        Dim rc As System.Windows.Forms.DialogResult = System.Windows.Forms.DialogResult.No
        Dim [OF] As OpenFileDialog = Dialogs.GetOpenFileDialog("Select Remote Desktop File", False, "Remote Desktop Files (*.rdp)|*.rdp")
        ' If the CSP key is missing, this line errors, the assignment is skipped, and
        ' CurrentAutoLaunch is treated as empty.
        Dim CurrentAutoLaunch As String = CStr(Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", False).GetValue("RDPAutoLaunchFile"))
        ' Block the CheckedChanged handlers so that setting the checkbox below does not rewrite
        ' the registry.
        GUIUpdate = True

        With [OF]
            .CheckFileExists = True
            .CheckPathExists = True
            .RestoreDirectory = True
            'read default search directory for the Open File Dialog
            If My.Settings.InitialDir = "" Then
                My.Settings.InitialDir = My.Settings.RDPFolder
                My.Settings.Save()
            End If
            If My.Settings.InitialDir = "" Then
                My.Settings.InitialDir = CStr(Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP\", False).GetValue("RDPFolder"))
                My.Settings.Save()
            End If
            If My.Settings.InitialDir <> "" Then
                If Directory.Exists(My.Settings.InitialDir) Then
                    .InitialDirectory = My.Settings.InitialDir
                End If
            End If
            rc = .ShowDialog()
            'if the result was OK, save the directory where the file was placed
            'and fill in the fields from the file
            If (rc = System.Windows.Forms.DialogResult.OK) Then
                If .FileName <> "" Then
                    If File.Exists(.FileName) Then
                        ' Keeps the trailing backslash, so "C:\rdp\work.rdp" gives "C:\rdp\". A
                        ' name without "\" gives an empty string.
                        dirname = Strings.Left(.FileName, InStrRev(.FileName, "\"))
                        My.Settings.rdpfile = .FileName
                        If dirname <> "" Then
                            If Directory.Exists(dirname) Then
                                My.Settings.InitialDir = dirname
                            End If
                        End If
                        My.Settings.Save()
                        FillFields(.FileName)
                    End If
                End If
            End If

        End With


        ' Runs even if the dialog was cancelled. The box is checked only when the shown file
        ' matches the registered file, ignoring case and surrounding spaces.
        If CurrentAutoLaunch <> "" Then
            If File.Exists(CurrentAutoLaunch) Then
                If LCase(Trim(TextBox1.Text)) = LCase(Trim(CurrentAutoLaunch)) Then
                    CheckBox1.Checked = True
                Else
                    CheckBox1.Checked = False
                End If
            Else
                CheckBox1.Checked = False
            End If
        Else
            CheckBox1.Checked = False
        End If

        GUIUpdate = False
        Err.Clear()


    End Sub

    Private Sub callrdp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles callrdp.Click
        'call the current RDP file
        On Error Resume Next
        callrdp.Enabled = False
        ' Quotes are stripped only for these checks. CallRDP receives the text exactly as typed.
        If Replace(TextBox1.Text, ControlChars.Quote, "") <> "" Then
            If File.Exists(Replace(TextBox1.Text, ControlChars.Quote, "")) Then
                If TextBox1.Text <> "" Then
                    'if the textbox is not blank, save the rdp file
                    Save_Click(sender, e)
                End If
                ' Save_Click has just written the fields into the file, so the file and the
                ' connection use the same values.
                DPAPI.CallRDP(TextBox1.Text, user.Text, domain.Text, password.Text, host.Text)
            End If
        End If
        callrdp.Enabled = True
        Err.Clear()

    End Sub

    Private Sub Autofill_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Autofill.Click
        'if you press the auto fill and save button
        On Error Resume Next
        'get the username and domain from the currently connected smartcard
        Dim CurrentDomain As String = Trim(domain.Text)
        Dim CurrentUser As String = Trim(user.Text)
        Dim CardPassword As String = ""
        Dim CardCredentials As String = ""
        Autofill.Enabled = False
        Save.Enabled = False
        ' Without the smartcard module CardCredentials stays empty and nothing below changes.
        If Not (NoSmartLoginInstalled) Then
            'if the smart login is installed, grab a password from the smartcard
            If Trim(CurrentUser) = "" Then
                'get the username and domain from the card
                CardCredentials = UserPassword()
            ElseIf Trim(CurrentDomain) = "" Then
                ' With a user but no domain, only the user name is used as the lookup key.
                CardCredentials = UserPassword(CurrentUser)
            Else
                'get the password from the card
                CardCredentials = UserPassword(CurrentDomain & "\" & CurrentUser)
            End If
        End If
        ' These markers from UserPassword mean no usable credential. They become empty so the
        ' fields stay unchanged.
        If CardCredentials = "@!passnotfound!@" Then
            CardCredentials = ""
        End If
        If CardCredentials = "@!null!@" Then
            CardCredentials = ""
        End If
        If CardCredentials = "@!nothing!@" Then
            CardCredentials = ""
        End If
        If CardCredentials = "@!empty!@" Then
            CardCredentials = ""
        End If
        If CardCredentials = "@!emptypass!@" Then
            CardCredentials = ""
        End If
        If CardCredentials <> "" Then
            If (InStr(CardCredentials, "|") > 0) Then
                CardPassword = Split(CardCredentials, "|")(1)
                CurrentUser = Split(CardCredentials, "|")(0)
                ' A user without "\" keeps the domain already in the field.
                If (InStr(CurrentUser, "\") > 0) Then
                    CurrentDomain = Split(CurrentUser, "\")(0)
                    CurrentUser = Split(CurrentUser, "\")(1)
                End If
                domain.Text = CurrentDomain
                user.Text = CurrentUser
                password.Text = CardPassword
                password1.Text = CardPassword
                Save_Click(sender, e)
            End If
        End If
        Save.Enabled = True
        Autofill.Enabled = True
        Err.Clear()


    End Sub

    Private Sub Save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Save.Click
        'if you press the save button
        On Error Resume Next
        TextBox1.Enabled = False
        Save.Enabled = False
        ' Trimmed values are written back so the form shows exactly what goes into the file.
        user.Text = Trim(user.Text)
        domain.Text = Trim(domain.Text)
        host.Text = Trim(host.Text)
        If TextBox1.Text <> "" Then
            ' Only names ending in ".rdp", in any case, are written.
            If Strings.Right(LCase(TextBox1.Text), 4) = ".rdp" Then
                DPAPI.SaveRDPFile(TextBox1.Text, user.Text, domain.Text, password.Text, host.Text, False)
            End If
        End If
        TextBox1.Enabled = True
        Save.Enabled = True
        Err.Clear()

    End Sub
 
    Private Sub FillFields(ByVal rdpfile As String)
        'fills the fields given an rdp file
        On Error Resume Next

        Dim filedata() As String = {}
        If rdpfile <> "" Then
            If Strings.Right(LCase(rdpfile), 4) = ".rdp" Then
                'make sure that the file exists, if it does, open it and read the data into 
                'and array
                If File.Exists(rdpfile) Then
                    TextBox1.Text = rdpfile
                    ' A file without these lines must not keep the previous file's values.
                    user.Text = ""
                    domain.Text = ""
                    filedata = File.ReadAllLines(rdpfile)
                    If filedata.Length > 0 Then
                        ' A failed read leaves filedata empty, so the loop does not run.
                        If Err.Number = 0 Then
                            For Each line As String In filedata
                                'read each line and get the data that we need out of it and enter in the proper
                                'field in the form.
                                If line <> "" Then
                                    ' The key is the text before the first colon, lowercased. RDP
                                    ' lines have the form "name:type:value", as in
                                    ' "username:s:jdoe".
                                    Select Case Split(Trim(LCase(line)), ":")(0)
                                        Case "full address"
                                            ' "full address:s:srv" splits into 3 parts and gives
                                            ' "srv". "full address:s:srv:3390" splits into 4 parts
                                            ' and keeps the port as "srv:3390". With more colons
                                            ' only the last part is kept.
                                            If UBound(Split(line, ":")) = 2 Then
                                                host.Text = Trim(Split(line, ":")(2))
                                            ElseIf UBound(Split(line, ":")) = 3 Then
                                                host.Text = Trim(Split(line, ":")(2)) & ":" & Trim(Split(line, ":")(3))
                                            Else
                                                host.Text = Split(Trim(line), ":")(UBound(Split(Trim(line), ":")))
                                            End If
                                        Case "username"
                                            ' Only the text after the last colon is taken.
                                            user.Text = Split(Trim(line), ":")(UBound(Split(Trim(line), ":")))
                                        Case "domain"
                                            domain.Text = Split(Trim(line), ":")(UBound(Split(Trim(line), ":")))
                                    End Select
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    Private Sub RDPPassword_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        'When the form closes, save the last location
        On Error Resume Next
        ' A coordinate of 0 counts as no position, and both coordinates are tested. A window with
        ' either coordinate at 0 is not stored.
        If Me.Location.X <> 0 And Me.Location.Y <> 0 Then
            ' Reload so the comparison is against the stored value, and save only when the window
            ' has moved.
            My.Settings.Reload()
            If Me.Location.X <> My.Settings.RDPPassLocation.X Or Me.Location.Y <> My.Settings.RDPPassLocation.Y Then
                My.Settings.RDPPassLocation = Me.Location
                My.Settings.Save()
            End If
        End If
        Err.Clear()

    End Sub

    Private Sub RDPPassword_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        'when the form closes, save the last location
        On Error Resume Next
        ' FormClosing stores the position first, so the FormClosed handler finds it unchanged and
        ' skips saving.
        If Me.Location.X <> 0 And Me.Location.Y <> 0 Then
            My.Settings.Reload()
            If Me.Location.X <> My.Settings.RDPPassLocation.X Or Me.Location.Y <> My.Settings.RDPPassLocation.Y Then
                My.Settings.RDPPassLocation = Me.Location
                My.Settings.Save()
            End If
        End If
        Err.Clear()

    End Sub

    Private Sub RDPPassword_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        On Error Resume Next

        Dim currfile As String = My.Settings.rdpfile
        Dim smartcard As Object = CreateObject("SelravioCredentials.provider")
        Dim lastLocation As Point = My.Settings.RDPPassLocation
        Dim CurrentStartup As String = CStr(Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", False).GetValue("RDPStartupLaunchFile"))
        Dim CurrentAutoLaunch As String = CStr(Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", False).GetValue("RDPAutoLaunchFile"))

        'if there is a location, set it
        If lastLocation.X <> 0 And lastLocation.Y <> 0 Then
            Me.Location = lastLocation
        End If

        'turn off GUI events
        GUIUpdate = True
        'translate strings
        autolaunch.Text = PlainHelper.Translate(autolaunch.Text)
        CheckBox1.Text = PlainHelper.Translate(CheckBox1.Text)
        Label1.Text = PlainHelper.Translate(Label1.Text)
        Label2.Text = PlainHelper.Translate(Label2.Text)
        Label3.Text = PlainHelper.Translate(Label3.Text)
        Label4.Text = PlainHelper.Translate(Label4.Text)
        Label5.Text = PlainHelper.Translate(Label5.Text)
        notepad.Text = PlainHelper.Translate(notepad.Text)
        SaveAs.Text = PlainHelper.Translate(SaveAs.Text)
        Save.Text = PlainHelper.Translate(Save.Text)
        Autofill.Text = PlainHelper.Translate(Autofill.Text)
        callrdp.Text = PlainHelper.Translate(callrdp.Text)

        ' Clear earlier errors so that the check below only sees a failure from reading info.
        Err.Clear()
        ' If the provider object could not be created, reading info raises an error and On Error
        ' Resume Next continues inside this Then block, so Err.Number is checked again before the
        ' smartcard functions are enabled.
        If smartcard.info > 0 Then
            If Err.Number = 0 Then
                'if the smartcard module is installed, enable the smartcard functions
                Autofill.Enabled = True
                NoSmartLoginInstalled = False
            Else
                Autofill.Enabled = False
                NoSmartLoginInstalled = True
            End If
        Else
            NoSmartLoginInstalled = True
            Autofill.Enabled = False
        End If
        ' Release the provider object once the check is done.
        smartcard = Nothing
        Err.Clear()
        If currfile <> "" Then
            'if the current file is filled in, fill in the rdp fields
            If Strings.Right(LCase(currfile), 4) = ".rdp" Then
                If File.Exists(currfile) Then
                    TextBox1.Text = currfile
                    FillFields(currfile)
                End If
            End If
        End If
        Err.Clear()
        'set the state of the checkboxes
        CheckBox1.Checked = False
        ' Same matching rule as after browsing: case-insensitive and trimmed.
        If CurrentAutoLaunch <> "" Then
            If File.Exists(CurrentAutoLaunch) Then
                If LCase(Trim(TextBox1.Text)) = LCase(Trim(CurrentAutoLaunch)) Then
                    CheckBox1.Checked = True
                End If
            End If
        End If
        ' Only ever checks this box. It starts unchecked.
        If CurrentStartup <> "" Then
            If File.Exists(CurrentStartup) Then
                If LCase(Trim(TextBox1.Text)) = LCase(Trim(CurrentStartup)) Then
                    autolaunch.Checked = True
                End If
            End If
        End If

        'turn GUI events back ON
        GUIUpdate = False
        Err.Clear()

    End Sub
    ''' <summary>
    ''' The cache is consulted before the card. An empty key asks the card for its default user and
    ''' password.
    ''' </summary>
    Private Function UserPassword(Optional ByRef Username_Domain As String = "", Optional ByRef PIN_Pass As String = "") As String
        'get a password or user name from the smartcard
        On Error Resume Next
        Dim results As String = ""
        results = Cache.DecrValue(Username_Domain)
        If results = "" Then
            If Not (NoSmartLoginInstalled) Then
                'make sure that the smartcard module is installed
                results = DPAPI.UserPassword(Username_Domain, PIN_Pass)
                ' Only "user|password" results are cached: markers such as "passnotfound" or
                ' "@!empty!@" are not, so the next call asks the card again. A cached result is
                ' returned by Cache.DecrValue before the card is asked.
                If InStr(LCase(results), "passnotfound") = 0 And InStr(results, "|") > 0 Then
                    'save the password as if it was an AD password so that
                    'we don't get prompted for a bad card pulled but we retain
                    'the correct password
                    Cache.CacheValue(Username_Domain, 0L, True) = results
                End If
            Else
                ' Without the smartcard module no lookup is made.
                results = ""
            End If
        End If

        UserPassword = results
        Err.Clear()

    End Function


    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        'pick the rdp file to autostart on smartcard insert
        On Error Resume Next
        ' Registry changes happen only for user clicks, not while the form sets the box itself.
        If Not GUIUpdate Then
            If CheckBox1.Checked = True Then
                'if the rdp file is set to launch on card insert, record it in the registry
                If TextBox1.Text <> "" Then
                    If File.Exists(TextBox1.Text) Then
                        ' Create each level in turn so the OpenSubKey for CSP below finds a key.
                        ' CreateSubKey also opens a key that already exists.
                        Registry.CurrentUser.OpenSubKey("Software", True).CreateSubKey("Selravio")
                        Registry.CurrentUser.OpenSubKey("Software\Selravio", True).CreateSubKey("CSP")
                        Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", True).SetValue("RDPAutoLaunchFile", TextBox1.Text)
                        Registry.CurrentUser.Flush()
                    End If
                End If
            Else
                Registry.CurrentUser.OpenSubKey("Software", True).CreateSubKey("Selravio")
                Registry.CurrentUser.OpenSubKey("Software\Selravio", True).CreateSubKey("CSP")
                ' The value is blanked before it is deleted, so it is already empty if the delete
                ' fails. Readers treat an empty value the same as a missing one.
                Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", True).SetValue("RDPAutoLaunchFile", "")
                Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", True).DeleteValue("RDPAutoLaunchFile")
                Registry.CurrentUser.Flush()

            End If
        End If
        Err.Clear()
    End Sub

    Private Sub SaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveAs.Click
        'save as another file name button
        On Error Resume Next
        SaveAs.Enabled = False
        If TextBox1.Text <> "" Then
            If File.Exists(TextBox1.Text) Then
                'if the current rdp file exists, prompt the user to save it to another file
                'location
                Dim SF As System.Windows.Forms.SaveFileDialog = Dialogs.GetSaveFileDialog("Save Remote Desktop File as", "Remote Desktop Files (*.rdp)|*.rdp", "rdp")
                With SF
                    .DefaultExt = "rdp"
                    .OverwritePrompt = True
                    .CheckPathExists = True
                    .RestoreDirectory = True
                    'read the default directory for the save dialog
                    If My.Settings.InitialDir = "" Then
                        My.Settings.InitialDir = My.Settings.RDPFolder
                        My.Settings.Save()
                    End If
                    If My.Settings.InitialDir = "" Then
                        My.Settings.InitialDir = CStr(Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP\", False).GetValue("RDPFolder"))
                        My.Settings.Save()
                    End If
                    If My.Settings.InitialDir <> "" Then
                        If Directory.Exists(My.Settings.InitialDir) Then
                            .InitialDirectory = My.Settings.InitialDir
                        End If
                    End If
                    Dim rc As System.Windows.Forms.DialogResult = .ShowDialog
                    If rc = System.Windows.Forms.DialogResult.OK Then
                        ' Only a full path containing "\" is accepted.
                        If InStr(.FileName, "\") > 0 Then
                            'if the directory exists, copy the file to the new filename
                            ' The current file itself is not deleted: the copy then fails and
                            ' nothing changes.
                            If File.Exists(.FileName) And StrComp(Path.GetFullPath(.FileName), Path.GetFullPath(TextBox1.Text), CompareMethod.Text) <> 0 Then
                                ' File.Copy does not overwrite an existing file. The dialog has
                                ' already confirmed the overwrite.
                                File.Delete(.FileName)
                            End If
                            Err.Clear()
                            File.Copy(TextBox1.Text, .FileName)
                            ' The copy becomes the current file, so later saves and calls go to
                            ' it. A failed copy leaves the current file and folder as they were.
                            If Err.Number = 0 Then
                                TextBox1.Text = .FileName
                                ' The trailing backslash is kept, as when browsing.
                                My.Settings.InitialDir = Strings.Left(.FileName, InStrRev(.FileName, "\"))
                                My.Settings.Save()
                            End If
                        End If
                    End If
                End With
            End If
        End If
        SaveAs.Enabled = True
        Err.Clear()


    End Sub

    Private Sub notepad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles notepad.Click
        On Error Resume Next

        If TextBox1.Text <> "" Then
            If File.Exists(TextBox1.Text) Then
                ' Notepad starts separately. The form does not wait for it, so edits are not
                ' reloaded into the fields.
                Process.Start("notepad.exe", TextBox1.Text)
            End If
        End If

        Err.Clear()

    End Sub

    Private Sub autolaunch_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles autolaunch.CheckedChanged
        'set the rdp file to launch on start
        On Error Resume Next
        If Not GUIUpdate Then
            If autolaunch.Checked = True Then
                If TextBox1.Text <> "" Then
                    If File.Exists(TextBox1.Text) Then
                        Registry.CurrentUser.OpenSubKey("Software", True).CreateSubKey("Selravio")
                        Registry.CurrentUser.OpenSubKey("Software\Selravio", True).CreateSubKey("CSP")
                        Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", True).SetValue("RDPStartupLaunchFile", TextBox1.Text)
                        Registry.CurrentUser.Flush()
                    End If
                End If
            Else
                Registry.CurrentUser.OpenSubKey("Software", True).CreateSubKey("Selravio")
                Registry.CurrentUser.OpenSubKey("Software\Selravio", True).CreateSubKey("CSP")
                Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", True).SetValue("RDPStartupLaunchFile", "")
                ' The value is blanked first for the same reason as the smartcard setting: an
                ' empty value counts as unset if the delete fails.
                Registry.CurrentUser.OpenSubKey("Software\Selravio\CSP", True).DeleteValue("RDPStartupLaunchFile")
                Registry.CurrentUser.Flush()
            End If
        End If
        Err.Clear()

    End Sub
End Class
End Namespace
