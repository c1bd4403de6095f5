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
    ''' Writes the scenario with the given speed, quit time and simulator version to lstrPath.
    ''' </summary>
    Private Shared Sub WriteScenario(lstrPath As String, ldblSpeed As Double, ldblQuit As Double, Optional lintVersion As Integer = 12)
        Dim lobjScenario = JObject.Parse(File.ReadAllText(Path.Combine(RepoRoot, "TelreVex", "tests", "scenario", "flight.json")))
        lobjScenario("speed") = ldblSpeed
        lobjScenario("version") = lintVersion
        lobjScenario("events")(0)("t") = ldblQuit
        File.WriteAllText(lstrPath, lobjScenario.ToString())
    End Sub

    ''' <summary>
    ''' Connects with Connect on the scenario, calls lsubSample every 250 ms while the session lasts,
    ''' and returns once the quit event has enabled Connect again.
    ''' </summary>
    Private Shared Sub Fly(lfrmMain As frmMain, ldblSpeed As Double, ldblQuit As Double, lsubSample As Action)
        Dim lstrScenario = Path.Combine(Path.GetTempPath(), "telrevex-flight-" & Guid.NewGuid().ToString("N") & ".json")
        WriteScenario(lstrScenario, ldblSpeed, ldblQuit)
        Environment.SetEnvironmentVariable("TELREVEX_SCENARIO", lstrScenario)
        Try
            Click(lfrmMain, "cmdConnect")
            Assert.True(WaitFor(Function() OnUi(Function() Task.FromResult(Not Ctl(lfrmMain, "cmdConnect").Enabled)), 15), "not connected")
            ' A failing sample is kept until the session has ended, so the next test finds Connect enabled.
            Dim lobjFailure As Exception = Nothing
            Do
                Try
                    lsubSample()
                Catch ex As Exception
                    lobjFailure = If(lobjFailure, ex)
                End Try
                Threading.Thread.Sleep(250)
            Loop Until OnUi(Function() Task.FromResult(Ctl(lfrmMain, "cmdConnect").Enabled))
            If lobjFailure IsNot Nothing Then Throw lobjFailure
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

            ' The simulator (MSFS 2020) comes up: the next try connects and the session runs to the quit event.
            WriteScenario(lstrScenario, 2, 39, 11)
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
        Assert.Contains("MSFS2020 has exited", LogText())
        Assert.Equal("🔴 Simulator closed", OnUi(Function() Task.FromResult(Ctl(lfrmMain, "lblStatus_FlightSim").Text)))
        Assert.Null(Member(lfrmMain, "my_SimConnect"))
    End Sub

    Private Shared Function UiText(lfrmMain As frmMain, lstrName As String) As String
        Return OnUi(Function() Task.FromResult(Ctl(lfrmMain, lstrName).Text))
    End Function

    <Fact>
    Public Sub FlightLogic_PhasesDriveCabinConditionsAndChecklist_TurbulenceFromMotion()
        Dim lfrmMain = StartedMainForm()
        Dim lobjPhases As New List(Of String), lobjRows As New List(Of Integer), lobjSeen As New HashSet(Of String)
        Http.GetStringAsync("http://127.0.0.1:6060/api/reset").Wait()
        Dim lintLogStart = LogText().Length
        ' The program reads the simulator's local time once a session; a new minute counts as a change.
        SetMember(lfrmMain, "fintLastLocalTimeMinute", -1)
        gdatLocalTime = Date.MinValue
        SetMember(lfrmMain, "fbolCabinAnnouncementChecked", True)
        ' A descent announcement played earlier in the run marks the flight inbound for the program's life.
        Dim lobjDescent = Member(lfrmMain, "fbolDescentFlag")
        SetMember(lfrmMain, "fbolDescentFlag", False)
        Try
            Fly(lfrmMain, 1, 32,
                Sub()
                    ' The map page asks for the aircraft, which advances the phase.
                    Dim lobjAircraft = JObject.Parse(Http.GetStringAsync("http://127.0.0.1:6060/api/aircraft").Result)
                    Dim lstrPhase = CStr(lobjAircraft("Phase"))
                    lobjSeen.Add("GroundSpeed=" & CDbl(lobjAircraft("GroundSpeed")))
                    If lobjPhases.LastOrDefault() <> lstrPhase Then lobjPhases.Add(lstrPhase)
                    OnUi(Sub()
                             Dim lintRow = CType(Ctl(lfrmMain, "lstCheckList"), ListBox).SelectedIndex
                             If lobjRows.LastOrDefault() <> lintRow Then lobjRows.Add(lintRow)
                             lobjSeen.Add("Turbulence=" & Ctl(lfrmMain, "lblTurbulence").Text)
                             For Each lstrCondition In {"Safety", "CrewClimb", "Climb", "Cruise", "Descent", "TaxiLanding"}
                                 If CBool(Member(lfrmMain, "fbol" & lstrCondition & "Condition")) Then lobjSeen.Add(lstrCondition)
                             Next
                         End Sub)
                End Sub)
        Finally
            SetMember(lfrmMain, "fbolCabinAnnouncementChecked", False)
            SetMember(lfrmMain, "fbolDescentFlag", lobjDescent)
        End Try

        Assert.Equal({"DEPARTURE", "CLIMB", "CRUISE", "DESCENT", "ARRIVAL"}, lobjPhases.SkipWhile(Function(p) p <> "DEPARTURE").ToArray())
        Assert.Superset(New HashSet(Of String) From {"Safety", "CrewClimb", "Climb", "Cruise", "Descent", "GroundSpeed=300"}, lobjSeen)
        ' Taxi (3) on the taxiway with taxi lights, Takeoff (5) on the roll, After Takeoff (6) in climb
        ' and cruise, Descent (7); the rows only go forward (the first is the one the flight found).
        Assert.Superset(New HashSet(Of Integer) From {3, 5, 6, 7}, lobjRows.ToHashSet())
        Assert.Equal(lobjRows.Skip(1).OrderBy(Function(r) r), lobjRows.Skip(1))
        ' The simulator's local time (10:00) was taken over, and no tick of the flight logic failed.
        Assert.Equal("10:00", gdatLocalTime.ToString("HH:mm"))
        Assert.DoesNotContain("[FLIGHT LOGIC ERROR]", LogText().Substring(lintLogStart))
        Assert.Contains(lobjSeen, Function(s) {"Turbulence=Light", "Turbulence=Moderate", "Turbulence=Severe"}.Contains(s))
    End Sub

    <Fact>
    Public Sub Traffic_RequestsFillAiTrafficAndGroundVehicleLists()
        Dim lfrmMain = StartedMainForm()
        Dim lobjTraffic As JObject = Nothing, lobjVehicles As JObject = Nothing
        OnUi(Sub()
                 CType(Ctl(lfrmMain, "chkAITrafficMap"), CheckBox).Checked = True
                 CType(Ctl(lfrmMain, "chkGroundTraffic"), CheckBox).Checked = True
             End Sub)
        Try
            Fly(lfrmMain, 1, 6,
                Sub()
                    ' The traffic as the polling keeps it up to the end; the vehicles are emptied by the quit.
                    lobjTraffic = JObject.Parse(Http.GetStringAsync("http://127.0.0.1:6060/aitraffic").Result)
                    Dim lobjNow = JObject.Parse(Http.GetStringAsync("http://127.0.0.1:6060/api/groundvehicles").Result)
                    If CInt(lobjNow("Count")) > 0 Then lobjVehicles = lobjNow
                End Sub)
        Finally
            OnUi(Sub()
                     CType(Ctl(lfrmMain, "chkAITrafficMap"), CheckBox).Checked = False
                     CType(Ctl(lfrmMain, "chkGroundTraffic"), CheckBox).Checked = False
                 End Sub)
        End Try

        ' The 747 at the gate next door is within 10 km; the A350 in Munich and the user's own aircraft are not listed.
        Assert.Equal(1, CInt(lobjTraffic("Count")))
        Assert.Equal("Boeing 747-8 Lufthansa", CStr(lobjTraffic("Traffic")(0)("AircraftTitle")))
        Assert.Equal({"pushback", "fuel"}, lobjVehicles("Vehicles").Select(Function(v) CStr(v("VehicleType"))).OrderByDescending(Function(t) t).ToArray())
    End Sub

    <Fact>
    Public Sub Vibration_TelemetryDrivesShaker_ToneAndWavTestsPlayOnChosenCard()
        Dim lfrmMain = StartedMainForm()
        Dim lstrOut = NewAudioOut()
        Dim lintLogStart = LogText().Length
        Dim lobjSettings = {"Vibration", "VibrationBassShaker", "VibrationFlaps", "VibrationTaxiBumps"}
        Try
            ' The vibration settings as saved, read by the start's initialisation.
            For Each lstrKey In lobjSettings
                frmMain.Config(lstrKey) = "True"
            Next
            OnUi(Sub() Invoke(lfrmMain, "InitializeVibration"))
            Fly(lfrmMain, 2, 36, Sub() Return)
            Dim lstrLog = LogText().Substring(lintLogStart)
            For Each lstrEffect In {"[TAXI BUMP]", "[TOUCHDOWN EFFECT]", "[FLAPS RESULT]", "Bass Shaker initialized. Device=0"}
                Assert.Contains(lstrEffect, lstrLog)
            Next
            ' The shaker output (IEEE float, mono) carried the rumble.
            Dim lstrShaker = Directory.GetFiles(lstrOut).OrderBy(Function(f) f).First()
            Dim lbytShaker = ReadShared(lstrShaker)
            Assert.True(Enumerable.Range(0, (lbytShaker.Length - 100) \ 4).Any(Function(i) Math.Abs(BitConverter.ToSingle(lbytShaker, 100 + i * 4)) > 0.05F))

            ' Tone test on the shaker's card, then the WAV test on the chosen card.
            Click(lfrmMain, "cmdTestBassShaker")
            Threading.Thread.Sleep(500)
            Click(lfrmMain, "cmdTestBassShaker")
            Dim lintFiles = Directory.GetFiles(lstrOut).Length
            Click(lfrmMain, "cmdShakerWavTest")
            Assert.True(WaitFor(Function() Directory.GetFiles(lstrOut).Length > lintFiles, 5))
            Threading.Thread.Sleep(500)
            Click(lfrmMain, "cmdShakerWavTest")
            lstrLog = LogText().Substring(lintLogStart)
            Assert.Contains("[BASS TEST] START | DeviceID=0 | Frequency=24 Hz", lstrLog)
            Assert.Contains("[SHAKER WAV TEST] Started | DeviceID=0", lstrLog)
        Finally
            For Each lstrKey In lobjSettings
                frmMain.Config(lstrKey) = If(lstrKey = "VibrationTaxiBumps", "True", "False")
            Next
            OnUi(Sub() Invoke(lfrmMain, "StopVibrationAudio"))
            OnUi(Sub() Invoke(lfrmMain, "InitializeVibration"))
            Environment.SetEnvironmentVariable("TELREVEX_AUDIO_OUT", Nothing)
        End Try
    End Sub

    Private Shared Function ReadShared(lstrFile As String) As Byte()
        Using lobjStream As New FileStream(lstrFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete), lobjMemory As New MemoryStream()
            lobjStream.CopyTo(lobjMemory)
            Return lobjMemory.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub AircraftProviders_PmdgClientDataAndIniBuildsLVarsSetCabinSigns()
        Dim lfrmMain = StartedMainForm()
        Dim lstrProvider = gstrAircraftProvider
        Dim lstrConfigHome = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Dim lstrHome = Path.Combine(Path.GetTempPath(), "telrevex-pmdg-" & Guid.NewGuid().ToString("N"))
        Dim lstrIni = Path.Combine(lstrHome, "Microsoft Flight Simulator 2024", "WASM", "MSFS2020", "pmdg-aircraft-738", "work", "737_Options.ini")
        Directory.CreateDirectory(Path.GetDirectoryName(lstrIni))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", lstrHome)
        Try
            ' PMDG: the SDK broadcast must be enabled in 737_Options.ini.
            File.WriteAllText(lstrIni, "[SDK]" & vbLf & "EnableDataBroadcast=0" & vbLf)
            Assert.False(OnUi(Function() Task.FromResult(CBool(Invoke(lfrmMain, "CheckPMDGDataBroadcast")))))
            File.WriteAllText(lstrIni, "[SDK]" & vbLf & "EnableDataBroadcast=1 ; on" & vbLf)
            Assert.True(OnUi(Function() Task.FromResult(CBool(Invoke(lfrmMain, "CheckPMDGDataBroadcast")))))

            ' Belts selector 2 and no-smoking 1 switch the signs on, 0 switches them off again. Both
            ' flights run at a quarter of real time, so a stalled UI thread on a slow machine still
            ' registers the requests and shows each reading before the next one or the quit.
            Dim lobjPmdg As New List(Of String)
            gstrAircraftProvider = "PMDG"
            OnUi(Sub() Invoke(lfrmMain, "InitializeAircraftProvider"))
            Fly(lfrmMain, 0.25, 5, Sub() lobjPmdg.Add(UiText(lfrmMain, "lblSeatbeltSign") & "/" & UiText(lfrmMain, "lblSmokingSign")))
            Assert.Contains("ON/ON", lobjPmdg)
            Assert.Equal("OFF/OFF", lobjPmdg.Last())

            ' iniBuilds: switch position 0 is on, here from the start. The flight ends before the
            ' take-off roll.
            Dim lobjIni As New List(Of String)
            gstrAircraftProvider = "iniBuilds"
            OnUi(Sub() Invoke(lfrmMain, "InitializeAircraftProvider"))
            Fly(lfrmMain, 0.25, 7.5, Sub() lobjIni.Add(UiText(lfrmMain, "lblSeatbeltSign") & "/" & UiText(lfrmMain, "lblSmokingSign")))
            Assert.Equal("ON/ON", lobjIni.Last())
        Finally
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", lstrConfigHome)
            Directory.Delete(lstrHome, True)
            gstrAircraftProvider = lstrProvider
            OnUi(Sub() Invoke(lfrmMain, "InitializeAircraftProvider"))
        End Try
    End Sub

End Class
