Namespace GalveVo
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RDPPassword
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RDPPassword))
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.host = New System.Windows.Forms.TextBox
        Me.user = New System.Windows.Forms.TextBox
        Me.domain = New System.Windows.Forms.TextBox
        Me.password = New System.Windows.Forms.TextBox
        Me.password1 = New System.Windows.Forms.TextBox
        Me.Save = New System.Windows.Forms.Button
        Me.callrdp = New System.Windows.Forms.Button
        Me.Autofill = New System.Windows.Forms.Button
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.SaveAs = New System.Windows.Forms.Button
        Me.notepad = New System.Windows.Forms.Button
        Me.autolaunch = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(12, 13)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(288, 20)
        Me.TextBox1.TabIndex = 0
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(309, 12)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(33, 21)
        Me.Button1.TabIndex = 1
        Me.Button1.Text = "..."
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 109)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(58, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Username:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(9, 144)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(46, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Domain:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(9, 179)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(56, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Password:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(9, 212)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(94, 13)
        Me.Label4.TabIndex = 5
        Me.Label4.Text = "Repeat Password:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(9, 76)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(32, 13)
        Me.Label5.TabIndex = 6
        Me.Label5.Text = "Host:"
        '
        'host
        '
        Me.host.Location = New System.Drawing.Point(128, 69)
        Me.host.Name = "host"
        Me.host.Size = New System.Drawing.Size(214, 20)
        Me.host.TabIndex = 7
        '
        'user
        '
        Me.user.Location = New System.Drawing.Point(128, 102)
        Me.user.Name = "user"
        Me.user.Size = New System.Drawing.Size(214, 20)
        Me.user.TabIndex = 8
        '
        'domain
        '
        Me.domain.Location = New System.Drawing.Point(128, 137)
        Me.domain.Name = "domain"
        Me.domain.Size = New System.Drawing.Size(214, 20)
        Me.domain.TabIndex = 9
        '
        'password
        '
        Me.password.Location = New System.Drawing.Point(128, 172)
        Me.password.Name = "password"
        Me.password.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.password.Size = New System.Drawing.Size(214, 20)
        Me.password.TabIndex = 10
        '
        'password1
        '
        Me.password1.Location = New System.Drawing.Point(128, 205)
        Me.password1.Name = "password1"
        Me.password1.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.password1.Size = New System.Drawing.Size(214, 20)
        Me.password1.TabIndex = 11
        '
        'Save
        '
        Me.Save.Location = New System.Drawing.Point(129, 305)
        Me.Save.Name = "Save"
        Me.Save.Size = New System.Drawing.Size(94, 27)
        Me.Save.TabIndex = 12
        Me.Save.Text = "Save"
        Me.Save.UseVisualStyleBackColor = True
        '
        'callrdp
        '
        Me.callrdp.Location = New System.Drawing.Point(228, 305)
        Me.callrdp.Name = "callrdp"
        Me.callrdp.Size = New System.Drawing.Size(113, 26)
        Me.callrdp.TabIndex = 13
        Me.callrdp.Text = "Save and Call RDP"
        Me.callrdp.UseVisualStyleBackColor = True
        '
        'Autofill
        '
        Me.Autofill.Location = New System.Drawing.Point(12, 305)
        Me.Autofill.Name = "Autofill"
        Me.Autofill.Size = New System.Drawing.Size(110, 27)
        Me.Autofill.TabIndex = 14
        Me.Autofill.Text = "Auto Fill and Save"
        Me.Autofill.UseVisualStyleBackColor = True
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(128, 243)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(156, 17)
        Me.CheckBox1.TabIndex = 15
        Me.CheckBox1.Text = "Launch on Smartcard insert"
        Me.CheckBox1.UseVisualStyleBackColor = True
        '
        'SaveAs
        '
        Me.SaveAs.Location = New System.Drawing.Point(239, 39)
        Me.SaveAs.Name = "SaveAs"
        Me.SaveAs.Size = New System.Drawing.Size(103, 24)
        Me.SaveAs.TabIndex = 16
        Me.SaveAs.Text = "Save as"
        Me.SaveAs.UseVisualStyleBackColor = True
        '
        'notepad
        '
        Me.notepad.Location = New System.Drawing.Point(129, 39)
        Me.notepad.Name = "notepad"
        Me.notepad.Size = New System.Drawing.Size(103, 23)
        Me.notepad.TabIndex = 17
        Me.notepad.Text = "Notepad"
        Me.notepad.UseVisualStyleBackColor = True
        '
        'autolaunch
        '
        Me.autolaunch.AutoSize = True
        Me.autolaunch.Location = New System.Drawing.Point(129, 266)
        Me.autolaunch.Name = "autolaunch"
        Me.autolaunch.Size = New System.Drawing.Size(173, 17)
        Me.autolaunch.TabIndex = 18
        Me.autolaunch.Text = "Automatically launch on startup"
        Me.autolaunch.UseVisualStyleBackColor = True
        '
        'RDPPassword
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(353, 343)
        Me.Controls.Add(Me.autolaunch)
        Me.Controls.Add(Me.notepad)
        Me.Controls.Add(Me.SaveAs)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.Autofill)
        Me.Controls.Add(Me.callrdp)
        Me.Controls.Add(Me.Save)
        Me.Controls.Add(Me.password1)
        Me.Controls.Add(Me.password)
        Me.Controls.Add(Me.domain)
        Me.Controls.Add(Me.user)
        Me.Controls.Add(Me.host)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.TextBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "RDPPassword"
        Me.Text = "RDP Password"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents host As System.Windows.Forms.TextBox
    Friend WithEvents user As System.Windows.Forms.TextBox
    Friend WithEvents domain As System.Windows.Forms.TextBox
    Friend WithEvents password As System.Windows.Forms.TextBox
    Friend WithEvents password1 As System.Windows.Forms.TextBox
    Friend WithEvents Save As System.Windows.Forms.Button
    Friend WithEvents callrdp As System.Windows.Forms.Button
    Friend WithEvents Autofill As System.Windows.Forms.Button
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents SaveAs As System.Windows.Forms.Button
    Friend WithEvents notepad As System.Windows.Forms.Button
    Friend WithEvents autolaunch As System.Windows.Forms.CheckBox
End Class
End Namespace
