Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's forms on one STA thread with a message loop, as Program.Main does, and
''' reaches their private members for the tests.
''' </summary>
Public NotInheritable Class AppDriver
    Private Shared _ui As SynchronizationContext
    ''' <summary>Exceptions that reached Application.ThreadException, where Program.Main would log them.</summary>
    Public Shared ReadOnly UiErrors As New System.Collections.Concurrent.ConcurrentBag(Of Exception)
    Private Shared ReadOnly _uiLock As New Object()
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    Private Sub New()
    End Sub

    Private Shared Sub EnsureUiThread()
        SyncLock _uiLock
            If _ui IsNot Nothing Then Return
            Dim ready As New ManualResetEventSlim()
            Dim t As New Thread(Sub()
                                    Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
                                    Application.EnableVisualStyles()
                                    Application.SetCompatibleTextRenderingDefault(False)
                                    AddHandler Application.ThreadException, Sub(sender, e) UiErrors.Add(e.Exception)
                                    Using anchor As New Control()
                                        anchor.CreateControl()
                                        _ui = SynchronizationContext.Current
                                        ready.Set()
                                        Application.Run()
                                    End Using
                                End Sub)
            t.SetApartmentState(ApartmentState.STA)
            t.IsBackground = True
            t.Start()
            ready.Wait()
        End SyncLock
    End Sub

    Public Shared Function OnUi(Of T)(f As Func(Of T)) As T
        EnsureUiThread()
        Dim result As T = Nothing
        Dim failure As Exception = Nothing
        _ui.Send(Sub()
                     Try
                         result = f()
                     Catch ex As Exception
                         failure = ex
                     End Try
                 End Sub, Nothing)
        If failure IsNot Nothing Then Throw New TargetInvocationException(failure)
        Return result
    End Function

    Public Shared Sub OnUi(a As Action)
        OnUi(Function()
                 a()
                 Return True
             End Function)
    End Sub

    ''' <summary>Empties the program's per-user folders so each test starts from a new install.</summary>
    Public Shared Sub ResetAppData()
        For Each folder In {BackrigCore.AppDataDir, BackrigCore.LocalAppDataDir}
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Next
    End Sub

    ''' <summary>Creates and shows the main window on the UI thread and waits for its startup.</summary>
    Public Shared Function StartMainForm() As Form1
        Dim form = OnUi(Function()
                            Dim f As New Form1()
                            f.Show()
                            Return f
                        End Function)
        Try
            WaitUntil(Function() LogText(form).Contains("Ready."), 20000)
        Catch ex As TimeoutException
            Throw New TimeoutException("no ""Ready."" in the log: " & LogText(form) & " / ui errors: " & String.Join(" | ", UiErrors.Select(Function(x) x.ToString())) & " / crash log: " & ReadCrashLog())
        End Try
        Return form
    End Function

    Public Shared Function ReadCrashLog() As String
        Dim crashLog = Path.Combine(BackrigCore.AppDataDir, "crash.log")
        Return If(File.Exists(crashLog), File.ReadAllText(crashLog), "")
    End Function

    ''' <summary>
    ''' Closes the main window. The program's process ends with it; here the closed form's timer
    ''' and its delayed startup update check would live on and write its settings into the next
    ''' test's, so they are stopped, and a check already running is waited for.
    ''' </summary>
    Public Shared Sub CloseForm(form As Form1)
        If form Is Nothing Then Return
        OnUi(Sub()
                 For Each open In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form).ToList()
                     open.Close()
                 Next
                 SetField(form, "_allowRealExitFromTray", True)
                 form.Close()
                 form.Dispose()
                 DirectCast(GetField(form, "_autoTimer"), System.Windows.Forms.Timer).Stop()
                 SetField(form, "_lastKnownCheckOnStartup", False)
             End Sub)
        WaitUntil(Function() DirectCast(GetField(form, "_updateCheckGate"), SemaphoreSlim).CurrentCount > 0)
    End Sub

    ''' <summary>
    ''' Starts behind the login: the state a successful sign-in leaves, set by the test itself.
    ''' </summary>
    Public Shared Sub SignInBehindTheLogin(form As Form1, configurePolicy As Action(Of Object), Optional userId As Integer = 7)
        OnUi(Sub()
                 Dim policy = Activator.CreateInstance(GetType(Form1).GetNestedType("ApiPolicy", Flags))
                 configurePolicy(policy)
                 SetField(form, "_policy", policy)
                 SetField(form, "_currentUser", "tester")
                 SetField(form, "_currentUserId", userId)
                 SetField(form, "_isLicensed", True)
                 Invoke(form, "ApplyLicensedUi")
                 Invoke(form, "FillFeaturesUI")
             End Sub)
    End Sub

    ''' <summary>Clicks Settings in the sidebar; the dialog is modal, so the click is posted.</summary>
    Public Shared Function OpenSettings(form As Form1) As FrmSettings
        OnUi(Sub() form.BeginInvoke(New Action(Sub() DirectCast(Control(form, "btnOpenSettings"), Button).PerformClick())))
        Dim dialog As FrmSettings = Nothing
        WaitUntil(Function()
                      dialog = Application.OpenForms.OfType(Of FrmSettings)().FirstOrDefault()
                      Return dialog IsNot Nothing AndAlso dialog.Visible
                  End Function)
        Return dialog
    End Function

    Public Shared Sub WaitUntil(condition As Func(Of Boolean), Optional timeoutMs As Integer = 30000)
        Dim sw = Stopwatch.StartNew()
        Do
            If OnUi(condition) Then Return
            If sw.ElapsedMilliseconds > timeoutMs Then Throw New TimeoutException("condition not met in time")
            Thread.Sleep(100)
        Loop
    End Sub

    Public Shared Function LogText(form As Form1) As String
        Return OnUi(Function() String.Join(vbLf, DirectCast(Control(form, "lstLog"), ListBox).Items.Cast(Of Object)().Select(Function(i) i.ToString())))
    End Function

    ''' <summary>A designer control of the form, by its field name.</summary>
    Public Shared Function Control(form As Form, name As String) As Control
        Return DirectCast(form.GetType().GetProperty(name, Flags).GetValue(form), Control)
    End Function

    ''' <summary>The text of the message box the program is showing, closed after it is read.</summary>
    Public Shared Function TakeMessageBox(Optional timeoutMs As Integer = 20000) As String
        Dim text As String = Nothing
        WaitUntil(Function()
                      Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                      If box Is Nothing Then Return False
                      text = CStr(box.GetType().GetField("msgbox_text", Flags).GetValue(box))
                      box.Close()
                      Return True
                  End Function, timeoutMs)
        Return text
    End Function

    Public Shared Function GetField(target As Object, name As String) As Object
        Return FindField(target.GetType(), name).GetValue(target)
    End Function

    Public Shared Sub SetField(target As Object, name As String, value As Object)
        FindField(target.GetType(), name).SetValue(target, value)
    End Sub

    Public Shared Sub SetProperty(target As Object, name As String, value As Object)
        target.GetType().GetProperty(name, Flags).SetValue(target, value)
    End Sub

    ''' <summary>Calls a private method by name; Task results are awaited off the UI thread by the caller.</summary>
    Public Shared Function Invoke(target As Object, name As String, ParamArray args As Object()) As Object
        Dim type = If(TypeOf target Is Type, DirectCast(target, Type), target.GetType())
        Dim method = type.GetMethods(Flags).First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)
        Try
            Return method.Invoke(If(TypeOf target Is Type, Nothing, target), args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Runs an async private method on the UI thread and waits for it to finish.</summary>
    Public Shared Function InvokeAsync(target As Object, name As String, ParamArray args As Object()) As Object
        Dim task = OnUi(Function() DirectCast(Invoke(target, name, args), Task))
        task.Wait(120000)
        Dim resultProperty = task.GetType().GetProperty("Result")
        Return If(resultProperty Is Nothing, Nothing, resultProperty.GetValue(task))
    End Function

    Private Shared Function FindField(type As Type, name As String) As FieldInfo
        While type IsNot Nothing
            Dim f = type.GetField(name, Flags Or BindingFlags.DeclaredOnly)
            If f IsNot Nothing Then Return f
            type = type.BaseType
        End While
        Throw New MissingFieldException(name)
    End Function
End Class
