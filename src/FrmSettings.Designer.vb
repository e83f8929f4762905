Partial Class FrmSettings
    Inherits System.Windows.Forms.Form

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(FrmSettings))
        lblApiBaseUrl = New Label()
        txtApiBaseUrl = New TextBox()
        txtDeviceId = New TextBox()
        lblDeviceId = New Label()
        lblTimeout = New Label()
        numTimeoutSec = New NumericUpDown()
        btnTestSql = New Button()
        txtSqlPass = New TextBox()
        rbSqlAuth = New RadioButton()
        rbWinAuth = New RadioButton()
        txtSqlUser = New TextBox()
        txtSqlServer = New TextBox()
        lblSqlPass = New Label()
        lblSqlUser = New Label()
        lblSqlServer = New Label()
        btnBrowseLocalFolder = New Button()
        txtLocalFolder = New TextBox()
        lblLocalFolder = New Label()
        btnTestProgFtp = New Button()
        chkProgFtps = New CheckBox()
        txtProgFtpPass = New TextBox()
        txtProgFtpUser = New TextBox()
        txtProgFtpHost = New TextBox()
        lblProgFtpPass = New Label()
        lblProgFtpUser = New Label()
        lblProgFtpHost = New Label()
        chkUseProgramFtp = New CheckBox()
        btnTestUserFtp = New Button()
        chkUserFtps = New CheckBox()
        txtUserFtpPass = New TextBox()
        txtUserFtpUser = New TextBox()
        txtUserFtpHost = New TextBox()
        lblUserFtpPass = New Label()
        lblUserFtpUser = New Label()
        lblUserFtpHost = New Label()
        chkUseUserFtp = New CheckBox()
        txtGoogleFolderId = New TextBox()
        chkUseGoogleDrive = New CheckBox()
        numGoogleKeepAtLeast = New NumericUpDown()
        chkGoogleAutoDeleteOldest = New CheckBox()
        btnGoogleSignOut = New Button()
        btnGoogleSignIn = New Button()
        lblGoogleKeepAtLeast = New Label()
        lblGoogleFolderId = New Label()
        lblGoogleStatus = New Label()
        btnSave = New Button()
        btnCancel = New Button()
        lblSettingsStatus = New Label()
        grpFtpCustom = New GroupBox()
        grpSql = New GroupBox()
        grpGoogle = New GroupBox()
        grpPaths = New GroupBox()
        grpFtpProgram = New GroupBox()
        grpServer = New GroupBox()
        CType(numTimeoutSec, ComponentModel.ISupportInitialize).BeginInit()
        CType(numGoogleKeepAtLeast, ComponentModel.ISupportInitialize).BeginInit()
        grpFtpCustom.SuspendLayout()
        grpSql.SuspendLayout()
        grpGoogle.SuspendLayout()
        grpPaths.SuspendLayout()
        grpFtpProgram.SuspendLayout()
        grpServer.SuspendLayout()
        SuspendLayout()
        ' 
        ' lblApiBaseUrl
        ' 
        lblApiBaseUrl.AutoSize = True
        lblApiBaseUrl.Location = New Point(12, 35)
        lblApiBaseUrl.Name = "lblApiBaseUrl"
        lblApiBaseUrl.Size = New Size(53, 20)
        lblApiBaseUrl.TabIndex = 0
        lblApiBaseUrl.Text = "Label1"
        ' 
        ' txtApiBaseUrl
        ' 
        txtApiBaseUrl.Location = New Point(104, 35)
        txtApiBaseUrl.Name = "txtApiBaseUrl"
        txtApiBaseUrl.Size = New Size(125, 27)
        txtApiBaseUrl.TabIndex = 1
        ' 
        ' txtDeviceId
        ' 
        txtDeviceId.Location = New Point(104, 68)
        txtDeviceId.Name = "txtDeviceId"
        txtDeviceId.Size = New Size(125, 27)
        txtDeviceId.TabIndex = 3
        ' 
        ' lblDeviceId
        ' 
        lblDeviceId.AutoSize = True
        lblDeviceId.Location = New Point(12, 68)
        lblDeviceId.Name = "lblDeviceId"
        lblDeviceId.Size = New Size(53, 20)
        lblDeviceId.TabIndex = 2
        lblDeviceId.Text = "Label2"
        ' 
        ' lblTimeout
        ' 
        lblTimeout.AutoSize = True
        lblTimeout.Location = New Point(12, 101)
        lblTimeout.Name = "lblTimeout"
        lblTimeout.Size = New Size(53, 20)
        lblTimeout.TabIndex = 4
        lblTimeout.Text = "Label3"
        ' 
        ' numTimeoutSec
        ' 
        numTimeoutSec.Location = New Point(104, 101)
        numTimeoutSec.Name = "numTimeoutSec"
        numTimeoutSec.Size = New Size(125, 27)
        numTimeoutSec.TabIndex = 5
        ' 
        ' btnTestSql
        ' 
        btnTestSql.Location = New Point(63, 235)
        btnTestSql.Name = "btnTestSql"
        btnTestSql.Size = New Size(174, 29)
        btnTestSql.TabIndex = 8
        btnTestSql.Text = "Test Connection"
        btnTestSql.UseVisualStyleBackColor = True
        ' 
        ' txtSqlPass
        ' 
        txtSqlPass.Location = New Point(136, 145)
        txtSqlPass.Name = "txtSqlPass"
        txtSqlPass.Size = New Size(125, 27)
        txtSqlPass.TabIndex = 7
        ' 
        ' rbSqlAuth
        ' 
        rbSqlAuth.AutoSize = True
        rbSqlAuth.Location = New Point(170, 212)
        rbSqlAuth.Name = "rbSqlAuth"
        rbSqlAuth.Size = New Size(91, 24)
        rbSqlAuth.TabIndex = 6
        rbSqlAuth.TabStop = True
        rbSqlAuth.Text = "SQL Auth"
        rbSqlAuth.UseVisualStyleBackColor = True
        ' 
        ' rbWinAuth
        ' 
        rbWinAuth.AutoSize = True
        rbWinAuth.Location = New Point(167, 182)
        rbWinAuth.Name = "rbWinAuth"
        rbWinAuth.Size = New Size(126, 24)
        rbWinAuth.TabIndex = 5
        rbWinAuth.TabStop = True
        rbWinAuth.Text = "Windows Auth"
        rbWinAuth.UseVisualStyleBackColor = True
        ' 
        ' txtSqlUser
        ' 
        txtSqlUser.Location = New Point(154, 95)
        txtSqlUser.Name = "txtSqlUser"
        txtSqlUser.Size = New Size(125, 27)
        txtSqlUser.TabIndex = 4
        ' 
        ' txtSqlServer
        ' 
        txtSqlServer.Location = New Point(154, 46)
        txtSqlServer.Name = "txtSqlServer"
        txtSqlServer.Size = New Size(125, 27)
        txtSqlServer.TabIndex = 3
        ' 
        ' lblSqlPass
        ' 
        lblSqlPass.AutoSize = True
        lblSqlPass.Location = New Point(40, 147)
        lblSqlPass.Name = "lblSqlPass"
        lblSqlPass.Size = New Size(70, 20)
        lblSqlPass.TabIndex = 2
        lblSqlPass.Text = "Password"
        ' 
        ' lblSqlUser
        ' 
        lblSqlUser.AutoSize = True
        lblSqlUser.Location = New Point(35, 94)
        lblSqlUser.Name = "lblSqlUser"
        lblSqlUser.Size = New Size(46, 20)
        lblSqlUser.TabIndex = 1
        lblSqlUser.Text = "Login"
        ' 
        ' lblSqlServer
        ' 
        lblSqlServer.AutoSize = True
        lblSqlServer.Location = New Point(24, 49)
        lblSqlServer.Name = "lblSqlServer"
        lblSqlServer.Size = New Size(124, 20)
        lblSqlServer.TabIndex = 0
        lblSqlServer.Text = "SQL Server Name"
        ' 
        ' btnBrowseLocalFolder
        ' 
        btnBrowseLocalFolder.Location = New Point(6, 93)
        btnBrowseLocalFolder.Name = "btnBrowseLocalFolder"
        btnBrowseLocalFolder.Size = New Size(162, 29)
        btnBrowseLocalFolder.TabIndex = 2
        btnBrowseLocalFolder.Text = "Browse"
        btnBrowseLocalFolder.UseVisualStyleBackColor = True
        ' 
        ' txtLocalFolder
        ' 
        txtLocalFolder.Enabled = False
        txtLocalFolder.Location = New Point(6, 54)
        txtLocalFolder.Name = "txtLocalFolder"
        txtLocalFolder.Size = New Size(223, 27)
        txtLocalFolder.TabIndex = 1
        ' 
        ' lblLocalFolder
        ' 
        lblLocalFolder.AutoSize = True
        lblLocalFolder.Location = New Point(15, 28)
        lblLocalFolder.Name = "lblLocalFolder"
        lblLocalFolder.Size = New Size(124, 20)
        lblLocalFolder.TabIndex = 0
        lblLocalFolder.Text = "set backup folder"
        ' 
        ' btnTestProgFtp
        ' 
        btnTestProgFtp.Location = New Point(54, 214)
        btnTestProgFtp.Name = "btnTestProgFtp"
        btnTestProgFtp.Size = New Size(150, 29)
        btnTestProgFtp.TabIndex = 8
        btnTestProgFtp.Text = "Test Private FTP 1"
        btnTestProgFtp.UseVisualStyleBackColor = True
        ' 
        ' chkProgFtps
        ' 
        chkProgFtps.AutoSize = True
        chkProgFtps.Location = New Point(98, 180)
        chkProgFtps.Name = "chkProgFtps"
        chkProgFtps.Size = New Size(125, 24)
        chkProgFtps.TabIndex = 7
        chkProgFtps.Text = "Use FTPs (TLS)"
        chkProgFtps.UseVisualStyleBackColor = True
        ' 
        ' txtProgFtpPass
        ' 
        txtProgFtpPass.Location = New Point(103, 143)
        txtProgFtpPass.Name = "txtProgFtpPass"
        txtProgFtpPass.Size = New Size(125, 27)
        txtProgFtpPass.TabIndex = 6
        ' 
        ' txtProgFtpUser
        ' 
        txtProgFtpUser.Location = New Point(102, 103)
        txtProgFtpUser.Name = "txtProgFtpUser"
        txtProgFtpUser.Size = New Size(125, 27)
        txtProgFtpUser.TabIndex = 5
        ' 
        ' txtProgFtpHost
        ' 
        txtProgFtpHost.Location = New Point(101, 64)
        txtProgFtpHost.Name = "txtProgFtpHost"
        txtProgFtpHost.Size = New Size(125, 27)
        txtProgFtpHost.TabIndex = 4
        ' 
        ' lblProgFtpPass
        ' 
        lblProgFtpPass.AutoSize = True
        lblProgFtpPass.Location = New Point(5, 139)
        lblProgFtpPass.Name = "lblProgFtpPass"
        lblProgFtpPass.Size = New Size(70, 20)
        lblProgFtpPass.TabIndex = 3
        lblProgFtpPass.Text = "Password"
        ' 
        ' lblProgFtpUser
        ' 
        lblProgFtpUser.AutoSize = True
        lblProgFtpUser.Location = New Point(7, 102)
        lblProgFtpUser.Name = "lblProgFtpUser"
        lblProgFtpUser.Size = New Size(82, 20)
        lblProgFtpUser.TabIndex = 2
        lblProgFtpUser.Text = "User Name"
        ' 
        ' lblProgFtpHost
        ' 
        lblProgFtpHost.AutoSize = True
        lblProgFtpHost.Location = New Point(2, 64)
        lblProgFtpHost.Name = "lblProgFtpHost"
        lblProgFtpHost.Size = New Size(85, 20)
        lblProgFtpHost.TabIndex = 1
        lblProgFtpHost.Text = "Ftp address"
        lblProgFtpHost.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' chkUseProgramFtp
        ' 
        chkUseProgramFtp.AutoSize = True
        chkUseProgramFtp.Location = New Point(42, 34)
        chkUseProgramFtp.Name = "chkUseProgramFtp"
        chkUseProgramFtp.Size = New Size(166, 24)
        chkUseProgramFtp.TabIndex = 0
        chkUseProgramFtp.Text = "Save in Private FTP 1"
        chkUseProgramFtp.UseVisualStyleBackColor = True
        ' 
        ' btnTestUserFtp
        ' 
        btnTestUserFtp.Location = New Point(63, 224)
        btnTestUserFtp.Name = "btnTestUserFtp"
        btnTestUserFtp.Size = New Size(94, 29)
        btnTestUserFtp.TabIndex = 8
        btnTestUserFtp.Text = "Test Private FTP 2"
        btnTestUserFtp.UseVisualStyleBackColor = True
        ' 
        ' chkUserFtps
        ' 
        chkUserFtps.AutoSize = True
        chkUserFtps.Location = New Point(14, 194)
        chkUserFtps.Name = "chkUserFtps"
        chkUserFtps.Size = New Size(125, 24)
        chkUserFtps.TabIndex = 7
        chkUserFtps.Text = "Use FTPs (TLS)"
        chkUserFtps.UseVisualStyleBackColor = True
        ' 
        ' txtUserFtpPass
        ' 
        txtUserFtpPass.Location = New Point(112, 153)
        txtUserFtpPass.Name = "txtUserFtpPass"
        txtUserFtpPass.Size = New Size(125, 27)
        txtUserFtpPass.TabIndex = 6
        ' 
        ' txtUserFtpUser
        ' 
        txtUserFtpUser.Location = New Point(111, 113)
        txtUserFtpUser.Name = "txtUserFtpUser"
        txtUserFtpUser.Size = New Size(125, 27)
        txtUserFtpUser.TabIndex = 5
        ' 
        ' txtUserFtpHost
        ' 
        txtUserFtpHost.Location = New Point(110, 74)
        txtUserFtpHost.Name = "txtUserFtpHost"
        txtUserFtpHost.Size = New Size(125, 27)
        txtUserFtpHost.TabIndex = 4
        ' 
        ' lblUserFtpPass
        ' 
        lblUserFtpPass.AutoSize = True
        lblUserFtpPass.Location = New Point(14, 149)
        lblUserFtpPass.Name = "lblUserFtpPass"
        lblUserFtpPass.Size = New Size(70, 20)
        lblUserFtpPass.TabIndex = 3
        lblUserFtpPass.Text = "Password"
        ' 
        ' lblUserFtpUser
        ' 
        lblUserFtpUser.AutoSize = True
        lblUserFtpUser.Location = New Point(16, 112)
        lblUserFtpUser.Name = "lblUserFtpUser"
        lblUserFtpUser.Size = New Size(82, 20)
        lblUserFtpUser.TabIndex = 2
        lblUserFtpUser.Text = "User Name"
        ' 
        ' lblUserFtpHost
        ' 
        lblUserFtpHost.AutoSize = True
        lblUserFtpHost.Location = New Point(11, 74)
        lblUserFtpHost.Name = "lblUserFtpHost"
        lblUserFtpHost.Size = New Size(85, 20)
        lblUserFtpHost.TabIndex = 1
        lblUserFtpHost.Text = "Ftp address"
        ' 
        ' chkUseUserFtp
        ' 
        chkUseUserFtp.AutoSize = True
        chkUseUserFtp.Location = New Point(14, 26)
        chkUseUserFtp.Name = "chkUseUserFtp"
        chkUseUserFtp.Size = New Size(166, 24)
        chkUseUserFtp.TabIndex = 0
        chkUseUserFtp.Text = "Save in Private FTP 2"
        chkUseUserFtp.UseVisualStyleBackColor = True
        ' 
        ' txtGoogleFolderId
        ' 
        txtGoogleFolderId.Location = New Point(32, 177)
        txtGoogleFolderId.Name = "txtGoogleFolderId"
        txtGoogleFolderId.Size = New Size(125, 27)
        txtGoogleFolderId.TabIndex = 5
        txtGoogleFolderId.Text = "BackRig"
        ' 
        ' chkUseGoogleDrive
        ' 
        chkUseGoogleDrive.AutoSize = True
        chkUseGoogleDrive.Location = New Point(32, 123)
        chkUseGoogleDrive.Name = "chkUseGoogleDrive"
        chkUseGoogleDrive.Size = New Size(222, 24)
        chkUseGoogleDrive.TabIndex = 4
        chkUseGoogleDrive.Text = "Save Backup to Google drive"
        chkUseGoogleDrive.UseVisualStyleBackColor = True
        ' 
        ' numGoogleKeepAtLeast
        ' 
        numGoogleKeepAtLeast.Location = New Point(32, 263)
        numGoogleKeepAtLeast.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        numGoogleKeepAtLeast.Name = "numGoogleKeepAtLeast"
        numGoogleKeepAtLeast.Size = New Size(125, 27)
        numGoogleKeepAtLeast.TabIndex = 7
        numGoogleKeepAtLeast.Value = New Decimal(New Integer() {1, 0, 0, 0})
        ' 
        ' chkGoogleAutoDeleteOldest
        ' 
        chkGoogleAutoDeleteOldest.AutoSize = True
        chkGoogleAutoDeleteOldest.Checked = True
        chkGoogleAutoDeleteOldest.CheckState = CheckState.Checked
        chkGoogleAutoDeleteOldest.Location = New Point(32, 210)
        chkGoogleAutoDeleteOldest.Name = "chkGoogleAutoDeleteOldest"
        chkGoogleAutoDeleteOldest.Size = New Size(289, 24)
        chkGoogleAutoDeleteOldest.TabIndex = 6
        chkGoogleAutoDeleteOldest.Text = "Auto delete oldest backup if low space"
        chkGoogleAutoDeleteOldest.UseVisualStyleBackColor = True
        ' 
        ' btnGoogleSignOut
        ' 
        btnGoogleSignOut.Location = New Point(32, 85)
        btnGoogleSignOut.Name = "btnGoogleSignOut"
        btnGoogleSignOut.Size = New Size(125, 29)
        btnGoogleSignOut.TabIndex = 3
        btnGoogleSignOut.Text = "Logout"
        btnGoogleSignOut.UseVisualStyleBackColor = True
        ' 
        ' btnGoogleSignIn
        ' 
        btnGoogleSignIn.Location = New Point(32, 49)
        btnGoogleSignIn.Name = "btnGoogleSignIn"
        btnGoogleSignIn.Size = New Size(125, 29)
        btnGoogleSignIn.TabIndex = 2
        btnGoogleSignIn.Text = "Login Google"
        btnGoogleSignIn.UseVisualStyleBackColor = True
        ' 
        ' lblGoogleKeepAtLeast
        ' 
        lblGoogleKeepAtLeast.AutoSize = True
        lblGoogleKeepAtLeast.Location = New Point(32, 238)
        lblGoogleKeepAtLeast.Name = "lblGoogleKeepAtLeast"
        lblGoogleKeepAtLeast.Size = New Size(257, 20)
        lblGoogleKeepAtLeast.TabIndex = 8
        lblGoogleKeepAtLeast.Text = "Keep at least X backups per database"
        ' 
        ' lblGoogleFolderId
        ' 
        lblGoogleFolderId.AutoSize = True
        lblGoogleFolderId.Location = New Point(32, 152)
        lblGoogleFolderId.Name = "lblGoogleFolderId"
        lblGoogleFolderId.Size = New Size(121, 20)
        lblGoogleFolderId.TabIndex = 1
        lblGoogleFolderId.Text = "Google Folder Id"
        ' 
        ' lblGoogleStatus
        ' 
        lblGoogleStatus.AutoSize = True
        lblGoogleStatus.Location = New Point(32, 23)
        lblGoogleStatus.Name = "lblGoogleStatus"
        lblGoogleStatus.Size = New Size(53, 20)
        lblGoogleStatus.TabIndex = 0
        lblGoogleStatus.Text = "Label1"
        ' 
        ' btnSave
        ' 
        btnSave.Location = New Point(635, 408)
        btnSave.Name = "btnSave"
        btnSave.Size = New Size(94, 29)
        btnSave.TabIndex = 12
        btnSave.Text = "Save"
        btnSave.UseVisualStyleBackColor = True
        ' 
        ' btnCancel
        ' 
        btnCancel.Location = New Point(635, 450)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(94, 29)
        btnCancel.TabIndex = 13
        btnCancel.Text = "Cancel"
        btnCancel.UseVisualStyleBackColor = True
        ' 
        ' lblSettingsStatus
        ' 
        lblSettingsStatus.Location = New Point(635, 482)
        lblSettingsStatus.Name = "lblSettingsStatus"
        lblSettingsStatus.Size = New Size(236, 143)
        lblSettingsStatus.TabIndex = 14
        lblSettingsStatus.Text = "Status"
        ' 
        ' grpFtpCustom
        ' 
        grpFtpCustom.Controls.Add(btnTestUserFtp)
        grpFtpCustom.Controls.Add(chkUseUserFtp)
        grpFtpCustom.Controls.Add(chkUserFtps)
        grpFtpCustom.Controls.Add(lblUserFtpHost)
        grpFtpCustom.Controls.Add(txtUserFtpPass)
        grpFtpCustom.Controls.Add(lblUserFtpUser)
        grpFtpCustom.Controls.Add(txtUserFtpUser)
        grpFtpCustom.Controls.Add(lblUserFtpPass)
        grpFtpCustom.Controls.Add(txtUserFtpHost)
        grpFtpCustom.Location = New Point(282, 320)
        grpFtpCustom.Name = "grpFtpCustom"
        grpFtpCustom.Size = New Size(304, 289)
        grpFtpCustom.TabIndex = 16
        grpFtpCustom.TabStop = False
        grpFtpCustom.Text = "Private FTP 2"
        ' 
        ' grpSql
        ' 
        grpSql.Controls.Add(btnTestSql)
        grpSql.Controls.Add(txtSqlServer)
        grpSql.Controls.Add(txtSqlPass)
        grpSql.Controls.Add(lblSqlServer)
        grpSql.Controls.Add(rbSqlAuth)
        grpSql.Controls.Add(lblSqlUser)
        grpSql.Controls.Add(rbWinAuth)
        grpSql.Controls.Add(lblSqlPass)
        grpSql.Controls.Add(txtSqlUser)
        grpSql.Location = New Point(282, 24)
        grpSql.Name = "grpSql"
        grpSql.Size = New Size(352, 290)
        grpSql.TabIndex = 17
        grpSql.TabStop = False
        grpSql.Text = "SQL Server"
        ' 
        ' grpGoogle
        ' 
        grpGoogle.Controls.Add(lblGoogleKeepAtLeast)
        grpGoogle.Controls.Add(chkGoogleAutoDeleteOldest)
        grpGoogle.Controls.Add(numGoogleKeepAtLeast)
        grpGoogle.Controls.Add(txtGoogleFolderId)
        grpGoogle.Controls.Add(lblGoogleStatus)
        grpGoogle.Controls.Add(chkUseGoogleDrive)
        grpGoogle.Controls.Add(lblGoogleFolderId)
        grpGoogle.Controls.Add(btnGoogleSignOut)
        grpGoogle.Controls.Add(btnGoogleSignIn)
        grpGoogle.Location = New Point(718, 24)
        grpGoogle.Name = "grpGoogle"
        grpGoogle.Size = New Size(294, 308)
        grpGoogle.TabIndex = 17
        grpGoogle.TabStop = False
        grpGoogle.Text = "Google Drive"
        ' 
        ' grpPaths
        ' 
        grpPaths.Controls.Add(btnBrowseLocalFolder)
        grpPaths.Controls.Add(txtLocalFolder)
        grpPaths.Controls.Add(lblLocalFolder)
        grpPaths.Location = New Point(23, 152)
        grpPaths.Name = "grpPaths"
        grpPaths.Size = New Size(247, 136)
        grpPaths.TabIndex = 17
        grpPaths.TabStop = False
        grpPaths.Text = "Local Backup Folder"
        ' 
        ' grpFtpProgram
        ' 
        grpFtpProgram.Controls.Add(btnTestProgFtp)
        grpFtpProgram.Controls.Add(chkUseProgramFtp)
        grpFtpProgram.Controls.Add(chkProgFtps)
        grpFtpProgram.Controls.Add(lblProgFtpHost)
        grpFtpProgram.Controls.Add(txtProgFtpPass)
        grpFtpProgram.Controls.Add(lblProgFtpUser)
        grpFtpProgram.Controls.Add(txtProgFtpUser)
        grpFtpProgram.Controls.Add(lblProgFtpPass)
        grpFtpProgram.Controls.Add(txtProgFtpHost)
        grpFtpProgram.Location = New Point(23, 320)
        grpFtpProgram.Name = "grpFtpProgram"
        grpFtpProgram.Size = New Size(247, 280)
        grpFtpProgram.TabIndex = 17
        grpFtpProgram.TabStop = False
        grpFtpProgram.Text = "Private FTP 1"
        ' 
        ' grpServer
        ' 
        grpServer.Controls.Add(txtApiBaseUrl)
        grpServer.Controls.Add(txtDeviceId)
        grpServer.Controls.Add(lblTimeout)
        grpServer.Controls.Add(lblApiBaseUrl)
        grpServer.Controls.Add(lblDeviceId)
        grpServer.Controls.Add(numTimeoutSec)
        grpServer.Location = New Point(23, 12)
        grpServer.Name = "grpServer"
        grpServer.Size = New Size(247, 134)
        grpServer.TabIndex = 18
        grpServer.TabStop = False
        grpServer.Text = "Server Connection"
        ' 
        ' FrmSettings
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(1298, 689)
        Controls.Add(grpServer)
        Controls.Add(grpFtpProgram)
        Controls.Add(grpPaths)
        Controls.Add(grpGoogle)
        Controls.Add(grpSql)
        Controls.Add(grpFtpCustom)
        Controls.Add(lblSettingsStatus)
        Controls.Add(btnCancel)
        Controls.Add(btnSave)
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Name = "FrmSettings"
        Text = "SettingsForm"
        CType(numTimeoutSec, ComponentModel.ISupportInitialize).EndInit()
        CType(numGoogleKeepAtLeast, ComponentModel.ISupportInitialize).EndInit()
        grpFtpCustom.ResumeLayout(False)
        grpFtpCustom.PerformLayout()
        grpSql.ResumeLayout(False)
        grpSql.PerformLayout()
        grpGoogle.ResumeLayout(False)
        grpGoogle.PerformLayout()
        grpPaths.ResumeLayout(False)
        grpPaths.PerformLayout()
        grpFtpProgram.ResumeLayout(False)
        grpFtpProgram.PerformLayout()
        grpServer.ResumeLayout(False)
        grpServer.PerformLayout()
        ResumeLayout(False)
    End Sub
End Class
