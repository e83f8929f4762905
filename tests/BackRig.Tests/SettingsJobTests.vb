''' <summary>
''' Settings (FrmSettings from the sidebar), folder backup, automatic backup, the schedule card and
''' Clear Log, each reached through Form1 behind the login.
''' </summary>
Public Class SettingsJobTests
    ''' <summary>
    ''' Starts from clean app data. Each name in allowed is a plan property set to True; the rest
    ''' keep their defaults.
    ''' </summary>
    Private Shared Function StartSignedIn(ParamArray allowed As String()) As Form1
        AppDriver.ResetAppData()
        Return StartAgainSignedIn(allowed)
    End Function

    ''' <summary>Starts the program on the app data it has and signs in behind the login.</summary>
    Private Shared Function StartAgainSignedIn(allowed As String()) As Form1
        ' Keeps the existing app data, so the restart checks in the tests see what was saved
        ' before.
        Dim form = AppDriver.StartMainForm()
        AppDriver.SignInBehindTheLogin(form, Sub(policy) Array.ForEach(allowed, Sub(name) AppDriver.SetProperty(policy, name, True)))
        Return form
    End Function

    ''' <summary>The schedule timer is stopped first: a closed test window must not back up later.</summary>
    Private Shared Sub Close(form As Form1)
        ' Returns early on Nothing, so the Finally blocks can call it whether or not a form
        ' exists.
        If form Is Nothing Then Return
        AppDriver.OnUi(Sub() DirectCast(AppDriver.GetField(form, "_autoTimer"), Windows.Forms.Timer).Stop())
        AppDriver.CloseForm(form)
    End Sub

    ''' <summary>Clicks Save or Cancel and waits until Form1 has taken the dialog's result.</summary>
    Private Shared Sub CloseSettings(form As Form1, dialog As FrmSettings, buttonName As String)
        ' Saves are counted by log line before clicking, because Save is only done once Form1 logs
        ' a new "Settings updated.".
        Dim updatesBefore = CountLines(form, "Settings updated.")
        AppDriver.OnUi(Sub() DirectCast(AppDriver.Control(dialog, buttonName), Button).PerformClick())
        ' Both buttons are first waited on until no FrmSettings remains open.
        AppDriver.WaitUntil(Function() Not Application.OpenForms.OfType(Of FrmSettings)().Any())
        ' Cancel logs no update, so only Save waits for the count to grow.
        If buttonName = "btnSave" Then AppDriver.WaitUntil(Function() CountLines(form, "Settings updated.") > updatesBefore)
    End Sub

    Private Shared Function CountLines(form As Form1, text As String) As Integer
        ' Log lines carry a prefix before "| ", so matching the ending avoids counting the text
        ' when it appears inside other messages.
        Return AppDriver.LogText(form).Split(ChrW(10)).Count(Function(l) l.EndsWith("| " & text))
    End Function

    ''' <summary>A dialog control by name: designer controls are properties, the built ones fields.</summary>
    Private Shared Function DialogControl(dialog As FrmSettings, name As String) As Control
        ' Properties are tried first, including non-public ones. When none exists, the name is
        ' read as a field instead.
        Dim prop = GetType(FrmSettings).GetProperty(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public)
        Return DirectCast(If(prop IsNot Nothing, prop.GetValue(dialog), AppDriver.GetField(dialog, name)), Control)
    End Function

    Private Shared Sub SetValue(c As Control, value As Object)
        ' Select Case True runs the first Case whose type test holds. A CheckedListBox would fall
        ' into the ListBox case.
        Select Case True
            Case TypeOf c Is CheckBox : DirectCast(c, CheckBox).Checked = CBool(value)
            Case TypeOf c Is RadioButton : DirectCast(c, RadioButton).Checked = CBool(value)
            Case TypeOf c Is NumericUpDown : DirectCast(c, NumericUpDown).Value = CDec(value)
            Case TypeOf c Is ComboBox : DirectCast(c, ComboBox).SelectedItem = value
            ' "03:30" parses as a TimeSpan and becomes today at 03:30. GetValue formats it back as
            ' "HH:mm", so the round trip compares equal.
            Case TypeOf c Is DateTimePicker : DirectCast(c, DateTimePicker).Value = Date.Today.Add(TimeSpan.Parse(CStr(value)))
            Case TypeOf c Is ListBox
                Dim list = DirectCast(c, ListBox)
                list.Items.Clear()
                ' A "|"-joined string becomes one item per part. An empty string still adds one
                ' empty item.
                For Each item In CStr(value).Split("|"c)
                    list.Items.Add(item)
                Next
            Case Else : c.Text = CStr(value)
        End Select
    End Sub

    ''' <summary>
    ''' Returns values in the forms SetValue accepts: Decimal for NumericUpDown, "HH:mm" for times,
    ''' and "|"-joined lists. This way the saved and re-read values print identically.
    ''' </summary>
    Private Shared Function GetValue(c As Control) As Object
        Select Case True
            Case TypeOf c Is CheckBox : Return DirectCast(c, CheckBox).Checked
            Case TypeOf c Is RadioButton : Return DirectCast(c, RadioButton).Checked
            Case TypeOf c Is NumericUpDown : Return DirectCast(c, NumericUpDown).Value
            Case TypeOf c Is ComboBox : Return DirectCast(c, ComboBox).SelectedItem
            Case TypeOf c Is DateTimePicker : Return DirectCast(c, DateTimePicker).Value.ToString("HH:mm")
            Case TypeOf c Is ListBox : Return String.Join("|", DirectCast(c, ListBox).Items.Cast(Of Object)())
            Case Else : Return c.Text
        End Select
    End Function

    ''' <summary>Opens Settings, sets the given controls and clicks Save.</summary>
    Private Shared Sub SaveSettingsThroughDialog(form As Form1, values As Dictionary(Of String, Object))
        Dim dialog = AppDriver.OpenSettings(form)
        ' All controls are set in one UI-thread call, before Save is clicked.
        AppDriver.OnUi(Sub()
                           For Each pair In values
                               SetValue(DialogControl(dialog, pair.Key), pair.Value)
                           Next
                       End Sub)
        CloseSettings(form, dialog, "btnSave")
    End Sub

    Private Shared Function ReadDialog(dialog As FrmSettings, names As IEnumerable(Of String)) As Dictionary(Of String, Object)
        ' Reads every named control on the UI thread into a name-to-value map.
        Return AppDriver.OnUi(Function() names.ToDictionary(Function(n) n, Function(n) GetValue(DialogControl(dialog, n))))
    End Function

    Private Shared Function NewFolder(prefix As String) As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "settingsjob-" & prefix & "-" & Guid.NewGuid().ToString("N").Substring(0, 8))).FullName
    End Function

    Private Shared Sub DeleteFolders(ParamArray folders As String())
        For Each folder In folders
            ' Skips Nothing and folders already gone, so cleanup after a failed test does not
            ' throw.
            If folder IsNot Nothing AndAlso Directory.Exists(folder) Then Directory.Delete(folder, True)
        Next
    End Sub

    ''' <summary>Clicks Start Backup; a message box it shows is read and closed.</summary>
    Private Shared Function StartBackupMessage(form As Form1) As String
        ' The click is queued with BeginInvoke so that OnUi returns. TakeMessageBox can then read
        ' the modal box the click opens.
        AppDriver.OnUi(Sub() form.BeginInvoke(New Action(Sub() DirectCast(AppDriver.Control(form, "btnBackupNow"), Button).PerformClick())))
        Return AppDriver.TakeMessageBox()
    End Function

    Private Shared Function ZipEntries(zipPath As String) As String()
        Using zip = IO.Compression.ZipFile.OpenRead(zipPath)
            ' Entry names use "/" separators and are sorted, so they compare as a plain array.
            Return zip.Entries.Select(Function(e) e.FullName).OrderBy(Function(n) n).ToArray()
        End Using
    End Function

    ''' <summary>A folder with two plain files, a SQL data and log file, and one file to hold locked.</summary>
    Private Shared Function NewSourceFolder() As String
        ' Two plain files, a.txt and sub/b.txt; SQL-like shop.mdf and sub/shop_log.ldf; and
        ' locked.txt, which the ZIP test holds open.
        Dim source = NewFolder("src")
        File.WriteAllText(Path.Combine(source, "a.txt"), "alpha")
        Directory.CreateDirectory(Path.Combine(source, "sub"))
        File.WriteAllText(Path.Combine(source, "sub", "b.txt"), "beta")
        File.WriteAllText(Path.Combine(source, "shop.mdf"), "data")
        File.WriteAllText(Path.Combine(source, "sub", "shop_log.ldf"), "log")
        File.WriteAllText(Path.Combine(source, "locked.txt"), "in use")
        Return source
    End Function

    <Fact>
    Public Sub SettingsSaveShowsTheSameValuesAndCancelKeepsThem()
        ' Every plan feature is allowed, so every section of the dialog can be edited.
        Dim allowed = {"AllowFolderBackup", "AllowAutoBackup", "AllowProgramFtp", "AllowUserFtp", "AllowGoogleDrive"}
        Dim form = StartSignedIn(allowed)
        Dim localFolder = NewFolder("local")
        Dim sourceA = NewFolder("a")
        Dim sourceB = NewFolder("b")
        Try
            Dim values As New Dictionary(Of String, Object) From {
                {"txtApiBaseUrl", "https://service.example"}, {"txtDeviceId", "settingsjob-device"}, {"numTimeoutSec", 42D},
                {"txtSqlServer", "127.0.0.1"}, {"rbSqlAuth", True}, {"txtSqlUser", "backrig"}, {"txtSqlPass", "Stand-in-Pass1"},
                {"txtLocalFolder", localFolder},
                {"chkUseProgramFtp", True}, {"txtProgFtpHost", "127.0.0.1:2121"}, {"txtProgFtpUser", "ftp1"}, {"txtProgFtpPass", "ftp1-pass"}, {"chkProgFtps", True},
                {"chkUseUserFtp", True}, {"txtUserFtpHost", "127.0.0.1:2122"}, {"txtUserFtpUser", "ftp2"}, {"txtUserFtpPass", "ftp2-pass"}, {"chkUserFtps", True},
                {"txtGoogleFolderId", "settingsjob-folder"}, {"chkGoogleAutoDeleteOldest", False}, {"numGoogleKeepAtLeast", 3D},
                {"chkUiZip", True}, {"chkUiDeleteBak", True}, {"numUiRetention", 5D},
                {"chkUiDestLocal", True}, {"chkUiDestProgramFtp", True}, {"chkUiDestUserFtp", False}, {"chkUiDestGoogle", False},
                {"chkUiAutoBackup", True}, {"cmbUiScheduleType", "Weekly"}, {"dtpUiScheduleTime", "03:30"}, {"cmbUiDayOfWeek", "Tuesday"}, {"numUiDayOfMonth", 12D},
                {"chkUiAutoCheckUpdates", False}, {"chkUiInstallUpdatesAutomatically", False},
                {"chkFolderBackupEnabled", True}, {"chkFolderBackupIncludeInAuto", True}, {"lstFolderBackupFolders", sourceA & "|" & sourceB},
                {"chkFolderBackupSkipLocked", False}, {"chkFolderBackupSkipSqlFiles", False}
            }
            ' Each expected entry is "key=value" sorted by key. Interpolation renders the Decimal
            ' and Boolean values the same way ReadDialog's values render.
            Dim expected = values.OrderBy(Function(p) p.Key).Select(Function(p) $"{p.Key}={p.Value}").ToList()
            ' Reads the same keys back and formats them in the same way.
            Dim shownIn = Function(d As FrmSettings) ReadDialog(d, values.Keys).OrderBy(Function(p) p.Key).Select(Function(p) $"{p.Key}={p.Value}").ToList()
            SaveSettingsThroughDialog(form, values)

            ' The dashboard takes the saved choices at once.
            AppDriver.OnUi(Sub()
                               ' The form's own controls must reflect the saved zip, retention,
                               ' destination and local folder choices without a restart.
                               Assert.True(DirectCast(AppDriver.Control(form, "chkZip"), CheckBox).Checked)
                               Assert.Equal(5D, DirectCast(AppDriver.Control(form, "numRetention"), NumericUpDown).Value)
                               Assert.True(DirectCast(AppDriver.Control(form, "chkDestProgramFtp"), CheckBox).Checked)
                               Assert.Equal(localFolder, AppDriver.Control(form, "txtDestLocalFolder").Text)
                           End Sub)
            Assert.Contains("Settings reloaded and destinations revalidated.", AppDriver.LogText(form))

            ' After a restart (settings file and mainui.json) the dialog shows what was saved.
            Close(form)
            ' Restarting on the same app data proves the values come from what was saved, not from
            ' the open dialog.
            form = StartAgainSignedIn(allowed)
            Dim dialog = AppDriver.OpenSettings(form)
            Assert.Equal(expected, shownIn(dialog))

            ' Cancel after edits keeps the saved values.
            AppDriver.OnUi(Sub()
                               ' Edits that Cancel must throw away.
                               SetValue(DialogControl(dialog, "txtDeviceId"), "changed")
                               SetValue(DialogControl(dialog, "chkUiZip"), False)
                               SetValue(DialogControl(dialog, "cmbUiScheduleType"), "Monthly")
                           End Sub)
            ' Cancel waits only for the dialog to close, because no "Settings updated." line
            ' follows.
            CloseSettings(form, dialog, "btnCancel")
            dialog = AppDriver.OpenSettings(form)
            Assert.Equal(expected, shownIn(dialog))
            CloseSettings(form, dialog, "btnCancel")
            ' The dashboard still has ZIP on, so Cancel did not push the edited unchecked value.
            Assert.True(AppDriver.OnUi(Function() DirectCast(AppDriver.Control(form, "chkZip"), CheckBox).Checked))
        Finally
            Close(form)
            DeleteFolders(localFolder, sourceA, sourceB)
        End Try
    End Sub

    ''' <summary>Clicks Add Folder, which opens the folder browser, and picks the folder.</summary>
    Private Shared Sub AddFolderThroughBrowser(dialog As FrmSettings, folder As String)
        ' The folder browser is modal, so Add Folder is queued with BeginInvoke. The test then
        ' polls for the window titled "Browse For Folder".
        AppDriver.OnUi(Sub() dialog.BeginInvoke(New Action(Sub() DirectCast(AppDriver.GetField(dialog, "btnFolderBackupAdd"), Button).PerformClick())))
        Dim browser As Form = Nothing
        AppDriver.WaitUntil(Function()
                                browser = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "Browse For Folder")
                                Return browser IsNot Nothing AndAlso browser.Visible
                            End Function)
        ' Mono's folder browser: its dialog object holds the chosen path and the OK button.
        AppDriver.OnUi(Sub()
                           ' The browser window's owner field is the dialog object. Setting its
                           ' selectedPath before clicking OK chooses the folder.
                           Dim owner = AppDriver.GetField(browser, "owner")
                           AppDriver.SetField(owner, "selectedPath", folder)
                           DirectCast(AppDriver.GetField(owner, "okButton"), Button).PerformClick()
                       End Sub)
        ' Waits until the browser is closed before the next add or check.
        AppDriver.WaitUntil(Function() Not Application.OpenForms.Cast(Of Form)().Any(Function(f) f.Text = "Browse For Folder"))
    End Sub

    <Fact>
    Public Sub FolderListKeepsNoDuplicatesAndNeedsThePlan()
        Dim form = StartSignedIn("AllowFolderBackup")
        Dim sourceA = NewFolder("a")
        Dim sourceB = NewFolder("b")
        Try
            Dim dialog = AppDriver.OpenSettings(form)
            Dim folders = Function() AppDriver.OnUi(Function() CStr(GetValue(DialogControl(dialog, "lstFolderBackupFolders"))))
            AppDriver.OnUi(Sub()
                               SetValue(DialogControl(dialog, "chkFolderBackupEnabled"), True)
                               ' Turns Folder Backup on, then opens the third section through its
                               ' navigation button. The folder list and its Add and Remove buttons
                               ' are used there next.
                               DirectCast(AppDriver.GetField(dialog, "settingsNavButtons"), List(Of Button))(2).PerformClick()
                           End Sub)
            AddFolderThroughBrowser(dialog, sourceA)
            AddFolderThroughBrowser(dialog, sourceB)
            ' sourceA again: the list is left unchanged and the status line reports the duplicate.
            AddFolderThroughBrowser(dialog, sourceA)
            Assert.Equal("Folder is already listed.", AppDriver.OnUi(Function() AppDriver.Control(dialog, "lblSettingsStatus").Text))
            Assert.Equal(sourceA & "|" & sourceB, folders())
            ' The repeat selected the listed entry, which Remove takes out.
            AppDriver.OnUi(Sub() DirectCast(AppDriver.GetField(dialog, "btnFolderBackupRemove"), Button).PerformClick())
            ' Remove took out sourceA, the entry the repeat add had selected.
            Assert.Equal(sourceB, folders())
            CloseSettings(form, dialog, "btnSave")
            dialog = AppDriver.OpenSettings(form)
            ' The reduced list survived Save and reopening.
            Assert.Equal(sourceB, folders())
            CloseSettings(form, dialog, "btnCancel")

            ' A plan without Folder Backup keeps the section closed.
            AppDriver.SignInBehindTheLogin(form, Sub(policy) AppDriver.SetProperty(policy, "AllowFolderBackup", False))
            ' The plan now has Folder Backup turned off; the dialog must lock the section and show
            ' the upgrade message.
            dialog = AppDriver.OpenSettings(form)
            AppDriver.OnUi(Sub()
                               DirectCast(AppDriver.GetField(dialog, "settingsNavButtons"), List(Of Button))(2).PerformClick()
                               Assert.False(DialogControl(dialog, "chkFolderBackupEnabled").Enabled)
                               Assert.False(DialogControl(dialog, "btnFolderBackupAdd").Enabled)
                               Assert.True(DialogControl(dialog, "lblFolderBackupUpgradeMessage").Visible)
                           End Sub)
            CloseSettings(form, dialog, "btnCancel")
        Finally
            Close(form)
            DeleteFolders(sourceA, sourceB)
        End Try
    End Sub

    <Fact>
    Public Sub FolderBackupZipsTheFolderWithoutLockedAndSqlDataFiles()
        Dim form = StartSignedIn("AllowFolderBackup")
        Dim localFolder = NewFolder("dest")
        Dim source = NewSourceFolder()
        Try
            SaveSettingsThroughDialog(form, New Dictionary(Of String, Object) From {
                {"txtLocalFolder", localFolder}, {"chkUiDestLocal", True},
                {"chkFolderBackupEnabled", True}, {"lstFolderBackupFolders", source},
                {"chkFolderBackupSkipLocked", True}, {"chkFolderBackupSkipSqlFiles", True}})

            ' FileShare.None holds an exclusive lock on locked.txt for the whole run. The click is
            ' direct because no message box is expected, and the wait allows up to 60000 ms.
            Using lockedByAnother As New FileStream(Path.Combine(source, "locked.txt"), FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                AppDriver.OnUi(Sub() DirectCast(AppDriver.Control(form, "btnBackupNow"), Button).PerformClick())
                AppDriver.WaitUntil(Function() AppDriver.LogText(form).Contains("Backup DONE") OrElse AppDriver.LogText(form).Contains("Backup FAILED"), 60000)
            End Using

            ' Skipping the locked file makes the run finish "with warnings" instead of failing.
            Assert.Contains("Backup DONE with warnings.", AppDriver.LogText(form))
            Dim zips = Directory.GetFiles(localFolder, "FolderBackup_*.zip")
            Assert.Single(zips)
            ' Only the plain files are archived: the .mdf, the .ldf and the locked file are all
            ' excluded.
            Assert.Equal({"a.txt", "sub/b.txt"}, ZipEntries(zips(0)))
        Finally
            Close(form)
            DeleteFolders(localFolder, source)
        End Try
    End Sub

    <Fact>
    Public Sub StartBackupNamesTheMissingSourceOrDestination()
        Dim form = StartSignedIn("AllowFolderBackup")
        Dim source = NewFolder("src")
        Try
            ' With no database selected and Folder Backup off, the first check blocks the run.
            Assert.Equal("Select at least one database or enable Folder Backup in Settings.", StartBackupMessage(form))

            ' A folder source exists now, but every destination is off.
            SaveSettingsThroughDialog(form, New Dictionary(Of String, Object) From {
                {"chkFolderBackupEnabled", True}, {"lstFolderBackupFolders", source},
                {"chkUiDestLocal", False}, {"chkUiDestProgramFtp", False}, {"chkUiDestUserFtp", False}, {"chkUiDestGoogle", False}})
            Assert.Equal("Enable at least one destination.", StartBackupMessage(form))

            ' Local selected but no local folder configured: selected, yet not valid.
            SaveSettingsThroughDialog(form, New Dictionary(Of String, Object) From {{"txtLocalFolder", ""}, {"chkUiDestLocal", True}})
            ' Local is on but its folder is empty. The box lists each invalid destination under a
            ' heading.
            Dim message = StartBackupMessage(form)
            Assert.StartsWith("No valid backup destination is available.", message)
            Assert.Contains("- Local folder is selected but no local folder is configured in Settings.", message)
            Assert.Contains("Backup blocked: no valid destination.", AppDriver.LogText(form))
            ' A blocked run never logs its start.
            Assert.DoesNotContain("Manual backup started", AppDriver.LogText(form))
        Finally
            Close(form)
            DeleteFolders(source)
        End Try
    End Sub

    <Fact>
    Public Sub AutomaticBackupRunsOncePerDueSlot()
        Dim form = StartSignedIn("AllowFolderBackup", "AllowAutoBackup")
        Dim localFolder = NewFolder("dest")
        Dim source = NewSourceFolder()
        Try
            ' Daily at 00:00 is due at any time of the day; with no source the due run is skipped.
            SaveSettingsThroughDialog(form, New Dictionary(Of String, Object) From {
                {"txtLocalFolder", localFolder}, {"chkUiDestLocal", True},
                {"chkUiAutoBackup", True}, {"cmbUiScheduleType", "Daily"}, {"dtpUiScheduleTime", "00:00"},
                {"chkFolderBackupEnabled", True}, {"chkFolderBackupIncludeInAuto", False}, {"lstFolderBackupFolders", source}})
            ' The tick handler is invoked directly instead of waiting for the timer. With a daily
            ' slot at 00:00 the run is due, but Folder Backup is left out of automatic runs and
            ' there is no database, so it is skipped.
            AppDriver.OnUi(Sub() AppDriver.Invoke(form, "AutoTimer_Tick", form, EventArgs.Empty))
            Assert.Contains("Auto backup skipped: no database or Folder Backup source is configured.", AppDriver.LogText(form))

            ' A skip does not use up the slot: once the folder is in automatic backups, it runs.
            SaveSettingsThroughDialog(form, New Dictionary(Of String, Object) From {{"chkFolderBackupIncludeInAuto", True}})
            ' The same slot is still due after the skip, and now it runs with the one folder
            ' source.
            AppDriver.OnUi(Sub() AppDriver.Invoke(form, "AutoTimer_Tick", form, EventArgs.Empty))
            AppDriver.WaitUntil(Function() AppDriver.LogText(form).Contains("Auto backup done") OrElse AppDriver.LogText(form).Contains("Auto backup FAILED"), 60000)
            Assert.Contains("Auto backup done", AppDriver.LogText(form))
            ' A completed automatic backup enables the post-backup update timer.
            AppDriver.OnUi(Sub() Assert.True(DirectCast(AppDriver.GetField(form, "_postAutoBackupUpdateTimer"), Windows.Forms.Timer).Enabled))

            ' The same slot does not run again, neither on the next tick nor after a restart.
            AppDriver.OnUi(Sub() AppDriver.Invoke(form, "AutoTimer_Tick", form, EventArgs.Empty))
            ' A second tick in the same slot must not start a second run: exactly one start line.
            Assert.Equal(1, CountLines(form, "Auto backup starting. Databases: 0. Folder backups: 1."))
            Close(form)
            ' Restart on the same app data: the slot that already ran stays used across the
            ' restart.
            form = StartAgainSignedIn({"AllowFolderBackup", "AllowAutoBackup"})
            AppDriver.OnUi(Sub() AppDriver.Invoke(form, "AutoTimer_Tick", form, EventArgs.Empty))
            Assert.DoesNotContain("Auto backup starting", AppDriver.LogText(form))
            ' Still one ZIP in total, so neither the extra tick nor the restart produced a second
            ' backup.
            Assert.Single(Directory.GetFiles(localFolder, "FolderBackup_*.zip"))
        Finally
            Close(form)
            DeleteFolders(localFolder, source)
        End Try
    End Sub

    <Fact>
    Public Sub ScheduleCardShowsTheNextWeeklyAndMonthlyRun()
        Dim form = StartSignedIn("AllowAutoBackup")
        Try
            ' The schedule card's detail text is read as a field on the UI thread.
            Dim detail = Function() AppDriver.OnUi(Function() DirectCast(AppDriver.GetField(form, "lblScheduleDetail"), Label).Text)
            Dim today = Date.Today

            ' Weekly on today's weekday with the time already past: a week from today.
            SaveSettingsThroughDialog(form, New Dictionary(Of String, Object) From {
                {"chkUiAutoBackup", True}, {"cmbUiScheduleType", "Weekly"}, {"cmbUiDayOfWeek", today.DayOfWeek.ToString()}, {"dtpUiScheduleTime", "00:00"}})
            ' 00:00 today has always passed, so the next run on today's weekday is one week away.
            ' On a Tuesday, for example, the next run is the following Tuesday.
            Assert.Equal($"Weekly on {today.DayOfWeek} at 00:00. Next eligible run: {today.AddDays(7):ddd, dd MMM yyyy} 00:00", detail())

            ' Monthly on the 1st: this month's run is past, so the 1st of next month.
            SaveSettingsThroughDialog(form, New Dictionary(Of String, Object) From {
                {"cmbUiScheduleType", "Monthly"}, {"numUiDayOfMonth", 1D}, {"dtpUiScheduleTime", "00:00"}})
            ' The first of this month plus one month. From any date in December, AddMonths moves
            ' to January 1 of the next year.
            Dim nextMonth = New Date(today.Year, today.Month, 1).AddMonths(1)
            Assert.Equal($"Monthly on day 1 at 00:00. Next eligible run: {nextMonth:ddd, dd MMM yyyy} 00:00", detail())
        Finally
            Close(form)
        End Try
    End Sub

    <Fact>
    Public Sub ClearLogEmptiesTheActivityList()
        Dim form = StartSignedIn()
        Try
            ' A newly started form has logged at least one "Ready." line, so the clear has
            ' something to remove.
            Assert.True(CountLines(form, "Ready.") > 0)
            AppDriver.OnUi(Sub() DirectCast(AppDriver.GetField(form, "btnClearLog"), Button).PerformClick())
            Dim lines = AppDriver.LogText(form).Split(ChrW(10))
            ' After clearing, the only line left is the clear's own message.
            Assert.Single(lines)
            Assert.EndsWith("| Recent activity cleared.", lines(0))
        Finally
            Close(form)
        End Try
    End Sub
End Class
