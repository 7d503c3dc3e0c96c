<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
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
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMain))
    Me.LblInterface = New System.Windows.Forms.Label()
    Me.CmbInterfaces = New System.Windows.Forms.ComboBox()
    Me.LabelSelectUpdateFile = New System.Windows.Forms.Label()
    Me.CmbFiles = New System.Windows.Forms.ComboBox()
    Me.DlgSelectHexFile = New System.Windows.Forms.OpenFileDialog()
    Me.ButtonAddDevice = New System.Windows.Forms.Button()
    Me.ButtonRemoveDevice = New System.Windows.Forms.Button()
    Me.GroupBoxStep1 = New System.Windows.Forms.GroupBox()
    Me.ButErase = New System.Windows.Forms.Button()
    Me.ButAddToNetwork = New System.Windows.Forms.Button()
    Me.ButEnableInterface = New System.Windows.Forms.Button()
    Me.TxtIP = New System.Windows.Forms.TextBox()
    Me.LabelZNetIPAddress = New System.Windows.Forms.Label()
    Me.CmbComPort = New System.Windows.Forms.ComboBox()
    Me.LabelComPort = New System.Windows.Forms.Label()
    Me.GroupBoxStep2AddDeviceToBeUpdated = New System.Windows.Forms.GroupBox()
    Me.LstDevices = New System.Windows.Forms.ListView()
    Me.NodeNum = New System.Windows.Forms.ColumnHeader()
    Me.Manufacturer = New System.Windows.Forms.ColumnHeader()
    Me.c_id = New System.Windows.Forms.ColumnHeader()
    Me.c_type = New System.Windows.Forms.ColumnHeader()
    Me.c_ver = New System.Windows.Forms.ColumnHeader()
    Me.Label1 = New System.Windows.Forms.Label()
    Me.GroupBoxStep3SelectFile = New System.Windows.Forms.GroupBox()
    Me.LblFileSelected = New System.Windows.Forms.Label()
    Me.GroupBoxStep4UpdateDevice = New System.Windows.Forms.GroupBox()
    Me.LblProgress = New System.Windows.Forms.Label()
    Me.ProgressAll = New System.Windows.Forms.ProgressBar()
    Me.ProgressDevice = New System.Windows.Forms.ProgressBar()
    Me.ButAbort = New System.Windows.Forms.Button()
    Me.LblStatus = New System.Windows.Forms.Label()
    Me.LabelStatus = New System.Windows.Forms.Label()
    Me.ButStartUpdate = New System.Windows.Forms.Button()
    Me.Label3 = New System.Windows.Forms.Label()
    Me.LblVersion = New System.Windows.Forms.Label()
    Me.TxtLog = New System.Windows.Forms.TextBox()
    Me.PicLogo = New System.Windows.Forms.PictureBox()
    Me.PicHelp = New System.Windows.Forms.PictureBox()
    Me.GroupBoxStep1.SuspendLayout()
    Me.GroupBoxStep2AddDeviceToBeUpdated.SuspendLayout()
    Me.GroupBoxStep3SelectFile.SuspendLayout()
    Me.GroupBoxStep4UpdateDevice.SuspendLayout()
    CType(Me.PicLogo, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.PicHelp, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'LblInterface
    '
    Me.LblInterface.AutoSize = True
    Me.LblInterface.Location = New System.Drawing.Point(24, 41)
    Me.LblInterface.Name = "LblInterface"
    Me.LblInterface.Size = New System.Drawing.Size(77, 20)
    Me.LblInterface.TabIndex = 0
    Me.LblInterface.Text = "Interface:"
    '
    'CmbInterfaces
    '
    Me.CmbInterfaces.FormattingEnabled = True
    Me.CmbInterfaces.Location = New System.Drawing.Point(28, 64)
    Me.CmbInterfaces.Name = "CmbInterfaces"
    Me.CmbInterfaces.Size = New System.Drawing.Size(242, 28)
    Me.CmbInterfaces.TabIndex = 1
    '
    'LabelSelectUpdateFile
    '
    Me.LabelSelectUpdateFile.AutoSize = True
    Me.LabelSelectUpdateFile.Location = New System.Drawing.Point(13, 51)
    Me.LabelSelectUpdateFile.Name = "LabelSelectUpdateFile"
    Me.LabelSelectUpdateFile.Size = New System.Drawing.Size(38, 20)
    Me.LabelSelectUpdateFile.TabIndex = 2
    Me.LabelSelectUpdateFile.Text = "File:"
    '
    'CmbFiles
    '
    Me.CmbFiles.FormattingEnabled = True
    Me.CmbFiles.Location = New System.Drawing.Point(17, 74)
    Me.CmbFiles.Name = "CmbFiles"
    Me.CmbFiles.Size = New System.Drawing.Size(452, 28)
    Me.CmbFiles.TabIndex = 3
    '
    'DlgSelectHexFile
    '
    Me.DlgSelectHexFile.FileName = "OpenFileDialog1"
    Me.DlgSelectHexFile.Filter = "Firmware Files(*.hex;*.hec;*.gbl)|*.HEX;*.HEC;*.GBL"
    '
    'ButtonAddDevice
    '
    Me.ButtonAddDevice.BackColor = System.Drawing.Color.LightGreen
    Me.ButtonAddDevice.Location = New System.Drawing.Point(28, 304)
    Me.ButtonAddDevice.Name = "ButtonAddDevice"
    Me.ButtonAddDevice.Size = New System.Drawing.Size(162, 46)
    Me.ButtonAddDevice.TabIndex = 6
    Me.ButtonAddDevice.Text = "Add Device"
    Me.ButtonAddDevice.UseVisualStyleBackColor = False
    '
    'ButtonRemoveDevice
    '
    Me.ButtonRemoveDevice.BackColor = System.Drawing.Color.MistyRose
    Me.ButtonRemoveDevice.Location = New System.Drawing.Point(208, 304)
    Me.ButtonRemoveDevice.Name = "ButtonRemoveDevice"
    Me.ButtonRemoveDevice.Size = New System.Drawing.Size(162, 46)
    Me.ButtonRemoveDevice.TabIndex = 7
    Me.ButtonRemoveDevice.Text = "Remove Device"
    Me.ButtonRemoveDevice.UseVisualStyleBackColor = False
    '
    'GroupBoxStep1
    '
    Me.GroupBoxStep1.Controls.Add(Me.ButErase)
    Me.GroupBoxStep1.Controls.Add(Me.ButAddToNetwork)
    Me.GroupBoxStep1.Controls.Add(Me.ButEnableInterface)
    Me.GroupBoxStep1.Controls.Add(Me.TxtIP)
    Me.GroupBoxStep1.Controls.Add(Me.LabelZNetIPAddress)
    Me.GroupBoxStep1.Controls.Add(Me.CmbComPort)
    Me.GroupBoxStep1.Controls.Add(Me.LabelComPort)
    Me.GroupBoxStep1.Controls.Add(Me.CmbInterfaces)
    Me.GroupBoxStep1.Controls.Add(Me.LblInterface)
    Me.GroupBoxStep1.Location = New System.Drawing.Point(12, 34)
    Me.GroupBoxStep1.Name = "GroupBoxStep1"
    Me.GroupBoxStep1.Size = New System.Drawing.Size(712, 253)
    Me.GroupBoxStep1.TabIndex = 8
    Me.GroupBoxStep1.TabStop = False
    Me.GroupBoxStep1.Text = "Step 1 Select Connected Z-Wave Interface"
    '
    'ButErase
    '
    Me.ButErase.BackColor = System.Drawing.SystemColors.ControlLight
    Me.ButErase.Location = New System.Drawing.Point(524, 169)
    Me.ButErase.Name = "ButErase"
    Me.ButErase.Size = New System.Drawing.Size(162, 46)
    Me.ButErase.TabIndex = 10
    Me.ButErase.Text = "Erase Interface"
    Me.ButErase.UseVisualStyleBackColor = False
    '
    'ButAddToNetwork
    '
    Me.ButAddToNetwork.BackColor = System.Drawing.SystemColors.ControlLight
    Me.ButAddToNetwork.Location = New System.Drawing.Point(28, 169)
    Me.ButAddToNetwork.Name = "ButAddToNetwork"
    Me.ButAddToNetwork.Size = New System.Drawing.Size(328, 46)
    Me.ButAddToNetwork.TabIndex = 8
    Me.ButAddToNetwork.Text = "Add To / Remove From Existing System"
    Me.ButAddToNetwork.UseVisualStyleBackColor = False
    '
    'ButEnableInterface
    '
    Me.ButEnableInterface.Location = New System.Drawing.Point(28, 106)
    Me.ButEnableInterface.Name = "ButEnableInterface"
    Me.ButEnableInterface.Size = New System.Drawing.Size(162, 46)
    Me.ButEnableInterface.TabIndex = 7
    Me.ButEnableInterface.Text = "Enable"
    Me.ButEnableInterface.UseVisualStyleBackColor = True
    '
    'TxtIP
    '
    Me.TxtIP.Location = New System.Drawing.Point(449, 66)
    Me.TxtIP.Name = "TxtIP"
    Me.TxtIP.Size = New System.Drawing.Size(178, 26)
    Me.TxtIP.TabIndex = 5
    '
    'LabelZNetIPAddress
    '
    Me.LabelZNetIPAddress.AutoSize = True
    Me.LabelZNetIPAddress.Location = New System.Drawing.Point(445, 42)
    Me.LabelZNetIPAddress.Name = "LabelZNetIPAddress"
    Me.LabelZNetIPAddress.Size = New System.Drawing.Size(135, 20)
    Me.LabelZNetIPAddress.TabIndex = 4
    Me.LabelZNetIPAddress.Text = "Z-Net IP Address:"
    '
    'CmbComPort
    '
    Me.CmbComPort.FormattingEnabled = True
    Me.CmbComPort.Location = New System.Drawing.Point(299, 65)
    Me.CmbComPort.Name = "CmbComPort"
    Me.CmbComPort.Size = New System.Drawing.Size(121, 28)
    Me.CmbComPort.TabIndex = 3
    '
    'LabelComPort
    '
    Me.LabelComPort.AutoSize = True
    Me.LabelComPort.Location = New System.Drawing.Point(295, 41)
    Me.LabelComPort.Name = "LabelComPort"
    Me.LabelComPort.Size = New System.Drawing.Size(79, 20)
    Me.LabelComPort.TabIndex = 2
    Me.LabelComPort.Text = "Com Port:"
    '
    'GroupBoxStep2AddDeviceToBeUpdated
    '
    Me.GroupBoxStep2AddDeviceToBeUpdated.Controls.Add(Me.LstDevices)
    Me.GroupBoxStep2AddDeviceToBeUpdated.Controls.Add(Me.Label1)
    Me.GroupBoxStep2AddDeviceToBeUpdated.Controls.Add(Me.ButtonAddDevice)
    Me.GroupBoxStep2AddDeviceToBeUpdated.Controls.Add(Me.ButtonRemoveDevice)
    Me.GroupBoxStep2AddDeviceToBeUpdated.Location = New System.Drawing.Point(12, 293)
    Me.GroupBoxStep2AddDeviceToBeUpdated.Name = "GroupBoxStep2AddDeviceToBeUpdated"
    Me.GroupBoxStep2AddDeviceToBeUpdated.Size = New System.Drawing.Size(712, 370)
    Me.GroupBoxStep2AddDeviceToBeUpdated.TabIndex = 9
    Me.GroupBoxStep2AddDeviceToBeUpdated.TabStop = False
    Me.GroupBoxStep2AddDeviceToBeUpdated.Text = "Step 2 Device Management"
    '
    'LstDevices
    '
    Me.LstDevices.CheckBoxes = True
    Me.LstDevices.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.NodeNum, Me.Manufacturer, Me.c_id, Me.c_type, Me.c_ver})
    Me.LstDevices.FullRowSelect = True
    Me.LstDevices.HideSelection = False
    Me.LstDevices.Location = New System.Drawing.Point(28, 59)
    Me.LstDevices.Name = "LstDevices"
    Me.LstDevices.Size = New System.Drawing.Size(658, 219)
    Me.LstDevices.TabIndex = 9
    Me.LstDevices.UseCompatibleStateImageBehavior = False
    Me.LstDevices.View = System.Windows.Forms.View.Details
    '
    'NodeNum
    '
    Me.NodeNum.Text = "Node #"
    Me.NodeNum.Width = 50
    '
    'Manufacturer
    '
    Me.Manufacturer.Text = "Manufacturer"
    Me.Manufacturer.Width = 120
    '
    'c_id
    '
    Me.c_id.Text = "Device ID"
    Me.c_id.Width = 90
    '
    'c_type
    '
    Me.c_type.Text = "Device Type"
    Me.c_type.Width = 100
    '
    'c_ver
    '
    Me.c_ver.Text = "Version"
    Me.c_ver.Width = 100
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    Me.Label1.Location = New System.Drawing.Point(24, 36)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(69, 20)
    Me.Label1.TabIndex = 8
    Me.Label1.Text = "Devices:"
    '
    'GroupBoxStep3SelectFile
    '
    Me.GroupBoxStep3SelectFile.Controls.Add(Me.LblFileSelected)
    Me.GroupBoxStep3SelectFile.Controls.Add(Me.LabelSelectUpdateFile)
    Me.GroupBoxStep3SelectFile.Controls.Add(Me.CmbFiles)
    Me.GroupBoxStep3SelectFile.Location = New System.Drawing.Point(748, 34)
    Me.GroupBoxStep3SelectFile.Name = "GroupBoxStep3SelectFile"
    Me.GroupBoxStep3SelectFile.Size = New System.Drawing.Size(487, 197)
    Me.GroupBoxStep3SelectFile.TabIndex = 10
    Me.GroupBoxStep3SelectFile.TabStop = False
    Me.GroupBoxStep3SelectFile.Text = "Step 3 Select Update File"
    '
    'LblFileSelected
    '
    Me.LblFileSelected.Location = New System.Drawing.Point(17, 119)
    Me.LblFileSelected.Name = "LblFileSelected"
    Me.LblFileSelected.Size = New System.Drawing.Size(464, 60)
    Me.LblFileSelected.TabIndex = 4
    '
    'GroupBoxStep4UpdateDevice
    '
    Me.GroupBoxStep4UpdateDevice.Controls.Add(Me.LblProgress)
    Me.GroupBoxStep4UpdateDevice.Controls.Add(Me.ProgressAll)
    Me.GroupBoxStep4UpdateDevice.Controls.Add(Me.ProgressDevice)
    Me.GroupBoxStep4UpdateDevice.Controls.Add(Me.ButAbort)
    Me.GroupBoxStep4UpdateDevice.Controls.Add(Me.LblStatus)
    Me.GroupBoxStep4UpdateDevice.Controls.Add(Me.LabelStatus)
    Me.GroupBoxStep4UpdateDevice.Controls.Add(Me.ButStartUpdate)
    Me.GroupBoxStep4UpdateDevice.Location = New System.Drawing.Point(748, 237)
    Me.GroupBoxStep4UpdateDevice.Name = "GroupBoxStep4UpdateDevice"
    Me.GroupBoxStep4UpdateDevice.Size = New System.Drawing.Size(487, 281)
    Me.GroupBoxStep4UpdateDevice.TabIndex = 11
    Me.GroupBoxStep4UpdateDevice.TabStop = False
    Me.GroupBoxStep4UpdateDevice.Text = "Step 4 Update Device"
    '
    'LblProgress
    '
    Me.LblProgress.AutoSize = True
    Me.LblProgress.Location = New System.Drawing.Point(17, 173)
    Me.LblProgress.Name = "LblProgress"
    Me.LblProgress.Size = New System.Drawing.Size(0, 20)
    Me.LblProgress.TabIndex = 13
    '
    'ProgressAll
    '
    Me.ProgressAll.Location = New System.Drawing.Point(21, 133)
    Me.ProgressAll.Name = "ProgressAll"
    Me.ProgressAll.Size = New System.Drawing.Size(448, 24)
    Me.ProgressAll.TabIndex = 12
    '
    'ProgressDevice
    '
    Me.ProgressDevice.Location = New System.Drawing.Point(21, 89)
    Me.ProgressDevice.Name = "ProgressDevice"
    Me.ProgressDevice.Size = New System.Drawing.Size(448, 24)
    Me.ProgressDevice.TabIndex = 11
    '
    'ButAbort
    '
    Me.ButAbort.Location = New System.Drawing.Point(198, 214)
    Me.ButAbort.Name = "ButAbort"
    Me.ButAbort.Size = New System.Drawing.Size(162, 46)
    Me.ButAbort.TabIndex = 10
    Me.ButAbort.Text = "Abort Update"
    Me.ButAbort.UseVisualStyleBackColor = True
    '
    'LblStatus
    '
    Me.LblStatus.Location = New System.Drawing.Point(79, 49)
    Me.LblStatus.Name = "LblStatus"
    Me.LblStatus.Size = New System.Drawing.Size(402, 46)
    Me.LblStatus.TabIndex = 9
    Me.LblStatus.Text = "---"
    '
    'LabelStatus
    '
    Me.LabelStatus.AutoSize = True
    Me.LabelStatus.Location = New System.Drawing.Point(13, 49)
    Me.LabelStatus.Name = "LabelStatus"
    Me.LabelStatus.Size = New System.Drawing.Size(60, 20)
    Me.LabelStatus.TabIndex = 8
    Me.LabelStatus.Text = "Status:"
    '
    'ButStartUpdate
    '
    Me.ButStartUpdate.Location = New System.Drawing.Point(16, 214)
    Me.ButStartUpdate.Name = "ButStartUpdate"
    Me.ButStartUpdate.Size = New System.Drawing.Size(162, 46)
    Me.ButStartUpdate.TabIndex = 7
    Me.ButStartUpdate.Text = "Start Update"
    Me.ButStartUpdate.UseVisualStyleBackColor = True
    '
    'Label3
    '
    Me.Label3.AutoSize = True
    Me.Label3.Location = New System.Drawing.Point(12, 668)
    Me.Label3.Name = "Label3"
    Me.Label3.Size = New System.Drawing.Size(40, 20)
    Me.Label3.TabIndex = 13
    Me.Label3.Text = "Log:"
    '
    'LblVersion
    '
    Me.LblVersion.AutoSize = True
    Me.LblVersion.Location = New System.Drawing.Point(1116, 9)
    Me.LblVersion.Name = "LblVersion"
    Me.LblVersion.Size = New System.Drawing.Size(57, 20)
    Me.LblVersion.TabIndex = 16
    Me.LblVersion.Text = "0.0.0.0"
    '
    'TxtLog
    '
    Me.TxtLog.Location = New System.Drawing.Point(16, 691)
    Me.TxtLog.Multiline = True
    Me.TxtLog.Name = "TxtLog"
    Me.TxtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
    Me.TxtLog.Size = New System.Drawing.Size(1213, 154)
    Me.TxtLog.TabIndex = 18
    '
    'PicLogo
    '
    Me.PicLogo.Image = My.Resources.HS_Logo_Z_Flash2
    Me.PicLogo.Location = New System.Drawing.Point(831, 566)
    Me.PicLogo.Name = "PicLogo"
    Me.PicLogo.Size = New System.Drawing.Size(319, 53)
    Me.PicLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
    Me.PicLogo.TabIndex = 17
    Me.PicLogo.TabStop = False
    '
    'PicHelp
    '
    Me.PicHelp.Cursor = System.Windows.Forms.Cursors.Hand
    Me.PicHelp.Image = My.Resources.help_button_sm
    Me.PicHelp.Location = New System.Drawing.Point(1201, 7)
    Me.PicHelp.Name = "PicHelp"
    Me.PicHelp.Size = New System.Drawing.Size(28, 28)
    Me.PicHelp.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
    Me.PicHelp.TabIndex = 19
    Me.PicHelp.TabStop = False
    '
    'FrmMain
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(1251, 857)
    Me.Controls.Add(Me.PicHelp)
    Me.Controls.Add(Me.TxtLog)
    Me.Controls.Add(Me.PicLogo)
    Me.Controls.Add(Me.LblVersion)
    Me.Controls.Add(Me.Label3)
    Me.Controls.Add(Me.GroupBoxStep4UpdateDevice)
    Me.Controls.Add(Me.GroupBoxStep3SelectFile)
    Me.Controls.Add(Me.GroupBoxStep2AddDeviceToBeUpdated)
    Me.Controls.Add(Me.GroupBoxStep1)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.Name = "FrmMain"
    Me.Text = "HomeSeer Z-Flash"
    Me.GroupBoxStep1.ResumeLayout(False)
    Me.GroupBoxStep1.PerformLayout()
    Me.GroupBoxStep2AddDeviceToBeUpdated.ResumeLayout(False)
    Me.GroupBoxStep2AddDeviceToBeUpdated.PerformLayout()
    Me.GroupBoxStep3SelectFile.ResumeLayout(False)
    Me.GroupBoxStep3SelectFile.PerformLayout()
    Me.GroupBoxStep4UpdateDevice.ResumeLayout(False)
    Me.GroupBoxStep4UpdateDevice.PerformLayout()
    CType(Me.PicLogo, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.PicHelp, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub

  Friend WithEvents LblInterface As System.Windows.Forms.Label
  Friend WithEvents CmbInterfaces As System.Windows.Forms.ComboBox
  Friend WithEvents LabelSelectUpdateFile As System.Windows.Forms.Label
  Friend WithEvents CmbFiles As System.Windows.Forms.ComboBox
  Friend WithEvents DlgSelectHexFile As System.Windows.Forms.OpenFileDialog
  Friend WithEvents ButtonAddDevice As System.Windows.Forms.Button
  Friend WithEvents ButtonRemoveDevice As System.Windows.Forms.Button
  Friend WithEvents GroupBoxStep1 As System.Windows.Forms.GroupBox
  Friend WithEvents GroupBoxStep2AddDeviceToBeUpdated As System.Windows.Forms.GroupBox
  Friend WithEvents GroupBoxStep3SelectFile As System.Windows.Forms.GroupBox
  Friend WithEvents GroupBoxStep4UpdateDevice As System.Windows.Forms.GroupBox
  Friend WithEvents ButStartUpdate As System.Windows.Forms.Button
  Friend WithEvents TxtIP As System.Windows.Forms.TextBox
  Friend WithEvents LabelZNetIPAddress As System.Windows.Forms.Label
  Friend WithEvents CmbComPort As System.Windows.Forms.ComboBox
  Friend WithEvents LabelComPort As System.Windows.Forms.Label
  Friend WithEvents ButEnableInterface As System.Windows.Forms.Button
  Friend WithEvents Label1 As System.Windows.Forms.Label
  Friend WithEvents LabelStatus As System.Windows.Forms.Label
  Friend WithEvents Label3 As System.Windows.Forms.Label
  Friend WithEvents LstDevices As System.Windows.Forms.ListView
  Friend WithEvents NodeNum As System.Windows.Forms.ColumnHeader
  Friend WithEvents Manufacturer As System.Windows.Forms.ColumnHeader
  Friend WithEvents c_id As System.Windows.Forms.ColumnHeader
  Friend WithEvents c_type As System.Windows.Forms.ColumnHeader
  Friend WithEvents ButErase As System.Windows.Forms.Button
  Friend WithEvents ButAddToNetwork As System.Windows.Forms.Button
  Friend WithEvents LblStatus As System.Windows.Forms.Label
  Friend WithEvents c_ver As System.Windows.Forms.ColumnHeader
  Friend WithEvents LblVersion As System.Windows.Forms.Label
  Friend WithEvents ButAbort As System.Windows.Forms.Button
  Friend WithEvents LblFileSelected As System.Windows.Forms.Label
  Friend WithEvents PicLogo As System.Windows.Forms.PictureBox
  Friend WithEvents ProgressAll As System.Windows.Forms.ProgressBar
  Friend WithEvents ProgressDevice As System.Windows.Forms.ProgressBar
  Friend WithEvents LblProgress As System.Windows.Forms.Label
  Friend WithEvents TxtLog As System.Windows.Forms.TextBox
  Friend WithEvents PicHelp As System.Windows.Forms.PictureBox
End Class
