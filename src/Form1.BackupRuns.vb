' Runs database and folder backups, either from the Backup Now button or from a timer tick, and
' also posts run records to a backup history API. Both entry points follow the same order. They
' check the license and backup sources, build a destination plan, and keep only the effective
' destinations. They set _isBackupRunning with Interlocked, run the database pipeline on a
' thread-pool task, then run the folder pipeline. The database pipeline hands its exception back
' as a value, and the caller rethrows it so one Catch block handles every failure. A folder
' failure fails the whole run only when no database was selected; otherwise it only downgrades the
' result to warnings.
Imports System.Net.Http
Imports System.Text.Json
Imports System.Threading
Imports BackRig.BackrigCore

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Async Sub event handler. Every early return below happens before SetBusy and the running
    ''' flag are touched, so a blocked click leaves the form idle. Failures inside the Try are
    ''' reported in a message box.
    ''' </summary>
    Private Async Sub btnBackupNow_Click(sender As Object, e As EventArgs) Handles btnBackupNow.Click
        ' An unlicensed click returns silently, with no log entry or dialog.
        If Not _isLicensed Then Return

        Dim dbs = GetSelectedDatabaseNames()
        Dim folderSources = GetConfiguredFolderBackupSources()
        ' Folder sources can exist while ShouldRunFolderBackupNow is False. In that case, with no
        ' databases selected, the run is blocked as if nothing were configured.
        Dim shouldRunFolderBackup = ShouldRunFolderBackupNow(folderSources)
        If dbs.Count = 0 AndAlso Not shouldRunFolderBackup Then
            Dim message = BuildNoBackupSourceMessage(dbs, folderSources)
            SetLastBackupResult("Blocked: no database or folder backup source is configured.")
            MessageBox.Show(Me, message, "No selection", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The plan separates destinations the user ticked (HasAnySelected) from those that also
        ' pass validation (HasAnyEffective). Each case gets its own block below.
        Dim destinationPlan = BuildEffectiveDestinationPlan()
        Dim zipEnabled = chkZip.Checked
        Dim deleteBakAfterZip = chkDeleteBak.Checked

        ' These stay False until validation passes. The Catch block reads destGoogle, so it must
        ' be set before the Try starts.
        Dim destLocal As Boolean = False
        Dim destProgFtp As Boolean = False
        Dim destUserFtp As Boolean = False
        Dim destGoogle As Boolean = False
        ' Convert.ToInt32 rounds the control's Decimal value to the nearest integer. The same
        ' count is passed to both the database and folder pipelines.
        Dim retentionCount = Convert.ToInt32(numRetention.Value)
        If Not destinationPlan.HasAnySelected Then
            SetLastBackupResult("Blocked: no destination selected.")
            MessageBox.Show(Me, "Enable at least one destination.", "No destination", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Destinations are ticked, but every one failed validation. The run stops here, and the
        ' full validation summary is written to the log.
        If Not destinationPlan.HasAnyEffective Then
            Dim message = BuildNoValidDestinationMessage(destinationPlan)
            AppendLog("Backup blocked: no valid destination.")
            AppendDestinationValidationSummary(destinationPlan,
                                               "Backup destination validation",
                                               True)
            lblRunStatus.Text = "No valid destination."
            SetLastBackupResult("Blocked: no valid destination.")
            MessageBox.Show(Me, message, "No valid destination", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Some destinations failed and others passed. The failures are only logged, and the run
        ' continues with the Effective* flags set below.
        If destinationPlan.Issues.Count > 0 Then
            AppendLog("Backup will continue using only valid destinations.")
            AppendDestinationValidationSummary(destinationPlan,
                                               "Backup destination validation",
                                               True)
        End If
        destLocal = destinationPlan.EffectiveLocal
        destProgFtp = destinationPlan.EffectiveProgramFtp
        destUserFtp = destinationPlan.EffectiveUserFtp
        destGoogle = destinationPlan.EffectiveGoogleDrive

        ' The folder count is logged as 0 when folder sources exist but the folder phase will not
        ' run.
        AppendLog($"Manual backup started. Databases: {dbs.Count}. Folder backups: {If(shouldRunFolderBackup, folderSources.Count, 0)}. Destinations: {BuildDestinationType(destLocal, destProgFtp, destUserFtp, destGoogle)}")

        SetBusy(True, "Backup running...")
        pbProgress.Value = 0

        ' Set with Interlocked and cleared in Finally, so the flag returns to 0 on success,
        ' failure and rethrow alike.
        Interlocked.Exchange(_isBackupRunning, 1)

        Try
            If dbs.Count > 0 Then
                ' The pipeline runs on a worker thread and returns its exception instead of
                ' throwing. Rethrowing here routes it to the shared Catch, which skips the folder
                ' phase entirely.
                Dim dbPipelineException = Await RunBackupPipelineAsyncSafe(dbs, destLocal, destProgFtp, destUserFtp, destGoogle, zipEnabled, deleteBakAfterZip, retentionCount, isScheduled:=False)
                If dbPipelineException IsNot Nothing Then Throw dbPipelineException
            End If

            Dim folderSummary As FolderBackupExecutionSummary = Nothing
            If shouldRunFolderBackup Then
                If dbs.Count > 0 Then
                    AppendLog("Database backup phase completed. Starting folder backup phase.")
                End If
                folderSummary = Await RunFolderBackupPipelineAsyncSafe(folderSources, destLocal, destProgFtp, destUserFtp, destGoogle, retentionCount, isScheduled:=False)
                ' A fatal folder error fails the run only when the folder phase was the whole job.
                ' For example, with two databases backed up and a fatal folder error, the error is
                ' logged and the run ends as "Done with warnings.", because hasWarnings also
                ' checks FatalException.
                If folderSummary IsNot Nothing AndAlso folderSummary.FatalException IsNot Nothing Then
                    If dbs.Count = 0 Then
                        Throw folderSummary.FatalException
                    End If
                    AppendLog($"Folder backup phase failed: {folderSummary.FatalException.Message}")
                ElseIf folderSummary IsNot Nothing AndAlso folderSummary.SuccessfulCount = 0 AndAlso folderSummary.AttemptedCount > 0 Then
                    Dim folderFailureSummary = String.Join(Environment.NewLine, folderSummary.FailureMessages)
                    If dbs.Count = 0 Then
                        Throw New Exception(folderFailureSummary)
                    End If
                    AppendLog("Folder backup phase completed with failures only.")
                    For Each issue In folderSummary.FailureMessages
                        AppendLog($"Folder backup issue: {issue}")
                    Next
                End If
            End If

            pbProgress.Value = 100
            ' Warnings come only from the folder summary. A database-only run that reaches this
            ' line always reports plain success.
            Dim hasWarnings = folderSummary IsNot Nothing AndAlso (folderSummary.WarningCount > 0 OrElse folderSummary.FailedCount > 0 OrElse folderSummary.FatalException IsNot Nothing)
            lblRunStatus.Text = If(hasWarnings, "Done with warnings.", "Done.")
            AppendLog(If(hasWarnings, "Backup DONE with warnings.", "Backup DONE."))
            SetLastBackupResult(If(hasWarnings, "Backup completed with folder backup warnings.", "Backup completed successfully."))
        Catch ex As Exception
            ' ex is replaced by the result of UnwrapInvocationException before any status text,
            ' log entry or dialog uses its message.
            ex = UnwrapInvocationException(ex)
            lblRunStatus.Text = "FAILED."
            AppendLog($"Backup FAILED: {ex.Message}")
            SetLastBackupResult("Backup failed.")
            ' This line is logged whenever Google Drive was an effective destination, whichever
            ' stage threw.
            If destGoogle Then
                AppendLog($"Google Drive upload failed and was caught by Form1: {ex.Message}")
            End If
            LogExceptionToCrashLog(ex, "Manual backup failed")
            MessageBox.Show(Me, ex.Message, "Backup error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Finally restores the idle state even after a rethrown pipeline or folder exception.
            Interlocked.Exchange(_isBackupRunning, 0)
            SetBusy(False, "Ready.")
        End Try
    End Sub

    ''' <summary>
    ''' Serializes the request to JSON and posts it within API_TIMEOUT_SEC seconds. A timeout
    ''' cancellation, a non-success status from EnsureSuccessStatusCode, or a serialization error is
    ''' caught and logged, so callers never see an exception. After ConfigureAwait(False), the Catch
    ''' may run on a thread-pool thread.
    ''' </summary>
    Private Async Function ReportBackupRunAsync(req As BackupRunApiRequest) As Task
        Try
            Using cts As New CancellationTokenSource(TimeSpan.FromSeconds(API_TIMEOUT_SEC))
                Dim json = JsonSerializer.Serialize(req)
                Using content As New StringContent(json, System.Text.Encoding.UTF8, "application/json")
                    Using resp = Await _http.PostAsync(BACKUP_RUNS_API_URL, content, cts.Token).ConfigureAwait(False)
                        resp.EnsureSuccessStatusCode()
                    End Using
                End Using
            End Using
        Catch ex As Exception
            AppendLog("Backup history report FAILED: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Unlike the button handler, nothing here shows a dialog. Every outcome goes to the log, the
    ''' last-result text or the status label, so an unattended run never waits on a modal box.
    ''' </summary>
    Private Async Sub AutoTimer_Tick(sender As Object, e As EventArgs)
        If Not _isLicensed Then
            Return
        End If

        ' Returns silently when auto backup is unticked or the policy forbids it. The schedule
        ' stamp is left unchanged.
        If Not chkAutoBackup.Checked OrElse Not _policy.AllowAutoBackup Then Return

        ' Skip paths below return before the schedule's LastStamp is updated, so a skipped or
        ' blocked run is tried again on each tick while the schedule is still due.
        If Not IsScheduleDue(_settings.Schedule, _settings.Schedule.LastStamp) Then Return

        Dim dbs = GetSelectedDatabaseNames()
        Dim folderSources = GetConfiguredFolderBackupSources()
        ' This is the auto-mode variant of the folder decision. Its result can differ from what
        ' the button path would run for the same sources.
        Dim shouldRunFolderBackup = ShouldRunFolderBackupInAuto(folderSources)
        If dbs.Count = 0 AndAlso Not shouldRunFolderBackup Then
            AppendLog("Auto backup skipped: no database or Folder Backup source is configured.")
            SetLastBackupResult("Auto backup skipped: no backup source configured.")
            Return
        End If

        Dim zipEnabled = chkZip.Checked
        Dim deleteBakAfterZip = chkDeleteBak.Checked
        Dim retentionCount = Convert.ToInt32(numRetention.Value)

        Dim destinationPlan = BuildEffectiveDestinationPlan()
        ' Skips return before the stamp is written, so the same due slot is checked again on the
        ' next tick.
        If Not destinationPlan.HasAnySelected Then
            AppendLog("Auto backup skipped: no destination is selected.")
            lblRunStatus.Text = "No destination selected."
            SetLastBackupResult("Auto backup skipped: no destination selected.")
            Return
        End If
        If Not destinationPlan.HasAnyEffective Then
            AppendLog("Auto backup blocked: no valid destination.")
            AppendDestinationValidationSummary(destinationPlan,
                                               "Auto backup destination validation",
                                               True)
            lblRunStatus.Text = "No valid destination."
            SetLastBackupResult("Auto backup blocked: no valid destination.")
            Return
        End If
        If destinationPlan.Issues.Count > 0 Then
            AppendLog("Auto backup will continue using only valid destinations.")
            AppendDestinationValidationSummary(destinationPlan,
                                               "Auto backup destination validation",
                                               True)
        End If

        ' These are read directly from the plan after validation. The Catch block below depends on
        ' destGoogle being set by this point.
        Dim destLocal As Boolean = destinationPlan.EffectiveLocal
        Dim destProgFtp As Boolean = destinationPlan.EffectiveProgramFtp
        Dim destUserFtp As Boolean = destinationPlan.EffectiveUserFtp
        Dim destGoogle As Boolean = destinationPlan.EffectiveGoogleDrive

        ' The stamp is set after validation but before the backup runs, and saved with the
        ' settings. A run that then fails still marks this schedule slot as done and is not
        ' retried within it, not even after a restart.
        _settings.Schedule.LastStamp = CurrentScheduleStamp(_settings.Schedule)
        SaveSettings(_settings)

        AppendLog($"Auto backup starting. Databases: {dbs.Count}. Folder backups: {If(shouldRunFolderBackup, folderSources.Count, 0)}.")

        ' Unlike the manual run, pbProgress is neither reset nor set to 100, and lblRunStatus is
        ' not updated on success.
        SetBusy(True, "Auto backup...")

        Interlocked.Exchange(_isBackupRunning, 1)

        Try
            If dbs.Count > 0 Then
                ' isScheduled:=True is the only argument that differs from the manual call. Zip,
                ' delete and retention settings are read from the same controls.
                Dim dbPipelineException = Await RunBackupPipelineAsyncSafe(dbs, destLocal, destProgFtp, destUserFtp, destGoogle, zipEnabled, deleteBakAfterZip, retentionCount, isScheduled:=True)
                If dbPipelineException IsNot Nothing Then Throw dbPipelineException
            End If

            Dim folderSummary As FolderBackupExecutionSummary = Nothing
            If shouldRunFolderBackup Then
                If dbs.Count > 0 Then
                    AppendLog("Database backup phase completed. Starting folder backup phase.")
                End If
                ' The folder phase follows the same rule as the manual run: a fatal error or
                ' all-failed result fails the run only when no databases were selected.
                folderSummary = Await RunFolderBackupPipelineAsyncSafe(folderSources, destLocal, destProgFtp, destUserFtp, destGoogle, retentionCount, isScheduled:=True)
                If folderSummary IsNot Nothing AndAlso folderSummary.FatalException IsNot Nothing Then
                    If dbs.Count = 0 Then
                        Throw folderSummary.FatalException
                    End If
                    AppendLog($"Folder backup phase failed: {folderSummary.FatalException.Message}")
                ElseIf folderSummary IsNot Nothing AndAlso folderSummary.SuccessfulCount = 0 AndAlso folderSummary.AttemptedCount > 0 Then
                    If dbs.Count = 0 Then
                        Throw New Exception(String.Join(Environment.NewLine, folderSummary.FailureMessages))
                    End If
                    AppendLog("Folder backup phase completed with failures only.")
                    For Each issue In folderSummary.FailureMessages
                        AppendLog($"Folder backup issue: {issue}")
                    Next
                End If
            End If

            ' As in the manual run, warnings come only from the folder summary. A database-only
            ' auto run that reaches this line reports plain success.
            Dim hasWarnings = folderSummary IsNot Nothing AndAlso (folderSummary.WarningCount > 0 OrElse folderSummary.FailedCount > 0 OrElse folderSummary.FatalException IsNot Nothing)
            AppendLog(If(hasWarnings, "Auto backup done with warnings.", "Auto backup done."))
            SetLastBackupResult(If(hasWarnings, "Auto backup completed with folder backup warnings.", "Auto backup completed successfully."))
        Catch ex As Exception
            ex = UnwrapInvocationException(ex)
            AppendLog($"Auto backup FAILED: {ex.Message}")
            SetLastBackupResult("Auto backup failed.")
            If destGoogle Then
                AppendLog($"Google Drive upload failed and was caught by Form1: {ex.Message}")
            End If
            LogExceptionToCrashLog(ex, "Auto backup failed")
        Finally
            Interlocked.Exchange(_isBackupRunning, 0)
            SetBusy(False, "Ready.")
            ' This runs after every auto run that passed validation, successful or not. Skipped or
            ' blocked ticks return earlier and never reach it.
            ScheduleUpdateCheckAfterAutoBackup(-1, False)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the synchronous pipeline off the UI thread. The awaited result is the pipeline's
    ''' exception, or Nothing on success, so callers decide whether to throw.
    ''' </summary>
    Private Async Function RunBackupPipelineAsyncSafe(dbs As List(Of String),
                                                      destLocal As Boolean,
                                                      destProgFtp As Boolean,
                                                      destUserFtp As Boolean,
                                                      destGoogle As Boolean,
                                                      zipEnabled As Boolean,
                                                      deleteBakAfterZip As Boolean,
                                                      retentionCount As Integer,
                                                      isScheduled As Boolean) As Task(Of Exception)
        ' The lambda returns a Task(Of Exception), and Task.Run unwraps it. The Await therefore
        ' yields the Exception itself, not a nested task.
        Return Await Task.Run(Function()
                                  Return RunBackupPipelineAsync(dbs,
                                                                destLocal,
                                                                destProgFtp,
                                                                destUserFtp,
                                                                destGoogle,
                                                                zipEnabled,
                                                                deleteBakAfterZip,
                                                                retentionCount,
                                                                isScheduled)
                              End Function)
    End Function

    ''' <summary>
    ''' Runs RunBackupPipeline and hands back its exception instead of throwing; Nothing on success.
    ''' </summary>
    Private Function RunBackupPipelineAsync(dbs As List(Of String),
                                            destLocal As Boolean,
                                            destProgFtp As Boolean,
                                            destUserFtp As Boolean,
                                            destGoogle As Boolean,
                                            zipEnabled As Boolean,
                                            deleteBakAfterZip As Boolean,
                                            retentionCount As Integer,
                                            isScheduled As Boolean) As Task(Of Exception)
        ' The method is not Async, so this Try catches whatever RunBackupPipeline throws on the
        ' worker thread. The result is always an already-completed task.
        Try
            RunBackupPipeline(dbs, destLocal, destProgFtp, destUserFtp, destGoogle, zipEnabled, deleteBakAfterZip, retentionCount, isScheduled)
            ' The explicit (Of Exception) is needed because a bare Nothing gives no type from
            ' which to infer the task's result type.
            Return Task.FromResult(Of Exception)(Nothing)
        Catch ex As Exception
            Return Task.FromResult(ex)
        End Try
    End Function

End Class
