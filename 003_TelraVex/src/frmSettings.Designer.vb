Partial Class frmSettings
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSettings))
        Me.btnExit = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.NumericUpDownIntervalSynchro = New System.Windows.Forms.NumericUpDown
        Me.btnSaveIntervalSynchro = New System.Windows.Forms.Button
        Me.TabPageMySQL = New System.Windows.Forms.TabPage
        Me.Label36 = New System.Windows.Forms.Label
        Me.btnTestMy_ConnectionUB = New System.Windows.Forms.Button
        Me.btnTestMy_Connection = New System.Windows.Forms.Button
        Me.btnSaveMyBaseName = New System.Windows.Forms.Button
        Me.txtMyBaseName = New System.Windows.Forms.TextBox
        Me.txtMyPassword = New System.Windows.Forms.TextBox
        Me.txtMyLogin = New System.Windows.Forms.TextBox
        Me.txtMyServerName = New System.Windows.Forms.TextBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.btnSaveMyServerName = New System.Windows.Forms.Button
        Me.btnSaveMyLogin = New System.Windows.Forms.Button
        Me.btnSaveMyPassword = New System.Windows.Forms.Button
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.TabPageMSSQL = New System.Windows.Forms.TabPage
        Me.btnTestMS_Connection = New System.Windows.Forms.Button
        Me.btnSaveMSBaseName = New System.Windows.Forms.Button
        Me.txtMSBaseName = New System.Windows.Forms.TextBox
        Me.txtMSPassword = New System.Windows.Forms.TextBox
        Me.txtMSLogin = New System.Windows.Forms.TextBox
        Me.txtMSServerName = New System.Windows.Forms.TextBox
        Me.Label13 = New System.Windows.Forms.Label
        Me.btnSaveMSServerName = New System.Windows.Forms.Button
        Me.btnSaveMSLogin = New System.Windows.Forms.Button
        Me.btnSaveMSPassword = New System.Windows.Forms.Button
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.TabControlSQL = New System.Windows.Forms.TabControl
        Me.TabPageWeb = New System.Windows.Forms.TabPage
        Me.Label35 = New System.Windows.Forms.Label
        Me.Label34 = New System.Windows.Forms.Label
        Me.Label33 = New System.Windows.Forms.Label
        Me.Label27 = New System.Windows.Forms.Label
        Me.txtWebServerPath = New System.Windows.Forms.TextBox
        Me.btnSaveWebServerPath = New System.Windows.Forms.Button
        Me.Label15 = New System.Windows.Forms.Label
        Me.txtRemoteDir = New System.Windows.Forms.TextBox
        Me.txtFTPServerName = New System.Windows.Forms.TextBox
        Me.btnSaveFTPServerName = New System.Windows.Forms.Button
        Me.btnSaveRemoteDir = New System.Windows.Forms.Button
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.TabPageOther = New System.Windows.Forms.TabPage
        Me.btnCheckStartCM = New System.Windows.Forms.Button
        Me.CheckBoxCheckStartCM = New System.Windows.Forms.CheckBox
        Me.btnSaveUploadRedTableFromCenter = New System.Windows.Forms.Button
        Me.CheckBoxUploadRedTableFromCenter = New System.Windows.Forms.CheckBox
        Me.btnScanImageFolder = New System.Windows.Forms.Button
        Me.txtScanImageFolder = New System.Windows.Forms.TextBox
        Me.btnSaveScanImageFolder = New System.Windows.Forms.Button
        Me.Label16 = New System.Windows.Forms.Label
        Me.btnDownloadStatus = New System.Windows.Forms.Button
        Me.btnSaveUpdateWebStatus = New System.Windows.Forms.Button
        Me.CheckBoxUpdateWebStatus = New System.Windows.Forms.CheckBox
        Me.btnSaveDownloadOrderOnly = New System.Windows.Forms.Button
        Me.CheckBoxDownloadOrderOnly = New System.Windows.Forms.CheckBox
        Me.btnSaveRar = New System.Windows.Forms.Button
        Me.btnSaveZip = New System.Windows.Forms.Button
        Me.CheckBoxZip = New System.Windows.Forms.CheckBox
        Me.CheckBoxRar = New System.Windows.Forms.CheckBox
        Me.TabPageRemove = New System.Windows.Forms.TabPage
        Me.chCheckInOrders = New System.Windows.Forms.CheckBox
        Me.btnSaveMoveOldFilesToArchive = New System.Windows.Forms.Button
        Me.CheckBoxMoveOldFilesToArchive = New System.Windows.Forms.CheckBox
        Me.Label23 = New System.Windows.Forms.Label
        Me.Label21 = New System.Windows.Forms.Label
        Me.Label22 = New System.Windows.Forms.Label
        Me.btnSaveRemoveTime = New System.Windows.Forms.Button
        Me.Label20 = New System.Windows.Forms.Label
        Me.Label17 = New System.Windows.Forms.Label
        Me.Label19 = New System.Windows.Forms.Label
        Me.NumericUpDownDeleteRedTableDay = New System.Windows.Forms.NumericUpDown
        Me.NumericUpDownKeepMonth = New System.Windows.Forms.NumericUpDown
        Me.btnSaveDeleteRedTable = New System.Windows.Forms.Button
        Me.txtDeleteOldOrders = New System.Windows.Forms.TextBox
        Me.Label18 = New System.Windows.Forms.Label
        Me.btnSaveDeleteOldOrders = New System.Windows.Forms.Button
        Me.chRemoveWeekend = New System.Windows.Forms.CheckBox
        Me.dtpWorkTo = New System.Windows.Forms.DateTimePicker
        Me.dtpWorkFrom = New System.Windows.Forms.DateTimePicker
        Me.TabPageDigitalPrint = New System.Windows.Forms.TabPage
        Me.btnSaveAP = New System.Windows.Forms.Button
        Me.CheckBoxResizeAP = New System.Windows.Forms.CheckBox
        Me.ComboBoxFormatAP = New System.Windows.Forms.ComboBox
        Me.CheckBoxAPEnabled = New System.Windows.Forms.CheckBox
        Me.lblStartNumberDP = New System.Windows.Forms.Label
        Me.Label37 = New System.Windows.Forms.Label
        Me.CheckBoxDpEnabled = New System.Windows.Forms.CheckBox
        Me.btnTestDp_Connection = New System.Windows.Forms.Button
        Me.btnSaveDpBaseName = New System.Windows.Forms.Button
        Me.txtDpBaseName = New System.Windows.Forms.TextBox
        Me.txtDpPassword = New System.Windows.Forms.TextBox
        Me.txtDpLogin = New System.Windows.Forms.TextBox
        Me.txtDpServerName = New System.Windows.Forms.TextBox
        Me.Label29 = New System.Windows.Forms.Label
        Me.btnSaveDpServerName = New System.Windows.Forms.Button
        Me.btnSaveDpLogin = New System.Windows.Forms.Button
        Me.btnSaveDpPassword = New System.Windows.Forms.Button
        Me.Label30 = New System.Windows.Forms.Label
        Me.Label31 = New System.Windows.Forms.Label
        Me.Label32 = New System.Windows.Forms.Label
        Me.CheckBoxStartup = New System.Windows.Forms.CheckBox
        Me.DateTimePickerFirstDate = New System.Windows.Forms.DateTimePicker
        Me.Label8 = New System.Windows.Forms.Label
        Me.btnFirstDownloadDate = New System.Windows.Forms.Button
        Me.txtLocalDir = New System.Windows.Forms.TextBox
        Me.btnSaveLocalDir = New System.Windows.Forms.Button
        Me.Label11 = New System.Windows.Forms.Label
        Me.btnSaveBranch = New System.Windows.Forms.Button
        Me.NumericUpDownBranch = New System.Windows.Forms.NumericUpDown
        Me.Label14 = New System.Windows.Forms.Label
        Me.ToolTipSettings = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnSaveKeepMonthOldFiles = New System.Windows.Forms.Button
        Me.CheckBoxStartup3 = New System.Windows.Forms.CheckBox
        Me.CheckBoxDownloadOtherBranchFiles = New System.Windows.Forms.CheckBox
        Me.Label25 = New System.Windows.Forms.Label
        Me.Label26 = New System.Windows.Forms.Label
        Me.NumericUpDownKeepMonthOldFiles = New System.Windows.Forms.NumericUpDown
        Me.Label28 = New System.Windows.Forms.Label
        Me.CheckBoxStartup2 = New System.Windows.Forms.CheckBox
        Me.Label24 = New System.Windows.Forms.Label
        CType(Me.NumericUpDownIntervalSynchro, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageMySQL.SuspendLayout()
        Me.TabPageMSSQL.SuspendLayout()
        Me.TabControlSQL.SuspendLayout()
        Me.TabPageWeb.SuspendLayout()
        Me.TabPageOther.SuspendLayout()
        Me.TabPageRemove.SuspendLayout()
        CType(Me.NumericUpDownDeleteRedTableDay, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownKeepMonth, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPageDigitalPrint.SuspendLayout()
        CType(Me.NumericUpDownBranch, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericUpDownKeepMonthOldFiles, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.btnExit.Image = CType(resources.GetObject("btnExit.Image"), System.Drawing.Image)
        Me.btnExit.Location = New System.Drawing.Point(480, 388)
        Me.btnExit.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(39, 28)
        Me.btnExit.TabIndex = 2
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(22, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(151, 16)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Interval Synchro (minute)"
        '
        'NumericUpDownIntervalSynchro
        '
        Me.NumericUpDownIntervalSynchro.Location = New System.Drawing.Point(212, 8)
        Me.NumericUpDownIntervalSynchro.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownIntervalSynchro.Name = "NumericUpDownIntervalSynchro"
        Me.NumericUpDownIntervalSynchro.Size = New System.Drawing.Size(45, 22)
        Me.NumericUpDownIntervalSynchro.TabIndex = 6
        Me.NumericUpDownIntervalSynchro.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'btnSaveIntervalSynchro
        '
        Me.btnSaveIntervalSynchro.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveIntervalSynchro.Image = CType(resources.GetObject("btnSaveIntervalSynchro.Image"), System.Drawing.Image)
        Me.btnSaveIntervalSynchro.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveIntervalSynchro.Location = New System.Drawing.Point(473, 2)
        Me.btnSaveIntervalSynchro.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveIntervalSynchro.Name = "btnSaveIntervalSynchro"
        Me.btnSaveIntervalSynchro.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveIntervalSynchro.TabIndex = 7
        Me.ToolTipSettings.SetToolTip(Me.btnSaveIntervalSynchro, "שמור")
        Me.btnSaveIntervalSynchro.UseVisualStyleBackColor = True
        '
        'TabPageMySQL
        '
        Me.TabPageMySQL.BackColor = System.Drawing.Color.Transparent
        Me.TabPageMySQL.Controls.Add(Me.Label36)
        Me.TabPageMySQL.Controls.Add(Me.btnTestMy_ConnectionUB)
        Me.TabPageMySQL.Controls.Add(Me.btnTestMy_Connection)
        Me.TabPageMySQL.Controls.Add(Me.btnSaveMyBaseName)
        Me.TabPageMySQL.Controls.Add(Me.txtMyBaseName)
        Me.TabPageMySQL.Controls.Add(Me.txtMyPassword)
        Me.TabPageMySQL.Controls.Add(Me.txtMyLogin)
        Me.TabPageMySQL.Controls.Add(Me.txtMyServerName)
        Me.TabPageMySQL.Controls.Add(Me.Label12)
        Me.TabPageMySQL.Controls.Add(Me.btnSaveMyServerName)
        Me.TabPageMySQL.Controls.Add(Me.btnSaveMyLogin)
        Me.TabPageMySQL.Controls.Add(Me.btnSaveMyPassword)
        Me.TabPageMySQL.Controls.Add(Me.Label5)
        Me.TabPageMySQL.Controls.Add(Me.Label6)
        Me.TabPageMySQL.Controls.Add(Me.Label7)
        Me.TabPageMySQL.Location = New System.Drawing.Point(4, 25)
        Me.TabPageMySQL.Name = "TabPageMySQL"
        Me.TabPageMySQL.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageMySQL.Size = New System.Drawing.Size(499, 176)
        Me.TabPageMySQL.TabIndex = 1
        Me.TabPageMySQL.Text = "MySQL Server"
        Me.TabPageMySQL.UseVisualStyleBackColor = True
        '
        'Label36
        '
        Me.Label36.AutoSize = True
        Me.Label36.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label36.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label36.Location = New System.Drawing.Point(343, 29)
        Me.Label36.Name = "Label36"
        Me.Label36.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label36.Size = New System.Drawing.Size(102, 12)
        Me.Label36.TabIndex = 73
        Me.Label36.Text = "<company>.printshop.example"
        '
        'btnTestMy_ConnectionUB
        '
        Me.btnTestMy_ConnectionUB.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.btnTestMy_ConnectionUB.Location = New System.Drawing.Point(345, 121)
        Me.btnTestMy_ConnectionUB.Name = "btnTestMy_ConnectionUB"
        Me.btnTestMy_ConnectionUB.Size = New System.Drawing.Size(143, 23)
        Me.btnTestMy_ConnectionUB.TabIndex = 40
        Me.btnTestMy_ConnectionUB.Text = "Test connection UB"
        Me.ToolTipSettings.SetToolTip(Me.btnTestMy_ConnectionUB, "printshop.example, 3306")
        Me.btnTestMy_ConnectionUB.UseVisualStyleBackColor = True
        '
        'btnTestMy_Connection
        '
        Me.btnTestMy_Connection.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.btnTestMy_Connection.Location = New System.Drawing.Point(103, 121)
        Me.btnTestMy_Connection.Name = "btnTestMy_Connection"
        Me.btnTestMy_Connection.Size = New System.Drawing.Size(200, 23)
        Me.btnTestMy_Connection.TabIndex = 39
        Me.btnTestMy_Connection.Text = "Test connection"
        Me.btnTestMy_Connection.UseVisualStyleBackColor = True
        '
        'btnSaveMyBaseName
        '
        Me.btnSaveMyBaseName.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveMyBaseName.Image = CType(resources.GetObject("btnSaveMyBaseName.Image"), System.Drawing.Image)
        Me.btnSaveMyBaseName.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveMyBaseName.Location = New System.Drawing.Point(8, 91)
        Me.btnSaveMyBaseName.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveMyBaseName.Name = "btnSaveMyBaseName"
        Me.btnSaveMyBaseName.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveMyBaseName.TabIndex = 37
        Me.ToolTipSettings.SetToolTip(Me.btnSaveMyBaseName, "שמור")
        Me.btnSaveMyBaseName.UseVisualStyleBackColor = True
        '
        'txtMyBaseName
        '
        Me.txtMyBaseName.Location = New System.Drawing.Point(103, 93)
        Me.txtMyBaseName.Name = "txtMyBaseName"
        Me.txtMyBaseName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMyBaseName.Size = New System.Drawing.Size(200, 22)
        Me.txtMyBaseName.TabIndex = 36
        '
        'txtMyPassword
        '
        Me.txtMyPassword.Location = New System.Drawing.Point(103, 66)
        Me.txtMyPassword.Name = "txtMyPassword"
        Me.txtMyPassword.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMyPassword.Size = New System.Drawing.Size(200, 22)
        Me.txtMyPassword.TabIndex = 28
        Me.txtMyPassword.UseSystemPasswordChar = True
        '
        'txtMyLogin
        '
        Me.txtMyLogin.Location = New System.Drawing.Point(103, 38)
        Me.txtMyLogin.Name = "txtMyLogin"
        Me.txtMyLogin.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMyLogin.Size = New System.Drawing.Size(200, 22)
        Me.txtMyLogin.TabIndex = 27
        '
        'txtMyServerName
        '
        Me.txtMyServerName.Location = New System.Drawing.Point(103, 10)
        Me.txtMyServerName.Name = "txtMyServerName"
        Me.txtMyServerName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMyServerName.Size = New System.Drawing.Size(200, 22)
        Me.txtMyServerName.TabIndex = 26
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(342, 96)
        Me.Label12.Name = "Label12"
        Me.Label12.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label12.Size = New System.Drawing.Size(76, 16)
        Me.Label12.TabIndex = 35
        Me.Label12.Text = "Base Name"
        '
        'btnSaveMyServerName
        '
        Me.btnSaveMyServerName.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveMyServerName.Image = CType(resources.GetObject("btnSaveMyServerName.Image"), System.Drawing.Image)
        Me.btnSaveMyServerName.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveMyServerName.Location = New System.Drawing.Point(8, 7)
        Me.btnSaveMyServerName.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveMyServerName.Name = "btnSaveMyServerName"
        Me.btnSaveMyServerName.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveMyServerName.TabIndex = 31
        Me.ToolTipSettings.SetToolTip(Me.btnSaveMyServerName, "שמור")
        Me.btnSaveMyServerName.UseVisualStyleBackColor = True
        '
        'btnSaveMyLogin
        '
        Me.btnSaveMyLogin.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveMyLogin.Image = CType(resources.GetObject("btnSaveMyLogin.Image"), System.Drawing.Image)
        Me.btnSaveMyLogin.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveMyLogin.Location = New System.Drawing.Point(8, 35)
        Me.btnSaveMyLogin.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveMyLogin.Name = "btnSaveMyLogin"
        Me.btnSaveMyLogin.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveMyLogin.TabIndex = 30
        Me.ToolTipSettings.SetToolTip(Me.btnSaveMyLogin, "שמור")
        Me.btnSaveMyLogin.UseVisualStyleBackColor = True
        '
        'btnSaveMyPassword
        '
        Me.btnSaveMyPassword.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveMyPassword.Image = CType(resources.GetObject("btnSaveMyPassword.Image"), System.Drawing.Image)
        Me.btnSaveMyPassword.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveMyPassword.Location = New System.Drawing.Point(8, 63)
        Me.btnSaveMyPassword.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveMyPassword.Name = "btnSaveMyPassword"
        Me.btnSaveMyPassword.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveMyPassword.TabIndex = 29
        Me.ToolTipSettings.SetToolTip(Me.btnSaveMyPassword, "שמור")
        Me.btnSaveMyPassword.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(342, 69)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(65, 16)
        Me.Label5.TabIndex = 25
        Me.Label5.Text = "Password"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(342, 41)
        Me.Label6.Name = "Label6"
        Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label6.Size = New System.Drawing.Size(39, 16)
        Me.Label6.TabIndex = 24
        Me.Label6.Text = "Login"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(342, 13)
        Me.Label7.Name = "Label7"
        Me.Label7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label7.Size = New System.Drawing.Size(106, 16)
        Me.Label7.TabIndex = 23
        Me.Label7.Text = "Server Name (IP)"
        '
        'TabPageMSSQL
        '
        Me.TabPageMSSQL.BackColor = System.Drawing.Color.Transparent
        Me.TabPageMSSQL.Controls.Add(Me.btnTestMS_Connection)
        Me.TabPageMSSQL.Controls.Add(Me.btnSaveMSBaseName)
        Me.TabPageMSSQL.Controls.Add(Me.txtMSBaseName)
        Me.TabPageMSSQL.Controls.Add(Me.txtMSPassword)
        Me.TabPageMSSQL.Controls.Add(Me.txtMSLogin)
        Me.TabPageMSSQL.Controls.Add(Me.txtMSServerName)
        Me.TabPageMSSQL.Controls.Add(Me.Label13)
        Me.TabPageMSSQL.Controls.Add(Me.btnSaveMSServerName)
        Me.TabPageMSSQL.Controls.Add(Me.btnSaveMSLogin)
        Me.TabPageMSSQL.Controls.Add(Me.btnSaveMSPassword)
        Me.TabPageMSSQL.Controls.Add(Me.Label4)
        Me.TabPageMSSQL.Controls.Add(Me.Label3)
        Me.TabPageMSSQL.Controls.Add(Me.Label2)
        Me.TabPageMSSQL.Location = New System.Drawing.Point(4, 25)
        Me.TabPageMSSQL.Name = "TabPageMSSQL"
        Me.TabPageMSSQL.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageMSSQL.Size = New System.Drawing.Size(499, 176)
        Me.TabPageMSSQL.TabIndex = 0
        Me.TabPageMSSQL.Text = "MS SQL Server"
        Me.TabPageMSSQL.UseVisualStyleBackColor = True
        '
        'btnTestMS_Connection
        '
        Me.btnTestMS_Connection.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.btnTestMS_Connection.Location = New System.Drawing.Point(103, 122)
        Me.btnTestMS_Connection.Name = "btnTestMS_Connection"
        Me.btnTestMS_Connection.Size = New System.Drawing.Size(200, 23)
        Me.btnTestMS_Connection.TabIndex = 38
        Me.btnTestMS_Connection.Text = "Test connection"
        Me.btnTestMS_Connection.UseVisualStyleBackColor = True
        '
        'btnSaveMSBaseName
        '
        Me.btnSaveMSBaseName.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveMSBaseName.Image = CType(resources.GetObject("btnSaveMSBaseName.Image"), System.Drawing.Image)
        Me.btnSaveMSBaseName.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveMSBaseName.Location = New System.Drawing.Point(8, 91)
        Me.btnSaveMSBaseName.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveMSBaseName.Name = "btnSaveMSBaseName"
        Me.btnSaveMSBaseName.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveMSBaseName.TabIndex = 37
        Me.ToolTipSettings.SetToolTip(Me.btnSaveMSBaseName, "שמור")
        Me.btnSaveMSBaseName.UseVisualStyleBackColor = True
        '
        'txtMSBaseName
        '
        Me.txtMSBaseName.Location = New System.Drawing.Point(103, 93)
        Me.txtMSBaseName.Name = "txtMSBaseName"
        Me.txtMSBaseName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMSBaseName.Size = New System.Drawing.Size(200, 22)
        Me.txtMSBaseName.TabIndex = 36
        '
        'txtMSPassword
        '
        Me.txtMSPassword.Location = New System.Drawing.Point(103, 66)
        Me.txtMSPassword.Name = "txtMSPassword"
        Me.txtMSPassword.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMSPassword.Size = New System.Drawing.Size(200, 22)
        Me.txtMSPassword.TabIndex = 19
        Me.txtMSPassword.UseSystemPasswordChar = True
        '
        'txtMSLogin
        '
        Me.txtMSLogin.Location = New System.Drawing.Point(103, 38)
        Me.txtMSLogin.Name = "txtMSLogin"
        Me.txtMSLogin.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMSLogin.Size = New System.Drawing.Size(200, 22)
        Me.txtMSLogin.TabIndex = 18
        '
        'txtMSServerName
        '
        Me.txtMSServerName.Location = New System.Drawing.Point(103, 10)
        Me.txtMSServerName.Name = "txtMSServerName"
        Me.txtMSServerName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMSServerName.Size = New System.Drawing.Size(200, 22)
        Me.txtMSServerName.TabIndex = 17
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(342, 96)
        Me.Label13.Name = "Label13"
        Me.Label13.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label13.Size = New System.Drawing.Size(76, 16)
        Me.Label13.TabIndex = 35
        Me.Label13.Text = "Base Name"
        '
        'btnSaveMSServerName
        '
        Me.btnSaveMSServerName.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveMSServerName.Image = CType(resources.GetObject("btnSaveMSServerName.Image"), System.Drawing.Image)
        Me.btnSaveMSServerName.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveMSServerName.Location = New System.Drawing.Point(8, 7)
        Me.btnSaveMSServerName.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveMSServerName.Name = "btnSaveMSServerName"
        Me.btnSaveMSServerName.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveMSServerName.TabIndex = 22
        Me.ToolTipSettings.SetToolTip(Me.btnSaveMSServerName, "שמור")
        Me.btnSaveMSServerName.UseVisualStyleBackColor = True
        '
        'btnSaveMSLogin
        '
        Me.btnSaveMSLogin.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveMSLogin.Image = CType(resources.GetObject("btnSaveMSLogin.Image"), System.Drawing.Image)
        Me.btnSaveMSLogin.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveMSLogin.Location = New System.Drawing.Point(8, 35)
        Me.btnSaveMSLogin.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveMSLogin.Name = "btnSaveMSLogin"
        Me.btnSaveMSLogin.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveMSLogin.TabIndex = 21
        Me.ToolTipSettings.SetToolTip(Me.btnSaveMSLogin, "שמור")
        Me.btnSaveMSLogin.UseVisualStyleBackColor = True
        '
        'btnSaveMSPassword
        '
        Me.btnSaveMSPassword.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveMSPassword.Image = CType(resources.GetObject("btnSaveMSPassword.Image"), System.Drawing.Image)
        Me.btnSaveMSPassword.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveMSPassword.Location = New System.Drawing.Point(8, 63)
        Me.btnSaveMSPassword.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveMSPassword.Name = "btnSaveMSPassword"
        Me.btnSaveMSPassword.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveMSPassword.TabIndex = 20
        Me.ToolTipSettings.SetToolTip(Me.btnSaveMSPassword, "שמור")
        Me.btnSaveMSPassword.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(342, 69)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(65, 16)
        Me.Label4.TabIndex = 16
        Me.Label4.Text = "Password"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(342, 41)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(39, 16)
        Me.Label3.TabIndex = 15
        Me.Label3.Text = "Login"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(342, 13)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(106, 16)
        Me.Label2.TabIndex = 14
        Me.Label2.Text = "Server Name (IP)"
        '
        'TabControlSQL
        '
        Me.TabControlSQL.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.TabControlSQL.Controls.Add(Me.TabPageMSSQL)
        Me.TabControlSQL.Controls.Add(Me.TabPageMySQL)
        Me.TabControlSQL.Controls.Add(Me.TabPageWeb)
        Me.TabControlSQL.Controls.Add(Me.TabPageOther)
        Me.TabControlSQL.Controls.Add(Me.TabPageRemove)
        Me.TabControlSQL.Controls.Add(Me.TabPageDigitalPrint)
        Me.TabControlSQL.Location = New System.Drawing.Point(12, 180)
        Me.TabControlSQL.Name = "TabControlSQL"
        Me.TabControlSQL.RightToLeftLayout = True
        Me.TabControlSQL.SelectedIndex = 0
        Me.TabControlSQL.Size = New System.Drawing.Size(507, 205)
        Me.TabControlSQL.TabIndex = 53
        '
        'TabPageWeb
        '
        Me.TabPageWeb.Controls.Add(Me.Label35)
        Me.TabPageWeb.Controls.Add(Me.Label34)
        Me.TabPageWeb.Controls.Add(Me.Label33)
        Me.TabPageWeb.Controls.Add(Me.Label27)
        Me.TabPageWeb.Controls.Add(Me.txtWebServerPath)
        Me.TabPageWeb.Controls.Add(Me.btnSaveWebServerPath)
        Me.TabPageWeb.Controls.Add(Me.Label15)
        Me.TabPageWeb.Controls.Add(Me.txtRemoteDir)
        Me.TabPageWeb.Controls.Add(Me.txtFTPServerName)
        Me.TabPageWeb.Controls.Add(Me.btnSaveFTPServerName)
        Me.TabPageWeb.Controls.Add(Me.btnSaveRemoteDir)
        Me.TabPageWeb.Controls.Add(Me.Label9)
        Me.TabPageWeb.Controls.Add(Me.Label10)
        Me.TabPageWeb.Location = New System.Drawing.Point(4, 25)
        Me.TabPageWeb.Name = "TabPageWeb"
        Me.TabPageWeb.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageWeb.Size = New System.Drawing.Size(499, 176)
        Me.TabPageWeb.TabIndex = 2
        Me.TabPageWeb.Text = "Web"
        Me.TabPageWeb.UseVisualStyleBackColor = True
        '
        'Label35
        '
        Me.Label35.AutoSize = True
        Me.Label35.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label35.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label35.Location = New System.Drawing.Point(343, 85)
        Me.Label35.Name = "Label35"
        Me.Label35.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label35.Size = New System.Drawing.Size(102, 12)
        Me.Label35.TabIndex = 74
        Me.Label35.Text = "<company>.printshop.example"
        '
        'Label34
        '
        Me.Label34.AutoSize = True
        Me.Label34.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label34.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label34.Location = New System.Drawing.Point(343, 57)
        Me.Label34.Name = "Label34"
        Me.Label34.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label34.Size = New System.Drawing.Size(148, 12)
        Me.Label34.TabIndex = 73
        Me.Label34.Text = "copiers/<company>/htdocs/upload"
        '
        'Label33
        '
        Me.Label33.AutoSize = True
        Me.Label33.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label33.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label33.Location = New System.Drawing.Point(343, 29)
        Me.Label33.Name = "Label33"
        Me.Label33.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label33.Size = New System.Drawing.Size(102, 12)
        Me.Label33.TabIndex = 72
        Me.Label33.Text = "<company>.printshop.example"
        '
        'Label27
        '
        Me.Label27.AutoSize = True
        Me.Label27.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label27.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label27.Location = New System.Drawing.Point(163, 91)
        Me.Label27.Name = "Label27"
        Me.Label27.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label27.Size = New System.Drawing.Size(71, 12)
        Me.Label27.TabIndex = 71
        Me.Label27.Text = "www.printshop.example"
        '
        'txtWebServerPath
        '
        Me.txtWebServerPath.Location = New System.Drawing.Point(103, 66)
        Me.txtWebServerPath.Name = "txtWebServerPath"
        Me.txtWebServerPath.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtWebServerPath.Size = New System.Drawing.Size(200, 22)
        Me.txtWebServerPath.TabIndex = 30
        '
        'btnSaveWebServerPath
        '
        Me.btnSaveWebServerPath.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveWebServerPath.Image = CType(resources.GetObject("btnSaveWebServerPath.Image"), System.Drawing.Image)
        Me.btnSaveWebServerPath.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveWebServerPath.Location = New System.Drawing.Point(8, 63)
        Me.btnSaveWebServerPath.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveWebServerPath.Name = "btnSaveWebServerPath"
        Me.btnSaveWebServerPath.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveWebServerPath.TabIndex = 31
        Me.ToolTipSettings.SetToolTip(Me.btnSaveWebServerPath, "שמור")
        Me.btnSaveWebServerPath.UseVisualStyleBackColor = True
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(342, 69)
        Me.Label15.Name = "Label15"
        Me.Label15.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label15.Size = New System.Drawing.Size(104, 16)
        Me.Label15.TabIndex = 29
        Me.Label15.Text = "Web Server path"
        '
        'txtRemoteDir
        '
        Me.txtRemoteDir.Location = New System.Drawing.Point(103, 38)
        Me.txtRemoteDir.Name = "txtRemoteDir"
        Me.txtRemoteDir.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtRemoteDir.Size = New System.Drawing.Size(200, 22)
        Me.txtRemoteDir.TabIndex = 26
        '
        'txtFTPServerName
        '
        Me.txtFTPServerName.Location = New System.Drawing.Point(103, 10)
        Me.txtFTPServerName.Name = "txtFTPServerName"
        Me.txtFTPServerName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtFTPServerName.Size = New System.Drawing.Size(200, 22)
        Me.txtFTPServerName.TabIndex = 25
        '
        'btnSaveFTPServerName
        '
        Me.btnSaveFTPServerName.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveFTPServerName.Image = CType(resources.GetObject("btnSaveFTPServerName.Image"), System.Drawing.Image)
        Me.btnSaveFTPServerName.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveFTPServerName.Location = New System.Drawing.Point(8, 7)
        Me.btnSaveFTPServerName.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveFTPServerName.Name = "btnSaveFTPServerName"
        Me.btnSaveFTPServerName.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveFTPServerName.TabIndex = 28
        Me.ToolTipSettings.SetToolTip(Me.btnSaveFTPServerName, "שמור")
        Me.btnSaveFTPServerName.UseVisualStyleBackColor = True
        '
        'btnSaveRemoteDir
        '
        Me.btnSaveRemoteDir.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveRemoteDir.Image = CType(resources.GetObject("btnSaveRemoteDir.Image"), System.Drawing.Image)
        Me.btnSaveRemoteDir.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveRemoteDir.Location = New System.Drawing.Point(8, 35)
        Me.btnSaveRemoteDir.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveRemoteDir.Name = "btnSaveRemoteDir"
        Me.btnSaveRemoteDir.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveRemoteDir.TabIndex = 27
        Me.ToolTipSettings.SetToolTip(Me.btnSaveRemoteDir, "שמור")
        Me.btnSaveRemoteDir.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(342, 41)
        Me.Label9.Name = "Label9"
        Me.Label9.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label9.Size = New System.Drawing.Size(101, 16)
        Me.Label9.TabIndex = 24
        Me.Label9.Text = "FTP Remote Dir"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(342, 13)
        Me.Label10.Name = "Label10"
        Me.Label10.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label10.Size = New System.Drawing.Size(134, 16)
        Me.Label10.TabIndex = 23
        Me.Label10.Text = "FTP Server Name (IP)"
        '
        'TabPageOther
        '
        Me.TabPageOther.Controls.Add(Me.btnCheckStartCM)
        Me.TabPageOther.Controls.Add(Me.CheckBoxCheckStartCM)
        Me.TabPageOther.Controls.Add(Me.btnSaveUploadRedTableFromCenter)
        Me.TabPageOther.Controls.Add(Me.CheckBoxUploadRedTableFromCenter)
        Me.TabPageOther.Controls.Add(Me.btnScanImageFolder)
        Me.TabPageOther.Controls.Add(Me.txtScanImageFolder)
        Me.TabPageOther.Controls.Add(Me.btnSaveScanImageFolder)
        Me.TabPageOther.Controls.Add(Me.Label16)
        Me.TabPageOther.Controls.Add(Me.btnDownloadStatus)
        Me.TabPageOther.Controls.Add(Me.btnSaveUpdateWebStatus)
        Me.TabPageOther.Controls.Add(Me.CheckBoxUpdateWebStatus)
        Me.TabPageOther.Controls.Add(Me.btnSaveDownloadOrderOnly)
        Me.TabPageOther.Controls.Add(Me.CheckBoxDownloadOrderOnly)
        Me.TabPageOther.Controls.Add(Me.btnSaveRar)
        Me.TabPageOther.Controls.Add(Me.btnSaveZip)
        Me.TabPageOther.Controls.Add(Me.CheckBoxZip)
        Me.TabPageOther.Controls.Add(Me.CheckBoxRar)
        Me.TabPageOther.Location = New System.Drawing.Point(4, 25)
        Me.TabPageOther.Name = "TabPageOther"
        Me.TabPageOther.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageOther.Size = New System.Drawing.Size(499, 176)
        Me.TabPageOther.TabIndex = 3
        Me.TabPageOther.Text = "Other"
        Me.TabPageOther.UseVisualStyleBackColor = True
        '
        'btnCheckStartCM
        '
        Me.btnCheckStartCM.BackColor = System.Drawing.Color.Transparent
        Me.btnCheckStartCM.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnCheckStartCM.Image = CType(resources.GetObject("btnCheckStartCM.Image"), System.Drawing.Image)
        Me.btnCheckStartCM.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCheckStartCM.Location = New System.Drawing.Point(335, 96)
        Me.btnCheckStartCM.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnCheckStartCM.Name = "btnCheckStartCM"
        Me.btnCheckStartCM.Size = New System.Drawing.Size(34, 28)
        Me.btnCheckStartCM.TabIndex = 99
        Me.ToolTipSettings.SetToolTip(Me.btnCheckStartCM, "שמור")
        Me.btnCheckStartCM.UseVisualStyleBackColor = False
        '
        'CheckBoxCheckStartCM
        '
        Me.CheckBoxCheckStartCM.Location = New System.Drawing.Point(371, 101)
        Me.CheckBoxCheckStartCM.Name = "CheckBoxCheckStartCM"
        Me.CheckBoxCheckStartCM.Size = New System.Drawing.Size(120, 20)
        Me.CheckBoxCheckStartCM.TabIndex = 98
        Me.CheckBoxCheckStartCM.Text = "Check start CM"
        Me.CheckBoxCheckStartCM.UseVisualStyleBackColor = True
        '
        'btnSaveUploadRedTableFromCenter
        '
        Me.btnSaveUploadRedTableFromCenter.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveUploadRedTableFromCenter.Image = CType(resources.GetObject("btnSaveUploadRedTableFromCenter.Image"), System.Drawing.Image)
        Me.btnSaveUploadRedTableFromCenter.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveUploadRedTableFromCenter.Location = New System.Drawing.Point(8, 96)
        Me.btnSaveUploadRedTableFromCenter.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveUploadRedTableFromCenter.Name = "btnSaveUploadRedTableFromCenter"
        Me.btnSaveUploadRedTableFromCenter.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveUploadRedTableFromCenter.TabIndex = 95
        Me.ToolTipSettings.SetToolTip(Me.btnSaveUploadRedTableFromCenter, "שמור")
        Me.btnSaveUploadRedTableFromCenter.UseVisualStyleBackColor = True
        '
        'CheckBoxUploadRedTableFromCenter
        '
        Me.CheckBoxUploadRedTableFromCenter.AutoSize = True
        Me.CheckBoxUploadRedTableFromCenter.Location = New System.Drawing.Point(103, 101)
        Me.CheckBoxUploadRedTableFromCenter.Name = "CheckBoxUploadRedTableFromCenter"
        Me.CheckBoxUploadRedTableFromCenter.Size = New System.Drawing.Size(199, 20)
        Me.CheckBoxUploadRedTableFromCenter.TabIndex = 94
        Me.CheckBoxUploadRedTableFromCenter.Text = "Upload Red Table from Center"
        Me.CheckBoxUploadRedTableFromCenter.UseVisualStyleBackColor = True
        '
        'btnScanImageFolder
        '
        Me.btnScanImageFolder.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnScanImageFolder.Location = New System.Drawing.Point(49, 65)
        Me.btnScanImageFolder.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnScanImageFolder.Name = "btnScanImageFolder"
        Me.btnScanImageFolder.Size = New System.Drawing.Size(34, 28)
        Me.btnScanImageFolder.TabIndex = 74
        Me.btnScanImageFolder.Text = "..."
        Me.btnScanImageFolder.UseVisualStyleBackColor = True
        '
        'txtScanImageFolder
        '
        Me.txtScanImageFolder.Location = New System.Drawing.Point(103, 67)
        Me.txtScanImageFolder.Name = "txtScanImageFolder"
        Me.txtScanImageFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtScanImageFolder.Size = New System.Drawing.Size(276, 22)
        Me.txtScanImageFolder.TabIndex = 72
        '
        'btnSaveScanImageFolder
        '
        Me.btnSaveScanImageFolder.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveScanImageFolder.Image = CType(resources.GetObject("btnSaveScanImageFolder.Image"), System.Drawing.Image)
        Me.btnSaveScanImageFolder.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveScanImageFolder.Location = New System.Drawing.Point(8, 65)
        Me.btnSaveScanImageFolder.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveScanImageFolder.Name = "btnSaveScanImageFolder"
        Me.btnSaveScanImageFolder.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveScanImageFolder.TabIndex = 73
        Me.ToolTipSettings.SetToolTip(Me.btnSaveScanImageFolder, "שמור")
        Me.btnSaveScanImageFolder.UseVisualStyleBackColor = True
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(382, 70)
        Me.Label16.Name = "Label16"
        Me.Label16.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label16.Size = New System.Drawing.Size(106, 16)
        Me.Label16.TabIndex = 71
        Me.Label16.Text = "Scan-image path"
        '
        'btnDownloadStatus
        '
        Me.btnDownloadStatus.BackColor = System.Drawing.Color.OrangeRed
        Me.btnDownloadStatus.Location = New System.Drawing.Point(8, 6)
        Me.btnDownloadStatus.Name = "btnDownloadStatus"
        Me.btnDownloadStatus.Size = New System.Drawing.Size(75, 59)
        Me.btnDownloadStatus.TabIndex = 70
        Me.btnDownloadStatus.Text = "חשב כל הזמנות כמוגמרות"
        Me.ToolTipSettings.SetToolTip(Me.btnDownloadStatus, "כפתור זה מסמן כל הקבצים כמועברים בהצלחה משרת." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " כלומר במידה וקובץ כלשהו ל" & _
                "א הורד עד כה," & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " לחיצה על כפתור זה תבטל ניסיון חוזר לקבלו." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10))
        Me.btnDownloadStatus.UseVisualStyleBackColor = False
        '
        'btnSaveUpdateWebStatus
        '
        Me.btnSaveUpdateWebStatus.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveUpdateWebStatus.Image = CType(resources.GetObject("btnSaveUpdateWebStatus.Image"), System.Drawing.Image)
        Me.btnSaveUpdateWebStatus.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveUpdateWebStatus.Location = New System.Drawing.Point(103, 7)
        Me.btnSaveUpdateWebStatus.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveUpdateWebStatus.Name = "btnSaveUpdateWebStatus"
        Me.btnSaveUpdateWebStatus.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveUpdateWebStatus.TabIndex = 69
        Me.ToolTipSettings.SetToolTip(Me.btnSaveUpdateWebStatus, "שמור")
        Me.btnSaveUpdateWebStatus.UseVisualStyleBackColor = True
        '
        'CheckBoxUpdateWebStatus
        '
        Me.CheckBoxUpdateWebStatus.AutoSize = True
        Me.CheckBoxUpdateWebStatus.Location = New System.Drawing.Point(156, 12)
        Me.CheckBoxUpdateWebStatus.Name = "CheckBoxUpdateWebStatus"
        Me.CheckBoxUpdateWebStatus.Size = New System.Drawing.Size(137, 20)
        Me.CheckBoxUpdateWebStatus.TabIndex = 68
        Me.CheckBoxUpdateWebStatus.Text = "Update WebStatus"
        Me.CheckBoxUpdateWebStatus.UseVisualStyleBackColor = True
        '
        'btnSaveDownloadOrderOnly
        '
        Me.btnSaveDownloadOrderOnly.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveDownloadOrderOnly.Image = CType(resources.GetObject("btnSaveDownloadOrderOnly.Image"), System.Drawing.Image)
        Me.btnSaveDownloadOrderOnly.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveDownloadOrderOnly.Location = New System.Drawing.Point(103, 35)
        Me.btnSaveDownloadOrderOnly.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveDownloadOrderOnly.Name = "btnSaveDownloadOrderOnly"
        Me.btnSaveDownloadOrderOnly.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveDownloadOrderOnly.TabIndex = 67
        Me.ToolTipSettings.SetToolTip(Me.btnSaveDownloadOrderOnly, "שמור")
        Me.btnSaveDownloadOrderOnly.UseVisualStyleBackColor = True
        '
        'CheckBoxDownloadOrderOnly
        '
        Me.CheckBoxDownloadOrderOnly.AutoSize = True
        Me.CheckBoxDownloadOrderOnly.Location = New System.Drawing.Point(143, 41)
        Me.CheckBoxDownloadOrderOnly.Name = "CheckBoxDownloadOrderOnly"
        Me.CheckBoxDownloadOrderOnly.Size = New System.Drawing.Size(150, 20)
        Me.CheckBoxDownloadOrderOnly.TabIndex = 66
        Me.CheckBoxDownloadOrderOnly.Text = "Download Order Only"
        Me.CheckBoxDownloadOrderOnly.UseVisualStyleBackColor = True
        '
        'btnSaveRar
        '
        Me.btnSaveRar.BackColor = System.Drawing.Color.Transparent
        Me.btnSaveRar.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveRar.Image = CType(resources.GetObject("btnSaveRar.Image"), System.Drawing.Image)
        Me.btnSaveRar.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveRar.Location = New System.Drawing.Point(345, 35)
        Me.btnSaveRar.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveRar.Name = "btnSaveRar"
        Me.btnSaveRar.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveRar.TabIndex = 65
        Me.ToolTipSettings.SetToolTip(Me.btnSaveRar, "שמור")
        Me.btnSaveRar.UseVisualStyleBackColor = False
        '
        'btnSaveZip
        '
        Me.btnSaveZip.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveZip.Image = CType(resources.GetObject("btnSaveZip.Image"), System.Drawing.Image)
        Me.btnSaveZip.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveZip.Location = New System.Drawing.Point(345, 7)
        Me.btnSaveZip.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveZip.Name = "btnSaveZip"
        Me.btnSaveZip.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveZip.TabIndex = 64
        Me.ToolTipSettings.SetToolTip(Me.btnSaveZip, "שמור")
        Me.btnSaveZip.UseVisualStyleBackColor = True
        '
        'CheckBoxZip
        '
        Me.CheckBoxZip.AutoSize = True
        Me.CheckBoxZip.Location = New System.Drawing.Point(385, 12)
        Me.CheckBoxZip.Name = "CheckBoxZip"
        Me.CheckBoxZip.Size = New System.Drawing.Size(106, 20)
        Me.CheckBoxZip.TabIndex = 56
        Me.CheckBoxZip.Text = "Open Zip-files"
        Me.CheckBoxZip.UseVisualStyleBackColor = True
        '
        'CheckBoxRar
        '
        Me.CheckBoxRar.AutoSize = True
        Me.CheckBoxRar.BackColor = System.Drawing.Color.Transparent
        Me.CheckBoxRar.Location = New System.Drawing.Point(382, 40)
        Me.CheckBoxRar.Name = "CheckBoxRar"
        Me.CheckBoxRar.Size = New System.Drawing.Size(109, 20)
        Me.CheckBoxRar.TabIndex = 55
        Me.CheckBoxRar.Text = "Open Rar-files"
        Me.CheckBoxRar.UseVisualStyleBackColor = False
        '
        'TabPageRemove
        '
        Me.TabPageRemove.Controls.Add(Me.chCheckInOrders)
        Me.TabPageRemove.Controls.Add(Me.btnSaveMoveOldFilesToArchive)
        Me.TabPageRemove.Controls.Add(Me.CheckBoxMoveOldFilesToArchive)
        Me.TabPageRemove.Controls.Add(Me.Label23)
        Me.TabPageRemove.Controls.Add(Me.Label21)
        Me.TabPageRemove.Controls.Add(Me.Label22)
        Me.TabPageRemove.Controls.Add(Me.btnSaveRemoveTime)
        Me.TabPageRemove.Controls.Add(Me.Label20)
        Me.TabPageRemove.Controls.Add(Me.Label17)
        Me.TabPageRemove.Controls.Add(Me.Label19)
        Me.TabPageRemove.Controls.Add(Me.NumericUpDownDeleteRedTableDay)
        Me.TabPageRemove.Controls.Add(Me.NumericUpDownKeepMonth)
        Me.TabPageRemove.Controls.Add(Me.btnSaveDeleteRedTable)
        Me.TabPageRemove.Controls.Add(Me.txtDeleteOldOrders)
        Me.TabPageRemove.Controls.Add(Me.Label18)
        Me.TabPageRemove.Controls.Add(Me.btnSaveDeleteOldOrders)
        Me.TabPageRemove.Controls.Add(Me.chRemoveWeekend)
        Me.TabPageRemove.Controls.Add(Me.dtpWorkTo)
        Me.TabPageRemove.Controls.Add(Me.dtpWorkFrom)
        Me.TabPageRemove.Location = New System.Drawing.Point(4, 25)
        Me.TabPageRemove.Name = "TabPageRemove"
        Me.TabPageRemove.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageRemove.Size = New System.Drawing.Size(499, 176)
        Me.TabPageRemove.TabIndex = 4
        Me.TabPageRemove.Text = "Remove"
        Me.TabPageRemove.UseVisualStyleBackColor = True
        '
        'chCheckInOrders
        '
        Me.chCheckInOrders.AutoSize = True
        Me.chCheckInOrders.Location = New System.Drawing.Point(69, 102)
        Me.chCheckInOrders.Name = "chCheckInOrders"
        Me.chCheckInOrders.Size = New System.Drawing.Size(121, 20)
        Me.chCheckInOrders.TabIndex = 86
        Me.chCheckInOrders.Text = "Check in Orders"
        Me.chCheckInOrders.UseVisualStyleBackColor = True
        '
        'btnSaveMoveOldFilesToArchive
        '
        Me.btnSaveMoveOldFilesToArchive.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveMoveOldFilesToArchive.Image = CType(resources.GetObject("btnSaveMoveOldFilesToArchive.Image"), System.Drawing.Image)
        Me.btnSaveMoveOldFilesToArchive.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveMoveOldFilesToArchive.Location = New System.Drawing.Point(8, 96)
        Me.btnSaveMoveOldFilesToArchive.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveMoveOldFilesToArchive.Name = "btnSaveMoveOldFilesToArchive"
        Me.btnSaveMoveOldFilesToArchive.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveMoveOldFilesToArchive.TabIndex = 84
        Me.ToolTipSettings.SetToolTip(Me.btnSaveMoveOldFilesToArchive, "שמור")
        Me.btnSaveMoveOldFilesToArchive.UseVisualStyleBackColor = True
        '
        'CheckBoxMoveOldFilesToArchive
        '
        Me.CheckBoxMoveOldFilesToArchive.AutoSize = True
        Me.CheckBoxMoveOldFilesToArchive.Location = New System.Drawing.Point(227, 102)
        Me.CheckBoxMoveOldFilesToArchive.Name = "CheckBoxMoveOldFilesToArchive"
        Me.CheckBoxMoveOldFilesToArchive.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.CheckBoxMoveOldFilesToArchive.Size = New System.Drawing.Size(265, 20)
        Me.CheckBoxMoveOldFilesToArchive.TabIndex = 83
        Me.CheckBoxMoveOldFilesToArchive.Text = "Move old files (scan and blank) to Archive"
        Me.CheckBoxMoveOldFilesToArchive.UseVisualStyleBackColor = True
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(342, 73)
        Me.Label23.Name = "Label23"
        Me.Label23.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label23.Size = New System.Drawing.Size(33, 16)
        Me.Label23.TabIndex = 79
        Me.Label23.Text = "from"
        Me.ToolTipSettings.SetToolTip(Me.Label23, "להסיר טפסי הזמנות וטבלה אדומה מסניפים")
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(229, 73)
        Me.Label21.Name = "Label21"
        Me.Label21.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label21.Size = New System.Drawing.Size(19, 16)
        Me.Label21.TabIndex = 77
        Me.Label21.Text = "to"
        Me.ToolTipSettings.SetToolTip(Me.Label21, "להסיר טפסי הזמנות וטבלה אדומה מסניפים")
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.Location = New System.Drawing.Point(394, 73)
        Me.Label22.Name = "Label22"
        Me.Label22.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label22.Size = New System.Drawing.Size(71, 16)
        Me.Label22.TabIndex = 74
        Me.Label22.Text = "Work Time"
        '
        'btnSaveRemoveTime
        '
        Me.btnSaveRemoveTime.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveRemoveTime.Image = CType(resources.GetObject("btnSaveRemoveTime.Image"), System.Drawing.Image)
        Me.btnSaveRemoveTime.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveRemoveTime.Location = New System.Drawing.Point(8, 67)
        Me.btnSaveRemoveTime.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveRemoveTime.Name = "btnSaveRemoveTime"
        Me.btnSaveRemoveTime.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveRemoveTime.TabIndex = 76
        Me.ToolTipSettings.SetToolTip(Me.btnSaveRemoveTime, "שמור")
        Me.btnSaveRemoveTime.UseVisualStyleBackColor = True
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(91, 47)
        Me.Label20.Name = "Label20"
        Me.Label20.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label20.Size = New System.Drawing.Size(46, 16)
        Me.Label20.TabIndex = 73
        Me.Label20.Text = "(>=40)"
        Me.ToolTipSettings.SetToolTip(Me.Label20, "להסיר טפסי הזמנות וטבלה אדומה מסניפים")
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(315, 15)
        Me.Label17.Name = "Label17"
        Me.Label17.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label17.Size = New System.Drawing.Size(178, 16)
        Me.Label17.TabIndex = 65
        Me.Label17.Text = "Delete red table(<6 -disabled)"
        Me.ToolTipSettings.SetToolTip(Me.Label17, "להסיר טפסי הזמנות וטבלה אדומה מסניפים")
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(145, 15)
        Me.Label19.Name = "Label19"
        Me.Label19.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label19.Size = New System.Drawing.Size(78, 16)
        Me.Label19.TabIndex = 72
        Me.Label19.Text = "Keep Month"
        Me.ToolTipSettings.SetToolTip(Me.Label19, "להסיר טפסי הזמנות וטבלה אדומה מסניפים")
        '
        'NumericUpDownDeleteRedTableDay
        '
        Me.NumericUpDownDeleteRedTableDay.Location = New System.Drawing.Point(258, 13)
        Me.NumericUpDownDeleteRedTableDay.Maximum = New Decimal(New Integer() {28, 0, 0, 0})
        Me.NumericUpDownDeleteRedTableDay.Name = "NumericUpDownDeleteRedTableDay"
        Me.NumericUpDownDeleteRedTableDay.Size = New System.Drawing.Size(45, 22)
        Me.NumericUpDownDeleteRedTableDay.TabIndex = 66
        Me.ToolTipSettings.SetToolTip(Me.NumericUpDownDeleteRedTableDay, "For Branch only")
        '
        'NumericUpDownKeepMonth
        '
        Me.NumericUpDownKeepMonth.Location = New System.Drawing.Point(94, 13)
        Me.NumericUpDownKeepMonth.Maximum = New Decimal(New Integer() {36, 0, 0, 0})
        Me.NumericUpDownKeepMonth.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDownKeepMonth.Name = "NumericUpDownKeepMonth"
        Me.NumericUpDownKeepMonth.Size = New System.Drawing.Size(45, 22)
        Me.NumericUpDownKeepMonth.TabIndex = 71
        Me.NumericUpDownKeepMonth.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'btnSaveDeleteRedTable
        '
        Me.btnSaveDeleteRedTable.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveDeleteRedTable.Image = CType(resources.GetObject("btnSaveDeleteRedTable.Image"), System.Drawing.Image)
        Me.btnSaveDeleteRedTable.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveDeleteRedTable.Location = New System.Drawing.Point(8, 9)
        Me.btnSaveDeleteRedTable.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveDeleteRedTable.Name = "btnSaveDeleteRedTable"
        Me.btnSaveDeleteRedTable.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveDeleteRedTable.TabIndex = 67
        Me.ToolTipSettings.SetToolTip(Me.btnSaveDeleteRedTable, "שמור")
        Me.btnSaveDeleteRedTable.UseVisualStyleBackColor = True
        '
        'txtDeleteOldOrders
        '
        Me.txtDeleteOldOrders.Location = New System.Drawing.Point(258, 44)
        Me.txtDeleteOldOrders.Name = "txtDeleteOldOrders"
        Me.txtDeleteOldOrders.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtDeleteOldOrders.Size = New System.Drawing.Size(45, 22)
        Me.txtDeleteOldOrders.TabIndex = 69
        Me.ToolTipSettings.SetToolTip(Me.txtDeleteOldOrders, "For Center only")
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(314, 44)
        Me.Label18.Name = "Label18"
        Me.Label18.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label18.Size = New System.Drawing.Size(179, 16)
        Me.Label18.TabIndex = 68
        Me.Label18.Text = "Remove orders on server after"
        '
        'btnSaveDeleteOldOrders
        '
        Me.btnSaveDeleteOldOrders.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveDeleteOldOrders.Image = CType(resources.GetObject("btnSaveDeleteOldOrders.Image"), System.Drawing.Image)
        Me.btnSaveDeleteOldOrders.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveDeleteOldOrders.Location = New System.Drawing.Point(8, 38)
        Me.btnSaveDeleteOldOrders.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveDeleteOldOrders.Name = "btnSaveDeleteOldOrders"
        Me.btnSaveDeleteOldOrders.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveDeleteOldOrders.TabIndex = 70
        Me.ToolTipSettings.SetToolTip(Me.btnSaveDeleteOldOrders, "שמור")
        Me.btnSaveDeleteOldOrders.UseVisualStyleBackColor = True
        '
        'chRemoveWeekend
        '
        Me.chRemoveWeekend.AutoSize = True
        Me.chRemoveWeekend.Checked = True
        Me.chRemoveWeekend.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chRemoveWeekend.Location = New System.Drawing.Point(62, 73)
        Me.chRemoveWeekend.Name = "chRemoveWeekend"
        Me.chRemoveWeekend.Size = New System.Drawing.Size(82, 20)
        Me.chRemoveWeekend.TabIndex = 82
        Me.chRemoveWeekend.Text = "Weekend"
        Me.chRemoveWeekend.UseVisualStyleBackColor = True
        '
        'dtpWorkTo
        '
        Me.dtpWorkTo.CustomFormat = "HH:mm"
        Me.dtpWorkTo.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpWorkTo.Location = New System.Drawing.Point(162, 73)
        Me.dtpWorkTo.Name = "dtpWorkTo"
        Me.dtpWorkTo.ShowUpDown = True
        Me.dtpWorkTo.Size = New System.Drawing.Size(61, 22)
        Me.dtpWorkTo.TabIndex = 81
        Me.dtpWorkTo.Value = New Date(2011, 8, 14, 19, 0, 0, 0)
        '
        'dtpWorkFrom
        '
        Me.dtpWorkFrom.CustomFormat = "HH:mm"
        Me.dtpWorkFrom.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpWorkFrom.Location = New System.Drawing.Point(275, 73)
        Me.dtpWorkFrom.Name = "dtpWorkFrom"
        Me.dtpWorkFrom.ShowUpDown = True
        Me.dtpWorkFrom.Size = New System.Drawing.Size(61, 22)
        Me.dtpWorkFrom.TabIndex = 80
        Me.dtpWorkFrom.Value = New Date(2011, 8, 14, 7, 0, 0, 0)
        '
        'TabPageDigitalPrint
        '
        Me.TabPageDigitalPrint.Controls.Add(Me.btnSaveAP)
        Me.TabPageDigitalPrint.Controls.Add(Me.CheckBoxResizeAP)
        Me.TabPageDigitalPrint.Controls.Add(Me.ComboBoxFormatAP)
        Me.TabPageDigitalPrint.Controls.Add(Me.CheckBoxAPEnabled)
        Me.TabPageDigitalPrint.Controls.Add(Me.lblStartNumberDP)
        Me.TabPageDigitalPrint.Controls.Add(Me.Label37)
        Me.TabPageDigitalPrint.Controls.Add(Me.CheckBoxDpEnabled)
        Me.TabPageDigitalPrint.Controls.Add(Me.btnTestDp_Connection)
        Me.TabPageDigitalPrint.Controls.Add(Me.btnSaveDpBaseName)
        Me.TabPageDigitalPrint.Controls.Add(Me.txtDpBaseName)
        Me.TabPageDigitalPrint.Controls.Add(Me.txtDpPassword)
        Me.TabPageDigitalPrint.Controls.Add(Me.txtDpLogin)
        Me.TabPageDigitalPrint.Controls.Add(Me.txtDpServerName)
        Me.TabPageDigitalPrint.Controls.Add(Me.Label29)
        Me.TabPageDigitalPrint.Controls.Add(Me.btnSaveDpServerName)
        Me.TabPageDigitalPrint.Controls.Add(Me.btnSaveDpLogin)
        Me.TabPageDigitalPrint.Controls.Add(Me.btnSaveDpPassword)
        Me.TabPageDigitalPrint.Controls.Add(Me.Label30)
        Me.TabPageDigitalPrint.Controls.Add(Me.Label31)
        Me.TabPageDigitalPrint.Controls.Add(Me.Label32)
        Me.TabPageDigitalPrint.Location = New System.Drawing.Point(4, 25)
        Me.TabPageDigitalPrint.Name = "TabPageDigitalPrint"
        Me.TabPageDigitalPrint.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPageDigitalPrint.Size = New System.Drawing.Size(499, 176)
        Me.TabPageDigitalPrint.TabIndex = 5
        Me.TabPageDigitalPrint.Text = "Digital Print"
        Me.TabPageDigitalPrint.UseVisualStyleBackColor = True
        '
        'btnSaveAP
        '
        Me.btnSaveAP.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveAP.Image = CType(resources.GetObject("btnSaveAP.Image"), System.Drawing.Image)
        Me.btnSaveAP.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveAP.Location = New System.Drawing.Point(8, 119)
        Me.btnSaveAP.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveAP.Name = "btnSaveAP"
        Me.btnSaveAP.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveAP.TabIndex = 93
        Me.ToolTipSettings.SetToolTip(Me.btnSaveAP, "שמור")
        Me.btnSaveAP.UseVisualStyleBackColor = True
        '
        'CheckBoxResizeAP
        '
        Me.CheckBoxResizeAP.AutoSize = True
        Me.CheckBoxResizeAP.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.CheckBoxResizeAP.ForeColor = System.Drawing.Color.Black
        Me.CheckBoxResizeAP.Location = New System.Drawing.Point(234, 123)
        Me.CheckBoxResizeAP.Name = "CheckBoxResizeAP"
        Me.CheckBoxResizeAP.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CheckBoxResizeAP.Size = New System.Drawing.Size(67, 20)
        Me.CheckBoxResizeAP.TabIndex = 92
        Me.CheckBoxResizeAP.Text = "Resize"
        Me.CheckBoxResizeAP.UseVisualStyleBackColor = True
        '
        'ComboBoxFormatAP
        '
        Me.ComboBoxFormatAP.FormattingEnabled = True
        Me.ComboBoxFormatAP.Items.AddRange(New Object() {"EZ 1", "EZ X"})
        Me.ComboBoxFormatAP.Location = New System.Drawing.Point(103, 121)
        Me.ComboBoxFormatAP.Name = "ComboBoxFormatAP"
        Me.ComboBoxFormatAP.Size = New System.Drawing.Size(67, 24)
        Me.ComboBoxFormatAP.TabIndex = 91
        Me.ComboBoxFormatAP.Text = "EZ 1"
        '
        'CheckBoxAPEnabled
        '
        Me.CheckBoxAPEnabled.AutoSize = True
        Me.CheckBoxAPEnabled.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.CheckBoxAPEnabled.ForeColor = System.Drawing.Color.Red
        Me.CheckBoxAPEnabled.Location = New System.Drawing.Point(345, 149)
        Me.CheckBoxAPEnabled.Name = "CheckBoxAPEnabled"
        Me.CheckBoxAPEnabled.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CheckBoxAPEnabled.Size = New System.Drawing.Size(45, 20)
        Me.CheckBoxAPEnabled.TabIndex = 76
        Me.CheckBoxAPEnabled.Text = "AP"
        Me.ToolTipSettings.SetToolTip(Me.CheckBoxAPEnabled, "Amazon Photo Enable")
        Me.CheckBoxAPEnabled.UseVisualStyleBackColor = True
        '
        'lblStartNumberDP
        '
        Me.lblStartNumberDP.AutoSize = True
        Me.lblStartNumberDP.Location = New System.Drawing.Point(6, 124)
        Me.lblStartNumberDP.Name = "lblStartNumberDP"
        Me.lblStartNumberDP.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblStartNumberDP.Size = New System.Drawing.Size(0, 16)
        Me.lblStartNumberDP.TabIndex = 74
        '
        'Label37
        '
        Me.Label37.AutoSize = True
        Me.Label37.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label37.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label37.Location = New System.Drawing.Point(343, 29)
        Me.Label37.Name = "Label37"
        Me.Label37.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label37.Size = New System.Drawing.Size(114, 12)
        Me.Label37.TabIndex = 73
        Me.Label37.Text = "<company>.dpserver.example"
        '
        'CheckBoxDpEnabled
        '
        Me.CheckBoxDpEnabled.AutoSize = True
        Me.CheckBoxDpEnabled.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.CheckBoxDpEnabled.ForeColor = System.Drawing.Color.Red
        Me.CheckBoxDpEnabled.Location = New System.Drawing.Point(412, 150)
        Me.CheckBoxDpEnabled.Name = "CheckBoxDpEnabled"
        Me.CheckBoxDpEnabled.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CheckBoxDpEnabled.Size = New System.Drawing.Size(45, 20)
        Me.CheckBoxDpEnabled.TabIndex = 65
        Me.CheckBoxDpEnabled.Text = "DP"
        Me.ToolTipSettings.SetToolTip(Me.CheckBoxDpEnabled, "Digital Print Enable")
        Me.CheckBoxDpEnabled.UseVisualStyleBackColor = True
        '
        'btnTestDp_Connection
        '
        Me.btnTestDp_Connection.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.btnTestDp_Connection.Location = New System.Drawing.Point(103, 147)
        Me.btnTestDp_Connection.Name = "btnTestDp_Connection"
        Me.btnTestDp_Connection.Size = New System.Drawing.Size(200, 23)
        Me.btnTestDp_Connection.TabIndex = 52
        Me.btnTestDp_Connection.Text = "Test connection"
        Me.btnTestDp_Connection.UseVisualStyleBackColor = True
        '
        'btnSaveDpBaseName
        '
        Me.btnSaveDpBaseName.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveDpBaseName.Image = CType(resources.GetObject("btnSaveDpBaseName.Image"), System.Drawing.Image)
        Me.btnSaveDpBaseName.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveDpBaseName.Location = New System.Drawing.Point(8, 91)
        Me.btnSaveDpBaseName.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveDpBaseName.Name = "btnSaveDpBaseName"
        Me.btnSaveDpBaseName.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveDpBaseName.TabIndex = 51
        Me.ToolTipSettings.SetToolTip(Me.btnSaveDpBaseName, "שמור")
        Me.btnSaveDpBaseName.UseVisualStyleBackColor = True
        '
        'txtDpBaseName
        '
        Me.txtDpBaseName.Location = New System.Drawing.Point(103, 93)
        Me.txtDpBaseName.Name = "txtDpBaseName"
        Me.txtDpBaseName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtDpBaseName.Size = New System.Drawing.Size(200, 22)
        Me.txtDpBaseName.TabIndex = 50
        '
        'txtDpPassword
        '
        Me.txtDpPassword.Location = New System.Drawing.Point(103, 66)
        Me.txtDpPassword.Name = "txtDpPassword"
        Me.txtDpPassword.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtDpPassword.Size = New System.Drawing.Size(200, 22)
        Me.txtDpPassword.TabIndex = 45
        Me.txtDpPassword.UseSystemPasswordChar = True
        '
        'txtDpLogin
        '
        Me.txtDpLogin.Location = New System.Drawing.Point(103, 38)
        Me.txtDpLogin.Name = "txtDpLogin"
        Me.txtDpLogin.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtDpLogin.Size = New System.Drawing.Size(200, 22)
        Me.txtDpLogin.TabIndex = 44
        '
        'txtDpServerName
        '
        Me.txtDpServerName.Location = New System.Drawing.Point(103, 10)
        Me.txtDpServerName.Name = "txtDpServerName"
        Me.txtDpServerName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtDpServerName.Size = New System.Drawing.Size(200, 22)
        Me.txtDpServerName.TabIndex = 43
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(342, 96)
        Me.Label29.Name = "Label29"
        Me.Label29.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label29.Size = New System.Drawing.Size(76, 16)
        Me.Label29.TabIndex = 49
        Me.Label29.Text = "Base Name"
        '
        'btnSaveDpServerName
        '
        Me.btnSaveDpServerName.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveDpServerName.Image = CType(resources.GetObject("btnSaveDpServerName.Image"), System.Drawing.Image)
        Me.btnSaveDpServerName.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveDpServerName.Location = New System.Drawing.Point(8, 7)
        Me.btnSaveDpServerName.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveDpServerName.Name = "btnSaveDpServerName"
        Me.btnSaveDpServerName.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveDpServerName.TabIndex = 48
        Me.ToolTipSettings.SetToolTip(Me.btnSaveDpServerName, "שמור")
        Me.btnSaveDpServerName.UseVisualStyleBackColor = True
        '
        'btnSaveDpLogin
        '
        Me.btnSaveDpLogin.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveDpLogin.Image = CType(resources.GetObject("btnSaveDpLogin.Image"), System.Drawing.Image)
        Me.btnSaveDpLogin.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveDpLogin.Location = New System.Drawing.Point(8, 35)
        Me.btnSaveDpLogin.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveDpLogin.Name = "btnSaveDpLogin"
        Me.btnSaveDpLogin.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveDpLogin.TabIndex = 47
        Me.ToolTipSettings.SetToolTip(Me.btnSaveDpLogin, "שמור")
        Me.btnSaveDpLogin.UseVisualStyleBackColor = True
        '
        'btnSaveDpPassword
        '
        Me.btnSaveDpPassword.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveDpPassword.Image = CType(resources.GetObject("btnSaveDpPassword.Image"), System.Drawing.Image)
        Me.btnSaveDpPassword.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveDpPassword.Location = New System.Drawing.Point(8, 63)
        Me.btnSaveDpPassword.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveDpPassword.Name = "btnSaveDpPassword"
        Me.btnSaveDpPassword.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveDpPassword.TabIndex = 46
        Me.ToolTipSettings.SetToolTip(Me.btnSaveDpPassword, "שמור")
        Me.btnSaveDpPassword.UseVisualStyleBackColor = True
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Location = New System.Drawing.Point(342, 69)
        Me.Label30.Name = "Label30"
        Me.Label30.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label30.Size = New System.Drawing.Size(65, 16)
        Me.Label30.TabIndex = 42
        Me.Label30.Text = "Password"
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.Location = New System.Drawing.Point(342, 41)
        Me.Label31.Name = "Label31"
        Me.Label31.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label31.Size = New System.Drawing.Size(39, 16)
        Me.Label31.TabIndex = 41
        Me.Label31.Text = "Login"
        '
        'Label32
        '
        Me.Label32.AutoSize = True
        Me.Label32.Location = New System.Drawing.Point(342, 13)
        Me.Label32.Name = "Label32"
        Me.Label32.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label32.Size = New System.Drawing.Size(106, 16)
        Me.Label32.TabIndex = 40
        Me.Label32.Text = "Server Name (IP)"
        '
        'CheckBoxStartup
        '
        Me.CheckBoxStartup.AutoSize = True
        Me.CheckBoxStartup.Location = New System.Drawing.Point(263, 94)
        Me.CheckBoxStartup.Name = "CheckBoxStartup"
        Me.CheckBoxStartup.Size = New System.Drawing.Size(128, 20)
        Me.CheckBoxStartup.TabIndex = 54
        Me.CheckBoxStartup.Text = "StartUp Windows"
        Me.CheckBoxStartup.UseVisualStyleBackColor = True
        '
        'DateTimePickerFirstDate
        '
        Me.DateTimePickerFirstDate.CustomFormat = "dd/MM/yyyy"
        Me.DateTimePickerFirstDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.DateTimePickerFirstDate.Location = New System.Drawing.Point(212, 36)
        Me.DateTimePickerFirstDate.MinDate = New Date(2000, 1, 1, 0, 0, 0, 0)
        Me.DateTimePickerFirstDate.Name = "DateTimePickerFirstDate"
        Me.DateTimePickerFirstDate.Size = New System.Drawing.Size(113, 22)
        Me.DateTimePickerFirstDate.TabIndex = 55
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(22, 39)
        Me.Label8.Name = "Label8"
        Me.Label8.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label8.Size = New System.Drawing.Size(121, 16)
        Me.Label8.TabIndex = 56
        Me.Label8.Text = "First download date"
        '
        'btnFirstDownloadDate
        '
        Me.btnFirstDownloadDate.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnFirstDownloadDate.Image = CType(resources.GetObject("btnFirstDownloadDate.Image"), System.Drawing.Image)
        Me.btnFirstDownloadDate.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnFirstDownloadDate.Location = New System.Drawing.Point(473, 31)
        Me.btnFirstDownloadDate.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnFirstDownloadDate.Name = "btnFirstDownloadDate"
        Me.btnFirstDownloadDate.Size = New System.Drawing.Size(34, 28)
        Me.btnFirstDownloadDate.TabIndex = 57
        Me.ToolTipSettings.SetToolTip(Me.btnFirstDownloadDate, "שמור")
        Me.btnFirstDownloadDate.UseVisualStyleBackColor = True
        '
        'txtLocalDir
        '
        Me.txtLocalDir.Location = New System.Drawing.Point(212, 120)
        Me.txtLocalDir.Name = "txtLocalDir"
        Me.txtLocalDir.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtLocalDir.Size = New System.Drawing.Size(200, 22)
        Me.txtLocalDir.TabIndex = 59
        '
        'btnSaveLocalDir
        '
        Me.btnSaveLocalDir.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveLocalDir.Image = CType(resources.GetObject("btnSaveLocalDir.Image"), System.Drawing.Image)
        Me.btnSaveLocalDir.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveLocalDir.Location = New System.Drawing.Point(473, 117)
        Me.btnSaveLocalDir.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveLocalDir.Name = "btnSaveLocalDir"
        Me.btnSaveLocalDir.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveLocalDir.TabIndex = 60
        Me.ToolTipSettings.SetToolTip(Me.btnSaveLocalDir, "שמור")
        Me.btnSaveLocalDir.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(22, 123)
        Me.Label11.Name = "Label11"
        Me.Label11.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label11.Size = New System.Drawing.Size(67, 16)
        Me.Label11.TabIndex = 58
        Me.Label11.Text = "Orders Dir"
        '
        'btnSaveBranch
        '
        Me.btnSaveBranch.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveBranch.Image = CType(resources.GetObject("btnSaveBranch.Image"), System.Drawing.Image)
        Me.btnSaveBranch.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveBranch.Location = New System.Drawing.Point(473, 145)
        Me.btnSaveBranch.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveBranch.Name = "btnSaveBranch"
        Me.btnSaveBranch.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveBranch.TabIndex = 63
        Me.ToolTipSettings.SetToolTip(Me.btnSaveBranch, "שמור")
        Me.btnSaveBranch.UseVisualStyleBackColor = True
        '
        'NumericUpDownBranch
        '
        Me.NumericUpDownBranch.Location = New System.Drawing.Point(212, 148)
        Me.NumericUpDownBranch.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.NumericUpDownBranch.Name = "NumericUpDownBranch"
        Me.NumericUpDownBranch.Size = New System.Drawing.Size(45, 22)
        Me.NumericUpDownBranch.TabIndex = 62
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(22, 149)
        Me.Label14.Name = "Label14"
        Me.Label14.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label14.Size = New System.Drawing.Size(49, 16)
        Me.Label14.TabIndex = 61
        Me.Label14.Text = "Branch"
        '
        'ToolTipSettings
        '
        Me.ToolTipSettings.AutoPopDelay = 5000
        Me.ToolTipSettings.InitialDelay = 100
        Me.ToolTipSettings.ReshowDelay = 100
        '
        'btnSaveKeepMonthOldFiles
        '
        Me.btnSaveKeepMonthOldFiles.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold)
        Me.btnSaveKeepMonthOldFiles.Image = CType(resources.GetObject("btnSaveKeepMonthOldFiles.Image"), System.Drawing.Image)
        Me.btnSaveKeepMonthOldFiles.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveKeepMonthOldFiles.Location = New System.Drawing.Point(473, 60)
        Me.btnSaveKeepMonthOldFiles.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveKeepMonthOldFiles.Name = "btnSaveKeepMonthOldFiles"
        Me.btnSaveKeepMonthOldFiles.Size = New System.Drawing.Size(34, 28)
        Me.btnSaveKeepMonthOldFiles.TabIndex = 87
        Me.ToolTipSettings.SetToolTip(Me.btnSaveKeepMonthOldFiles, "שמור")
        Me.btnSaveKeepMonthOldFiles.UseVisualStyleBackColor = True
        '
        'CheckBoxStartup3
        '
        Me.CheckBoxStartup3.AutoSize = True
        Me.CheckBoxStartup3.Location = New System.Drawing.Point(222, 97)
        Me.CheckBoxStartup3.Name = "CheckBoxStartup3"
        Me.CheckBoxStartup3.Size = New System.Drawing.Size(15, 14)
        Me.CheckBoxStartup3.TabIndex = 90
        Me.ToolTipSettings.SetToolTip(Me.CheckBoxStartup3, ">= Windows8(x64) / 6.2(x64)")
        Me.CheckBoxStartup3.UseVisualStyleBackColor = True
        '
        'CheckBoxDownloadOtherBranchFiles
        '
        Me.CheckBoxDownloadOtherBranchFiles.AutoSize = True
        Me.CheckBoxDownloadOtherBranchFiles.Location = New System.Drawing.Point(263, 149)
        Me.CheckBoxDownloadOtherBranchFiles.Name = "CheckBoxDownloadOtherBranchFiles"
        Me.CheckBoxDownloadOtherBranchFiles.Size = New System.Drawing.Size(204, 20)
        Me.CheckBoxDownloadOtherBranchFiles.TabIndex = 64
        Me.CheckBoxDownloadOtherBranchFiles.Text = "Download files for other branch"
        Me.CheckBoxDownloadOtherBranchFiles.UseVisualStyleBackColor = True
        '
        'Label25
        '
        Me.Label25.AutoSize = True
        Me.Label25.Location = New System.Drawing.Point(22, 66)
        Me.Label25.Name = "Label25"
        Me.Label25.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label25.Size = New System.Drawing.Size(178, 16)
        Me.Label25.TabIndex = 70
        Me.Label25.Text = "Move old files to archive after "
        '
        'Label26
        '
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(258, 66)
        Me.Label26.Name = "Label26"
        Me.Label26.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label26.Size = New System.Drawing.Size(44, 16)
        Me.Label26.TabIndex = 85
        Me.Label26.Text = "month"
        '
        'NumericUpDownKeepMonthOldFiles
        '
        Me.NumericUpDownKeepMonthOldFiles.Location = New System.Drawing.Point(212, 64)
        Me.NumericUpDownKeepMonthOldFiles.Maximum = New Decimal(New Integer() {18, 0, 0, 0})
        Me.NumericUpDownKeepMonthOldFiles.Name = "NumericUpDownKeepMonthOldFiles"
        Me.NumericUpDownKeepMonthOldFiles.Size = New System.Drawing.Size(40, 22)
        Me.NumericUpDownKeepMonthOldFiles.TabIndex = 86
        Me.NumericUpDownKeepMonthOldFiles.Value = New Decimal(New Integer() {6, 0, 0, 0})
        '
        'Label28
        '
        Me.Label28.AutoSize = True
        Me.Label28.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Label28.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label28.Location = New System.Drawing.Point(122, 127)
        Me.Label28.Name = "Label28"
        Me.Label28.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label28.Size = New System.Drawing.Size(60, 12)
        Me.Label28.TabIndex = 88
        Me.Label28.Text = "C:\CMOrders"
        '
        'CheckBoxStartup2
        '
        Me.CheckBoxStartup2.AutoSize = True
        Me.CheckBoxStartup2.Enabled = False
        Me.CheckBoxStartup2.Location = New System.Drawing.Point(243, 97)
        Me.CheckBoxStartup2.Name = "CheckBoxStartup2"
        Me.CheckBoxStartup2.Size = New System.Drawing.Size(15, 14)
        Me.CheckBoxStartup2.TabIndex = 89
        Me.CheckBoxStartup2.UseVisualStyleBackColor = True
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(73, 141)
        Me.Label24.Name = "Label24"
        Me.Label24.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label24.Size = New System.Drawing.Size(137, 32)
        Me.Label24.TabIndex = 91
        Me.Label24.Text = "(0 - Without branches)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "(0 - Without WEB)"
        '
        'frmSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(524, 420)
        Me.Controls.Add(Me.Label24)
        Me.Controls.Add(Me.CheckBoxStartup3)
        Me.Controls.Add(Me.CheckBoxStartup2)
        Me.Controls.Add(Me.Label28)
        Me.Controls.Add(Me.btnSaveKeepMonthOldFiles)
        Me.Controls.Add(Me.NumericUpDownKeepMonthOldFiles)
        Me.Controls.Add(Me.Label26)
        Me.Controls.Add(Me.Label25)
        Me.Controls.Add(Me.CheckBoxDownloadOtherBranchFiles)
        Me.Controls.Add(Me.btnSaveBranch)
        Me.Controls.Add(Me.NumericUpDownBranch)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.txtLocalDir)
        Me.Controls.Add(Me.btnSaveLocalDir)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.btnFirstDownloadDate)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.DateTimePickerFirstDate)
        Me.Controls.Add(Me.CheckBoxStartup)
        Me.Controls.Add(Me.TabControlSQL)
        Me.Controls.Add(Me.btnSaveIntervalSynchro)
        Me.Controls.Add(Me.NumericUpDownIntervalSynchro)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnExit)
        Me.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(177, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MaximizeBox = False
        Me.Name = "frmSettings"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.RightToLeftLayout = True
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "(Settings (WebProxy PL2"
        CType(Me.NumericUpDownIntervalSynchro, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageMySQL.ResumeLayout(False)
        Me.TabPageMySQL.PerformLayout()
        Me.TabPageMSSQL.ResumeLayout(False)
        Me.TabPageMSSQL.PerformLayout()
        Me.TabControlSQL.ResumeLayout(False)
        Me.TabPageWeb.ResumeLayout(False)
        Me.TabPageWeb.PerformLayout()
        Me.TabPageOther.ResumeLayout(False)
        Me.TabPageOther.PerformLayout()
        Me.TabPageRemove.ResumeLayout(False)
        Me.TabPageRemove.PerformLayout()
        CType(Me.NumericUpDownDeleteRedTableDay, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownKeepMonth, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPageDigitalPrint.ResumeLayout(False)
        Me.TabPageDigitalPrint.PerformLayout()
        CType(Me.NumericUpDownBranch, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericUpDownKeepMonthOldFiles, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
