Imports System.Net
Imports System.Reflection
Imports Newtonsoft.Json.Linq

''' <summary>
''' The jobs that call outside services, each through the program's own code against the hosts
''' stand-in (stubs/Hosts) or the GalbeRia SDK stand-in (stubs/GalbeRiaSystem).
''' </summary>
Public Class ServiceTests
    ''' <summary>
    ''' These flags match any instance or shared member, public or not, so private handlers and
    ''' fields of frmMain can be reached by name.
    ''' </summary>
    Private Const FLAGS As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    ''' <summary>
    ''' A method with this name is tried first and invoked with largs. Only when none exists is the
    ''' field's value returned. A name that matches neither makes GetField return Nothing, and the
    ''' call then fails.
    ''' </summary>
    Private Shared Function Member(lfrmMain As frmMain, lstrName As String, ParamArray largs As Object()) As Object
        Dim lobjMethod = GetType(frmMain).GetMethod(lstrName, FLAGS)
        If lobjMethod IsNot Nothing Then Return lobjMethod.Invoke(lfrmMain, largs)
        Return GetType(frmMain).GetField(lstrName, FLAGS).GetValue(lfrmMain)
    End Function

    Private Shared Sub SetField(lfrmMain As frmMain, lstrName As String, lobjValue As Object)
        ' An unknown field name makes GetField return Nothing, so this line fails instead of
        ' silently doing nothing.
        GetType(frmMain).GetField(lstrName, FLAGS).SetValue(lfrmMain, lobjValue)
    End Sub

    Private Shared Function Shown(lfrmMain As frmMain, lstrLabel As String) As String
        ' Find searches nested containers too. Single throws when the name matches no control or
        ' more than one.
        Return lfrmMain.Controls.Find(lstrLabel, True).Single().Text
    End Function

    Private Shared Function LogCount(lstrText As String) As Integer
        ' This counts occurrences by comparing lengths before and after removing them. For
        ' example, a log "abXab" with text "ab" gives (5 - 1) \ 2 = 2. Integer division drops the
        ' remainder.
        Return (LogText().Length - LogText().Replace(lstrText, "").Length) \ lstrText.Length
    End Function

    ''' <summary>
    ''' Answers every message box that opens on the UI thread with the given result and keeps its
    ''' text, until the timer is disposed.
    ''' </summary>
    Private Shared Function AnswerMessageBoxes(lenmAnswer As DialogResult, lobjTexts As List(Of String)) As Timer
        ' The timer runs on the UI thread's message loop, which keeps turning while a message box
        ' blocks inside its own modal loop.
        Dim lobjTimer As New Timer With {.Interval = 100}
        AddHandler lobjTimer.Tick, Sub()
                                       ' Only boxes whose DialogResult is still None are taken, so
                                       ' a box already answered on an earlier tick is not recorded
                                       ' twice. ToList copies the set first, because answering
                                       ' closes forms while the loop runs.
                                       For Each lfrmBox In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.DialogResult = DialogResult.None).ToList()
                                           lobjTexts.Add(CStr(lfrmBox.GetType().GetField("msgbox_text", FLAGS).GetValue(lfrmBox)))
                                           ' Setting DialogResult on a modal form ends its modal
                                           ' loop and hands this answer back to the code that
                                           ' opened it.
                                           lfrmBox.DialogResult = lenmAnswer
                                       Next
                                   End Sub
        lobjTimer.Start()
        ' The caller owns the timer. Message boxes are answered until the caller disposes it, as
        ' the Using blocks below do.
        Return lobjTimer
    End Function

    <Fact>
    Public Sub SimBriefPlan_FillsLabelsCrewAndWelcome_UnknownIdFails_NewFlightReloads()
        Dim lfrmMain = StartedMainForm()
        Dim lobjBoxes As New List(Of String)
        ' The status text is saved so the Finally block can put back whatever the plan loads
        ' overwrote.
        Dim lstrStatus = OnUi(Function() Task.FromResult(lfrmMain.ToolStripStatusLabel.Text))
        Try
            Dim lbolLoaded = OnUi(Async Function()
                                      ' The Using keeps the answering timer alive across the
                                      ' Await, so boxes raised during the download are answered
                                      ' too.
                                      Using AnswerMessageBoxes(DialogResult.OK, lobjBoxes)
                                          SetField(lfrmMain, "fstrSimBriefID", "100002")
                                          ' The private method returns a Task(Of Boolean). The
                                          ' late-bound result is cast so it can be awaited here.
                                          Return Await CType(Member(lfrmMain, "Get_SimBrief_FlightPlan"), Task(Of Boolean))
                                      End Using
                                  End Function)
            Assert.True(lbolLoaded)
            OnUi(Sub()
                     Assert.Equal("AUA 112", Shown(lfrmMain, "lblSimBriefFlight"))
                     Assert.Equal("Austrian Airlines", Shown(lfrmMain, "lblSimBriefAirline"))
                     Assert.Equal("EDDM", Shown(lfrmMain, "lblSimBriefOrigin"))
                     Assert.Equal("EGLL", Shown(lfrmMain, "lblSimBriefDestination"))
                     Assert.Equal("27000", Shown(lfrmMain, "lblSimBriefCruiseAltitude"))
                     Assert.Equal("01:30", Shown(lfrmMain, "lblSimBriefFlightTime"))
                     ' Landing at 14:00 UTC, shown on London's clock.
                     Assert.Equal("14:00", Shown(lfrmMain, "lblSimBriefArrivalTime"))
                     Assert.Contains(Shown(lfrmMain, "lblSimBriefDestinationName"), lfrmMain.txtCaptainWelcome.Text)
                 End Sub)
            ' Loading the plan also sets the cabin crew name, which must no longer be empty.
            Assert.NotEqual("", CabinCrewManager.CabinName)

            ' The stand-in answers an unknown ID with 400; the client shows it and the plan stays.
            Dim lbolUnknown = OnUi(Async Function()
                                       Using AnswerMessageBoxes(DialogResult.OK, lobjBoxes)
                                           SetField(lfrmMain, "fstrSimBriefID", "999999")
                                           Return Await CType(Member(lfrmMain, "Get_SimBrief_FlightPlan"), Task(Of Boolean))
                                       End Using
                                   End Function)
            Assert.False(lbolUnknown)
            ' The error box must name the HTTP status 400.
            Assert.Contains(lobjBoxes, Function(s) s.StartsWith("Error loading SimBrief Flight Plan:") AndAlso s.Contains("400"))
            ' The labels still show the earlier plan, so a failed load leaves the shown data in
            ' place.
            Assert.Equal("AUA 112", OnUi(Function() Task.FromResult(Shown(lfrmMain, "lblSimBriefFlight"))))

            ' New Flight, answered Yes, reloads the configured plan.
            Dim lintReset = LogCount("[NEW FLIGHT] Flight reset completed.")
            ' The answering timer is returned out of the UI call, so it keeps answering the
            ' confirm box after the click handler returns. The reset runs on, and the timer is
            ' only disposed once the log shows the reset completed.
            Dim lobjTimer = OnUi(Function()
                                     SetField(lfrmMain, "fstrSimBriefID", "100001")
                                     Assert.True(lfrmMain.cmdNewFlight.Enabled)
                                     Dim lobjAnswer = AnswerMessageBoxes(DialogResult.Yes, lobjBoxes)
                                     Member(lfrmMain, "cmdNewFlight_Click", lfrmMain.cmdNewFlight, EventArgs.Empty)
                                     Return Task.FromResult(lobjAnswer)
                                 End Function)
            Assert.True(WaitFor(Function() LogCount("[NEW FLIGHT] Flight reset completed.") > lintReset, 60))
            OnUi(Sub() lobjTimer.Dispose())
            Assert.Contains("Do you want to start a new flight?" & vbCrLf & vbCrLf & "The current flight data, cabin announcements, checklists and map will be reset.", lobjBoxes)
            ' The reset reloads the plan for ID 100001, which shows flight DLH 100.
            Assert.Equal("DLH 100", OnUi(Function() Task.FromResult(Shown(lfrmMain, "lblSimBriefFlight"))))
        Finally
            OnUi(Sub()
                     SetField(lfrmMain, "fstrSimBriefID", "100001")
                     ' The button is enabled again in case the reset left it disabled.
                     lfrmMain.cmdNewFlight.Enabled = True
                     lfrmMain.ToolStripStatusLabel.Text = lstrStatus
                 End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub MetarRoute_ServesStationsThroughSetting_BadIdsGet400()
        StartedMainForm()
        ' Lower-case and mixed IDs are accepted. The answer lists the stations in the order they
        ' were asked for.
        Dim larrObservations = JArray.Parse(Http.GetStringAsync("http://127.0.0.1:6060/api/metar?ids=eddf,EDDM").Result)
        Assert.Equal({"EDDF 010920Z 25008KT 9999 FEW030 08/03 Q1018 NOSIG", "EDDM 010920Z 26006KT CAVOK 06/01 Q1015 NOSIG"}, larrObservations.Select(Function(o) CStr(o("rawOb"))))
        ' Each of these lists, malformed, three stations or empty, must be refused with 400.
        For Each lstrIds In {"EDD1", "EDDF,EDDM,LOWW", ""}
            Assert.Equal(HttpStatusCode.BadRequest, Http.GetAsync("http://127.0.0.1:6060/api/metar?ids=" & lstrIds).Result.StatusCode)
        Next
    End Sub

    <Fact>
    Public Sub UpdateCheck_NewerVersionMarksUpdate_SameVersionReportsNone()
        Dim lfrmMain = StartedMainForm()
        Dim lstrStatus = OnUi(Function() Task.FromResult(lfrmMain.ToolStripStatusLabel.Text))
        ' The configured address is saved so the Finally block can restore it.
        Dim lstrUrl = frmMain.Config("UpdateXmlUrl")
        ' The update stand-in compares with the running program's version, as the program's own start does.
        Dim lobjInstalled = If(Assembly.GetEntryAssembly(), GetType(frmMain).Assembly).GetName().Version
        Dim lstrFile = Path.Combine(WorkFolder, "webroot", "svc-update.xml")
        Directory.CreateDirectory(Path.GetDirectoryName(lstrFile))
        Try
            frmMain.Config("UpdateXmlUrl") = "http://127.0.0.1:6060/svc-update.xml"
            For Each lobjVersion In {lobjInstalled, New Version(lobjInstalled.Major + 1, 0, 0, 0)}
                File.WriteAllText(lstrFile, $"<item><version>{lobjVersion}</version><url>http://127.0.0.1:8090/updater/TelreVex.zip</url></item>")
                ' Get_Check_Update must return True for both files, the equal one and the newer
                ' one.
                Assert.True(OnUi(Function() CType(Member(lfrmMain, "Get_Check_Update"), Task(Of Boolean))))
            Next
            ' Each of the two checks must have written its own log line, one for each case.
            Assert.True(WaitFor(Function() LogText().Contains($"[UPDATE] No update available (installed {lobjInstalled}).") AndAlso
                                           LogText().Contains($"[UPDATE] Version {lobjInstalled.Major + 1}.0.0.0 available (installed {lobjInstalled})"), 5))
            Assert.True(WaitFor(Function() OnUi(Function() Task.FromResult(lfrmMain.ToolStripStatusLabel.Text)) = $"Update {lobjInstalled.Major + 1}.0.0.0 available!", 5))
            ' Only the newer version sets InfoUpdate.
            Assert.True(Global.TelreVex.My.MySettings.Default.InfoUpdate)
        Finally
            ' A set InfoUpdate would open the updates page at the next start.
            Global.TelreVex.My.MySettings.Default.InfoUpdate = False
            ' Saving makes the cleared flag persist beyond this process.
            Global.TelreVex.My.MySettings.Default.Save()
            frmMain.Config("UpdateXmlUrl") = lstrUrl
            File.Delete(lstrFile)
            OnUi(Sub() lfrmMain.ToolStripStatusLabel.Text = lstrStatus)
        End Try
    End Sub

    <Fact>
    Public Sub GalbeRiaAircraft_SignChangesReachLabelsAndProvider_FmsXmlPassedOn()
        Dim lfrmMain = StartedMainForm()
        Dim lstrFile = Path.Combine(RepoRoot, "stubs", "Hosts", "data", "galberia", "aircraft.xml")
        Dim lstrAircraft = File.ReadAllText(lstrFile)
        Dim lfncSigns = Function() OnUi(Function() Task.FromResult(Shown(lfrmMain, "lblSeatbeltSign") & "/" & Shown(lfrmMain, "lblSmokingSign")))
        Try
            ' The signs are read by polling, so the test waits for the values taken from the
            ' unchanged file.
            Assert.True(WaitFor(Function() lfncSigns() = "ON/ON", 10))
            ' Both sign values change from 1 to 0 in the file the program polls.
            File.WriteAllText(lstrFile, lstrAircraft.Replace("<seatbeltSign>1<", "<seatbeltSign>0<").Replace("<noSmokingSign>1<", "<noSmokingSign>0<"))
            Assert.True(WaitFor(Function() lfncSigns() = "OFF/OFF", 10))
            ' The provider behind the labels must report both signs off as well.
            Dim lobjProvider As IAircraftProvider = Member(lfrmMain, "fobjAircraftProvider")
            Assert.False(lobjProvider.SeatbeltSign OrElse lobjProvider.SmokingSign)
        Finally
            ' The original file is written back even when an assert fails. The wait after the
            ' block then makes sure the program has picked it up before later tests run.
            File.WriteAllText(lstrFile, lstrAircraft)
        End Try
        Assert.True(WaitFor(Function() lfncSigns() = "ON/ON", 10))

        Dim lobjFms = JObject.Parse(Http.GetStringAsync("http://127.0.0.1:6060/xml?query=fms").Result)
        Assert.Equal("DLH100", CStr(lobjFms("fms")("flightNumber")))
        ' Waypoint index 2 is the third waypoint in the returned route.
        Assert.Equal("ROKIL", CStr(lobjFms("fms")("route")("waypoint")(2)("@ident")))
    End Sub

    <Fact>
    Public Sub GalbeRiaStart_LogsFailedDriveScan_SdkClientReadsEfisRange()
        Dim lfrmMain = StartedMainForm()
        Dim lintScans = LogCount("GalbeRiaB738.exe could not be found!")
        OnUi(Async Function()
                 ' The flag is raised only for this call and lowered afterwards, so the start scan
                 ' runs once here.
                 SetField(lfrmMain, "fbolGalbeRiaStart", True)
                 Await CType(Member(lfrmMain, "StartGalbeRiaAndBatcAsync"), Task)
                 SetField(lfrmMain, "fbolGalbeRiaStart", False)
                 Return True
             End Function)
        Assert.True(WaitFor(Function() LogCount("GalbeRiaB738.exe could not be found!") > lintScans, 5))

        ' No GalbeRia process exists here, so the SDK part of RunWcfTest("efis") is driven directly.
        Dim lobjSdk = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(RepoRoot, "stubs/GalbeRiaSystem/bin/Debug/net48/GalbeRiaSystem.exe")}"" --datarefs ""{Path.Combine(RepoRoot, "stubs/GalbeRiaSystem/datarefs.txt")}""") With {.UseShellExecute = False})
        Try
            ' This waits until the SDK process answers before the client connects.
            Assert.True(OnUi(Function() CType(Member(lfrmMain, "WaitForGalveVioAsync"), Task(Of Boolean))))
            Dim lobjClient As GalbeRiaSdkClient = Member(lfrmMain, "wcfClient")
            ' Connect blocks, so it runs on a pool thread, and its result is taken there.
            Assert.True(Task.Run(Function() lobjClient.Connect("", "efis")).Result)
            OnUi(Sub() Member(lfrmMain, "StartEfisMonitoring"))
            ' The range is read from the SDK process, and 20 must arrive in the shared module
            ' value.
            Assert.True(WaitFor(Function() modFunction.gintEfisRange = 20, 10))
            Assert.True(WaitFor(Function() LogText().Contains("[EFIS] Initial RANGE = 20"), 5))
        Finally
            ' The null-conditional stop covers the case where monitoring never created its timer.
            OnUi(Sub() CType(Member(lfrmMain, "fobjEfisTimer"), Timer)?.Stop())
            ' Killing the process in Finally keeps the SDK from outliving a failed test.
            lobjSdk.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub BeyondAtcFeed_SetsClearanceValuesForUserCallsign_LauncherFindsNoBeyondAtc()
        Dim lfrmMain = StartedMainForm()
        ' Each value is reset to "---" so the wait below can only pass on values delivered after
        ' this point.
        modFunction.gstrBeyondATCGate = "---"
        modFunction.gstrDepartureRunway = "---"
        modFunction.gstrArrivalRunway = "---"
        modFunction.gstrBeyondATCSID = "---"
        modFunction.gstrBeyondATCSTAR = "---"
        modFunction.gstrBeyondATCClearedAltitude = "---"
        modFunction.gstrBeyondATCQnh = "---"
        modFunction.gbolPushbackApproved = False
        ' The stand-in repeats its file whenever the service reconnects after 5 s of silence.
        Assert.True(WaitFor(Function() modFunction.gstrBeyondATCGate = "K12" AndAlso modFunction.gstrDepartureRunway = "25C" AndAlso
                                       modFunction.gstrArrivalRunway = "26R" AndAlso modFunction.gstrBeyondATCSID = "TOBAK7F" AndAlso
                                       modFunction.gstrBeyondATCSTAR = "ROKIL1A" AndAlso modFunction.gbolPushbackApproved AndAlso
                                       modFunction.gstrBeyondATCClearedAltitude <> "---" AndAlso modFunction.gstrBeyondATCQnh <> "---", 20))
        ' Any one of these altitudes is accepted.
        Assert.Contains(modFunction.gstrBeyondATCClearedAltitude, {"5000 ft", "FL240", "11000 ft"})
        Assert.Contains(modFunction.gstrBeyondATCQnh, {"1018", "1015"})

        ' StartBATC waits for the named process (here the running one), then StartBeyondATC looks for BeyondATC.exe.
        Dim lintNotFound = LogCount("BeyondATC.exe not found.")
        ' The current process always exists, so the wait for the named process ends at once and
        ' only the BeyondATC.exe lookup is left to log.
        Member(lfrmMain, "StartBATC", Process.GetCurrentProcess().ProcessName)
        Assert.True(WaitFor(Function() LogCount("BeyondATC.exe not found.") > lintNotFound, 5))
    End Sub

    <Fact>
    Public Sub IvaoData_ReadFromSettingAddress_ErrorStatusGivesNothing()
        Dim lfrmMain = StartedMainForm()
        ' The start kept the data where the program reads it.
        Dim lobjData = CType(Member(lfrmMain, "whazzupData"), JObject)
        Assert.Equal({"EDDF_25C_TWR", "EDDF_GND", "EDDM_26R_TWR", "LOWW_TWR"}, lobjData("controllers").Select(Function(c) CStr(c("callsign"))))

        Dim lstrUrl = frmMain.Config("IvaoWhazzupUrl")
        Try
            frmMain.Config("IvaoWhazzupUrl") = "http://127.0.0.1:8090/v2/tracker/none"
            ' The tracker address answers with an error status. The method must return Nothing and
            ' log the status name.
            Assert.Null(OnUi(Function() lfrmMain.Get_Loading_IVAO_Data()))
            Assert.True(WaitFor(Function() LogText().Contains("IVAO API Error: NotFound"), 5))
        Finally
            ' The original address is restored even when an assert fails.
            frmMain.Config("IvaoWhazzupUrl") = lstrUrl
        End Try
    End Sub

End Class
