Namespace GalveVo
''' <summary>
''' The application's start: MainForm, the tray icon, the hub, the startup launch and the card
''' watcher.
''' </summary>
Public Class AppContext
    Inherits ApplicationContext

    Private WithEvents TrayIcon As New NotifyIcon()

    Public Sub New()
        MyBase.New(New MainForm())
        TrayIcon.Icon = My.Resources.RemoteMachine
        TrayIcon.Text = "rdplauncher"
        TrayIcon.Visible = True
        AddHandler MainForm.Shown, AddressOf StartUp
        Dim CardWatcher As New Threading.Thread(AddressOf WatchCards)
        CardWatcher.IsBackground = True
        CardWatcher.Start()
    End Sub

    Private Sub StartUp(ByVal sender As Object, ByVal e As EventArgs)
        ' "Automatically launch on startup" in the RDP Password window names this file.
        Dim StartupFile As String = PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\CSP\RDPStartupLaunchFile", False, False)
        If StartupFile <> "" AndAlso IO.File.Exists(StartupFile) Then DPAPI.CallRDP(StartupFile)
        ' The hub opens once at start, so the program is usable where there is no tray.
        OtherMethods.ShowDialog()
    End Sub

    Private Sub TrayIcon_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TrayIcon.Click
        OtherMethods.ShowDialog()
    End Sub

    ''' <summary>
    ''' Polls the card reader; when a card is inserted, the file chosen for "Launch on Smartcard
    ''' insert" is started on the UI thread.
    ''' </summary>
    Private Sub WatchCards()
        CardThreadRunning = True
        InsertedCards = MiniCSP.CardsAvailable
        Do Until StopCardThreadRunning
            Threading.Thread.Sleep(500)
            Dim Cards As Integer = MiniCSP.CardsAvailable
            CardNumberChanged = Cards <> InsertedCards
            If Cards > InsertedCards Then
                Dim LaunchFile As String = PlainHelper.RegistryRW_STR("HKCU\Software\Selravio\CSP\RDPAutoLaunchFile", False, False)
                If LaunchFile <> "" AndAlso IO.File.Exists(LaunchFile) Then MainForm.BeginInvoke(New Action(Sub() DPAPI.CallRDP(LaunchFile)))
            End If
            InsertedCards = Cards
        Loop
        CardThreadRunning = False
    End Sub

    ''' <summary>
    ''' Closing MainForm ends the program and the card watcher.
    ''' </summary>
    Protected Overrides Sub OnMainFormClosed(ByVal sender As Object, ByVal e As EventArgs)
        OtherMethods.ExitApplication()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then TrayIcon.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
End Namespace
