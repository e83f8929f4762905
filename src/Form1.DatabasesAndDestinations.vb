' Manages database selection and backup-destination checks for the main form, and measures Private
' FTP 1 quota use. A modal dialog built in code lists the online SQL Server databases returned by
' LoadDatabases and holds the user's checks to the plan's MaxDatabasesAllowed. On Apply it copies
' its order and checks back into clbDatabases. The selection handlers end by calling
' UpdateDbLimitLabel and SaveCheckedDatabasesToState, which stores the checked names in _uiState
' and writes them to disk. BuildEffectiveDestinationPlan turns the destination checkboxes into a
' plan that records, for each destination, whether it was selected, whether policy and settings
' let it run, and why not; the summary and message builders turn that plan into log lines and
' dialog text. The FTP helpers size the user's /backrig folder and compare it with the plan's
' gigabyte limit.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports Microsoft.Data.SqlClient

Partial Public Class Form1
    Inherits Form

    ' =========================================================
    ' Runtime / licensing state
    ' =========================================================

    Private Sub btnManageDatabases_Click(sender As Object, e As EventArgs)
        ' Unlicensed sessions get no dialog at all, so none of the limit logic below runs without
        ' a policy.
        If Not _isLicensed Then Exit Sub

        ' The Using block disposes the dialog and every control built below once ShowDialog
        ' returns, so the lambdas that capture them are only valid while the dialog is open.
        Using modalHost As New Form()
            modalHost.Text = "Manage Databases"
            modalHost.StartPosition = FormStartPosition.CenterParent
            modalHost.FormBorderStyle = FormBorderStyle.FixedDialog
            modalHost.MinimizeBox = False
            modalHost.MaximizeBox = False
            modalHost.ShowInTaskbar = False
            modalHost.AutoScaleMode = AutoScaleMode.Dpi
            modalHost.ClientSize = New System.Drawing.Size(620, 540)
            modalHost.MinimumSize = New System.Drawing.Size(680, 600)
            modalHost.Font = Me.Font
            modalHost.BackColor = System.Drawing.Color.FromArgb(241, 245, 249)

            Dim root As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 3,
                .Padding = New Padding(16)
            }
            root.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            root.RowStyles.Add(New RowStyle(SizeType.AutoSize))

            Dim lblStatus As New Label() With {
                .AutoSize = True,
                .ForeColor = System.Drawing.Color.FromArgb(71, 85, 105),
                .MaximumSize = New System.Drawing.Size(560, 0)
            }

            Dim lst As New CheckedListBox() With {
                .Dock = DockStyle.Fill,
                .IntegralHeight = False,
                .CheckOnClick = True,
                .BackColor = System.Drawing.Color.White,
                .BorderStyle = BorderStyle.FixedSingle
            }

            ' These locals are declared before any lambda is assigned so the lambdas can call one
            ' another through their shared closure, whatever order the assignments below run in.
            Dim maxSelection As Integer
            Dim UpdateModalSelectionCounter As Action
            Dim isLoadingDbList As Boolean
            Dim isHydratingDbSelection As Boolean
            Dim LoadModalDatabases As Action
            Dim UpdateModalSelectionButtons As Action
            Dim onModalItemCheck As ItemCheckEventHandler

            Dim bottomBar As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 2,
                .RowCount = 1
            }
            bottomBar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            bottomBar.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))

            Dim header As New Panel() With {
                .Dock = DockStyle.Top,
                .BackColor = System.Drawing.Color.White,
                .Padding = New Padding(18),
                .Margin = New Padding(0, 0, 0, 12)
            }

            Dim headerLayout As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 2,
                .BackColor = System.Drawing.Color.Transparent
            }
            Dim lblTitle As New Label() With {
                .AutoSize = True,
                .Font = New System.Drawing.Font("Segoe UI Semibold", 17.0F, System.Drawing.FontStyle.Bold),
                .ForeColor = System.Drawing.Color.FromArgb(15, 23, 42),
                .Text = "Manage Databases"
            }
            Dim lblSubtitle As New Label() With {
                .AutoSize = True,
                .MaximumSize = New System.Drawing.Size(560, 0),
                .ForeColor = System.Drawing.Color.FromArgb(100, 116, 139),
                .Text = "Review the available SQL databases, refresh the list, and keep your selection within the allowed plan limit."
            }
            headerLayout.Controls.Add(lblTitle, 0, 0)
            headerLayout.Controls.Add(lblSubtitle, 0, 1)
            header.Controls.Add(headerLayout)

            Dim content As New Panel() With {
                .Dock = DockStyle.Fill,
                .BackColor = System.Drawing.Color.White,
                .Padding = New Padding(18)
            }

            Dim contentLayout As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 2,
                .BackColor = System.Drawing.Color.Transparent
            }
            contentLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            contentLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            contentLayout.Controls.Add(lblStatus, 0, 0)
            contentLayout.Controls.Add(lst, 0, 1)
            content.Controls.Add(contentLayout)

            Dim leftActions As New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.LeftToRight,
                .WrapContents = False,
                .BackColor = System.Drawing.Color.Transparent
            }
            Dim btnRefresh As New Button() With {.Text = "Refresh DBs", .Width = 124, .Height = 40}
            Dim btnSelectAll As New Button() With {.Text = "Select All", .Width = 112, .Height = 40}
            Dim btnSelectNone As New Button() With {.Text = "Select None", .Width = 112, .Height = 40}
            leftActions.Controls.Add(btnRefresh)
            leftActions.Controls.Add(btnSelectAll)
            leftActions.Controls.Add(btnSelectNone)

            Dim rightActions As New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.RightToLeft,
                .WrapContents = False,
                .BackColor = System.Drawing.Color.Transparent
            }
            Dim btnApply As New Button() With {.Text = "Apply", .Width = 112, .Height = 40}
            Dim btnCancel As New Button() With {.Text = "Cancel", .Width = 112, .Height = 40}
            rightActions.Controls.Add(btnApply)
            rightActions.Controls.Add(btnCancel)

            For Each modalButton In New Button() {btnRefresh, btnSelectAll, btnSelectNone, btnApply, btnCancel}
                modalButton.FlatStyle = FlatStyle.Flat
                modalButton.Cursor = Cursors.Hand
                modalButton.FlatAppearance.BorderSize = 1
                modalButton.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(203, 213, 225)
                modalButton.BackColor = System.Drawing.Color.White
                modalButton.ForeColor = System.Drawing.Color.FromArgb(15, 23, 42)
            Next
            btnApply.BackColor = System.Drawing.Color.FromArgb(79, 70, 229)
            btnApply.ForeColor = System.Drawing.Color.White
            btnApply.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(79, 70, 229)
            btnApply.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(67, 56, 202)
            btnApply.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(55, 48, 163)

            root.Controls.Add(header, 0, 0)
            root.Controls.Add(content, 0, 1)
            bottomBar.Controls.Add(leftActions, 0, 0)
            bottomBar.Controls.Add(rightActions, 1, 0)
            root.Controls.Add(bottomBar, 0, 2)

            modalHost.Controls.Add(root)

            ' A negative plan value is clamped to zero, and with a limit of zero no database can
            ' be checked in this dialog.
            maxSelection = Math.Max(0, _policy.MaxDatabasesAllowed)
            isHydratingDbSelection = False
            isLoadingDbList = False

            ' Shows list size, checked count and limit; for example 12 loaded with 2 checked on a
            ' 3-database plan gives "Available: 12 | Selected: 2 of 3 allowed."
            UpdateModalSelectionCounter =
                Sub()
                    lblStatus.Text = $"Available: {lst.Items.Count} | Selected: {lst.CheckedItems.Count} of {maxSelection} allowed."
                End Sub

            ' Every button except Cancel is disabled while a load is running, and Select None only
            ' becomes available once something is checked.
            UpdateModalSelectionButtons =
                Sub()
                    btnRefresh.Enabled = Not isLoadingDbList
                    btnSelectAll.Enabled = Not isLoadingDbList AndAlso lst.Items.Count > 0
                    btnSelectNone.Enabled = Not isLoadingDbList AndAlso lst.CheckedItems.Count > 0
                    btnApply.Enabled = Not isLoadingDbList
                End Sub

            ' Reloads the database list in place while keeping the current checks where those
            ' names still exist. It runs when the dialog is first shown and again from Refresh.
            ' The query runs synchronously on the UI thread, so the dialog does not respond to
            ' input until it finishes.
            LoadModalDatabases =
                Sub()
                    ' Re-entry guard, so a second Refresh during a load is ignored instead of
                    ' rebuilding the list twice.
                    If isLoadingDbList Then Return
                    isLoadingDbList = True
                    UpdateModalSelectionButtons()
                    lblStatus.Text = "Loading databases..."
                    ' Forces the label to repaint now, because the blocking query below would
                    ' otherwise keep "Loading databases..." from ever appearing.
                    lblStatus.Refresh()

                    Try
                        ' On the first load the modal list is still empty, so the checks come from
                        ' the main list; later refreshes keep whatever the user has checked in the
                        ' dialog.
                        Dim checkedSource As CheckedListBox = If(lst.Items.Count > 0, lst, clbDatabases)
                        Dim keepChecked As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                        For Each checkedItem In checkedSource.CheckedItems
                            keepChecked.Add(checkedItem.ToString())
                        Next

                        ' Any connection or query failure is thrown from here and lands in the
                        ' Catch below before the list is touched, so the previous items and checks
                        ' remain on screen.
                        Dim loadedDatabases = Me.LoadDatabases()

                        ' The limit handler is detached and the hydrating flag set while items are
                        ' re-added checked, so the programmatic checks neither trip the limit
                        ' message nor queue counter updates. On the first load the handler is not
                        ' yet attached, and this RemoveHandler has nothing to remove.
                        RemoveHandler lst.ItemCheck, onModalItemCheck
                        isHydratingDbSelection = True
                        lst.BeginUpdate()
                        Try
                            lst.Items.Clear()
                            Dim checkedTotal As Integer = 0
                            For Each dbName In loadedDatabases
                                ' The cap is applied again here because the kept names may exceed
                                ' the limit. With maxSelection 2, keepChecked {a, b, c} and loaded
                                ' [a, b, c, d], a and b are checked and c and d are not.
                                Dim shouldCheck = keepChecked.Contains(dbName) AndAlso checkedTotal < maxSelection
                                lst.Items.Add(dbName, shouldCheck)
                                If shouldCheck Then checkedTotal += 1
                            Next
                        Finally
                            lst.EndUpdate()
                            isHydratingDbSelection = False
                            ' Attaching the handler in Finally means the limit check only becomes
                            ' active after the first load, and it is restored even if adding items
                            ' fails.
                            AddHandler lst.ItemCheck, onModalItemCheck
                        End Try

                        ' The flag is cleared before the counter and the buttons are refreshed, so
                        ' the buttons read the final state.
                        isLoadingDbList = False
                        UpdateModalSelectionCounter()
                    Catch ex As Exception
                        isLoadingDbList = False
                        ' The error replaces the status text, and the buttons are re-enabled below
                        ' so the user can retry with Refresh.
                        lblStatus.Text = "Could not load databases: " & ex.Message
                    End Try

                    UpdateModalSelectionButtons()
                End Sub

            ' Loading is deferred to Shown so the dialog is already visible while the blocking
            ' query runs.
            AddHandler modalHost.Shown, Sub(sender2, e2)
                                            LoadModalDatabases()
                                        End Sub

            ' Returns the checked names as a case-insensitive set, to be matched against item text
            ' when the main list is rebuilt.
            Dim GetModalSelectedDatabases As Func(Of HashSet(Of String)) =
                Function()
                    Return New HashSet(Of String)(
                        lst.CheckedItems.Cast(Of Object)().Select(Function(item) item.ToString()),
                        StringComparer.OrdinalIgnoreCase
                    )
                End Function

            ' Enforces the plan limit in the dialog. ItemCheck fires before CheckedItems reflects
            ' the change, so currentCount is the count before this click.
            onModalItemCheck =
                Sub(sender2 As Object, e2 As ItemCheckEventArgs)
                    If Not _isLicensed Then Return
                    ' Skipped during a reload, when checks are being restored programmatically and
                    ' have already been capped.
                    If isHydratingDbSelection Then Return

                    Dim currentCount As Integer = lst.CheckedItems.Count

                    ' Only a real transition to Checked is refused, and only when the list is
                    ' already full. With a limit of 3 and 3 checked, a fourth check is reverted,
                    ' while unchecking is always allowed.
                    If e2.NewValue = CheckState.Checked AndAlso e2.CurrentValue <> CheckState.Checked AndAlso currentCount >= maxSelection Then
                        ' Setting NewValue back to CurrentValue cancels the change before the list
                        ' applies it.
                        e2.NewValue = e2.CurrentValue
                        lblStatus.Text = "You can select maximum " & maxSelection & " database(s) on this plan."
                        Return
                    End If

                    ' Posted with BeginInvoke so the counter and buttons read CheckedItems after
                    ' the list has applied the new check state.
                    modalHost.BeginInvoke(New Action(Sub()
                                                         UpdateModalSelectionCounter()
                                                         UpdateModalSelectionButtons()
                                                     End Sub))
                End Sub

            ' Rebuilds clbDatabases from a name order and a selection set, applying the same cap
            ' as the modal load. It then refreshes the limit label and writes the checked names to
            ' saved state.
            Dim SyncModalStateToMainUi As Action(Of IEnumerable(Of String), HashSet(Of String)) =
                Sub(orderedNames As IEnumerable(Of String), selectedNames As HashSet(Of String))
                    clbDatabases.BeginUpdate()
                    Try
                        clbDatabases.Items.Clear()
                        Dim syncedCount As Integer = 0
                        ' Names are added in the order given, and only the first maxSelection
                        ' matches in that order stay checked; later matches are added unchecked.
                        For Each dbName In orderedNames
                            Dim shouldCheck = selectedNames.Contains(dbName) AndAlso syncedCount < maxSelection
                            clbDatabases.Items.Add(dbName, shouldCheck)
                            If shouldCheck Then syncedCount += 1
                        Next
                    Finally
                        clbDatabases.EndUpdate()
                    End Try

                    UpdateDbLimitLabel()
                    SaveCheckedDatabasesToState()
                End Sub

            ' Each SetItemChecked goes through onModalItemCheck. The loop checks
            ' CheckedItems.Count first, so with a limit of 3 and 1 already checked, it stops after
            ' two more checks.
            AddHandler btnSelectAll.Click, Sub(sender2, e2)
                                               If Not _isLicensed Then Return
                                               If isLoadingDbList Then Return

                                               For i = 0 To lst.Items.Count - 1
                                                   If lst.CheckedItems.Count >= maxSelection Then Exit For
                                                   lst.SetItemChecked(i, True)
                                               Next

                                               UpdateModalSelectionCounter()
                                               UpdateModalSelectionButtons()
                                           End Sub

            ' Unchecking has no licence or loading guard, since it can never exceed the limit.
            AddHandler btnSelectNone.Click, Sub(sender2, e2)
                                                For i = 0 To lst.Items.Count - 1
                                                    lst.SetItemChecked(i, False)
                                                Next

                                                UpdateModalSelectionCounter()
                                                UpdateModalSelectionButtons()
                                            End Sub

            AddHandler btnRefresh.Click, Sub(sender2, e2)
                                             LoadModalDatabases()
                                         End Sub

            AddHandler btnApply.Click, Sub(sender2, e2)
                                           ' An empty list, for example after a failed first load,
                                           ' leaves the main list and saved state untouched, but
                                           ' the dialog still closes as OK.
                                           If lst.Items.Count > 0 Then
                                               Dim modalOrderedNames As New List(Of String)()
                                               For Each modalItem In lst.Items
                                                   modalOrderedNames.Add(modalItem.ToString())
                                               Next
                                               ' The main list takes both the modal order and the
                                               ' modal checks, so a refresh inside the dialog also
                                               ' updates which databases the main form lists.
                                               SyncModalStateToMainUi(modalOrderedNames, GetModalSelectedDatabases())
                                           End If

                                           modalHost.DialogResult = DialogResult.OK
                                           modalHost.Close()
                                       End Sub

            AddHandler btnCancel.Click, Sub(sender2, e2)
                                            modalHost.DialogResult = DialogResult.Cancel
                                            modalHost.Close()
                                        End Sub

            ' Before the dialog opens, the main list is rebuilt from its own items and checks.
            ' This trims its checks to the current limit and saves them, even if the dialog is
            ' later cancelled.
            Dim checkedNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each selectedItem In clbDatabases.CheckedItems
                checkedNames.Add(selectedItem.ToString())
            Next

            Dim mainOrderedNames As New List(Of String)()
            For Each item In clbDatabases.Items
                mainOrderedNames.Add(item.ToString())
            Next

            SyncModalStateToMainUi(mainOrderedNames, checkedNames)

            ' Blocks until Apply or Cancel sets DialogResult and closes the dialog; Cancel leaves
            ' the main list as it was after the sync above.
            modalHost.ShowDialog(Me)
        End Using
    End Sub


    ''' <summary>
    ''' The list is cleared and the empty-state view refreshed before the confirmation line is
    ''' logged, so the log then holds only that one entry.
    ''' </summary>
    Private Sub btnClearLog_Click(sender As Object, e As EventArgs)
        lstLog.Items.Clear()
        Me.UpdateActivityEmptyState()
        AppendLog("Recent activity cleared.")
    End Sub

    ''' <summary>
    ''' Lists the names of the server's online databases except tempdb, sorted by name. It throws
    ''' when no server is configured or when connecting or querying fails, and callers such as
    ''' LoadModalDatabases report the message.
    ''' </summary>
    Private Function LoadDatabases() As List(Of String)
        Dim dbs As New List(Of String)

        If String.IsNullOrWhiteSpace(_settings.SqlServer) Then
            Throw New Exception("SQL Server is not set. Open Settings.")
        End If

        ' Opens a new connection for each call, built from the current settings by
        ' BackrigCore.BuildSqlMasterConnStr; it is closed when the Using block ends.
        Using cn As New SqlConnection(BackrigCore.BuildSqlMasterConnStr(_settings))
            cn.Open()

            Dim sql = "
SELECT name
FROM sys.databases
WHERE state_desc='ONLINE'
  AND name NOT IN ('tempdb')
ORDER BY name;"

            Using cmd As New SqlCommand(sql, cn)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        ' sys.databases names are non-null, so GetString(0) can read the first
                        ' column directly.
                        dbs.Add(rd.GetString(0))
                    End While
                End Using
            End Using
        End Using

        Return dbs
    End Function

    ''' <summary>
    ''' Checks items from the top of clbDatabases until the plan limit is reached. Items already
    ''' checked count toward the limit, so the loop stops once CountChecked reaches it.
    ''' </summary>
    Private Sub btnSelectAll_Click(sender As Object, e As EventArgs) Handles btnSelectAll.Click
        If Not _isLicensed Then Exit Sub

        Dim maxAllowed = Math.Max(0, _policy.MaxDatabasesAllowed)

        For i = 0 To clbDatabases.Items.Count - 1
            If CountChecked() >= maxAllowed Then Exit For
            clbDatabases.SetItemChecked(i, True)
        Next

        UpdateDbLimitLabel()
        SaveCheckedDatabasesToState()
    End Sub

    ''' <summary>
    ''' Clears every check without a licence guard, then refreshes the label and saved state the
    ''' same way Select All does.
    ''' </summary>
    Private Sub btnSelectNone_Click(sender As Object, e As EventArgs) Handles btnSelectNone.Click
        For i = 0 To clbDatabases.Items.Count - 1
            clbDatabases.SetItemChecked(i, False)
        Next
        UpdateDbLimitLabel()
        SaveCheckedDatabasesToState()
    End Sub

    ''' <summary>
    ''' Hard limit: prevent checking more items than allowed.
    ''' </summary>
    Private Sub clbDatabases_ItemCheck(sender As Object, e As ItemCheckEventArgs)
        If Not _isLicensed Then Exit Sub

        ' The limit is clamped to zero, as in the dialog, so a negative plan value blocks every
        ' check.
        Dim maxAllowed = Math.Max(0, _policy.MaxDatabasesAllowed)
        Dim currentChecked = CountChecked()

        ' Predict the new total after ItemCheck is applied
        Dim newTotal = currentChecked
        If e.NewValue = CheckState.Checked Then
            newTotal = currentChecked + 1
        ElseIf e.NewValue = CheckState.Unchecked Then
            newTotal = Math.Max(0, currentChecked - 1)
        End If

        ' With maxAllowed 3 and 3 checked, a new check predicts 4, so NewValue is forced back to
        ' Unchecked and a limit message is logged.
        If e.NewValue = CheckState.Checked AndAlso newTotal > maxAllowed Then
            e.NewValue = CheckState.Unchecked
            TryBeginInvoke(New Action(Sub()
                                          AppendLog("You can select maximum " & maxAllowed & " database(s) on this plan.")
                                      End Sub))
        End If

        ' These calls go through TryBeginInvoke rather than running inline, because inside
        ' ItemCheck CheckedItems still holds the old state. This runs for refused checks too, so
        ' the label always resyncs.
        TryBeginInvoke(New Action(Sub()
                                      UpdateDbLimitLabel()
                                      SaveCheckedDatabasesToState()
                                  End Sub))
    End Sub

    Private Function CountChecked() As Integer
        Return clbDatabases.CheckedItems.Count
    End Function

    ''' <summary>
    ''' Unlicensed sessions show a placeholder and zero instead of plan numbers. The database and
    ''' quota summaries are refreshed on every call so they stay in step with the label.
    ''' </summary>
    Private Sub UpdateDbLimitLabel()
        If Not _isLicensed Then
            lblDbLimit.Text = "Allowed DBs: - | Selected: 0"
        Else
            lblDbLimit.Text = $"Allowed DBs: {_policy.MaxDatabasesAllowed} | Selected: {CountChecked()}"
        End If
        RefreshDatabaseSummary()
        RefreshPlanQuotaSummary()
    End Sub

    ''' <summary>
    ''' Re-applies saved checks after clbDatabases has been filled, walking the list top to bottom
    ''' and stopping once the plan limit is reached. It only adds checks and never unchecks. It does
    ''' nothing when there is no saved state, no items or no licence.
    ''' </summary>
    Private Sub RestoreCheckedDatabasesAfterDbLoad()
        If _uiState Is Nothing Then Exit Sub
        If _uiState.CheckedDatabases Is Nothing Then Exit Sub
        If clbDatabases.Items.Count = 0 Then Exit Sub
        If Not _isLicensed Then Exit Sub

        Dim maxAllowed = Math.Max(0, _policy.MaxDatabasesAllowed)
        Dim restoredCount As Integer = 0

        For i = 0 To clbDatabases.Items.Count - 1
            Dim dbName = clbDatabases.Items(i).ToString()

            If _uiState.CheckedDatabases.Contains(dbName) Then
                If restoredCount >= maxAllowed Then Exit For

                clbDatabases.SetItemChecked(i, True)
                restoredCount += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Replaces the saved list with exactly the current checks and writes it to disk. It creates
    ''' the state object first if none exists, so callers can save before any state was loaded.
    ''' </summary>
    Private Sub SaveCheckedDatabasesToState()
        If _uiState Is Nothing Then
            _uiState = New MainUiState()
        End If

        _uiState.CheckedDatabases.Clear()
        For Each selectedItem In clbDatabases.CheckedItems
            _uiState.CheckedDatabases.Add(selectedItem.ToString())
        Next

        SaveMainUiStateToDisk()
        RefreshDatabaseSummary()
    End Sub

    ''' <summary>
    ''' Returns the checked names in list order, as a new list that callers can change freely.
    ''' </summary>
    Private Function GetSelectedDatabaseNames() As List(Of String)
        Dim selected As New List(Of String)()
        For Each item In clbDatabases.CheckedItems
            selected.Add(item.ToString())
        Next
        Return selected
    End Function

    ''' <summary>
    ''' Trims each configured folder, drops blanks and removes duplicates case-insensitively,
    ''' keeping the first spelling and the original order. For example [" C:\A ", "c:\a", ""]
    ''' becomes ["C:\A"]. Missing settings give an empty list.
    ''' </summary>
    Private Function GetConfiguredFolderBackupSources() As List(Of String)
        Dim result As New List(Of String)()
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If _settings Is Nothing OrElse _settings.FolderBackupFolders Is Nothing Then
            Return result
        End If

        For Each folderPath In _settings.FolderBackupFolders
            Dim normalized = If(folderPath, "").Trim()
            If normalized = "" Then Continue For
            If seen.Add(normalized) Then
                result.Add(normalized)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Folder backup runs only when settings enable it, the policy allows it and at least one
    ''' folder survives GetConfiguredFolderBackupSources; a missing settings or policy object counts
    ''' as not allowed.
    ''' </summary>
    Private Function ShouldRunFolderBackupNow(configuredFolders As List(Of String)) As Boolean
        Return _settings IsNot Nothing _
            AndAlso _settings.FolderBackupEnabled _
            AndAlso _policy IsNot Nothing _
            AndAlso _policy.AllowFolderBackup _
            AndAlso configuredFolders IsNot Nothing _
            AndAlso configuredFolders.Count > 0
    End Function

    ''' <summary>
    ''' Automatic runs need everything a manual run needs plus FolderBackupIncludeInAuto.
    ''' </summary>
    Private Function ShouldRunFolderBackupInAuto(configuredFolders As List(Of String)) As Boolean
        Return ShouldRunFolderBackupNow(configuredFolders) AndAlso _settings.FolderBackupIncludeInAuto
    End Function

    ''' <summary>
    ''' Picks the hint shown when a run has nothing to back up. The checks are ordered from plan
    ''' restriction, to the disabled setting, to no folders, so the first reason that applies is
    ''' reported. If databases were selected, none of these hints fit and a generic message is
    ''' returned.
    ''' </summary>
    Private Function BuildNoBackupSourceMessage(selectedDatabases As List(Of String), configuredFolderSources As List(Of String)) As String
        If selectedDatabases IsNot Nothing AndAlso selectedDatabases.Count > 0 Then
            Return "No runnable backup source was found."
        End If

        If _policy Is Nothing OrElse Not _policy.AllowFolderBackup Then
            Return "Select at least one database. Folder Backup is available on the Business plan."
        End If

        If _settings Is Nothing OrElse Not _settings.FolderBackupEnabled Then
            Return "Select at least one database or enable Folder Backup in Settings."
        End If

        If configuredFolderSources Is Nothing OrElse configuredFolderSources.Count = 0 Then
            Return "Select at least one database or add a folder in Settings > Folder Backup."
        End If

        Return "Select at least one database or review the Folder Backup settings."
    End Function

    ''' <summary>
    ''' Builds the destination plan from the four checkboxes. Each selected destination goes through
    ''' its gates in order and stops at the first failure, which adds exactly one issue, so a
    ''' destination is marked Effective only when every gate passes. Unselected destinations add no
    ''' issue and stay not effective.
    ''' </summary>
    Private Function BuildEffectiveDestinationPlan() As EffectiveDestinationPlan
        Dim plan As New EffectiveDestinationPlan() With {
            .SelectedLocal = chkDestLocal.Checked,
            .SelectedProgramFtp = chkDestProgramFtp.Checked,
            .SelectedUserFtp = chkDestUserFtp.Checked,
            .SelectedGoogleDrive = chkDestGoogleDrive.Checked
        }

        If plan.SelectedLocal Then
            If _policy Is Nothing OrElse Not _policy.AllowLocalFolder Then
                plan.Issues.Add("Local folder is selected but your subscription does not allow local backups.")
            ElseIf String.IsNullOrWhiteSpace(_settings.LocalFolder) Then
                plan.Issues.Add("Local folder is selected but no local folder is configured in Settings.")
            Else
                Dim failureReason As String = ""
                ' The local check actually creates the folder and writes a probe file, so it has
                ' disk side effects and can fail on permissions or on an unreachable path.
                If Not TryEnsureWritableFolder(_settings.LocalFolder, failureReason) Then
                    plan.Issues.Add("Local folder is selected but the configured local folder is not writable.")
                Else
                    plan.EffectiveLocal = True
                End If
            End If
        End If

        If plan.SelectedProgramFtp Then
            ' The stored password is unprotected before the policy check, so the
            ' missing-or-invalid test below treats a password that cannot be unprotected the same
            ' as a blank one.
            Dim progPass = BackrigCore.UnprotectToString(_settings.ProgramFtpPassProtected)
            If _policy Is Nothing OrElse Not _policy.AllowProgramFtp Then
                plan.Issues.Add("Private FTP 1 is selected but your subscription does not allow Private FTP 1.")
            ElseIf Not _settings.ProgramFtpEnabled Then
                plan.Issues.Add("Private FTP 1 is selected but Private FTP 1 is disabled in Settings.")
            ElseIf String.IsNullOrWhiteSpace(_settings.ProgramFtpHost) Then
                plan.Issues.Add("Private FTP 1 is selected but the Private FTP 1 host is missing in Settings.")
            ElseIf String.IsNullOrWhiteSpace(_settings.ProgramFtpUser) Then
                plan.Issues.Add("Private FTP 1 is selected but the Private FTP 1 username is missing in Settings.")
            ElseIf String.IsNullOrWhiteSpace(progPass) Then
                plan.Issues.Add("Private FTP 1 is selected but the Private FTP 1 password is missing or invalid.")
            ElseIf _currentUserId <= 0 Then
                plan.Issues.Add("Private FTP 1 is selected but the current user id is invalid, so the remote path cannot be built.")
            Else
                plan.EffectiveProgramFtp = True
            End If
        End If

        If plan.SelectedUserFtp Then
            Dim userPass = BackrigCore.UnprotectToString(_settings.UserFtpPassProtected)
            If _policy Is Nothing OrElse Not _policy.AllowUserFtp Then
                plan.Issues.Add("Private FTP 2 is selected but your subscription does not allow Private FTP 2.")
            ElseIf Not _settings.UserFtpEnabled Then
                plan.Issues.Add("Private FTP 2 is selected but Private FTP 2 is disabled in Settings.")
            ElseIf String.IsNullOrWhiteSpace(_settings.UserFtpHost) Then
                plan.Issues.Add("Private FTP 2 is selected but the Private FTP 2 host is missing in Settings.")
            ElseIf String.IsNullOrWhiteSpace(_settings.UserFtpUser) Then
                plan.Issues.Add("Private FTP 2 is selected but the Private FTP 2 username is missing in Settings.")
            ElseIf String.IsNullOrWhiteSpace(userPass) Then
                plan.Issues.Add("Private FTP 2 is selected but the Private FTP 2 password is missing or invalid.")
            Else
                plan.EffectiveUserFtp = True
            End If
        End If

        If plan.SelectedGoogleDrive Then
            Dim googleSecret = BackrigCore.UnprotectToString(_settings.GoogleClientSecretProtected)
            ' Only the presence of a token in the store is checked here, not whether Google still
            ' accepts it.
            Dim googleTokenOk = BackrigCore.IsGoogleTokenPresent(BackrigCore.GetTokenStorePath())
            If _policy Is Nothing OrElse Not _policy.AllowGoogleDrive Then
                plan.Issues.Add("Google Drive is selected but your subscription does not allow Google Drive.")
            ElseIf Not _settings.GoogleEnabled Then
                plan.Issues.Add("Google Drive is selected but Google Drive is disabled in Settings.")
            ElseIf String.IsNullOrWhiteSpace(_settings.GoogleClientId) OrElse String.IsNullOrWhiteSpace(googleSecret) Then
                plan.Issues.Add("Google Drive is selected but the Google OAuth client settings are missing or invalid.")
            ElseIf Not googleTokenOk Then
                plan.Issues.Add("Google Drive is selected but the Google token store is missing or empty. Please sign in to Google again.")
            Else
                plan.EffectiveGoogleDrive = True
            End If
        End If

        Return plan
    End Function

    ''' <summary>
    ''' Probes writability by creating the folder, writing a uniquely named temp file and deleting
    ''' it. Any exception returns False with its message in failureReason; the GUID in "N" format
    ''' keeps concurrent probes from colliding.
    ''' </summary>
    Private Function TryEnsureWritableFolder(folderPath As String, ByRef failureReason As String) As Boolean
        failureReason = ""

        Try
            Directory.CreateDirectory(folderPath)

            Dim probePath = Path.Combine(folderPath, ".backrig_write_test_" & Guid.NewGuid().ToString("N") & ".tmp")
            File.WriteAllText(probePath, "ok", Encoding.UTF8)
            File.Delete(probePath)

            Return True
        Catch ex As Exception
            failureReason = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists enabled destinations in a fixed order joined by commas, for example Local and Google
    ''' Drive give "Local, Google Drive"; nothing enabled gives "None".
    ''' </summary>
    Private Function BuildDestinationSummary(localEnabled As Boolean, progEnabled As Boolean, userEnabled As Boolean, googleEnabled As Boolean) As String
        Dim items As New List(Of String)()
        If localEnabled Then items.Add("Local")
        If progEnabled Then items.Add("Private FTP 1")
        If userEnabled Then items.Add("Private FTP 2")
        If googleEnabled Then items.Add("Google Drive")
        If items.Count = 0 Then Return "None"
        Return String.Join(", ", items)
    End Function

    ''' <summary>
    ''' Describes what the user ticked, whereas GetEffectiveDestinationSummary describes what passed
    ''' validation; the log compares the two.
    ''' </summary>
    Private Function GetSelectedDestinationSummary(plan As EffectiveDestinationPlan) As String
        Return BuildDestinationSummary(plan.SelectedLocal, plan.SelectedProgramFtp, plan.SelectedUserFtp, plan.SelectedGoogleDrive)
    End Function

    Private Function GetEffectiveDestinationSummary(plan As EffectiveDestinationPlan) As String
        Return BuildDestinationSummary(plan.EffectiveLocal, plan.EffectiveProgramFtp, plan.EffectiveUserFtp, plan.EffectiveGoogleDrive)
    End Function

    ''' <summary>
    ''' Always logs the selected-versus-effective line, then adds one "Destination issue" line for
    ''' each issue when includeIssues is set.
    ''' </summary>
    Private Sub AppendDestinationValidationSummary(plan As EffectiveDestinationPlan, prefix As String, includeIssues As Boolean)
        AppendLog($"{prefix}. Selected: {GetSelectedDestinationSummary(plan)}. Effective: {GetEffectiveDestinationSummary(plan)}.")
        If includeIssues AndAlso plan IsNot Nothing AndAlso plan.Issues.Count > 0 Then
            For Each issue In plan.Issues
                AppendLog("Destination issue: " & issue)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The issue block is only appended when the plan has issues. TrimEnd removes the newline left
    ''' by the last AppendLine, so the dialog text ends on the final issue.
    ''' </summary>
    Private Function BuildNoValidDestinationMessage(plan As EffectiveDestinationPlan) As String
        Dim sb As New StringBuilder()
        sb.Append("No valid backup destination is available. Please enable and configure at least one destination before running backup.")

        If plan IsNot Nothing AndAlso plan.Issues.Count > 0 Then
            sb.AppendLine()
            sb.AppendLine()
            sb.AppendLine("Selected destinations: " & GetSelectedDestinationSummary(plan))
            sb.AppendLine("Issues:")
            For Each issue In plan.Issues
                sb.AppendLine("- " & issue)
            Next
        End If

        Return sb.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Builds the quota context for one run. When the destination is unticked, disabled, not
    ''' allowed or has no positive limit, the context comes back with Enabled False and its byte
    ''' fields left at their defaults, and no FTP scan is made.
    ''' </summary>
    Private Function CreateProgramFtpQuotaContext(destProgFtp As Boolean) As ProgramFtpQuotaContext
        Dim ctx As New ProgramFtpQuotaContext()

        ctx.Enabled = destProgFtp AndAlso
            _settings.ProgramFtpEnabled AndAlso
            _policy.AllowProgramFtp AndAlso
            _policy.ProgramFtpMaxGB > 0

        If Not ctx.Enabled Then Return ctx

        ' Converts gigabytes to bytes using 1024-based units in Long arithmetic; 5 GB gives
        ' 5,368,709,120 bytes.
        ctx.LimitBytes = _policy.ProgramFtpMaxGB * 1024L * 1024L * 1024L

        ' This scans the FTP folder over the network, so creating an enabled context costs a
        ' remote call, and any failure there propagates to the caller.
        ctx.UsedBytes = GetProgramFtpUsedBytes(_settings, _currentUserId)
        ' Remaining space is clamped at zero when usage already exceeds the limit; 6 GB used
        ' against 5 GB gives 0 rather than a negative number.
        ctx.RemainingBytes = Math.Max(0L, ctx.LimitBytes - ctx.UsedBytes)

        UpdateProgFtpQuotaUi(ctx.UsedBytes, ctx.LimitBytes)

        Return ctx
    End Function

    ''' <summary>Bytes stored on Private FTP 1 under /backrig/(user id).</summary>
    Private Shared Function GetProgramFtpUsedBytes(settings As AppSettings, userId As Integer) As Long
        ' The user id passes through SanitizeFolderName before being placed under /backrig/, the
        ' same folder the destination check requires a positive id for.
        Dim userFolder = "/backrig/" & SanitizeFolderName(userId.ToString())
        Return BackrigCore.FtpGetFolderSizeBytes(
                settings.ProgramFtpHost,
                settings.ProgramFtpUser,
                BackrigCore.UnprotectToString(settings.ProgramFtpPassProtected),
                settings.ProgramFtpUseSsl,
                userFolder)
    End Function

    ''' <summary>
    ''' Private FTP 1 usage of /backrig/(user id) against the plan's ProgramFtpMaxGB. Uploads count
    ''' as paused once usage reaches the limit, when pauseUploadsAtLimit is set. Never throws: a
    ''' failed scan comes back with Success False and the reason in ErrorMessage.
    ''' </summary>
    Private Shared Function ComputeProgramFtpUsageSafe(policy As ApiPolicy, settings As AppSettings, userId As Integer, pauseUploadsAtLimit As Boolean) As ProgramFtpUsageScanResult
        ' Unlike CreateProgramFtpQuotaContext, this catches every exception, so the caller
        ' receives a result object even when the scan fails.
        Dim result As New ProgramFtpUsageScanResult()
        Try
            result.LimitBytes = policy.ProgramFtpMaxGB * 1024L * 1024L * 1024L
            result.TotalBytes = GetProgramFtpUsedBytes(settings, userId)
            result.ProgramFolderFound = True
            result.HasData = True
            result.Success = True
            ' The percentage is only computed for a positive limit; 2.5 GB used of 5 GB gives
            ' 50.0, and with a zero limit UsedPercent keeps its default and uploads are never
            ' paused.
            If result.LimitBytes > 0 Then result.UsedPercent = result.TotalBytes * 100.0 / result.LimitBytes
            result.UploadsPaused = pauseUploadsAtLimit AndAlso result.LimitBytes > 0 AndAlso result.TotalBytes >= result.LimitBytes
            If result.UploadsPaused Then result.Warning = "quota limit reached; uploads are paused until space is freed."
        Catch ex As Exception
            result.Success = False
            result.ErrorMessage = "Unable to retrieve Private FTP 1 usage: " & ex.Message
        End Try
        Return result
    End Function

End Class
