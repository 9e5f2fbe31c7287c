Namespace GalveVo
''' <summary>
''' The application's start: MainForm, the tray icon and the hub.
''' </summary>
Public Class AppContext
    Inherits ApplicationContext

    Private WithEvents TrayIcon As New NotifyIcon()

    Public Sub New()
        MyBase.New(New MainForm())
        TrayIcon.Icon = My.Resources.RemoteMachine
        TrayIcon.Text = "rdplauncher"
        TrayIcon.Visible = True
        ' The hub opens once at start, so the program is usable where there is no tray.
        AddHandler MainForm.Shown, AddressOf ShowHub
    End Sub

    Private Sub ShowHub(ByVal sender As Object, ByVal e As EventArgs)
        OtherMethods.ShowDialog()
    End Sub

    Private Sub TrayIcon_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TrayIcon.Click
        OtherMethods.ShowDialog()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then TrayIcon.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
End Namespace
