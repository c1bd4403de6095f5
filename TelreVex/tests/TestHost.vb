Imports System.Diagnostics
Imports System.Threading
Imports System.Net.Http

''' <summary>
''' Runs TelreVex the way the program runs: one UI thread with a message loop, a working folder
''' whose appsettings.json points the outside addresses at the hosts stand-in (stubs/Hosts), and
''' the main form started behind the licence gate through frmMain.StartBehindLicenseGateAsync.
''' </summary>
Public Module TestHost
    Public ReadOnly RepoRoot As String = FindRepoRoot()
    Public ReadOnly WorkFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(30)}
    Private fobjUi As SynchronizationContext
    Private fobjHosts As Process
    Private fobjStarted As frmMain

    Private Function FindRepoRoot() As String
        Dim lstrDir = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(lstrDir, "stubs", "Hosts"))
            lstrDir = Path.GetDirectoryName(lstrDir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return lstrDir
    End Function

    ''' <summary>
    ''' Prepares the working folder, the stand-in and the UI thread once per test run.
    ''' </summary>
    Public Sub EnsureStarted()
        If fobjUi IsNot Nothing Then Exit Sub
        ' The program runs from its own folder, where it also reads data\airlines.dat in lower case.
        WriteSettings(New Dictionary(Of String, String))
        Directory.SetCurrentDirectory(WorkFolder)
        If Not Directory.Exists("data") Then Process.Start("ln", "-s Data data").WaitForExit()
        Environment.SetEnvironmentVariable("PATH", Path.Combine(RepoRoot, "stubs", "bin") & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))

        fobjHosts = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(RepoRoot, "stubs/Hosts/bin/Debug/net48/Hosts.exe")}"" ""{Path.Combine(RepoRoot, "stubs/Hosts/data")}""") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        fobjHosts.BeginOutputReadLine()
        fobjHosts.BeginErrorReadLine()
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() If Not fobjHosts.HasExited Then fobjHosts.Kill()
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() If Not fobjHosts.HasExited Then fobjHosts.Kill()
        Thread.Sleep(1500)

        Dim lobjReady As New ManualResetEventSlim()
        Dim lobjThread As New Thread(Sub()
                                         fobjUi = New WindowsFormsSynchronizationContext()
                                         SynchronizationContext.SetSynchronizationContext(fobjUi)
                                         lobjReady.Set()
                                         Application.Run()
                                     End Sub) With {.IsBackground = True}
        lobjThread.SetApartmentState(ApartmentState.STA)
        lobjThread.Start()
        lobjReady.Wait()
    End Sub

    ''' <summary>
    ''' Writes the working folder's appsettings.json: the shipped one, pointed at the stand-in, with
    ''' the given values on top; a value of Nothing leaves its key out.
    ''' </summary>
    Public Sub WriteSettings(lobjValues As Dictionary(Of String, String))
        Dim lobjSettings = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(Path.Combine(RepoRoot, "TelreVex", "src", "appsettings.json")))
        lobjSettings.Merge(Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(Path.Combine(RepoRoot, "stubs", "run-settings.json"))))
        For Each lobjPair In lobjValues
            If lobjPair.Value Is Nothing Then lobjSettings.Remove(lobjPair.Key) Else lobjSettings(lobjPair.Key) = lobjPair.Value
        Next
        File.WriteAllText(Path.Combine(WorkFolder, "appsettings.json"), lobjSettings.ToString())
    End Sub

    ''' <summary>
    ''' Runs the function on the UI thread and waits for its task.
    ''' </summary>
    Public Function OnUi(Of T)(lfncWork As Func(Of Task(Of T)), Optional lintTimeoutSeconds As Integer = 120) As T
        EnsureStarted()
        Dim lobjResult As New TaskCompletionSource(Of T)
        fobjUi.Post(Async Sub()
                        Try
                            lobjResult.SetResult(Await lfncWork())
                        Catch ex As Exception
                            lobjResult.SetException(ex)
                        End Try
                    End Sub, Nothing)
        If Not lobjResult.Task.Wait(TimeSpan.FromSeconds(lintTimeoutSeconds)) Then Throw New TimeoutException("UI work did not finish.")
        Return lobjResult.Task.Result
    End Function

    Public Sub OnUi(lsubWork As Action)
        OnUi(Function()
                 lsubWork()
                 Return Task.FromResult(True)
             End Function)
    End Sub

    ''' <summary>
    ''' The program's main form (its default instance, as the program creates it), started behind
    ''' the licence gate once per test run.
    ''' </summary>
    Public Function StartedMainForm() As frmMain
        If fobjStarted IsNot Nothing Then Return fobjStarted
        fobjStarted = OnUi(Async Function()
                               Dim lfrmMain = Global.TelreVex.My.MyProject.Forms.frmMain
                               Dim lintHandle = lfrmMain.Handle
                               Await lfrmMain.StartBehindLicenseGateAsync(False)
                               Return lfrmMain
                           End Function, 300)
        Return fobjStarted
    End Function

    ''' <summary>
    ''' Waits until the condition holds, up to the timeout.
    ''' </summary>
    Public Function WaitFor(lfncCondition As Func(Of Boolean), Optional lintTimeoutSeconds As Integer = 30) As Boolean
        Dim lobjWatch = Stopwatch.StartNew()
        Do Until lfncCondition()
            If lobjWatch.Elapsed.TotalSeconds > lintTimeoutSeconds Then Return False
            Thread.Sleep(200)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' A fresh folder for what the audio device plays.
    ''' </summary>
    Public Function NewAudioOut() As String
        Dim lstrFolder = Path.Combine(Path.GetTempPath(), "telrevex-audio-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(lstrFolder)
        Environment.SetEnvironmentVariable("TELREVEX_AUDIO_OUT", lstrFolder)
        Return lstrFolder
    End Function

    ''' <summary>
    ''' The program's log so far.
    ''' </summary>
    Public Function LogText() As String
        Return SharedText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log", "ApplicationLog.log"))
    End Function

    ''' <summary>
    ''' Reads a file that the program may be writing at that moment. Mono checks file sharing within
    ''' the process, so a plain read (FileShare.Read) would make the program's own write fail.
    ''' </summary>
    Public Function SharedText(lstrFile As String) As String
        Using lobjStream As New FileStream(lstrFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), lobjReader As New StreamReader(lobjStream)
            Return lobjReader.ReadToEnd()
        End Using
    End Function
End Module
