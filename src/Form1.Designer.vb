Partial Class Form1
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        grpAccount = New GroupBox()
        btnLogout = New Button()
        btnLogin = New Button()
        txtPassword = New TextBox()
        txtEmail = New TextBox()
        lblUserStatus = New Label()
        lblPassword = New Label()
        lblEmail = New Label()
        grpDbList = New GroupBox()
        lblDbLimit = New Label()
        btnSelectNone = New Button()
        btnSelectAll = New Button()
        clbDatabases = New CheckedListBox()
        btnRefreshDbs = New Button()
        grpBackupOptions = New GroupBox()
        numRetention = New NumericUpDown()
        lblRetention = New Label()
        chkDeleteBak = New CheckBox()
        chkZip = New CheckBox()
        grpDestinations = New GroupBox()
        txtDestLocalFolder = New TextBox()
        chkDestGoogleDrive = New CheckBox()
        chkDestUserFtp = New CheckBox()
        chkDestProgramFtp = New CheckBox()
        chkDestLocal = New CheckBox()
        GroupBox3 = New GroupBox()
        lstLog = New ListBox()
        lblRunStatus = New Label()
        pbProgress = New ProgressBar()
        btnBackupNow = New Button()
        btnOpenSettings = New Button()
        tlPlan = New TableLayoutPanel()
        pbGDriveQuota = New ProgressBar()
        lblGDriveQuota = New Label()
        lblProgFtpQuota = New Label()
        pbProgFtpQuota = New ProgressBar()
        Tier = New Label()
        lblTierVal = New Label()
        MaxDatabasesAllowed = New Label()
        AllowAutoBackup = New Label()
        AllowGoogleDrive = New Label()
        AllowProgramFtp = New Label()
        ProgramFtpMaxGB = New Label()
        AllowUserFtp = New Label()
        AllowLocalFolder = New Label()
        MaxRetention = New Label()
        lblMaxDatabasesAllowedVal = New Label()
        lblAllowAutoBackupVal = New Label()
        lblAllowGoogleDriveVal = New Label()
        lblAllowProgramFtpVal = New Label()
        lblProgramFtpMaxGBVal = New Label()
        lblAllowUserFtpVal = New Label()
        lblAllowLocalFolderVal = New Label()
        lblMaxRetentionVal = New Label()
        Label1 = New Label()
        grpSchedule = New GroupBox()
        numDayOfMonth = New NumericUpDown()
        cmbDayOfWeek = New ComboBox()
        dtpTime = New DateTimePicker()
        btnSaveSchedule = New Button()
        lblDayOfMonth = New Label()
        lblDayOfWeek = New Label()
        lblTime = New Label()
        cmbScheduleType = New ComboBox()
        lblScheduleType = New Label()
        chkAutoBackup = New CheckBox()
        GroupBox1 = New GroupBox()
        lvFeatures = New ListView()
        ColumnHeader1 = New ColumnHeader()
        ColumnHeader2 = New ColumnHeader()
        grpAccount.SuspendLayout()
        grpDbList.SuspendLayout()
        grpBackupOptions.SuspendLayout()
        CType(numRetention, ComponentModel.ISupportInitialize).BeginInit()
        grpDestinations.SuspendLayout()
        GroupBox3.SuspendLayout()
        tlPlan.SuspendLayout()
        grpSchedule.SuspendLayout()
        CType(numDayOfMonth, ComponentModel.ISupportInitialize).BeginInit()
        GroupBox1.SuspendLayout()
        SuspendLayout()
        ' 
        ' grpAccount
        ' 
        grpAccount.Controls.Add(btnLogout)
        grpAccount.Controls.Add(btnLogin)
        grpAccount.Controls.Add(txtPassword)
        grpAccount.Controls.Add(txtEmail)
        grpAccount.Controls.Add(lblUserStatus)
        grpAccount.Controls.Add(lblPassword)
        grpAccount.Controls.Add(lblEmail)
        grpAccount.Location = New Point(12, 12)
        grpAccount.Name = "grpAccount"
        grpAccount.Size = New Size(305, 263)
        grpAccount.TabIndex = 0
        grpAccount.TabStop = False
        grpAccount.Text = "Login"
        ' 
        ' btnLogout
        ' 
        btnLogout.Location = New Point(177, 160)
        btnLogout.Name = "btnLogout"
        btnLogout.Size = New Size(94, 29)
        btnLogout.TabIndex = 6
        btnLogout.Text = "Logout"
        btnLogout.UseVisualStyleBackColor = True
        ' 
        ' btnLogin
        ' 
        btnLogin.Location = New Point(59, 160)
        btnLogin.Name = "btnLogin"
        btnLogin.Size = New Size(94, 29)
        btnLogin.TabIndex = 5
        btnLogin.Text = "Login"
        btnLogin.UseVisualStyleBackColor = True
        ' 
        ' txtPassword
        ' 
        txtPassword.Location = New Point(158, 93)
        txtPassword.Name = "txtPassword"
        txtPassword.Size = New Size(125, 27)
        txtPassword.TabIndex = 4
        ' 
        ' txtEmail
        ' 
        txtEmail.Location = New Point(155, 52)
        txtEmail.Name = "txtEmail"
        txtEmail.Size = New Size(125, 27)
        txtEmail.TabIndex = 3
        ' 
        ' lblUserStatus
        ' 
        lblUserStatus.AutoSize = True
        lblUserStatus.Location = New Point(21, 212)
        lblUserStatus.Name = "lblUserStatus"
        lblUserStatus.Size = New Size(53, 20)
        lblUserStatus.TabIndex = 2
        lblUserStatus.Text = "Label3"
        ' 
        ' lblPassword
        ' 
        lblPassword.AutoSize = True
        lblPassword.Location = New Point(54, 93)
        lblPassword.Name = "lblPassword"
        lblPassword.Size = New Size(70, 20)
        lblPassword.TabIndex = 1
        lblPassword.Text = "Password"
        ' 
        ' lblEmail
        ' 
        lblEmail.AutoSize = True
        lblEmail.Location = New Point(53, 55)
        lblEmail.Name = "lblEmail"
        lblEmail.Size = New Size(46, 20)
        lblEmail.TabIndex = 0
        lblEmail.Text = "Email"
        ' 
        ' grpDbList
        ' 
        grpDbList.Controls.Add(lblDbLimit)
        grpDbList.Controls.Add(btnSelectNone)
        grpDbList.Controls.Add(btnSelectAll)
        grpDbList.Controls.Add(clbDatabases)
        grpDbList.Controls.Add(btnRefreshDbs)
        grpDbList.Location = New Point(339, 25)
        grpDbList.Name = "grpDbList"
        grpDbList.Size = New Size(371, 289)
        grpDbList.TabIndex = 1
        grpDbList.TabStop = False
        grpDbList.Text = "Databases"
        ' 
        ' lblDbLimit
        ' 
        lblDbLimit.AutoSize = True
        lblDbLimit.Location = New Point(6, 36)
        lblDbLimit.Name = "lblDbLimit"
        lblDbLimit.Size = New Size(53, 20)
        lblDbLimit.TabIndex = 4
        lblDbLimit.Text = "Label1"
        ' 
        ' btnSelectNone
        ' 
        btnSelectNone.Location = New Point(181, 219)
        btnSelectNone.Name = "btnSelectNone"
        btnSelectNone.Size = New Size(120, 29)
        btnSelectNone.TabIndex = 3
        btnSelectNone.Text = "Select None"
        btnSelectNone.UseVisualStyleBackColor = True
        ' 
        ' btnSelectAll
        ' 
        btnSelectAll.Location = New Point(68, 216)
        btnSelectAll.Name = "btnSelectAll"
        btnSelectAll.Size = New Size(94, 29)
        btnSelectAll.TabIndex = 2
        btnSelectAll.Text = "Select All"
        btnSelectAll.UseVisualStyleBackColor = True
        ' 
        ' clbDatabases
        ' 
        clbDatabases.FormattingEnabled = True
        clbDatabases.Location = New Point(6, 59)
        clbDatabases.Name = "clbDatabases"
        clbDatabases.Size = New Size(205, 136)
        clbDatabases.TabIndex = 1
        ' 
        ' btnRefreshDbs
        ' 
        btnRefreshDbs.Location = New Point(222, 31)
        btnRefreshDbs.Name = "btnRefreshDbs"
        btnRefreshDbs.Size = New Size(94, 69)
        btnRefreshDbs.TabIndex = 0
        btnRefreshDbs.Text = "Show DB"
        btnRefreshDbs.UseVisualStyleBackColor = True
        ' 
        ' grpBackupOptions
        ' 
        grpBackupOptions.Controls.Add(numRetention)
        grpBackupOptions.Controls.Add(lblRetention)
        grpBackupOptions.Controls.Add(chkDeleteBak)
        grpBackupOptions.Controls.Add(chkZip)
        grpBackupOptions.Location = New Point(13, 281)
        grpBackupOptions.Name = "grpBackupOptions"
        grpBackupOptions.Size = New Size(305, 205)
        grpBackupOptions.TabIndex = 2
        grpBackupOptions.TabStop = False
        grpBackupOptions.Text = "Backup Options"
        ' 
        ' numRetention
        ' 
        numRetention.Location = New Point(169, 108)
        numRetention.Name = "numRetention"
        numRetention.Size = New Size(89, 27)
        numRetention.TabIndex = 3
        ' 
        ' lblRetention
        ' 
        lblRetention.AutoSize = True
        lblRetention.Location = New Point(20, 109)
        lblRetention.Name = "lblRetention"
        lblRetention.Size = New Size(143, 20)
        lblRetention.TabIndex = 2
        lblRetention.Text = "Keep last N backups"
        ' 
        ' chkDeleteBak
        ' 
        chkDeleteBak.AutoSize = True
        chkDeleteBak.Location = New Point(41, 78)
        chkDeleteBak.Name = "chkDeleteBak"
        chkDeleteBak.Size = New Size(186, 24)
        chkDeleteBak.TabIndex = 1
        chkDeleteBak.Text = "Clean .bak after success"
        chkDeleteBak.UseVisualStyleBackColor = True
        ' 
        ' chkZip
        ' 
        chkZip.AutoSize = True
        chkZip.Location = New Point(42, 48)
        chkZip.Name = "chkZip"
        chkZip.Size = New Size(52, 24)
        chkZip.TabIndex = 0
        chkZip.Text = "ZIP"
        chkZip.UseVisualStyleBackColor = True
        ' 
        ' grpDestinations
        ' 
        grpDestinations.Controls.Add(txtDestLocalFolder)
        grpDestinations.Controls.Add(chkDestGoogleDrive)
        grpDestinations.Controls.Add(chkDestUserFtp)
        grpDestinations.Controls.Add(chkDestProgramFtp)
        grpDestinations.Controls.Add(chkDestLocal)
        grpDestinations.Location = New Point(339, 321)
        grpDestinations.Name = "grpDestinations"
        grpDestinations.Size = New Size(250, 245)
        grpDestinations.TabIndex = 3
        grpDestinations.TabStop = False
        grpDestinations.Text = "Destinations"
        ' 
        ' txtDestLocalFolder
        ' 
        txtDestLocalFolder.Location = New Point(20, 71)
        txtDestLocalFolder.Name = "txtDestLocalFolder"
        txtDestLocalFolder.Size = New Size(125, 27)
        txtDestLocalFolder.TabIndex = 4
        ' 
        ' chkDestGoogleDrive
        ' 
        chkDestGoogleDrive.AutoSize = True
        chkDestGoogleDrive.Location = New Point(17, 171)
        chkDestGoogleDrive.Name = "chkDestGoogleDrive"
        chkDestGoogleDrive.Size = New Size(186, 24)
        chkDestGoogleDrive.TabIndex = 3
        chkDestGoogleDrive.Text = "Saving At Google Drive"
        chkDestGoogleDrive.UseVisualStyleBackColor = True
        ' 
        ' chkDestUserFtp
        ' 
        chkDestUserFtp.AutoSize = True
        chkDestUserFtp.Location = New Point(19, 141)
        chkDestUserFtp.Name = "chkDestUserFtp"
        chkDestUserFtp.Size = New Size(162, 24)
        chkDestUserFtp.TabIndex = 2
        chkDestUserFtp.Text = "Save to Private FTP 2"
        chkDestUserFtp.UseVisualStyleBackColor = True
        ' 
        ' chkDestProgramFtp
        ' 
        chkDestProgramFtp.AutoSize = True
        chkDestProgramFtp.Location = New Point(19, 104)
        chkDestProgramFtp.Name = "chkDestProgramFtp"
        chkDestProgramFtp.Size = New Size(192, 24)
        chkDestProgramFtp.TabIndex = 1
        chkDestProgramFtp.Text = "Save to Private FTP 1"
        chkDestProgramFtp.UseVisualStyleBackColor = True
        ' 
        ' chkDestLocal
        ' 
        chkDestLocal.AutoSize = True
        chkDestLocal.Location = New Point(20, 40)
        chkDestLocal.Name = "chkDestLocal"
        chkDestLocal.Size = New Size(114, 24)
        chkDestLocal.TabIndex = 0
        chkDestLocal.Text = "Saving Local"
        chkDestLocal.UseVisualStyleBackColor = True
        ' 
        ' GroupBox3
        ' 
        GroupBox3.Controls.Add(lstLog)
        GroupBox3.Controls.Add(lblRunStatus)
        GroupBox3.Controls.Add(pbProgress)
        GroupBox3.Controls.Add(btnBackupNow)
        GroupBox3.Controls.Add(btnOpenSettings)
        GroupBox3.Location = New Point(972, 35)
        GroupBox3.Name = "GroupBox3"
        GroupBox3.Size = New Size(291, 540)
        GroupBox3.TabIndex = 4
        GroupBox3.TabStop = False
        GroupBox3.Text = "Log"
        ' 
        ' lstLog
        ' 
        lstLog.FormattingEnabled = True
        lstLog.HorizontalScrollbar = True
        lstLog.Location = New Point(23, 128)
        lstLog.Name = "lstLog"
        lstLog.Size = New Size(293, 384)
        lstLog.TabIndex = 4
        ' 
        ' lblRunStatus
        ' 
        lblRunStatus.AutoSize = True
        lblRunStatus.Location = New Point(12, 87)
        lblRunStatus.Name = "lblRunStatus"
        lblRunStatus.Size = New Size(53, 20)
        lblRunStatus.TabIndex = 3
        lblRunStatus.Text = "Label1"
        ' 
        ' pbProgress
        ' 
        pbProgress.Location = New Point(116, 87)
        pbProgress.Name = "pbProgress"
        pbProgress.Size = New Size(125, 29)
        pbProgress.TabIndex = 2
        ' 
        ' btnBackupNow
        ' 
        btnBackupNow.Location = New Point(147, 21)
        btnBackupNow.Name = "btnBackupNow"
        btnBackupNow.Size = New Size(94, 58)
        btnBackupNow.TabIndex = 1
        btnBackupNow.Text = "Backup Now"
        btnBackupNow.UseVisualStyleBackColor = True
        ' 
        ' btnOpenSettings
        ' 
        btnOpenSettings.Location = New Point(44, 28)
        btnOpenSettings.Name = "btnOpenSettings"
        btnOpenSettings.Size = New Size(94, 29)
        btnOpenSettings.TabIndex = 0
        btnOpenSettings.Text = "Settings"
        btnOpenSettings.UseVisualStyleBackColor = True
        ' 
        ' tlPlan
        ' 
        tlPlan.ColumnCount = 2
        tlPlan.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 73.97661F))
        tlPlan.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 26.023392F))
        tlPlan.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 20F))
        tlPlan.Controls.Add(pbGDriveQuota, 1, 9)
        tlPlan.Controls.Add(lblGDriveQuota, 0, 9)
        tlPlan.Controls.Add(lblProgFtpQuota, 0, 10)
        tlPlan.Controls.Add(pbProgFtpQuota, 1, 10)
        tlPlan.Controls.Add(Tier, 0, 0)
        tlPlan.Controls.Add(lblTierVal, 1, 0)
        tlPlan.Controls.Add(MaxDatabasesAllowed, 0, 1)
        tlPlan.Controls.Add(AllowAutoBackup, 0, 2)
        tlPlan.Controls.Add(AllowGoogleDrive, 0, 3)
        tlPlan.Controls.Add(AllowProgramFtp, 0, 4)
        tlPlan.Controls.Add(ProgramFtpMaxGB, 0, 5)
        tlPlan.Controls.Add(AllowUserFtp, 0, 6)
        tlPlan.Controls.Add(AllowLocalFolder, 0, 7)
        tlPlan.Controls.Add(MaxRetention, 0, 8)
        tlPlan.Controls.Add(lblMaxDatabasesAllowedVal, 1, 1)
        tlPlan.Controls.Add(lblAllowAutoBackupVal, 1, 2)
        tlPlan.Controls.Add(lblAllowGoogleDriveVal, 1, 3)
        tlPlan.Controls.Add(lblAllowProgramFtpVal, 1, 4)
        tlPlan.Controls.Add(lblProgramFtpMaxGBVal, 1, 5)
        tlPlan.Controls.Add(lblAllowUserFtpVal, 1, 6)
        tlPlan.Controls.Add(lblAllowLocalFolderVal, 1, 7)
        tlPlan.Controls.Add(lblMaxRetentionVal, 1, 8)
        tlPlan.Location = New Point(6, 26)
        tlPlan.Name = "tlPlan"
        tlPlan.RowCount = 11
        tlPlan.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        tlPlan.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        tlPlan.RowStyles.Add(New RowStyle(SizeType.Absolute, 20F))
        tlPlan.RowStyles.Add(New RowStyle(SizeType.Absolute, 20F))
        tlPlan.RowStyles.Add(New RowStyle(SizeType.Absolute, 20F))
        tlPlan.RowStyles.Add(New RowStyle(SizeType.Absolute, 20F))
        tlPlan.RowStyles.Add(New RowStyle(SizeType.Absolute, 20F))
        tlPlan.RowStyles.Add(New RowStyle(SizeType.Absolute, 20F))
        tlPlan.RowStyles.Add(New RowStyle(SizeType.Absolute, 20F))
        tlPlan.RowStyles.Add(New RowStyle(SizeType.Absolute, 20F))
        tlPlan.RowStyles.Add(New RowStyle(SizeType.Absolute, 20F))
        tlPlan.RowStyles.Add(New RowStyle(SizeType.Absolute, 20F))
        tlPlan.RowStyles.Add(New RowStyle(SizeType.Absolute, 20F))
        tlPlan.Size = New Size(395, 373)
        tlPlan.TabIndex = 5
        ' 
        ' pbGDriveQuota
        ' 
        pbGDriveQuota.Location = New Point(295, 335)
        pbGDriveQuota.Name = "pbGDriveQuota"
        pbGDriveQuota.Size = New Size(86, 14)
        pbGDriveQuota.TabIndex = 10
        pbGDriveQuota.Value = 88
        pbGDriveQuota.Visible = False
        ' 
        ' lblGDriveQuota
        ' 
        lblGDriveQuota.Location = New Point(3, 332)
        lblGDriveQuota.Name = "lblGDriveQuota"
        lblGDriveQuota.Size = New Size(286, 20)
        lblGDriveQuota.TabIndex = 11
        lblGDriveQuota.Text = "Google Drive"
        lblGDriveQuota.Visible = False
        ' 
        ' lblProgFtpQuota
        ' 
        lblProgFtpQuota.FlatStyle = FlatStyle.Flat
        lblProgFtpQuota.Location = New Point(3, 352)
        lblProgFtpQuota.Name = "lblProgFtpQuota"
        lblProgFtpQuota.Size = New Size(286, 21)
        lblProgFtpQuota.TabIndex = 7
        lblProgFtpQuota.Text = "Label1"
        ' 
        ' pbProgFtpQuota
        ' 
        pbProgFtpQuota.Location = New Point(295, 355)
        pbProgFtpQuota.Name = "pbProgFtpQuota"
        pbProgFtpQuota.Size = New Size(86, 15)
        pbProgFtpQuota.TabIndex = 6
        pbProgFtpQuota.Value = 88
        ' 
        ' Tier
        ' 
        Tier.AutoSize = True
        Tier.Location = New Point(3, 0)
        Tier.Name = "Tier"
        Tier.Size = New Size(53, 20)
        Tier.TabIndex = 0
        Tier.Text = "Label2"
        ' 
        ' lblTierVal
        ' 
        lblTierVal.AutoSize = True
        lblTierVal.Location = New Point(295, 0)
        lblTierVal.Name = "lblTierVal"
        lblTierVal.Size = New Size(53, 20)
        lblTierVal.TabIndex = 1
        lblTierVal.Text = "Label3"
        ' 
        ' MaxDatabasesAllowed
        ' 
        MaxDatabasesAllowed.AutoSize = True
        MaxDatabasesAllowed.Location = New Point(3, 96)
        MaxDatabasesAllowed.Name = "MaxDatabasesAllowed"
        MaxDatabasesAllowed.Size = New Size(53, 20)
        MaxDatabasesAllowed.TabIndex = 2
        MaxDatabasesAllowed.Text = "Label4"
        ' 
        ' AllowAutoBackup
        ' 
        AllowAutoBackup.AutoSize = True
        AllowAutoBackup.Location = New Point(3, 192)
        AllowAutoBackup.Name = "AllowAutoBackup"
        AllowAutoBackup.Size = New Size(53, 20)
        AllowAutoBackup.TabIndex = 3
        AllowAutoBackup.Text = "Label5"
        ' 
        ' AllowGoogleDrive
        ' 
        AllowGoogleDrive.AutoSize = True
        AllowGoogleDrive.Location = New Point(3, 212)
        AllowGoogleDrive.Name = "AllowGoogleDrive"
        AllowGoogleDrive.Size = New Size(53, 20)
        AllowGoogleDrive.TabIndex = 4
        AllowGoogleDrive.Text = "Label6"
        ' 
        ' AllowProgramFtp
        ' 
        AllowProgramFtp.AutoSize = True
        AllowProgramFtp.Location = New Point(3, 232)
        AllowProgramFtp.Name = "AllowProgramFtp"
        AllowProgramFtp.Size = New Size(53, 20)
        AllowProgramFtp.TabIndex = 5
        AllowProgramFtp.Text = "Label7"
        ' 
        ' ProgramFtpMaxGB
        ' 
        ProgramFtpMaxGB.AutoSize = True
        ProgramFtpMaxGB.Location = New Point(3, 252)
        ProgramFtpMaxGB.Name = "ProgramFtpMaxGB"
        ProgramFtpMaxGB.Size = New Size(53, 20)
        ProgramFtpMaxGB.TabIndex = 6
        ProgramFtpMaxGB.Text = "Label8"
        ' 
        ' AllowUserFtp
        ' 
        AllowUserFtp.AutoSize = True
        AllowUserFtp.Location = New Point(3, 272)
        AllowUserFtp.Name = "AllowUserFtp"
        AllowUserFtp.Size = New Size(53, 20)
        AllowUserFtp.TabIndex = 7
        AllowUserFtp.Text = "Label9"
        ' 
        ' AllowLocalFolder
        ' 
        AllowLocalFolder.AutoSize = True
        AllowLocalFolder.Location = New Point(3, 292)
        AllowLocalFolder.Name = "AllowLocalFolder"
        AllowLocalFolder.Size = New Size(61, 20)
        AllowLocalFolder.TabIndex = 8
        AllowLocalFolder.Text = "Label10"
        ' 
        ' MaxRetention
        ' 
        MaxRetention.AutoSize = True
        MaxRetention.Location = New Point(3, 312)
        MaxRetention.Name = "MaxRetention"
        MaxRetention.Size = New Size(61, 20)
        MaxRetention.TabIndex = 9
        MaxRetention.Text = "Label11"
        ' 
        ' lblMaxDatabasesAllowedVal
        ' 
        lblMaxDatabasesAllowedVal.AutoSize = True
        lblMaxDatabasesAllowedVal.Location = New Point(295, 96)
        lblMaxDatabasesAllowedVal.Name = "lblMaxDatabasesAllowedVal"
        lblMaxDatabasesAllowedVal.Size = New Size(61, 20)
        lblMaxDatabasesAllowedVal.TabIndex = 10
        lblMaxDatabasesAllowedVal.Text = "Label12"
        ' 
        ' lblAllowAutoBackupVal
        ' 
        lblAllowAutoBackupVal.AutoSize = True
        lblAllowAutoBackupVal.Location = New Point(295, 192)
        lblAllowAutoBackupVal.Name = "lblAllowAutoBackupVal"
        lblAllowAutoBackupVal.Size = New Size(61, 20)
        lblAllowAutoBackupVal.TabIndex = 11
        lblAllowAutoBackupVal.Text = "Label13"
        ' 
        ' lblAllowGoogleDriveVal
        ' 
        lblAllowGoogleDriveVal.AutoSize = True
        lblAllowGoogleDriveVal.Location = New Point(295, 212)
        lblAllowGoogleDriveVal.Name = "lblAllowGoogleDriveVal"
        lblAllowGoogleDriveVal.Size = New Size(61, 20)
        lblAllowGoogleDriveVal.TabIndex = 12
        lblAllowGoogleDriveVal.Text = "Label14"
        ' 
        ' lblAllowProgramFtpVal
        ' 
        lblAllowProgramFtpVal.AutoSize = True
        lblAllowProgramFtpVal.Location = New Point(295, 232)
        lblAllowProgramFtpVal.Name = "lblAllowProgramFtpVal"
        lblAllowProgramFtpVal.Size = New Size(61, 20)
        lblAllowProgramFtpVal.TabIndex = 13
        lblAllowProgramFtpVal.Text = "Label15"
        ' 
        ' lblProgramFtpMaxGBVal
        ' 
        lblProgramFtpMaxGBVal.AutoSize = True
        lblProgramFtpMaxGBVal.Location = New Point(295, 252)
        lblProgramFtpMaxGBVal.Name = "lblProgramFtpMaxGBVal"
        lblProgramFtpMaxGBVal.Size = New Size(61, 20)
        lblProgramFtpMaxGBVal.TabIndex = 14
        lblProgramFtpMaxGBVal.Text = "Label16"
        ' 
        ' lblAllowUserFtpVal
        ' 
        lblAllowUserFtpVal.AutoSize = True
        lblAllowUserFtpVal.Location = New Point(295, 272)
        lblAllowUserFtpVal.Name = "lblAllowUserFtpVal"
        lblAllowUserFtpVal.Size = New Size(61, 20)
        lblAllowUserFtpVal.TabIndex = 15
        lblAllowUserFtpVal.Text = "Label17"
        ' 
        ' lblAllowLocalFolderVal
        ' 
        lblAllowLocalFolderVal.AutoSize = True
        lblAllowLocalFolderVal.Location = New Point(295, 292)
        lblAllowLocalFolderVal.Name = "lblAllowLocalFolderVal"
        lblAllowLocalFolderVal.Size = New Size(61, 20)
        lblAllowLocalFolderVal.TabIndex = 16
        lblAllowLocalFolderVal.Text = "Label18"
        ' 
        ' lblMaxRetentionVal
        ' 
        lblMaxRetentionVal.AutoSize = True
        lblMaxRetentionVal.Location = New Point(295, 312)
        lblMaxRetentionVal.Name = "lblMaxRetentionVal"
        lblMaxRetentionVal.Size = New Size(61, 20)
        lblMaxRetentionVal.TabIndex = 17
        lblMaxRetentionVal.Text = "Label19"
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(32, 417)
        Label1.Name = "Label1"
        Label1.Size = New Size(93, 20)
        Label1.TabIndex = 9
        Label1.Text = "Private FTP 1"
        Label1.Visible = False
        ' 
        ' grpSchedule
        ' 
        grpSchedule.Controls.Add(numDayOfMonth)
        grpSchedule.Controls.Add(cmbDayOfWeek)
        grpSchedule.Controls.Add(dtpTime)
        grpSchedule.Controls.Add(btnSaveSchedule)
        grpSchedule.Controls.Add(lblDayOfMonth)
        grpSchedule.Controls.Add(lblDayOfWeek)
        grpSchedule.Controls.Add(lblTime)
        grpSchedule.Controls.Add(cmbScheduleType)
        grpSchedule.Controls.Add(lblScheduleType)
        grpSchedule.Controls.Add(chkAutoBackup)
        grpSchedule.Location = New Point(716, 25)
        grpSchedule.Name = "grpSchedule"
        grpSchedule.Size = New Size(250, 363)
        grpSchedule.TabIndex = 5
        grpSchedule.TabStop = False
        grpSchedule.Text = "Schedule"
        ' 
        ' numDayOfMonth
        ' 
        numDayOfMonth.Location = New Point(102, 230)
        numDayOfMonth.Name = "numDayOfMonth"
        numDayOfMonth.Size = New Size(126, 27)
        numDayOfMonth.TabIndex = 9
        ' 
        ' cmbDayOfWeek
        ' 
        cmbDayOfWeek.FormattingEnabled = True
        cmbDayOfWeek.Location = New Point(106, 191)
        cmbDayOfWeek.Name = "cmbDayOfWeek"
        cmbDayOfWeek.Size = New Size(122, 28)
        cmbDayOfWeek.TabIndex = 8
        ' 
        ' dtpTime
        ' 
        dtpTime.Format = DateTimePickerFormat.Time
        dtpTime.Location = New Point(106, 142)
        dtpTime.Name = "dtpTime"
        dtpTime.Size = New Size(122, 27)
        dtpTime.TabIndex = 7
        ' 
        ' btnSaveSchedule
        ' 
        btnSaveSchedule.Location = New Point(91, 285)
        btnSaveSchedule.Name = "btnSaveSchedule"
        btnSaveSchedule.Size = New Size(94, 29)
        btnSaveSchedule.TabIndex = 6
        btnSaveSchedule.Text = "Save Schedule"
        btnSaveSchedule.UseVisualStyleBackColor = True
        ' 
        ' lblDayOfMonth
        ' 
        lblDayOfMonth.AutoSize = True
        lblDayOfMonth.Location = New Point(-6, 237)
        lblDayOfMonth.Name = "lblDayOfMonth"
        lblDayOfMonth.Size = New Size(102, 20)
        lblDayOfMonth.TabIndex = 5
        lblDayOfMonth.Text = "Day Of Month"
        ' 
        ' lblDayOfWeek
        ' 
        lblDayOfWeek.AutoSize = True
        lblDayOfWeek.Location = New Point(0, 191)
        lblDayOfWeek.Name = "lblDayOfWeek"
        lblDayOfWeek.Size = New Size(95, 20)
        lblDayOfWeek.TabIndex = 4
        lblDayOfWeek.Text = "Day Of Week"
        ' 
        ' lblTime
        ' 
        lblTime.AutoSize = True
        lblTime.Location = New Point(16, 147)
        lblTime.Name = "lblTime"
        lblTime.Size = New Size(42, 20)
        lblTime.TabIndex = 3
        lblTime.Text = "Time"
        ' 
        ' cmbScheduleType
        ' 
        cmbScheduleType.FormattingEnabled = True
        cmbScheduleType.Location = New Point(20, 87)
        cmbScheduleType.Name = "cmbScheduleType"
        cmbScheduleType.Size = New Size(118, 28)
        cmbScheduleType.TabIndex = 2
        ' 
        ' lblScheduleType
        ' 
        lblScheduleType.AutoSize = True
        lblScheduleType.Location = New Point(20, 63)
        lblScheduleType.Name = "lblScheduleType"
        lblScheduleType.Size = New Size(76, 20)
        lblScheduleType.TabIndex = 1
        lblScheduleType.Text = "Frequency"
        ' 
        ' chkAutoBackup
        ' 
        chkAutoBackup.AutoSize = True
        chkAutoBackup.Location = New Point(20, 36)
        chkAutoBackup.Name = "chkAutoBackup"
        chkAutoBackup.Size = New Size(164, 24)
        chkAutoBackup.TabIndex = 0
        chkAutoBackup.Text = "Enable Auto Backup"
        chkAutoBackup.UseVisualStyleBackColor = True
        ' 
        ' GroupBox1
        ' 
        GroupBox1.Controls.Add(tlPlan)
        GroupBox1.Controls.Add(Label1)
        GroupBox1.Controls.Add(lvFeatures)
        GroupBox1.Location = New Point(1269, 45)
        GroupBox1.Name = "GroupBox1"
        GroupBox1.Size = New Size(407, 530)
        GroupBox1.TabIndex = 8
        GroupBox1.TabStop = False
        GroupBox1.Text = "GroupBox1"
        ' 
        ' lvFeatures
        ' 
        lvFeatures.Columns.AddRange(New ColumnHeader() {ColumnHeader1, ColumnHeader2})
        lvFeatures.FullRowSelect = True
        lvFeatures.GridLines = True
        lvFeatures.HeaderStyle = ColumnHeaderStyle.Nonclickable
        lvFeatures.LabelEdit = True
        lvFeatures.Location = New Point(6, 46)
        lvFeatures.MultiSelect = False
        lvFeatures.Name = "lvFeatures"
        lvFeatures.Scrollable = False
        lvFeatures.Size = New Size(342, 358)
        lvFeatures.TabIndex = 8
        lvFeatures.UseCompatibleStateImageBehavior = False
        lvFeatures.Visible = False
        ' 
        ' Form1
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1699, 587)
        Controls.Add(GroupBox1)
        Controls.Add(grpSchedule)
        Controls.Add(GroupBox3)
        Controls.Add(grpDestinations)
        Controls.Add(grpBackupOptions)
        Controls.Add(grpDbList)
        Controls.Add(grpAccount)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Name = "Form1"
        Text = "Form1"
        grpAccount.ResumeLayout(False)
        grpAccount.PerformLayout()
        grpDbList.ResumeLayout(False)
        grpDbList.PerformLayout()
        grpBackupOptions.ResumeLayout(False)
        grpBackupOptions.PerformLayout()
        CType(numRetention, ComponentModel.ISupportInitialize).EndInit()
        grpDestinations.ResumeLayout(False)
        grpDestinations.PerformLayout()
        GroupBox3.ResumeLayout(False)
        GroupBox3.PerformLayout()
        tlPlan.ResumeLayout(False)
        tlPlan.PerformLayout()
        grpSchedule.ResumeLayout(False)
        grpSchedule.PerformLayout()
        CType(numDayOfMonth, ComponentModel.ISupportInitialize).EndInit()
        GroupBox1.ResumeLayout(False)
        GroupBox1.PerformLayout()
        ResumeLayout(False)
    End Sub

End Class
