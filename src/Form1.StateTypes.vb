Option Strict On
Option Explicit On
Imports Google.Apis.Drive.v3
Imports System.Threading
Imports System.Text
Imports Microsoft.Win32
Imports System.Net.Http
Imports System.Text.Json
Imports System.IO.Compression
Imports System.Drawing.Imaging
Imports System.Windows.Forms

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds saved window choices, update-check state and cached account data. When _uiState is
    ''' Nothing, the update methods build a new instance, so these initializers act as the defaults.
    ''' </summary>
    Private Class MainUiState
        Public Property RememberLogin As Boolean = True
        Public Property LastUser As String = ""
        Public Property LastPassEnc As String = ""

        ''' <summary>
        ''' Each instance starts with its own empty list, never Nothing.
        ''' </summary>
        Public Property CheckedDatabases As New List(Of String)

        ' Destination toggles
        Public Property DestLocal As Boolean = True
        ''' <summary>
        ''' Only the local destination starts enabled; the three remote destinations are opt-in.
        ''' </summary>
        Public Property DestProgramFtp As Boolean = False
        Public Property DestUserFtp As Boolean = False
        Public Property DestGoogle As Boolean = False

        Public Property ZipEnabled As Boolean = True
        Public Property DeleteBak As Boolean = False
        Public Property Retention As Integer = 0

        Public Property AutoEnabled As Boolean = False
        ''' <summary>
        ''' These defaults match the fallbacks the schedule summary uses when no frequency or
        ''' weekday is selected. DayOfMonth 1 lies inside the 1..28 range that the monthly
        ''' calculation clamps to.
        ''' </summary>
        Public Property ScheduleType As String = "Daily"
        Public Property TimeOfDay As String = "02:00"
        Public Property DayOfWeek As String = "Sunday"
        Public Property DayOfMonth As Integer = 1

        Public Property AutoCheckUpdatesOnStartup As Boolean = True
        Public Property InstallUpdatesAutomatically As Boolean = True
        ''' <summary>
        ''' SetLastUpdateCheckStatus and ApplyStoredUpdateState store this same text whenever a
        ''' status is blank.
        ''' </summary>
        Public Property LastUpdateCheckStatus As String = "Not checked yet."
        ''' <summary>
        ''' ApplyStoredUpdateState replaces a stored value of zero or less with
        ''' DefaultUpdateCheckIntervalMinutes, so a stored 0 falls back to the default rather than
        ''' becoming a zero timer interval.
        ''' </summary>
        Public Property LastKnownUpdateCheckIntervalMinutes As Integer = DefaultUpdateCheckIntervalMinutes
        Public Property LastKnownCheckOnStartup As Boolean = True
        ''' <summary>
        ''' The post-backup delay shares the check-interval default, so until manifest hints are
        ''' applied both timers use the same number of minutes.
        ''' </summary>
        Public Property LastKnownCheckAfterAutoBackupDelayMinutes As Integer = DefaultUpdateCheckIntervalMinutes

        Public Property CachedUserName As String = ""
        Public Property CachedEmail As String = ""
        Public Property CachedTier As Integer = 0
        Public Property CachedSubscriptionEndUtc As String = ""
        ''' <summary>
        ''' It is Nothing by default, so code that reads the cached policy must handle a missing
        ''' value.
        ''' </summary>
        Public Property CachedPolicy As ApiPolicy = Nothing
        Public Property CachedHwid As String = ""
        Public Property CachedPassEnc As String = ""
        Public Property CachedAtUtc As String = ""
        Public Property CachedUserId As Integer = 0
    End Class

    ''' <summary>
    ''' Selected flags hold the user's choices, and Effective flags hold what can actually run.
    ''' Issues explains each difference.
    ''' </summary>
    Private Class EffectiveDestinationPlan
        Public Property SelectedLocal As Boolean
        Public Property SelectedProgramFtp As Boolean
        Public Property SelectedUserFtp As Boolean
        Public Property SelectedGoogleDrive As Boolean

        Public Property EffectiveLocal As Boolean
        Public Property EffectiveProgramFtp As Boolean
        Public Property EffectiveUserFtp As Boolean
        Public Property EffectiveGoogleDrive As Boolean

        ''' <summary>
        ''' The property is read-only but the list is not, so callers add to it rather than replace
        ''' it.
        ''' </summary>
        Public ReadOnly Property Issues As New List(Of String)
        Public ReadOnly Property HasAnySelected As Boolean
            Get
                Return SelectedLocal OrElse SelectedProgramFtp OrElse SelectedUserFtp OrElse SelectedGoogleDrive
            End Get
        End Property

        ''' <summary>
        ''' When HasAnySelected is True and HasAnyEffective is False, every chosen destination was
        ''' ruled out, and Issues should say why.
        ''' </summary>
        Public ReadOnly Property HasAnyEffective As Boolean
            Get
                Return EffectiveLocal OrElse EffectiveProgramFtp OrElse EffectiveUserFtp OrElse EffectiveGoogleDrive
            End Get
        End Property
    End Class

    Private Class ProgramFtpQuotaContext
        Public Property Enabled As Boolean
        Public Property LimitBytes As Long
        Public Property UsedBytes As Long
        ''' <summary>
        ''' Until it is set, the remaining quota is effectively unlimited, so a disabled quota never
        ''' blocks an upload.
        ''' </summary>
        Public Property RemainingBytes As Long = Long.MaxValue
    End Class

    ''' <summary>
    ''' The per-item counts and FailureMessages sit beside FatalException, which stays Nothing
    ''' unless a caller assigns one.
    ''' </summary>
    Private Class FolderBackupExecutionSummary
        Public Property AttemptedCount As Integer
        Public Property SuccessfulCount As Integer
        Public Property WarningCount As Integer
        Public Property FailedCount As Integer
        Public Property SkippedFilesCount As Integer
        Public Property FailureMessages As New List(Of String)
        Public Property FatalException As Exception = Nothing
    End Class

    ''' <summary>
    ''' A UserId of 0 stands for no account, matching the rule elsewhere that a user id of zero or
    ''' less is not valid.
    ''' </summary>
    Private Class ProgramFtpQuotaState
        Public Property UserId As Integer = 0
        Public Property UsedBytes As Long = 0
    End Class

    ''' <summary>
    ''' The quota UI shows these figures only when Success and HasData are both True. UsedPercent
    ''' can exceed 100 and the progress bar caps it, while TotalBytes and LimitBytes are raw byte
    ''' counts that the UI divides by 1024 twice to show MB.
    ''' </summary>
    Private Class ProgramFtpUsageScanResult
        Public Property Success As Boolean
        Public Property HasData As Boolean
        Public Property ProgramFolderFound As Boolean
        Public Property TotalBytes As Long
        Public Property LimitBytes As Long
        Public Property UsedPercent As Double
        Public Property UploadsPaused As Boolean
        Public Property Warning As String = ""
        Public Property ErrorMessage As String = ""
        Public Property ScanDepthUsed As Integer
    End Class

    ''' <summary>
    ''' Transport failures and timeouts come back inside the result, not as exceptions; callers read
    ''' ServerReachable first.
    ''' </summary>
    Private Async Function SendSubscriptionCheckAsync(json As String) As Task(Of SubscriptionCheckHttpResult)
        ' The result is created before the Try, so every caught failure returns the same object;
        ' exceptions of other types propagate to the caller.
        Dim result As New SubscriptionCheckHttpResult()
        Try
            ' The ten-second token covers both the POST and the body read, so a slow response body
            ' also counts as a timeout.
            Using cts As New CancellationTokenSource(TimeSpan.FromSeconds(10))
                Using content As New StringContent(json, Encoding.UTF8, "application/json")
                    Using resp = Await _http.PostAsync(SUBSCRIPTION_CHECK_URL, content, cts.Token)
                        ' Any HTTP response, including error statuses, counts as reachable;
                        ' PostAsync does not throw on non-success codes, so callers must check
                        ' IsSuccessStatusCode.
                        result.ServerReachable = True
                        result.IsSuccessStatusCode = resp.IsSuccessStatusCode
                        ' This is the numeric status, for example 404 for Not Found.
                        result.StatusCode = CInt(resp.StatusCode)
                        result.Body = Await resp.Content.ReadAsStringAsync()
                        ' A malformed Content-Type header must not discard the body already read;
                        ' ContentType is left blank instead.
                        Try
                            If resp.Content IsNot Nothing AndAlso resp.Content.Headers IsNot Nothing AndAlso resp.Content.Headers.ContentType IsNot Nothing Then
                                ' MediaType can be Nothing, and lowercasing lets callers compare
                                ' media types without caring about case.
                                result.ContentType = If(resp.Content.Headers.ContentType.MediaType, "").ToLowerInvariant()
                            End If
                        Catch
                            result.ContentType = ""
                        End Try
                    End Using
                End Using
            End Using
        Catch ex As HttpRequestException
            ' Resetting to False matters because a failure while reading the body comes after
            ' ServerReachable was already set to True; StatusCode and IsSuccessStatusCode keep
            ' whatever was assigned before the failure.
            result.ServerReachable = False
            result.TransportErrorMessage = ex.Message
        Catch ex As TaskCanceledException
            ' A cancellation, such as the ten-second timeout, is reported the same way as a
            ' network failure.
            result.ServerReachable = False
            result.TransportErrorMessage = ex.Message
        Catch ex As OperationCanceledException
            result.ServerReachable = False
            result.TransportErrorMessage = ex.Message
        End Try
        Return result
    End Function

End Class
