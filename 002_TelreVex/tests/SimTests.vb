Imports System.Reflection
Imports Newtonsoft.Json.Linq

''' <summary>
''' The simulator jobs, flown through the SimConnect stand-in on tests/scenario/flight.json: a short
''' flight from the gate (pushback, taxi, climb, cruise in turbulence, descent, landing, taxi in) with
''' AI aircraft, ground vehicles and the PMDG client data, ended by the simulator's quit event.
''' </summary>
Public Class SimTests
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    Private Shared Function Member(lobjTarget As Object, lstrName As String) As Object
        Return lobjTarget.GetType().GetField(lstrName, Flags).GetValue(lobjTarget)
    End Function

    Private Shared Sub SetMember(lobjTarget As Object, lstrName As String, lobjValue As Object)
        lobjTarget.GetType().GetField(lstrName, Flags).SetValue(lobjTarget, lobjValue)
    End Sub

    Private Shared Function Invoke(lobjTarget As Object, lstrName As String) As Object
        Return lobjTarget.GetType().GetMethod(lstrName, Flags).Invoke(lobjTarget, Nothing)
    End Function

    Private Shared Function Ctl(lfrmMain As frmMain, lstrName As String) As Control
        Return lfrmMain.Controls.Find(lstrName, True)(0)
    End Function

    ''' <summary>
    ''' A click as the button raises it (the form is not shown, so PerformClick would not).
    ''' </summary>
    Private Shared Sub Click(lfrmMain As frmMain, lstrButton As String)
        OnUi(Sub() GetType(Button).GetMethod("OnClick", Flags).Invoke(Ctl(lfrmMain, lstrButton), {EventArgs.Empty}))
    End Sub

    ''' <summary>
    ''' Writes the scenario with the given speed and quit time to lstrPath.
    ''' </summary>
    Private Shared Sub WriteScenario(lstrPath As String, ldblSpeed As Double, ldblQuit As Double)
        Dim lobjScenario = JObject.Parse(File.ReadAllText(Path.Combine(RepoRoot, "002_TelreVex", "tests", "scenario", "flight.json")))
        lobjScenario("speed") = ldblSpeed
        lobjScenario("events")(0)("t") = ldblQuit
        File.WriteAllText(lstrPath, lobjScenario.ToString())
    End Sub

    ''' <summary>
    ''' Connects with Connect on the scenario, calls lsubSample on the UI thread every 250 ms while
    ''' the session lasts, and returns once the quit event has enabled Connect again.
    ''' </summary>
    Private Shared Sub Fly(lfrmMain As frmMain, ldblSpeed As Double, ldblQuit As Double, lsubSample As Action)
        Dim lstrScenario = Path.Combine(Path.GetTempPath(), "telrevex-flight-" & Guid.NewGuid().ToString("N") & ".json")
        WriteScenario(lstrScenario, ldblSpeed, ldblQuit)
        Environment.SetEnvironmentVariable("TELREVEX_SCENARIO", lstrScenario)
        Try
            Click(lfrmMain, "cmdConnect")
            Assert.True(WaitFor(Function() OnUi(Function() Task.FromResult(Not Ctl(lfrmMain, "cmdConnect").Enabled)), 15), "not connected")
            Do
                OnUi(lsubSample)
                Threading.Thread.Sleep(250)
            Loop Until OnUi(Function() Task.FromResult(Ctl(lfrmMain, "cmdConnect").Enabled))
        Finally
            Environment.SetEnvironmentVariable("TELREVEX_SCENARIO", Nothing)
            File.Delete(lstrScenario)
        End Try
    End Sub

    <Fact>
    Public Sub Connect_RetriesUntilSimulatorRuns_LabelsFollowScenario_QuitClosesSession()
        Dim lfrmMain = StartedMainForm()
        Dim lstrScenario = Path.Combine(Path.GetTempPath(), "telrevex-late-" & Guid.NewGuid().ToString("N") & ".json")
        Environment.SetEnvironmentVariable("TELREVEX_SCENARIO", lstrScenario)
        Dim lobjSeen As New HashSet(Of String)
        Try
            ' No simulator: the connect waits and tries again.
            Dim lintTries = Text.RegularExpressions.Regex.Matches(LogText(), "Simulator not accessible").Count
            Click(lfrmMain, "cmdConnect")
            Assert.True(WaitFor(Function() Text.RegularExpressions.Regex.Matches(LogText(), "Simulator not accessible").Count >= lintTries + 2, 20))
            Assert.True(OnUi(Function() Task.FromResult(Ctl(lfrmMain, "cmdConnect").Enabled)))

            ' The simulator comes up: the next try connects and the session runs to the quit event.
            WriteScenario(lstrScenario, 2, 36)
            Assert.True(WaitFor(Function() OnUi(Function() Task.FromResult(Not Ctl(lfrmMain, "cmdConnect").Enabled)), 15), "not connected")
            Do
                OnUi(Sub()
                         For Each lstrLabel In {"lblOnGround", "lblNAVLights", "lblVerticalSpeed", "lblAltitude", "lblPushbackStatus", "lblParkingBrakes", "lblGroundSpeed"}
                             lobjSeen.Add(lstrLabel & "=" & Ctl(lfrmMain, lstrLabel).Text)
                         Next
                         lobjSeen.Add("FPS=" & lfrmMain.ToolStripFPSLabel.Text)
                     End Sub)
                Threading.Thread.Sleep(250)
            Loop Until OnUi(Function() Task.FromResult(Ctl(lfrmMain, "cmdConnect").Enabled))
        Finally
            Environment.SetEnvironmentVariable("TELREVEX_SCENARIO", Nothing)
            File.Delete(lstrScenario)
        End Try

        For Each lstrExpected In {"lblOnGround=YES", "lblOnGround=NO", "lblNAVLights=ON", "lblVerticalSpeed=2400", "lblAltitude=24000",
                                  "lblPushbackStatus=YES", "lblParkingBrakes=ON", "lblParkingBrakes=OFF", "lblGroundSpeed=12", "FPS=44", "FPS=30"}
            Assert.Contains(lstrExpected, lobjSeen)
        Next
        Assert.Contains("MSFS2024 has exited", LogText())
        Assert.Equal("🔴 Simulator closed", OnUi(Function() Task.FromResult(Ctl(lfrmMain, "lblStatus_FlightSim").Text)))
        Assert.Null(Member(lfrmMain, "my_SimConnect"))
    End Sub

End Class
