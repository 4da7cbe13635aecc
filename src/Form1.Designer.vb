<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.menuStripMain = New System.Windows.Forms.MenuStrip()
        Me.profilesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.profilesReloadToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.autoDialerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnToggleSettings = New System.Windows.Forms.ToolStripButton()
        Me.panelSettings = New System.Windows.Forms.Panel()
        Me.txtSoundOfSaf = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chAutoAnswerSaf = New System.Windows.Forms.CheckBox()
        Me.txtPassSetting = New System.Windows.Forms.TextBox()
        Me.btnSaveSettings = New System.Windows.Forms.Button()
        Me.groupDatabase = New System.Windows.Forms.GroupBox()
        Me.txtNetwork = New System.Windows.Forms.TextBox()
        Me.txtDatabasePassword = New System.Windows.Forms.TextBox()
        Me.txtDatabaseUser = New System.Windows.Forms.TextBox()
        Me.txtDatabaseName = New System.Windows.Forms.TextBox()
        Me.txtDatabaseServer = New System.Windows.Forms.TextBox()
        Me.labelDatabasePassword = New System.Windows.Forms.Label()
        Me.labelDatabaseUser = New System.Windows.Forms.Label()
        Me.labelDatabaseName = New System.Windows.Forms.Label()
        Me.labelDatabaseServer = New System.Windows.Forms.Label()
        Me.groupSip = New System.Windows.Forms.GroupBox()
        Me.txtSipPassword = New System.Windows.Forms.TextBox()
        Me.txtSipUser = New System.Windows.Forms.TextBox()
        Me.txtSipServer = New System.Windows.Forms.TextBox()
        Me.txtSipLocalPort = New System.Windows.Forms.TextBox()
        Me.txtIncomingRingTone = New System.Windows.Forms.TextBox()
        Me.labelSipPassword = New System.Windows.Forms.Label()
        Me.labelSipUser = New System.Windows.Forms.Label()
        Me.labelSipServer = New System.Windows.Forms.Label()
        Me.labelSipLocalPort = New System.Windows.Forms.Label()
        Me.labelIncomingRingTone = New System.Windows.Forms.Label()
        Me.chNazarsanji = New System.Windows.Forms.CheckBox()
        Me.chAuto314 = New System.Windows.Forms.CheckBox()
        Me.chposhtibaniLevel = New System.Windows.Forms.CheckBox()
        Me.panelMain = New System.Windows.Forms.Panel()
        Me.groupCallControls = New System.Windows.Forms.GroupBox()
        Me.btnLevelSupportApi = New System.Windows.Forms.Button()
        Me.lblConnectionStatus = New System.Windows.Forms.Label()
        Me.lblPhoneStatus = New System.Windows.Forms.Label()
        Me.lblIncomingNumber = New System.Windows.Forms.Label()
        Me.txtDialNumber = New System.Windows.Forms.TextBox()
        Me.btnSurvey = New System.Windows.Forms.Button()
        Me.btnPause = New System.Windows.Forms.Button()
        Me.btnHold = New System.Windows.Forms.Button()
        Me.btnLevelSupport = New System.Windows.Forms.Button()
        Me.btnDisable = New System.Windows.Forms.Button()
        Me.btnTransfer = New System.Windows.Forms.Button()
        Me.btnHangup = New System.Windows.Forms.Button()
        Me.btnCall = New System.Windows.Forms.Button()
        Me.lblCallStatus = New System.Windows.Forms.Label()
        Me.groupLogFilters = New System.Windows.Forms.GroupBox()
        Me.btnDownloadRecording = New System.Windows.Forms.Button()
        Me.btnRefreshLogs = New System.Windows.Forms.Button()
        Me.txtFilterExtension = New System.Windows.Forms.TextBox()
        Me.txtFilterNumber = New System.Windows.Forms.TextBox()
        Me.labelFilterExtension = New System.Windows.Forms.Label()
        Me.labelFilterNumber = New System.Windows.Forms.Label()
        Me.dgvCallLog = New System.Windows.Forms.DataGridView()
        Me.rdUDP = New System.Windows.Forms.RadioButton()
        Me.rdTCP = New System.Windows.Forms.RadioButton()
        Me.menuStripMain.SuspendLayout()
        Me.panelSettings.SuspendLayout()
        Me.groupDatabase.SuspendLayout()
        Me.groupSip.SuspendLayout()
        Me.panelMain.SuspendLayout()
        Me.groupCallControls.SuspendLayout()
        Me.groupLogFilters.SuspendLayout()
        CType(Me.dgvCallLog, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'menuStripMain
        '
        Me.menuStripMain.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.menuStripMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.profilesToolStripMenuItem, Me.autoDialerToolStripMenuItem, Me.btnToggleSettings})
        Me.menuStripMain.Location = New System.Drawing.Point(0, 0)
        Me.menuStripMain.Name = "menuStripMain"
        Me.menuStripMain.Size = New System.Drawing.Size(1004, 26)
        Me.menuStripMain.TabIndex = 0
        Me.menuStripMain.Text = "menuStripMain"
        '
        'profilesToolStripMenuItem
        '
        Me.profilesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.profilesReloadToolStripMenuItem})
        Me.profilesToolStripMenuItem.Name = "profilesToolStripMenuItem"
        Me.profilesToolStripMenuItem.Size = New System.Drawing.Size(58, 22)
        Me.profilesToolStripMenuItem.Text = "Profiles"
        '
        'profilesReloadToolStripMenuItem
        '
        Me.profilesReloadToolStripMenuItem.Name = "profilesReloadToolStripMenuItem"
        Me.profilesReloadToolStripMenuItem.Size = New System.Drawing.Size(128, 22)
        Me.profilesReloadToolStripMenuItem.Text = "Reload list"
        '
        'autoDialerToolStripMenuItem
        '
        Me.autoDialerToolStripMenuItem.Name = "autoDialerToolStripMenuItem"
        Me.autoDialerToolStripMenuItem.Size = New System.Drawing.Size(92, 22)
        Me.autoDialerToolStripMenuItem.Text = "تماس اتوماتیک"
        '
        'btnToggleSettings
        '
        Me.btnToggleSettings.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnToggleSettings.Name = "btnToggleSettings"
        Me.btnToggleSettings.Size = New System.Drawing.Size(54, 19)
        Me.btnToggleSettings.Text = "تنظیمات"
        '
        'panelSettings
        '
        Me.panelSettings.Controls.Add(Me.rdTCP)
        Me.panelSettings.Controls.Add(Me.rdUDP)
        Me.panelSettings.Controls.Add(Me.txtSoundOfSaf)
        Me.panelSettings.Controls.Add(Me.Label1)
        Me.panelSettings.Controls.Add(Me.chAutoAnswerSaf)
        Me.panelSettings.Controls.Add(Me.txtPassSetting)
        Me.panelSettings.Controls.Add(Me.btnSaveSettings)
        Me.panelSettings.Controls.Add(Me.groupDatabase)
        Me.panelSettings.Controls.Add(Me.groupSip)
        Me.panelSettings.Controls.Add(Me.chNazarsanji)
        Me.panelSettings.Controls.Add(Me.chAuto314)
        Me.panelSettings.Controls.Add(Me.chposhtibaniLevel)
        Me.panelSettings.Dock = System.Windows.Forms.DockStyle.Top
        Me.panelSettings.Location = New System.Drawing.Point(0, 26)
        Me.panelSettings.Name = "panelSettings"
        Me.panelSettings.Size = New System.Drawing.Size(1004, 190)
        Me.panelSettings.TabIndex = 1
        '
        'txtSoundOfSaf
        '
        Me.txtSoundOfSaf.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSoundOfSaf.Location = New System.Drawing.Point(747, 114)
        Me.txtSoundOfSaf.Name = "txtSoundOfSaf"
        Me.txtSoundOfSaf.Size = New System.Drawing.Size(165, 23)
        Me.txtSoundOfSaf.TabIndex = 12
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(918, 112)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(64, 15)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "صدای صف"
        '
        'chAutoAnswerSaf
        '
        Me.chAutoAnswerSaf.AutoSize = True
        Me.chAutoAnswerSaf.Location = New System.Drawing.Point(876, 89)
        Me.chAutoAnswerSaf.Name = "chAutoAnswerSaf"
        Me.chAutoAnswerSaf.Size = New System.Drawing.Size(117, 19)
        Me.chAutoAnswerSaf.TabIndex = 11
        Me.chAutoAnswerSaf.Text = "Auto Answer SAF"
        Me.chAutoAnswerSaf.UseVisualStyleBackColor = True
        Me.chAutoAnswerSaf.Visible = False
        '
        'txtPassSetting
        '
        Me.txtPassSetting.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPassSetting.Location = New System.Drawing.Point(747, 143)
        Me.txtPassSetting.Name = "txtPassSetting"
        Me.txtPassSetting.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassSetting.Size = New System.Drawing.Size(228, 23)
        Me.txtPassSetting.TabIndex = 10
        '
        'btnSaveSettings
        '
        Me.btnSaveSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSaveSettings.Location = New System.Drawing.Point(884, 10)
        Me.btnSaveSettings.Name = "btnSaveSettings"
        Me.btnSaveSettings.Size = New System.Drawing.Size(108, 30)
        Me.btnSaveSettings.TabIndex = 2
        Me.btnSaveSettings.Text = "ذخیره تنظیمات"
        Me.btnSaveSettings.UseVisualStyleBackColor = True
        '
        'groupDatabase
        '
        Me.groupDatabase.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.groupDatabase.Controls.Add(Me.txtNetwork)
        Me.groupDatabase.Controls.Add(Me.txtDatabasePassword)
        Me.groupDatabase.Controls.Add(Me.txtDatabaseUser)
        Me.groupDatabase.Controls.Add(Me.txtDatabaseName)
        Me.groupDatabase.Controls.Add(Me.txtDatabaseServer)
        Me.groupDatabase.Controls.Add(Me.labelDatabasePassword)
        Me.groupDatabase.Controls.Add(Me.labelDatabaseUser)
        Me.groupDatabase.Controls.Add(Me.labelDatabaseName)
        Me.groupDatabase.Controls.Add(Me.labelDatabaseServer)
        Me.groupDatabase.Location = New System.Drawing.Point(328, 12)
        Me.groupDatabase.Name = "groupDatabase"
        Me.groupDatabase.Size = New System.Drawing.Size(352, 171)
        Me.groupDatabase.TabIndex = 1
        Me.groupDatabase.TabStop = False
        Me.groupDatabase.Text = "تنظیمات پایگاه‌داده (SQL Server)"
        '
        'txtNetwork
        '
        Me.txtNetwork.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtNetwork.Location = New System.Drawing.Point(6, 131)
        Me.txtNetwork.Name = "txtNetwork"
        Me.txtNetwork.Size = New System.Drawing.Size(228, 23)
        Me.txtNetwork.TabIndex = 8
        Me.txtNetwork.Text = "fileserver.example"
        '
        'txtDatabasePassword
        '
        Me.txtDatabasePassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDatabasePassword.Location = New System.Drawing.Point(6, 105)
        Me.txtDatabasePassword.Name = "txtDatabasePassword"
        Me.txtDatabasePassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtDatabasePassword.Size = New System.Drawing.Size(228, 23)
        Me.txtDatabasePassword.TabIndex = 7
        Me.txtDatabasePassword.Text = "<DB_PASSWORD>"
        '
        'txtDatabaseUser
        '
        Me.txtDatabaseUser.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDatabaseUser.Location = New System.Drawing.Point(6, 79)
        Me.txtDatabaseUser.Name = "txtDatabaseUser"
        Me.txtDatabaseUser.Size = New System.Drawing.Size(228, 23)
        Me.txtDatabaseUser.TabIndex = 6
        Me.txtDatabaseUser.Text = "dbuser"
        '
        'txtDatabaseName
        '
        Me.txtDatabaseName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDatabaseName.Location = New System.Drawing.Point(6, 50)
        Me.txtDatabaseName.Name = "txtDatabaseName"
        Me.txtDatabaseName.Size = New System.Drawing.Size(225, 23)
        Me.txtDatabaseName.TabIndex = 5
        Me.txtDatabaseName.Text = "CompanyDb"
        '
        'txtDatabaseServer
        '
        Me.txtDatabaseServer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDatabaseServer.Location = New System.Drawing.Point(6, 24)
        Me.txtDatabaseServer.Name = "txtDatabaseServer"
        Me.txtDatabaseServer.Size = New System.Drawing.Size(225, 23)
        Me.txtDatabaseServer.TabIndex = 4
        Me.txtDatabaseServer.Text = "sqlserver.example,53021"
        '
        'labelDatabasePassword
        '
        Me.labelDatabasePassword.AutoSize = True
        Me.labelDatabasePassword.Location = New System.Drawing.Point(240, 107)
        Me.labelDatabasePassword.Name = "labelDatabasePassword"
        Me.labelDatabasePassword.Size = New System.Drawing.Size(51, 15)
        Me.labelDatabasePassword.TabIndex = 3
        Me.labelDatabasePassword.Text = "رمز عبور:"
        '
        'labelDatabaseUser
        '
        Me.labelDatabaseUser.AutoSize = True
        Me.labelDatabaseUser.Location = New System.Drawing.Point(240, 81)
        Me.labelDatabaseUser.Name = "labelDatabaseUser"
        Me.labelDatabaseUser.Size = New System.Drawing.Size(58, 15)
        Me.labelDatabaseUser.TabIndex = 2
        Me.labelDatabaseUser.Text = "نام کاربری:"
        '
        'labelDatabaseName
        '
        Me.labelDatabaseName.AutoSize = True
        Me.labelDatabaseName.Location = New System.Drawing.Point(237, 52)
        Me.labelDatabaseName.Name = "labelDatabaseName"
        Me.labelDatabaseName.Size = New System.Drawing.Size(74, 15)
        Me.labelDatabaseName.TabIndex = 1
        Me.labelDatabaseName.Text = "نام پایگاه‌داده:"
        '
        'labelDatabaseServer
        '
        Me.labelDatabaseServer.AutoSize = True
        Me.labelDatabaseServer.Location = New System.Drawing.Point(237, 26)
        Me.labelDatabaseServer.Name = "labelDatabaseServer"
        Me.labelDatabaseServer.Size = New System.Drawing.Size(64, 15)
        Me.labelDatabaseServer.TabIndex = 0
        Me.labelDatabaseServer.Text = "آدرس سرور:"
        '
        'groupSip
        '
        Me.groupSip.Controls.Add(Me.txtSipPassword)
        Me.groupSip.Controls.Add(Me.txtSipUser)
        Me.groupSip.Controls.Add(Me.txtSipServer)
        Me.groupSip.Controls.Add(Me.txtSipLocalPort)
        Me.groupSip.Controls.Add(Me.txtIncomingRingTone)
        Me.groupSip.Controls.Add(Me.labelSipPassword)
        Me.groupSip.Controls.Add(Me.labelSipUser)
        Me.groupSip.Controls.Add(Me.labelSipServer)
        Me.groupSip.Controls.Add(Me.labelSipLocalPort)
        Me.groupSip.Controls.Add(Me.labelIncomingRingTone)
        Me.groupSip.Location = New System.Drawing.Point(12, 12)
        Me.groupSip.Name = "groupSip"
        Me.groupSip.Size = New System.Drawing.Size(310, 176)
        Me.groupSip.TabIndex = 0
        Me.groupSip.TabStop = False
        Me.groupSip.Text = "تنظیمات SIP"
        '
        'txtSipPassword
        '
        Me.txtSipPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSipPassword.Location = New System.Drawing.Point(16, 96)
        Me.txtSipPassword.Name = "txtSipPassword"
        Me.txtSipPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtSipPassword.Size = New System.Drawing.Size(165, 23)
        Me.txtSipPassword.TabIndex = 5
        Me.txtSipPassword.Text = "<SIP_PASSWORD>"
        '
        'txtSipUser
        '
        Me.txtSipUser.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSipUser.Location = New System.Drawing.Point(16, 62)
        Me.txtSipUser.Name = "txtSipUser"
        Me.txtSipUser.Size = New System.Drawing.Size(165, 23)
        Me.txtSipUser.TabIndex = 4
        Me.txtSipUser.Text = "314"
        '
        'txtSipServer
        '
        Me.txtSipServer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSipServer.Location = New System.Drawing.Point(16, 28)
        Me.txtSipServer.Name = "txtSipServer"
        Me.txtSipServer.Size = New System.Drawing.Size(165, 23)
        Me.txtSipServer.TabIndex = 3
        Me.txtSipServer.Text = "192.168.10.100"
        '
        'txtSipLocalPort
        '
        Me.txtSipLocalPort.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSipLocalPort.Location = New System.Drawing.Point(16, 122)
        Me.txtSipLocalPort.Name = "txtSipLocalPort"
        Me.txtSipLocalPort.Size = New System.Drawing.Size(165, 23)
        Me.txtSipLocalPort.TabIndex = 6
        Me.txtSipLocalPort.Text = "5062"
        '
        'txtIncomingRingTone
        '
        Me.txtIncomingRingTone.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtIncomingRingTone.Location = New System.Drawing.Point(16, 148)
        Me.txtIncomingRingTone.Name = "txtIncomingRingTone"
        Me.txtIncomingRingTone.Size = New System.Drawing.Size(165, 23)
        Me.txtIncomingRingTone.TabIndex = 8
        '
        'labelSipPassword
        '
        Me.labelSipPassword.AutoSize = True
        Me.labelSipPassword.Location = New System.Drawing.Point(187, 94)
        Me.labelSipPassword.Name = "labelSipPassword"
        Me.labelSipPassword.Size = New System.Drawing.Size(51, 15)
        Me.labelSipPassword.TabIndex = 2
        Me.labelSipPassword.Text = "رمز عبور:"
        '
        'labelSipUser
        '
        Me.labelSipUser.AutoSize = True
        Me.labelSipUser.Location = New System.Drawing.Point(185, 60)
        Me.labelSipUser.Name = "labelSipUser"
        Me.labelSipUser.Size = New System.Drawing.Size(58, 15)
        Me.labelSipUser.TabIndex = 1
        Me.labelSipUser.Text = "نام کاربری:"
        '
        'labelSipServer
        '
        Me.labelSipServer.AutoSize = True
        Me.labelSipServer.Location = New System.Drawing.Point(185, 26)
        Me.labelSipServer.Name = "labelSipServer"
        Me.labelSipServer.Size = New System.Drawing.Size(52, 15)
        Me.labelSipServer.TabIndex = 0
        Me.labelSipServer.Text = "آی‌پی SIP"
        '
        'labelSipLocalPort
        '
        Me.labelSipLocalPort.AutoSize = True
        Me.labelSipLocalPort.Location = New System.Drawing.Point(187, 120)
        Me.labelSipLocalPort.Name = "labelSipLocalPort"
        Me.labelSipLocalPort.Size = New System.Drawing.Size(60, 15)
        Me.labelSipLocalPort.TabIndex = 7
        Me.labelSipLocalPort.Text = "Local Port"
        '
        'labelIncomingRingTone
        '
        Me.labelIncomingRingTone.AutoSize = True
        Me.labelIncomingRingTone.Location = New System.Drawing.Point(187, 146)
        Me.labelIncomingRingTone.Name = "labelIncomingRingTone"
        Me.labelIncomingRingTone.Size = New System.Drawing.Size(57, 15)
        Me.labelIncomingRingTone.TabIndex = 9
        Me.labelIncomingRingTone.Text = "زنگ تماس"
        '
        'chNazarsanji
        '
        Me.chNazarsanji.AutoSize = True
        Me.chNazarsanji.Location = New System.Drawing.Point(863, 46)
        Me.chNazarsanji.Name = "chNazarsanji"
        Me.chNazarsanji.Size = New System.Drawing.Size(122, 19)
        Me.chNazarsanji.TabIndex = 7
        Me.chNazarsanji.Text = "Survey on external"
        Me.chNazarsanji.UseVisualStyleBackColor = True
        Me.chNazarsanji.Visible = False
        '
        'chAuto314
        '
        Me.chAuto314.AutoSize = True
        Me.chAuto314.Location = New System.Drawing.Point(784, 42)
        Me.chAuto314.Name = "chAuto314"
        Me.chAuto314.Size = New System.Drawing.Size(73, 19)
        Me.chAuto314.TabIndex = 8
        Me.chAuto314.Text = "Auto 314"
        Me.chAuto314.UseVisualStyleBackColor = True
        Me.chAuto314.Visible = False
        '
        'chposhtibaniLevel
        '
        Me.chposhtibaniLevel.AutoSize = True
        Me.chposhtibaniLevel.Location = New System.Drawing.Point(876, 64)
        Me.chposhtibaniLevel.Name = "chposhtibaniLevel"
        Me.chposhtibaniLevel.Size = New System.Drawing.Size(109, 19)
        Me.chposhtibaniLevel.TabIndex = 9
        Me.chposhtibaniLevel.Text = "Poshtibani level"
        Me.chposhtibaniLevel.UseVisualStyleBackColor = True
        Me.chposhtibaniLevel.Visible = False
        '
        'panelMain
        '
        Me.panelMain.Controls.Add(Me.groupCallControls)
        Me.panelMain.Controls.Add(Me.groupLogFilters)
        Me.panelMain.Controls.Add(Me.dgvCallLog)
        Me.panelMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panelMain.Location = New System.Drawing.Point(0, 216)
        Me.panelMain.Name = "panelMain"
        Me.panelMain.Padding = New System.Windows.Forms.Padding(12, 0, 12, 12)
        Me.panelMain.Size = New System.Drawing.Size(1004, 485)
        Me.panelMain.TabIndex = 1
        '
        'groupCallControls
        '
        Me.groupCallControls.Controls.Add(Me.btnLevelSupportApi)
        Me.groupCallControls.Controls.Add(Me.lblConnectionStatus)
        Me.groupCallControls.Controls.Add(Me.lblPhoneStatus)
        Me.groupCallControls.Controls.Add(Me.lblIncomingNumber)
        Me.groupCallControls.Controls.Add(Me.txtDialNumber)
        Me.groupCallControls.Controls.Add(Me.btnSurvey)
        Me.groupCallControls.Controls.Add(Me.btnPause)
        Me.groupCallControls.Controls.Add(Me.btnHold)
        Me.groupCallControls.Controls.Add(Me.btnLevelSupport)
        Me.groupCallControls.Controls.Add(Me.btnDisable)
        Me.groupCallControls.Controls.Add(Me.btnTransfer)
        Me.groupCallControls.Controls.Add(Me.btnHangup)
        Me.groupCallControls.Controls.Add(Me.btnCall)
        Me.groupCallControls.Controls.Add(Me.lblCallStatus)
        Me.groupCallControls.Dock = System.Windows.Forms.DockStyle.Top
        Me.groupCallControls.Location = New System.Drawing.Point(12, 0)
        Me.groupCallControls.Name = "groupCallControls"
        Me.groupCallControls.Size = New System.Drawing.Size(980, 310)
        Me.groupCallControls.TabIndex = 0
        Me.groupCallControls.TabStop = False
        '
        'btnLevelSupportApi
        '
        Me.btnLevelSupportApi.Location = New System.Drawing.Point(185, 160)
        Me.btnLevelSupportApi.Name = "btnLevelSupportApi"
        Me.btnLevelSupportApi.Size = New System.Drawing.Size(150, 30)
        Me.btnLevelSupportApi.TabIndex = 11
        Me.btnLevelSupportApi.Text = "سطح بندی کاربران"
        Me.btnLevelSupportApi.UseVisualStyleBackColor = True
        '
        'lblConnectionStatus
        '
        Me.lblConnectionStatus.AutoSize = True
        Me.lblConnectionStatus.Location = New System.Drawing.Point(16, 29)
        Me.lblConnectionStatus.Name = "lblConnectionStatus"
        Me.lblConnectionStatus.Size = New System.Drawing.Size(109, 15)
        Me.lblConnectionStatus.TabIndex = 6
        Me.lblConnectionStatus.Text = "وضعیت اتصال: قطع"
        '
        'lblPhoneStatus
        '
        Me.lblPhoneStatus.AutoSize = True
        Me.lblPhoneStatus.Location = New System.Drawing.Point(16, 52)
        Me.lblPhoneStatus.Name = "lblPhoneStatus"
        Me.lblPhoneStatus.Size = New System.Drawing.Size(180, 15)
        Me.lblPhoneStatus.TabIndex = 5
        Me.lblPhoneStatus.Text = "تلفن: قطع | هیچ تماسی فعال نیست"
        '
        'lblIncomingNumber
        '
        Me.lblIncomingNumber.AutoSize = True
        Me.lblIncomingNumber.Font = New System.Drawing.Font("Segoe UI", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblIncomingNumber.Location = New System.Drawing.Point(16, 115)
        Me.lblIncomingNumber.Name = "lblIncomingNumber"
        Me.lblIncomingNumber.Size = New System.Drawing.Size(33, 45)
        Me.lblIncomingNumber.TabIndex = 6
        Me.lblIncomingNumber.Text = "-"
        '
        'txtDialNumber
        '
        Me.txtDialNumber.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDialNumber.Font = New System.Drawing.Font("Segoe UI", 15.75!)
        Me.txtDialNumber.Location = New System.Drawing.Point(16, 76)
        Me.txtDialNumber.Name = "txtDialNumber"
        Me.txtDialNumber.Size = New System.Drawing.Size(764, 35)
        Me.txtDialNumber.TabIndex = 4
        '
        'btnSurvey
        '
        Me.btnSurvey.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSurvey.BackColor = System.Drawing.Color.FromArgb(CType(CType(15, Byte), Integer), CType(CType(114, Byte), Integer), CType(CType(206, Byte), Integer))
        Me.btnSurvey.ForeColor = System.Drawing.Color.White
        Me.btnSurvey.Location = New System.Drawing.Point(792, 120)
        Me.btnSurvey.Name = "btnSurvey"
        Me.btnSurvey.Size = New System.Drawing.Size(150, 40)
        Me.btnSurvey.TabIndex = 3
        Me.btnSurvey.Text = "Survey 999"
        Me.btnSurvey.UseVisualStyleBackColor = False
        '
        'btnPause
        '
        Me.btnPause.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPause.Location = New System.Drawing.Point(792, 160)
        Me.btnPause.Name = "btnPause"
        Me.btnPause.Size = New System.Drawing.Size(150, 30)
        Me.btnPause.TabIndex = 4
        Me.btnPause.Text = "Pause"
        Me.btnPause.UseVisualStyleBackColor = True
        '
        'btnHold
        '
        Me.btnHold.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnHold.Location = New System.Drawing.Point(792, 192)
        Me.btnHold.Name = "btnHold"
        Me.btnHold.Size = New System.Drawing.Size(150, 30)
        Me.btnHold.TabIndex = 5
        Me.btnHold.Text = "Hold"
        Me.btnHold.UseVisualStyleBackColor = True
        '
        'btnLevelSupport
        '
        Me.btnLevelSupport.Location = New System.Drawing.Point(16, 160)
        Me.btnLevelSupport.Name = "btnLevelSupport"
        Me.btnLevelSupport.Size = New System.Drawing.Size(150, 30)
        Me.btnLevelSupport.TabIndex = 10
        Me.btnLevelSupport.Text = "سطح بندی کاربران"
        Me.btnLevelSupport.UseVisualStyleBackColor = True
        '
        'btnDisable
        '
        Me.btnDisable.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDisable.Location = New System.Drawing.Point(792, 224)
        Me.btnDisable.Name = "btnDisable"
        Me.btnDisable.Size = New System.Drawing.Size(150, 30)
        Me.btnDisable.TabIndex = 6
        Me.btnDisable.Text = "Disable"
        Me.btnDisable.UseVisualStyleBackColor = True
        '
        'btnTransfer
        '
        Me.btnTransfer.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnTransfer.Location = New System.Drawing.Point(792, 80)
        Me.btnTransfer.Name = "btnTransfer"
        Me.btnTransfer.Size = New System.Drawing.Size(150, 30)
        Me.btnTransfer.TabIndex = 2
        Me.btnTransfer.Text = "انتقال تماس"
        Me.btnTransfer.UseVisualStyleBackColor = True
        '
        'btnHangup
        '
        Me.btnHangup.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnHangup.BackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(75, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.btnHangup.ForeColor = System.Drawing.Color.White
        Me.btnHangup.Location = New System.Drawing.Point(792, 40)
        Me.btnHangup.Name = "btnHangup"
        Me.btnHangup.Size = New System.Drawing.Size(150, 30)
        Me.btnHangup.TabIndex = 1
        Me.btnHangup.Text = "قطع تماس"
        Me.btnHangup.UseVisualStyleBackColor = False
        '
        'btnCall
        '
        Me.btnCall.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCall.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(148, Byte), Integer), CType(CType(73, Byte), Integer))
        Me.btnCall.ForeColor = System.Drawing.Color.White
        Me.btnCall.Location = New System.Drawing.Point(792, 12)
        Me.btnCall.Name = "btnCall"
        Me.btnCall.Size = New System.Drawing.Size(150, 30)
        Me.btnCall.TabIndex = 0
        Me.btnCall.Text = "تماس"
        Me.btnCall.UseVisualStyleBackColor = False
        '
        'lblCallStatus
        '
        Me.lblCallStatus.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCallStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(107, Byte), Integer), CType(CType(201, Byte), Integer))
        Me.lblCallStatus.Location = New System.Drawing.Point(341, 117)
        Me.lblCallStatus.Name = "lblCallStatus"
        Me.lblCallStatus.Size = New System.Drawing.Size(425, 32)
        Me.lblCallStatus.TabIndex = 7
        Me.lblCallStatus.Text = "وضعیت تماس: آماده"
        '
        'groupLogFilters
        '
        Me.groupLogFilters.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.groupLogFilters.Controls.Add(Me.btnDownloadRecording)
        Me.groupLogFilters.Controls.Add(Me.btnRefreshLogs)
        Me.groupLogFilters.Controls.Add(Me.txtFilterExtension)
        Me.groupLogFilters.Controls.Add(Me.txtFilterNumber)
        Me.groupLogFilters.Controls.Add(Me.labelFilterExtension)
        Me.groupLogFilters.Controls.Add(Me.labelFilterNumber)
        Me.groupLogFilters.Location = New System.Drawing.Point(12, 315)
        Me.groupLogFilters.Name = "groupLogFilters"
        Me.groupLogFilters.Size = New System.Drawing.Size(980, 63)
        Me.groupLogFilters.TabIndex = 1
        Me.groupLogFilters.TabStop = False
        Me.groupLogFilters.Text = "گزارش تماس‌ها"
        '
        'btnDownloadRecording
        '
        Me.btnDownloadRecording.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDownloadRecording.Enabled = False
        Me.btnDownloadRecording.Location = New System.Drawing.Point(694, 23)
        Me.btnDownloadRecording.Name = "btnDownloadRecording"
        Me.btnDownloadRecording.Size = New System.Drawing.Size(135, 30)
        Me.btnDownloadRecording.TabIndex = 5
        Me.btnDownloadRecording.Text = "دانلود ضبط"
        Me.btnDownloadRecording.UseVisualStyleBackColor = True
        '
        'btnRefreshLogs
        '
        Me.btnRefreshLogs.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnRefreshLogs.Location = New System.Drawing.Point(835, 23)
        Me.btnRefreshLogs.Name = "btnRefreshLogs"
        Me.btnRefreshLogs.Size = New System.Drawing.Size(139, 30)
        Me.btnRefreshLogs.TabIndex = 4
        Me.btnRefreshLogs.Text = "بارگذاری مجدد"
        Me.btnRefreshLogs.UseVisualStyleBackColor = True
        '
        'txtFilterExtension
        '
        Me.txtFilterExtension.Location = New System.Drawing.Point(16, 19)
        Me.txtFilterExtension.Name = "txtFilterExtension"
        Me.txtFilterExtension.Size = New System.Drawing.Size(200, 23)
        Me.txtFilterExtension.TabIndex = 3
        '
        'txtFilterNumber
        '
        Me.txtFilterNumber.Location = New System.Drawing.Point(348, 16)
        Me.txtFilterNumber.Name = "txtFilterNumber"
        Me.txtFilterNumber.Size = New System.Drawing.Size(200, 23)
        Me.txtFilterNumber.TabIndex = 2
        '
        'labelFilterExtension
        '
        Me.labelFilterExtension.AutoSize = True
        Me.labelFilterExtension.Location = New System.Drawing.Point(222, 25)
        Me.labelFilterExtension.Name = "labelFilterExtension"
        Me.labelFilterExtension.Size = New System.Drawing.Size(73, 15)
        Me.labelFilterExtension.TabIndex = 1
        Me.labelFilterExtension.Text = "شماره داخلی:"
        '
        'labelFilterNumber
        '
        Me.labelFilterNumber.AutoSize = True
        Me.labelFilterNumber.Location = New System.Drawing.Point(578, 19)
        Me.labelFilterNumber.Name = "labelFilterNumber"
        Me.labelFilterNumber.Size = New System.Drawing.Size(71, 15)
        Me.labelFilterNumber.TabIndex = 0
        Me.labelFilterNumber.Text = "شماره تماس:"
        '
        'dgvCallLog
        '
        Me.dgvCallLog.AllowUserToAddRows = False
        Me.dgvCallLog.AllowUserToDeleteRows = False
        Me.dgvCallLog.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvCallLog.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.dgvCallLog.BackgroundColor = System.Drawing.Color.White
        Me.dgvCallLog.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.dgvCallLog.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleHorizontal
        Me.dgvCallLog.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(215, Byte), Integer))
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvCallLog.DefaultCellStyle = DataGridViewCellStyle3
        Me.dgvCallLog.Location = New System.Drawing.Point(12, 374)
        Me.dgvCallLog.Name = "dgvCallLog"
        Me.dgvCallLog.ReadOnly = True
        Me.dgvCallLog.RowHeadersVisible = False
        Me.dgvCallLog.RowHeadersWidth = 62
        Me.dgvCallLog.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvCallLog.Size = New System.Drawing.Size(980, 111)
        Me.dgvCallLog.TabIndex = 2
        '
        'rdUDP
        '
        Me.rdUDP.AutoSize = True
        Me.rdUDP.Checked = True
        Me.rdUDP.Location = New System.Drawing.Point(804, 78)
        Me.rdUDP.Name = "rdUDP"
        Me.rdUDP.Size = New System.Drawing.Size(48, 19)
        Me.rdUDP.TabIndex = 14
        Me.rdUDP.TabStop = True
        Me.rdUDP.Text = "UDP"
        Me.rdUDP.UseVisualStyleBackColor = True
        '
        'rdTCP
        '
        Me.rdTCP.AutoSize = True
        Me.rdTCP.Location = New System.Drawing.Point(727, 78)
        Me.rdTCP.Name = "rdTCP"
        Me.rdTCP.Size = New System.Drawing.Size(46, 19)
        Me.rdTCP.TabIndex = 15
        Me.rdTCP.Text = "TCP"
        Me.rdTCP.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1004, 701)
        Me.Controls.Add(Me.panelMain)
        Me.Controls.Add(Me.panelSettings)
        Me.Controls.Add(Me.menuStripMain)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.MainMenuStrip = Me.menuStripMain
        Me.MinimumSize = New System.Drawing.Size(1020, 740)
        Me.Name = "Form1"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.RightToLeftLayout = True
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "سافت فون نمونه"
        Me.menuStripMain.ResumeLayout(False)
        Me.menuStripMain.PerformLayout()
        Me.panelSettings.ResumeLayout(False)
        Me.panelSettings.PerformLayout()
        Me.groupDatabase.ResumeLayout(False)
        Me.groupDatabase.PerformLayout()
        Me.groupSip.ResumeLayout(False)
        Me.groupSip.PerformLayout()
        Me.panelMain.ResumeLayout(False)
        Me.groupCallControls.ResumeLayout(False)
        Me.groupCallControls.PerformLayout()
        Me.groupLogFilters.ResumeLayout(False)
        Me.groupLogFilters.PerformLayout()
        CType(Me.dgvCallLog, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private panelSettings As System.Windows.Forms.Panel
    Private btnSaveSettings As System.Windows.Forms.Button
    Private menuStripMain As System.Windows.Forms.MenuStrip
    Private profilesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private profilesReloadToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private autoDialerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private btnToggleSettings As System.Windows.Forms.ToolStripButton
    Private groupDatabase As System.Windows.Forms.GroupBox
    Private txtDatabasePassword As System.Windows.Forms.TextBox
    Private txtDatabaseUser As System.Windows.Forms.TextBox
    Private txtDatabaseName As System.Windows.Forms.TextBox
    Private txtDatabaseServer As System.Windows.Forms.TextBox
    Private labelDatabasePassword As System.Windows.Forms.Label
    Private labelDatabaseUser As System.Windows.Forms.Label
    Private labelDatabaseName As System.Windows.Forms.Label
    Private labelDatabaseServer As System.Windows.Forms.Label
    Private groupSip As System.Windows.Forms.GroupBox
    Private txtSipPassword As System.Windows.Forms.TextBox
    Private txtSipUser As System.Windows.Forms.TextBox
    Private txtSipServer As System.Windows.Forms.TextBox
    Private txtSipLocalPort As System.Windows.Forms.TextBox
    Private txtIncomingRingTone As System.Windows.Forms.TextBox
    Private labelSipLocalPort As System.Windows.Forms.Label
    Private labelSipPassword As System.Windows.Forms.Label
    Private labelSipUser As System.Windows.Forms.Label
    Private labelSipServer As System.Windows.Forms.Label
    Private labelIncomingRingTone As System.Windows.Forms.Label
    Private panelMain As System.Windows.Forms.Panel
    Private groupCallControls As System.Windows.Forms.GroupBox
    Private lblCallStatus As System.Windows.Forms.Label
    Private lblConnectionStatus As System.Windows.Forms.Label
    Private lblPhoneStatus As System.Windows.Forms.Label
    Private lblIncomingNumber As System.Windows.Forms.Label
    Private txtDialNumber As System.Windows.Forms.TextBox
    Private btnSurvey As System.Windows.Forms.Button
    Private btnTransfer As System.Windows.Forms.Button
    Private btnPause As System.Windows.Forms.Button
    Private btnHold As System.Windows.Forms.Button
    Private chNazarsanji As System.Windows.Forms.CheckBox
    Private chAuto314 As System.Windows.Forms.CheckBox
    Private chposhtibaniLevel As System.Windows.Forms.CheckBox
    Private btnLevelSupport As System.Windows.Forms.Button
    Private btnDisable As System.Windows.Forms.Button
    Private btnHangup As System.Windows.Forms.Button
    Private btnCall As System.Windows.Forms.Button
    Private groupLogFilters As System.Windows.Forms.GroupBox
    Private btnDownloadRecording As System.Windows.Forms.Button
    Private btnRefreshLogs As System.Windows.Forms.Button
    Private txtFilterExtension As System.Windows.Forms.TextBox
    Private txtFilterNumber As System.Windows.Forms.TextBox
    Private labelFilterExtension As System.Windows.Forms.Label
    Private labelFilterNumber As System.Windows.Forms.Label
    Private dgvCallLog As System.Windows.Forms.DataGridView
    Private WithEvents txtPassSetting As TextBox
    Public WithEvents txtNetwork As TextBox
    Private WithEvents btnLevelSupportApi As Button
    Private WithEvents txtSoundOfSaf As TextBox
    Private WithEvents Label1 As Label
    Private WithEvents chAutoAnswerSaf As CheckBox
    Friend WithEvents rdTCP As RadioButton
    Friend WithEvents rdUDP As RadioButton
End Class
