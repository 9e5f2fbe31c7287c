Namespace GalveVo
''' <summary>
''' The hub: one button per screen, each opened as a modeless window.
''' </summary>
Public Class PopupForm

    Private Sub PopupForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Only direct children of the form are translated; controls nested in a panel or group
        ' keep their text.
        For Each Item As Control In Me.Controls
            Item.Text = PlainHelper.Translate(Item.Text)
        Next
        Me.Text = PlainHelper.Translate(Me.Text)
    End Sub

    Private Sub RDPFileButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RDPFileButton.Click
        ' Each click creates a new window, so repeated clicks open several copies. Show returns at
        ' once.
        Dim Screen As New RDPPassword()
        Screen.Show()
    End Sub

    Private Sub EditorButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles EditorButton.Click
        Dim Screen As New EnumWindows.Editor()
        Screen.Show()
    End Sub

    Private Sub TemplateCreatorButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles TemplateCreatorButton.Click
        Dim Screen As New EnumWindows.TemplateCreator()
        Screen.Show()
    End Sub

    Private Sub ConnectButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ConnectButton.Click
        DPAPI.CallRDP()
    End Sub

    Private Sub ExitButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ExitButton.Click
        ' When the form was opened with ShowDialog, setting DialogResult closes it and returns
        ' Abort to the caller.
        Me.DialogResult = DialogResult.Abort
    End Sub
End Class
End Namespace
