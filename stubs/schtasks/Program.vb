' Stand-in for Windows Task Scheduler's schtasks.exe, for the forms BackRig calls:
'   schtasks /Create /F /TN name /SC schedule [/MO modifier] /TR command /RL LIMITED|HIGHEST
'   schtasks /Delete /TN name /F
' Each task is one file (name, schedule, command) in the folder SCHTASKS_DIR
' (default /tmp/backrig-schtasks). Messages and exit codes follow schtasks: SUCCESS lines on
' stdout with exit 0, ERROR lines on stderr with exit 1.
Module Program
    Private Const TaskFileExtension As String = ".task"

    ''' <summary>
    ''' Highest /MO each schedule type accepts; 0 means the type takes no modifier.
    ''' </summary>
    Private ReadOnly ScheduleModifierLimits As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
        {"MINUTE", 1439}, {"HOURLY", 23}, {"DAILY", 365}, {"WEEKLY", 52}, {"MONTHLY", 12},
        {"ONCE", 0}, {"ONSTART", 0}, {"ONLOGON", 0}, {"ONIDLE", 0}
    }

    Function Main(args As String()) As Integer
        Try
            If args.Length = 0 Then Return Fail("ERROR: Invalid syntax. Type ""SCHTASKS /?"" for usage.")
            Dim verb = NormalizeOption(args(0))
            Dim options As Dictionary(Of String, String) = Nothing
            Select Case verb
                Case "/CREATE"
                    Dim errorText = ParseOptions(args, verb, {"/TN", "/TR", "/SC", "/MO", "/RL"}, {"/F"}, options)
                    If errorText IsNot Nothing Then Return Fail(errorText)
                    Return CreateTask(options)
                Case "/DELETE"
                    Dim errorText = ParseOptions(args, verb, {"/TN"}, {"/F"}, options)
                    If errorText IsNot Nothing Then Return Fail(errorText)
                    Return DeleteTask(options)
                Case Else
                    Return Fail($"ERROR: Invalid argument/option - '{args(0)}'." & Environment.NewLine & "Type ""SCHTASKS /?"" for usage.")
            End Select
        Catch ex As Exception
            Return Fail("ERROR: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Options may be written with / or - and in any case; each may appear once. Flags are stored
    ''' with an empty value. Returns the error text, or Nothing when the arguments are valid.
    ''' </summary>
    Private Function ParseOptions(args As String(), verb As String, valueOptions As String(), flagOptions As String(), ByRef options As Dictionary(Of String, String)) As String
        options = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim usage = $"Type ""SCHTASKS {verb} /?"" for usage."
        Dim index = 1
        While index < args.Length
            Dim name = NormalizeOption(args(index))
            If options.ContainsKey(name) Then Return $"ERROR: Invalid syntax. '{args(index)}' option is not allowed more than '1' time(s)." & Environment.NewLine & usage
            If Array.IndexOf(flagOptions, name) >= 0 Then
                options(name) = ""
            ElseIf Array.IndexOf(valueOptions, name) >= 0 Then
                If index + 1 >= args.Length Then Return $"ERROR: Invalid syntax. Value expected for '{args(index)}'." & Environment.NewLine & usage
                index += 1
                options(name) = args(index)
            Else
                Return $"ERROR: Invalid argument/option - '{args(index)}'." & Environment.NewLine & usage
            End If
            index += 1
        End While
        If Not options.ContainsKey("/TN") Then Return "ERROR: Invalid syntax. Mandatory option '/tn' is missing." & Environment.NewLine & usage
        Return Nothing
    End Function

    Private Function CreateTask(options As Dictionary(Of String, String)) As Integer
        For Each mandatory In {"/SC", "/TR"}
            If Not options.ContainsKey(mandatory) Then Return Fail($"ERROR: Invalid syntax. Mandatory option '{mandatory.ToLowerInvariant()}' is missing." & Environment.NewLine & "Type ""SCHTASKS /CREATE /?"" for usage.")
        Next

        Dim taskName = CleanTaskName(options("/TN"))
        If taskName Is Nothing Then Return Fail("ERROR: The filename, directory name, or volume label syntax is incorrect.")

        Dim schedule = options("/SC").Trim().ToUpperInvariant()
        If Not ScheduleModifierLimits.ContainsKey(schedule) Then Return Fail("ERROR: Invalid Schedule Type specified." & Environment.NewLine & "Type ""SCHTASKS /CREATE /?"" for usage.")

        ' A schedule that takes a modifier runs every 1 unit when /MO is left out.
        Dim modifier = ""
        If options.ContainsKey("/MO") Then
            Dim limit = ScheduleModifierLimits(schedule)
            Dim value As Integer
            If limit = 0 Then Return Fail($"ERROR: The /MO option is not applicable to the {schedule} schedule type.")
            If Not Integer.TryParse(options("/MO").Trim(), value) OrElse value < 1 OrElse value > limit Then Return Fail($"ERROR: Invalid value for /MO option. Valid range for {schedule} is 1 - {limit}.")
            modifier = value.ToString()
        ElseIf ScheduleModifierLimits(schedule) > 0 Then
            modifier = "1"
        End If

        Dim runLevel = "LIMITED"
        If options.ContainsKey("/RL") Then
            runLevel = options("/RL").Trim().ToUpperInvariant()
            If runLevel <> "LIMITED" AndAlso runLevel <> "HIGHEST" Then Return Fail("ERROR: Invalid value for /RL option.")
        End If

        Dim command = options("/TR").Trim()
        If command.Length = 0 Then Return Fail("ERROR: Invalid syntax. Value expected for '/TR'.")

        Dim folder = TaskFolder()
        Directory.CreateDirectory(folder)
        Dim existing = FindTaskFile(folder, taskName)
        If existing IsNot Nothing Then
            ' Without /F the real tool asks before replacing; this one refuses.
            If Not options.ContainsKey("/F") Then Return Fail($"ERROR: The task name ""{taskName}"" already exists. Use /F to replace it.")
            File.Delete(existing)
        End If

        Dim lines = New String() {
            "TaskName: \" & taskName,
            "Schedule Type: " & schedule,
            "Modifier: " & modifier,
            "Run Level: " & runLevel,
            "Task To Run: " & command,
            "Created: " & DateTime.Now.ToString("O")
        }
        File.WriteAllLines(Path.Combine(folder, taskName & TaskFileExtension), lines)
        Console.WriteLine($"SUCCESS: The scheduled task ""{taskName}"" has successfully been created.")
        Return 0
    End Function

    ''' <summary>
    ''' /F is accepted; without it the real tool asks for confirmation, this one deletes at once.
    ''' </summary>
    Private Function DeleteTask(options As Dictionary(Of String, String)) As Integer
        Dim taskName = CleanTaskName(options("/TN"))
        If taskName Is Nothing Then Return Fail("ERROR: The filename, directory name, or volume label syntax is incorrect.")

        Dim folder = TaskFolder()
        Dim existing = If(Directory.Exists(folder), FindTaskFile(folder, taskName), Nothing)
        If existing Is Nothing Then Return Fail("ERROR: The system cannot find the file specified.")

        File.Delete(existing)
        Console.WriteLine($"SUCCESS: The scheduled task ""{taskName}"" was successfully deleted.")
        Return 0
    End Function

    Private Function TaskFolder() As String
        Dim folder = Environment.GetEnvironmentVariable("SCHTASKS_DIR")
        If String.IsNullOrWhiteSpace(folder) Then folder = Path.Combine(Path.GetTempPath(), "backrig-schtasks")
        Return folder
    End Function

    ''' <summary>
    ''' Task names match without regard to case, as in Task Scheduler.
    ''' </summary>
    Private Function FindTaskFile(folder As String, taskName As String) As String
        For Each candidate In Directory.GetFiles(folder, "*" & TaskFileExtension)
            If String.Equals(Path.GetFileNameWithoutExtension(candidate), taskName, StringComparison.OrdinalIgnoreCase) Then Return candidate
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Tasks live in the root folder only: a leading \ is dropped, and a name that is empty or
    ''' holds a character Windows forbids in file names gives Nothing.
    ''' </summary>
    Private Function CleanTaskName(rawName As String) As String
        Dim name = rawName.Trim()
        If name.StartsWith("\") Then name = name.Substring(1)
        If name.Length = 0 OrElse name.IndexOfAny("\/:*?""<>|".ToCharArray()) >= 0 Then Return Nothing
        Return name
    End Function

    Private Function NormalizeOption(arg As String) As String
        Dim text = arg.Trim().ToUpperInvariant()
        If text.StartsWith("-") Then text = "/" & text.Substring(1)
        Return text
    End Function

    Private Function Fail(message As String) As Integer
        Console.Error.WriteLine(message)
        Return 1
    End Function
End Module
