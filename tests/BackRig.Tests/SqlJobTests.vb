''' <summary>
''' The database jobs against the SQL Server stand-in (databases = .mdf files in its data folder).
''' </summary>
Public Class SqlJobTests
    ''' <summary>
    ''' Read once, when the class loads, from BACKRIG_STUBS_STATE, with a fixed temp path used when
    ''' the variable is unset. Each database is a file "&lt;name&gt;.mdf" in this folder, so the
    ''' helpers below add and drop databases by writing and deleting files.
    ''' </summary>
    Private Shared ReadOnly SqlDataDir As String = Path.Combine(If(Environment.GetEnvironmentVariable("BACKRIG_STUBS_STATE"), "/tmp/backrig-stubs"), "sql")

    ''' <summary>A fresh install with SQL login settings and a temp working folder; returns the folder.</summary>
    Private Shared Function ResetWithSqlSettings() As String
        ' The reset comes before SaveSettings, so the settings written below are what the next
        ' started form reads.
        AppDriver.ResetAppData()
        ' A GUID in "N" format (32 hex digits, no hyphens) gives each call its own folder. Backups
        ' from other runs therefore never enter the retention count. Each test deletes the folder
        ' recursively in its Finally block.
        Dim workDir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "sqljobs-" & Guid.NewGuid().ToString("N"))).FullName
        ' Selects SQL authentication. The password is stored only through ProtectString.
        ' LocalFolder sends backups into the work folder, which the backup test scans for zips.
        Dim s As New BackrigCore.AppSettings() With {
            .SqlServer = "127.0.0.1",
            .SqlAuthMode = BackrigCore.SqlAuthMode.Sql,
            .SqlUser = "backrig",
            .SqlPassProtected = BackrigCore.ProtectString("Stand-in-Pass1"),
            .LocalFolder = workDir
        }
        BackrigCore.SaveSettings(s)
        Return workDir
    End Function

    ''' <summary>Creates uniquely named databases on the stand-in; returns their names in order.</summary>
    Private Shared Function CreateDatabases(ParamArray suffixes As String()) As List(Of String)
        ' Takes the first 8 hex digits of a new GUID. For example, suffixes "a", "b", "c" become
        ' "sqltest_1a2b3c4d_a", "sqltest_1a2b3c4d_b" and "sqltest_1a2b3c4d_c". This keeps names
        ' unique across runs, and assertions can filter the server's list by exact name.
        Dim prefix = "sqltest_" & Guid.NewGuid().ToString("N").Substring(0, 8) & "_"
        Dim names = suffixes.Select(Function(x) prefix & x).ToList()
        For Each name In names
            ' The content "data of <name>" is what the backup test later expects to find inside
            ' the zipped .bak.
            File.WriteAllText(Path.Combine(SqlDataDir, name & ".mdf"), "data of " & name)
        Next
        Return names
    End Function

    ''' <summary>
    ''' File.Delete does not throw when the file is already gone, so cleanup also succeeds for a
    ''' database the test removed itself.
    ''' </summary>
    Private Shared Sub DropDatabases(names As List(Of String))
        For Each name In names
            File.Delete(Path.Combine(SqlDataDir, name & ".mdf"))
        Next
    End Sub

    ''' <summary>
    ''' Polls Application.OpenForms for an exact title match, with a 20000 ms limit passed to
    ''' WaitUntil. found is reassigned on every poll, and the last value is returned.
    ''' </summary>
    Private Shared Function FindOpenForm(text As String) As Form
        Dim found As Form = Nothing
        AppDriver.WaitUntil(Function()
                                found = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = text)
                                Return found IsNot Nothing
                            End Function, 20000)
        Return found
    End Function

    ''' <summary>
    ''' Walks the tree depth-first, listing each control before its children and leaving out root
    ''' itself. The sequence is lazy, so each enumeration sees the controls present at that moment;
    ''' this matters when it is re-evaluated inside WaitUntil.
    ''' </summary>
    Private Shared Function Descendants(root As Control) As IEnumerable(Of Control)
        Return root.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Descendants(c)))
    End Function

    ''' <summary>
    ''' The sign-in callback sets MaxDatabasesAllowed on the policy, which lets each test choose the
    ''' database limit.
    ''' </summary>
    Private Shared Function StartSignedIn(maxDatabases As Integer) As Form1
        Dim form = AppDriver.StartMainForm()
        AppDriver.SignInBehindTheLogin(form, Sub(p) AppDriver.SetProperty(p, "MaxDatabasesAllowed", maxDatabases))
        Return form
    End Function

    <Fact>
    Public Sub ManageDatabasesListsRefusesPastTheLimitAndApplies()
        Dim workDir = ResetWithSqlSettings()
        Dim dbs = CreateDatabases("a", "b", "c")
        Dim form = StartSignedIn(maxDatabases:=2)
        Try
            ' BeginInvoke posts the click to the UI queue, so OnUi returns at once even if the
            ' click opens a dialog that blocks until it is closed. The dialog is then found by its
            ' title.
            AppDriver.OnUi(Sub() form.BeginInvoke(New Action(Sub() DirectCast(AppDriver.GetField(form, "btnManageDatabases"), Button).PerformClick())))
            Dim dialog = FindOpenForm("Manage Databases")
            Dim lst As CheckedListBox = Nothing
            ' The list can fill after the dialog appears, so the control is fetched again on each
            ' poll until all three names are present.
            AppDriver.WaitUntil(Function()
                                    lst = Descendants(dialog).OfType(Of CheckedListBox)().First()
                                    Return dbs.All(Function(d) lst.Items.Contains(d))
                                End Function)
            ' All three are checked in one UI call, and the status label is read in the same call.
            ' The third check is expected to be refused, because the limit is 2.
            Dim status = AppDriver.OnUi(Function()
                                            For Each d In dbs
                                                lst.SetItemChecked(lst.Items.IndexOf(d), True)
                                            Next
                                            Return Descendants(dialog).OfType(Of Label)().First(Function(l) l.Text.Contains("maximum")).Text
                                        End Function)
            Assert.Contains("maximum 2", status)
            AppDriver.OnUi(Sub()
                               ' Take(2) reflects creation order: "a" and "b" stay checked and "c"
                               ' does not.
                               Assert.Equal(dbs.Take(2), lst.CheckedItems.Cast(Of Object)().Select(Function(o) o.ToString()))
                               Descendants(dialog).OfType(Of Button)().First(Function(b) b.Text = "Apply").PerformClick()
                           End Sub)
            Dim main = DirectCast(AppDriver.Control(form, "clbDatabases"), CheckedListBox)
            AppDriver.OnUi(Sub() Assert.Equal(dbs.Take(2), main.CheckedItems.Cast(Of Object)().Select(Function(o) o.ToString())))
            Dim saved = File.ReadAllText(Path.Combine(BackrigCore.AppDataDir, "mainui.json"))
            Assert.Contains(dbs(0), saved)
            Assert.Contains(dbs(1), saved)
            ' Raw-text checks are enough here, because no other name in the file contains the
            ' unique prefix followed by "c".
            Assert.DoesNotContain(dbs(2), saved)

            ' The next start lists the server's databases after sign-in and restores the selection.
            AppDriver.CloseForm(form)
            ' The form variable is reassigned, so the Finally block closes this second instance.
            ' RefreshDbsAsync is invoked directly to load the server list before the restored
            ' selection is checked.
            form = StartSignedIn(maxDatabases:=2)
            AppDriver.InvokeAsync(form, "RefreshDbsAsync")
            main = DirectCast(AppDriver.Control(form, "clbDatabases"), CheckedListBox)
            AppDriver.OnUi(Sub()
                               ' Where drops any other databases the server lists. The three test
                               ' names must still appear in creation order.
                               Assert.Equal(dbs, main.Items.Cast(Of Object)().Select(Function(o) o.ToString()).Where(Function(n) dbs.Contains(n)))
                               Assert.Equal(dbs.Take(2), main.CheckedItems.Cast(Of Object)().Select(Function(o) o.ToString()))
                           End Sub)
        Finally
            AppDriver.CloseForm(form)
            DropDatabases(dbs)
            Directory.Delete(workDir, True)
        End Try
    End Sub

    <Fact>
    Public Sub BackupNowZipsTheBakIntoTheWorkingFolderAndAppliesRetention()
        Dim workDir = ResetWithSqlSettings()
        Dim dbs = CreateDatabases("bk")
        Dim db = dbs(0)
        ' Two earlier backups; with "keep last 2" only the newer one stays beside the new one.
        Dim older = Path.Combine(workDir, db & "_20200101_000000.zip")
        Dim newer = Path.Combine(workDir, db & "_20200102_000000.zip")
        File.WriteAllText(older, "old")
        File.WriteAllText(newer, "old")
        File.SetLastWriteTime(older, New Date(2020, 1, 1))
        File.SetLastWriteTime(newer, New Date(2020, 1, 2))
        ' A backup of another database whose name is this one's plus "_x" is not this one's to count.
        Dim otherDatabase = Path.Combine(workDir, db & "_x_20191231_000000.zip")
        File.WriteAllText(otherDatabase, "other")
        File.SetLastWriteTime(otherDatabase, New Date(2019, 12, 31))
        ' A limit of 1 is enough to check the single database.
        Dim form = StartSignedIn(maxDatabases:=1)
        Try
            AppDriver.InvokeAsync(form, "RefreshDbsAsync")
            AppDriver.OnUi(Sub()
                               Dim main = DirectCast(AppDriver.Control(form, "clbDatabases"), CheckedListBox)
                               main.SetItemChecked(main.Items.IndexOf(db), True)
                               DirectCast(AppDriver.Control(form, "chkZip"), CheckBox).Checked = True
                               DirectCast(AppDriver.Control(form, "chkDeleteBak"), CheckBox).Checked = True
                               ' Zip on, delete .bak on and retention 2 are all set before the
                               ' click, in the same UI call.
                               DirectCast(AppDriver.Control(form, "numRetention"), NumericUpDown).Value = 2
                               DirectCast(AppDriver.Control(form, "btnBackupNow"), Button).PerformClick()
                           End Sub)
            ' Waits for either outcome for up to 60 s, so a failure ends the wait early. The next
            ' assert then reports which outcome occurred.
            AppDriver.WaitUntil(Function() AppDriver.LogText(form).Contains("Backup DONE.") OrElse AppDriver.LogText(form).Contains("Backup FAILED"), 60000)
            Assert.Contains("Backup DONE.", AppDriver.LogText(form))

            Assert.True(File.Exists(otherDatabase))
            ' Sorting ordinally by name orders the files by their embedded timestamps. zips(0)
            ' should be the kept seeded file and zips(1) the new backup.
            Dim zips = Directory.GetFiles(workDir, db & "_2*.zip").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToList()
            Assert.Equal(2, zips.Count)
            Assert.Equal(Path.GetFileName(newer), zips(0))
            ' With chkDeleteBak set, no .bak should remain beside the zip.
            Assert.Empty(Directory.GetFiles(workDir, "*.bak"))
            Using z = IO.Compression.ZipFile.OpenRead(Path.Combine(workDir, zips(1)))
                Dim entry = z.Entries.Single()
                ' The single entry is named after the zip, with ".bak" in place of ".zip".
                Assert.Equal(Path.GetFileNameWithoutExtension(zips(1)) & ".bak", entry.Name)
                Using r As New StreamReader(entry.Open())
                    Assert.Contains("data of " & db, r.ReadToEnd())
                End Using
            End Using
            ' The private field is read on the UI thread through OnUi.
            Assert.Contains("Backup completed successfully.", CStr(AppDriver.OnUi(Function() AppDriver.GetField(form, "_lastBackupResultText"))))
        Finally
            AppDriver.CloseForm(form)
            DropDatabases(dbs)
            Directory.Delete(workDir, True)
        End Try
    End Sub

    <Fact>
    Public Sub TestSqlShowsTheFailureForAWrongPasswordAndOkForTheRightOne()
        Dim workDir = ResetWithSqlSettings()
        Dim form = StartSignedIn(maxDatabases:=1)
        Try
            Dim settings = AppDriver.OpenSettings(form)
            Dim status = AppDriver.Control(settings, "lblSettingsStatus")
            ' Clearing the status first stops the wait from accepting the previous call's text.
            ' The wait also requires btnTestSql to be enabled, so the next call doesn't click
            ' while a test is still running.
            Dim testWith = Function(password As String) As String
                               AppDriver.OnUi(Sub()
                                                  status.Text = ""
                                                  AppDriver.Control(settings, "txtSqlPass").Text = password
                                                  DirectCast(AppDriver.Control(settings, "btnTestSql"), Button).PerformClick()
                                              End Sub)
                               AppDriver.WaitUntil(Function() status.Text.StartsWith("SQL ") AndAlso AppDriver.Control(settings, "btnTestSql").Enabled)
                               Return AppDriver.OnUi(Function() status.Text)
                           End Function
            ' The wrong password comes first, so the later "SQL OK." shows that a failure does not
            ' carry over.
            Dim failure = testWith("wrong-pass")
            Assert.StartsWith("SQL FAILED: ", failure)
            Assert.Contains("Login failed", failure)
            Assert.Equal("SQL OK.", testWith("Stand-in-Pass1"))
        Finally
            AppDriver.CloseForm(form)
            Directory.Delete(workDir, True)
        End Try
    End Sub
End Class
