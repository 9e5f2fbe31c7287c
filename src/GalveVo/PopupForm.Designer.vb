Namespace GalveVo
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PopupForm
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.RDPFileButton = New System.Windows.Forms.Button()
        Me.EditorButton = New System.Windows.Forms.Button()
        Me.TemplateCreatorButton = New System.Windows.Forms.Button()
        Me.ConnectButton = New System.Windows.Forms.Button()
        Me.ExitButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'RDPFileButton
        '
        Me.RDPFileButton.Location = New System.Drawing.Point(12, 12)
        Me.RDPFileButton.Name = "RDPFileButton"
        Me.RDPFileButton.Size = New System.Drawing.Size(200, 24)
        Me.RDPFileButton.TabIndex = 0
        Me.RDPFileButton.Text = "Remote Desktop file"
        '
        'EditorButton
        '
        Me.EditorButton.Location = New System.Drawing.Point(12, 42)
        Me.EditorButton.Name = "EditorButton"
        Me.EditorButton.Size = New System.Drawing.Size(200, 24)
        Me.EditorButton.TabIndex = 1
        Me.EditorButton.Text = "SSO data editor"
        '
        'TemplateCreatorButton
        '
        Me.TemplateCreatorButton.Location = New System.Drawing.Point(12, 72)
        Me.TemplateCreatorButton.Name = "TemplateCreatorButton"
        Me.TemplateCreatorButton.Size = New System.Drawing.Size(200, 24)
        Me.TemplateCreatorButton.TabIndex = 2
        Me.TemplateCreatorButton.Text = "Template creator"
        '
        'ConnectButton
        '
        Me.ConnectButton.Location = New System.Drawing.Point(12, 102)
        Me.ConnectButton.Name = "ConnectButton"
        Me.ConnectButton.Size = New System.Drawing.Size(200, 24)
        Me.ConnectButton.TabIndex = 3
        Me.ConnectButton.Text = "Connect..."
        '
        'ExitButton
        '
        Me.ExitButton.Location = New System.Drawing.Point(12, 132)
        Me.ExitButton.Name = "ExitButton"
        Me.ExitButton.Size = New System.Drawing.Size(200, 24)
        Me.ExitButton.TabIndex = 4
        Me.ExitButton.Text = "Exit"
        '
        'PopupForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(224, 168)
        Me.Controls.Add(Me.RDPFileButton)
        Me.Controls.Add(Me.EditorButton)
        Me.Controls.Add(Me.TemplateCreatorButton)
        Me.Controls.Add(Me.ConnectButton)
        Me.Controls.Add(Me.ExitButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "PopupForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "rdplauncher"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RDPFileButton As System.Windows.Forms.Button
    Friend WithEvents EditorButton As System.Windows.Forms.Button
    Friend WithEvents TemplateCreatorButton As System.Windows.Forms.Button
    Friend WithEvents ConnectButton As System.Windows.Forms.Button
    Friend WithEvents ExitButton As System.Windows.Forms.Button
End Class
End Namespace
