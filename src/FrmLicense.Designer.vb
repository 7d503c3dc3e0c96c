<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmLicense
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ButReg = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.Lbl1 = New System.Windows.Forms.Label()
        Me.Txt1 = New System.Windows.Forms.TextBox()
        Me.Txt2 = New System.Windows.Forms.TextBox()
        Me.Lbl2 = New System.Windows.Forms.Label()
        Me.LblRegType = New System.Windows.Forms.Label()
        Me.ROnline = New System.Windows.Forms.RadioButton()
        Me.RManual = New System.Windows.Forms.RadioButton()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.ButHelp = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButReg
        '
        Me.ButReg.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.ButReg.Location = New System.Drawing.Point(22, 128)
        Me.ButReg.Name = "ButReg"
        Me.ButReg.Size = New System.Drawing.Size(67, 23)
        Me.ButReg.TabIndex = 0
        Me.ButReg.Text = "Register"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(96, 128)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        '
        'Lbl1
        '
        Me.Lbl1.AutoSize = True
        Me.Lbl1.Location = New System.Drawing.Point(45, 36)
        Me.Lbl1.Name = "Lbl1"
        Me.Lbl1.Size = New System.Drawing.Size(89, 13)
        Me.Lbl1.TabIndex = 1
        Me.Lbl1.Text = "Enter License ID:"
        '
        'Txt1
        '
        Me.Txt1.Location = New System.Drawing.Point(48, 52)
        Me.Txt1.Name = "Txt1"
        Me.Txt1.Size = New System.Drawing.Size(149, 20)
        Me.Txt1.TabIndex = 2
        '
        'Txt2
        '
        Me.Txt2.Location = New System.Drawing.Point(48, 100)
        Me.Txt2.Name = "Txt2"
        Me.Txt2.Size = New System.Drawing.Size(149, 20)
        Me.Txt2.TabIndex = 4
        '
        'Lbl2
        '
        Me.Lbl2.AutoSize = True
        Me.Lbl2.Location = New System.Drawing.Point(45, 84)
        Me.Lbl2.Name = "Lbl2"
        Me.Lbl2.Size = New System.Drawing.Size(124, 13)
        Me.Lbl2.TabIndex = 3
        Me.Lbl2.Text = "Enter License Password:"
        '
        'LblRegType
        '
        Me.LblRegType.AutoSize = True
        Me.LblRegType.Location = New System.Drawing.Point(12, 9)
        Me.LblRegType.Name = "LblRegType"
        Me.LblRegType.Size = New System.Drawing.Size(203, 13)
        Me.LblRegType.TabIndex = 6
        Me.LblRegType.Text = "Register the software through the Internet"
        '
        'ROnline
        '
        Me.ROnline.AutoSize = True
        Me.ROnline.Location = New System.Drawing.Point(47, 28)
        Me.ROnline.Name = "ROnline"
        Me.ROnline.Size = New System.Drawing.Size(118, 17)
        Me.ROnline.TabIndex = 7
        Me.ROnline.TabStop = True
        Me.ROnline.Text = "OnLine Registration"
        Me.ROnline.UseVisualStyleBackColor = True
        '
        'RManual
        '
        Me.RManual.AutoSize = True
        Me.RManual.Location = New System.Drawing.Point(47, 61)
        Me.RManual.Name = "RManual"
        Me.RManual.Size = New System.Drawing.Size(119, 17)
        Me.RManual.TabIndex = 8
        Me.RManual.TabStop = True
        Me.RManual.Text = "Manual Registration"
        Me.RManual.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.RManual)
        Me.GroupBox1.Controls.Add(Me.ROnline)
        Me.GroupBox1.Location = New System.Drawing.Point(32, 215)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(200, 100)
        Me.GroupBox1.TabIndex = 9
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Registration Mode"
        '
        'ButHelp
        '
        Me.ButHelp.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.ButHelp.Location = New System.Drawing.Point(169, 128)
        Me.ButHelp.Name = "ButHelp"
        Me.ButHelp.Size = New System.Drawing.Size(67, 23)
        Me.ButHelp.TabIndex = 10
        Me.ButHelp.Text = "Help"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.DarkRed
        Me.Label1.Location = New System.Drawing.Point(30, 161)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(190, 13)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "To purchase, visit www.homeseer.com" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'FrmLicense
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(260, 187)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ButHelp)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.LblRegType)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.ButReg)
        Me.Controls.Add(Me.Txt2)
        Me.Controls.Add(Me.Lbl2)
        Me.Controls.Add(Me.Txt1)
        Me.Controls.Add(Me.Lbl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmLicense"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "License"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ButReg As Button
    Friend WithEvents Cancel_Button As Button
    Friend WithEvents Lbl1 As Label
    Friend WithEvents Txt1 As TextBox
    Friend WithEvents Txt2 As TextBox
    Friend WithEvents Lbl2 As Label
    Friend WithEvents LblRegType As Label
    Friend WithEvents ROnline As RadioButton
    Friend WithEvents RManual As RadioButton
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents ButHelp As Button
    Friend WithEvents Label1 As Label
End Class
