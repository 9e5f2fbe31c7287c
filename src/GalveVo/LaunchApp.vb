Imports System.Diagnostics
Imports EnumWindows.SelravioWindows
Imports System.Threading
Imports System.Reflection

Namespace GalveVo
Public Module LaunchApp
    Private WithEvents TriggerTimer As System.Windows.Forms.Timer = Nothing
    Private WithEvents WindowMonitor As New EnumWindows.SelravioWindows
    Private Last_Item As EnumWindows.SelravioWindows.ItemFingerPrint
    Private last_hwnd As IntPtr = IntPtr.Zero
    Private Last_pID As Integer = 0
    Private Last_Windows As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' Windows Forms and the COM object below need a single-threaded apartment.
    ''' </summary>
    <STAThread()> _
    Public Sub Main()
        On Error Resume Next
        Dim dupe_process As Diagnostics.Process = Nothing
        Dim ThisProcess As Diagnostics.Process = Diagnostics.Process.GetCurrentProcess()
        ' Matching is by process name, so a renamed executable is not seen as a duplicate.
        Dim otherInstances As Diagnostics.Process() = Diagnostics.Process.GetProcessesByName("rdplauncher")
        Dim IsOtherInstance As Boolean = False
        Err.Clear()
        If otherInstances.Length > 0 And ThisProcess.Id <> 0 Then
            If Err.Number = 0 Then
                For Each dupe_process In otherInstances
                    ' Copies in other sessions are ignored, so each user session may run one copy.
                    If dupe_process.SessionId = ThisProcess.SessionId Then
                        ' This process matches the name too, so it is excluded by Id.
                        If dupe_process.Id <> ThisProcess.Id Then
                            ' Under On Error Resume Next, a failed property read resumes inside
                            ' the If; this check stops such a failure from marking a duplicate.
                            If Err.Number = 0 Then
                                IsOtherInstance = True
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If
        End If
        If IsOtherInstance = False Then
            TriggerTimer = New System.Windows.Forms.Timer
            TriggerTimer.Enabled = False

            Application.EnableVisualStyles()
            PlainHelper.PrepVirtual()

            ' Run blocks until the context exits, so the object below is created only after that.
            Application.Run(New AppContext())

            Dim CertInstaller = CreateObject("SelravioCertInstaller.icache")
            If CertInstaller.info > 0 Then

            End If
            CertInstaller = Nothing
        Else
            ' A second copy in the same session exits without showing any window.
            Application.Exit()
        End If
        Err.Clear()
    End Sub

    Private Sub WindowMonitor_ClickedButton(ByVal pID As Integer, ByVal hWnd As IntPtr, ByVal MainWindowHandle As Integer, ByVal Item As EnumWindows.SelravioWindows.ItemFingerPrint) Handles WindowMonitor.ClickedButton
        On Error Resume Next
        Err.Clear()
    End Sub

    Private Sub TriggerTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TriggerTimer.Tick
        On Error Resume Next
        Err.Clear()
    End Sub

End Module
End Namespace
