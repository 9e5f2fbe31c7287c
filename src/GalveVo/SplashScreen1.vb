Namespace GalveVo
''' <summary>
''' Shown while credentials are fetched from the card.
''' </summary>
Public Class SplashScreen1
    Inherits Form

    Private ReadOnly Message As New Label()

    Public Sub New()
        Me.FormBorderStyle = FormBorderStyle.FixedToolWindow
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(260, 60)
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.Text = "rdplauncher"
        Message.Dock = DockStyle.Fill
        Message.TextAlign = ContentAlignment.MiddleCenter
        Me.Controls.Add(Message)
    End Sub

    Public Property formtext() As String
        Get
            Return Message.Text
        End Get
        Set(ByVal value As String)
            Message.Text = value
            ' Refresh repaints the label at once; without it the new text would only appear when
            ' messages are next pumped, which may not happen while the caller keeps the UI thread
            ' busy with its own work.
            Message.Refresh()
        End Set
    End Property
End Class
End Namespace
