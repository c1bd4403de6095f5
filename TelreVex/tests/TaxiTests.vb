Imports System.Net.WebSockets
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' Taxi routing over the simulator's facility data, and the GSX bridge, on the SimConnect
''' stand-in's scenario (stubs/scenario/scenario.json).
''' </summary>
Public Class TaxiTests

    Private Shared ReadOnly WebRoot As String = Path.Combine(WorkFolder, "webroot")
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Private Shared Function Member(lfrmMain As frmMain, lstrName As String) As Object
        Return GetType(frmMain).GetField(lstrName, Flags).GetValue(lfrmMain)
    End Function

    ''' <summary>
    ''' Closes the running session the way the program does and connects again with cmdConnect on
    ''' the scenario, which the stand-in replays from its start; the simulator's log goes to lstrLog.
    ''' </summary>
    Private Shared Function Reconnect(lstrScenario As String, lstrLog As String) As frmMain
        Dim lfrmMain = StartedMainForm()
        Dim lstrOld = {Environment.GetEnvironmentVariable("TELREVEX_SCENARIO"), Environment.GetEnvironmentVariable("TELREVEX_SIMCONNECT_LOG")}
        Environment.SetEnvironmentVariable("TELREVEX_SCENARIO", lstrScenario)
        Environment.SetEnvironmentVariable("TELREVEX_SIMCONNECT_LOG", lstrLog)
        File.Delete(lstrLog)
        Try
            OnUi(Sub()
                     GetType(frmMain).GetMethod("CloseConnection", Flags).Invoke(lfrmMain, Nothing)
                     Click(lfrmMain.cmdConnect)
                 End Sub)
            Assert.True(WaitFor(Function() gbolSimConnect AndAlso OnUi(Function() Task.FromResult(lfrmMain.ToolStripStatusLabel.Text)) = "Ready...", 20))
        Finally
            Environment.SetEnvironmentVariable("TELREVEX_SCENARIO", lstrOld(0))
            Environment.SetEnvironmentVariable("TELREVEX_SIMCONNECT_LOG", lstrOld(1))
        End Try
        Return lfrmMain
    End Function

    ''' <summary>
    ''' Raises the button's Click as a click does (the tests' form is not shown, so PerformClick
    ''' would not).
    ''' </summary>
    Private Shared Sub Click(lobjButton As Control)
        GetType(Control).GetMethod("OnClick", Flags).Invoke(lobjButton, {EventArgs.Empty})
    End Sub

    Private Shared Function PostTaxi(lstrBody As String) As JObject
        Dim lobjResponse = Http.PostAsync("http://127.0.0.1:6060/api/taxi", New Net.Http.StringContent(lstrBody, Encoding.UTF8, "application/json")).Result
        Return JObject.Parse(lobjResponse.Content.ReadAsStringAsync().Result)
    End Function

    <Fact>
    Public Sub DepartureTaxi_FacilityDataBuildsNetwork_ClearanceGetsRoute()
        File.Delete(Path.Combine(WebRoot, "MSFSFacility_EDDF.json"))
        File.Delete(Path.Combine(WebRoot, "airport_taxi_eddf.geojson"))
        Dim lfrmMain = Reconnect(Path.Combine(RepoRoot, "stubs", "scenario", "scenario.json"), Path.Combine(WorkFolder, "simconnect-taxi.log"))

        ' The facility records become the cached network that /mapdata serves.
        Assert.True(WaitFor(Function() File.Exists(Path.Combine(WebRoot, "MSFSFacility_EDDF.json")), 20))
        Dim lobjMap = JObject.Parse(Http.GetStringAsync("http://127.0.0.1:6060/mapdata?icao=EDDF").Result)
        Assert.Equal(14, lobjMap("points").Count())
        Assert.Equal(18, lobjMap("paths").Count())
        Assert.Equal(3, lobjMap("runways").Count())

        ' Parked at stand 26 (parking 2, taxi point 2): cmdRoute logs where a route starts.
        Assert.True(WaitFor(Function() CBool(Member(lfrmMain, "fbolAircraftFacilityPositionValid")), 10))
        OnUi(Sub() Click(lfrmMain.cmdRoute))
        Assert.True(WaitFor(Function() LogText().Contains("| ParkingIndex=2 | StartTaxiPoint=2"), 5))

        Dim lobjRoute = PostTaxi("{""Airport"":""EDDF"",""RawText"":""Lufthansa 100, taxi to runway 25C via L, N8""}")
        Assert.Equal("25C", CStr(lobjRoute("Runway")))
        ' Taxi points 2 -> 3 -> 4 along L, 5 -> 6 along N8 to the holding point of 25C.
        Dim lobjPoints = lobjRoute("TaxiRoute").Select(Function(p) (Lat:=CDbl(p("Lat")), Lon:=CDbl(p("Lon")))).ToList()
        Assert.Equal(5, lobjPoints.Count)
        Assert.Equal(50.033333 + 1379 / 111320.0, lobjPoints.Last().Lat, 4)
        Assert.Equal(8.570556 + 1152 / (111320.0 * Math.Cos(50.033333 * Math.PI / 180)), lobjPoints.Last().Lon, 4)
        ' A sentence after the taxiway list is no part of it, and "and" joins two names.
        Assert.Equal(5, PostTaxi("{""Airport"":""EDDF"",""RawText"":""Lufthansa 100, taxi to runway 25C via L, N8. Contact ground on 121.900.""}")("TaxiRoute").Count())
        Assert.Equal(5, PostTaxi("{""Airport"":""EDDF"",""RawText"":""Lufthansa 100, taxi to runway 25C via L and N8""}")("TaxiRoute").Count())

        ' The route's GeoJSON: [lon, lat] from the stand, then the route's nodes.
        Dim lobjLine = JObject.Parse(File.ReadAllText(Path.Combine(WebRoot, "airport_taxi_eddf.geojson")))("features")(0)("geometry")("coordinates")
        Assert.Equal(6, lobjLine.Count())
        Assert.Equal(lobjPoints.Last().Lon, CDbl(lobjLine.Last()(0)), 4)
        Assert.Equal(lobjPoints.Last().Lat, CDbl(lobjLine.Last()(1)), 4)

        ' The holding-point diagnosis ranks the hold nodes (type 2: points 6 and 10) by their
        ' distance to the reference hold, nearest first.
        OnUi(Sub()
                 Dim lobjNodes = CType(Member(lfrmMain, "fobjMSFSFacilityTaxiGraph"), MSFSFacilityTaxiGraph).Nodes
                 GetType(frmMain).GetMethod("DiagnoseDepartureHoldingRoutes", Flags).Invoke(lfrmMain, {"25C", lobjNodes(2), lobjNodes(10), 2})
             End Sub)
        Dim lstrRanked = File.ReadAllLines(Path.Combine(WorkFolder, "Log", "TaxiRouterLog.log")).Where(Function(l) l.Contains("[FACILITY HOLD ROUTE TEST] Node=")).Reverse().Take(2).Reverse()
        Assert.Equal({"Node=10", "Node=6"}, lstrRanked.Select(Function(l) l.Split("|"c)(0).Split("]"c)(1).Trim()))

        ' A runway crossing: the taxiways before it, then those after "continue taxi via".
        PostTaxi("{""Airport"":""EDDF"",""RawText"":""Lufthansa 100, taxi to runway 25C via N, cross runway 18, continue taxi via L.""}")
        Assert.Contains("[FACILITY DEPARTURE] ROUTE START | RWY=25C | Taxiways=N,L", SharedText(Path.Combine(WorkFolder, "Log", "TaxiRouterLog.log")))
    End Sub

    <Fact>
    Public Sub ArrivalTaxi_LoadsDuringDescent_ClearanceGetsRouteToStand()
        ' Descending from FL350 right above EDDM's exit B6 (taxi point 1 of its network).
        Dim lobjScenario = JObject.Parse(File.ReadAllText(Path.Combine(RepoRoot, "stubs", "scenario", "scenario.json")))
        Dim lstrLat = (48.353783 - 1176 / 111320.0).ToString(Globalization.CultureInfo.InvariantCulture)
        Dim lstrLon = (11.786086 - 198 / (111320.0 * Math.Cos(48.353783 * Math.PI / 180))).ToString(Globalization.CultureInfo.InvariantCulture)
        lobjScenario("user") = JArray.Parse($"[{{""fields"": [""t"", ""PLANE LATITUDE"", ""PLANE LONGITUDE"", ""PLANE ALTITUDE"", ""PLANE ALT ABOVE GROUND"", ""GROUND VELOCITY""],
            ""rows"": [[0, {lstrLat}, {lstrLon}, 35000, 33500, 450], [2, null, null, 35000, 33500, null], [8, null, null, 15000, 13500, null]]}}]")
        lobjScenario.Remove("events")
        Dim lstrScenario = Path.Combine(WorkFolder, "scenario-descent.json")
        File.WriteAllText(lstrScenario, lobjScenario.ToString())
        File.Delete(Path.Combine(WebRoot, "MSFSFacility_EDDM.json"))
        Dim lfrmMain = Reconnect(lstrScenario, Path.Combine(WorkFolder, "simconnect-arrival.log"))
        Try
            ' The tablet's polling of /api/aircraft moves the phase on; in DESCENT the arrival's
            ' facility data loads.
            Assert.True(WaitFor(Function()
                                    Http.GetStringAsync("http://127.0.0.1:6060/api/aircraft").Wait()
                                    Return File.Exists(Path.Combine(WebRoot, "MSFSFacility_EDDM.json"))
                                End Function, 20))
            Assert.True(WaitFor(Function() CBool(Member(lfrmMain, "fbolAircraftFacilityPositionValid")), 10))

            Dim lobjRoute = PostTaxi("{""Airport"":""EDDM"",""RawText"":""Lufthansa 100, taxi to stand H32 via B6, B, L""}")
            Assert.Equal("H32", CStr(lobjRoute("Gate")))
            ' Taxi points 1 -> 3 -> 4 (B6), 5 (B), 6 (L), the stand's connector.
            Dim lobjLast = lobjRoute("TaxiRoute").Last()
            Assert.Equal(5, lobjRoute("TaxiRoute").Count())
            Assert.Equal(48.353783 - 220 / 111320.0, CDbl(lobjLast("Lat")), 4)
            Assert.Contains("[FACILITY ARRIVAL EDGE] 5 -> 6 | Taxiway=L", File.ReadAllText(Path.Combine(WorkFolder, "Log", "TaxiRouterLog.log")))
        Finally
            Http.PostAsync("http://127.0.0.1:6060/api/reset", Nothing).Wait()
        End Try
    End Sub

    Private Shared Function Receive(lobjSocket As ClientWebSocket) As JObject
        Dim lbytBuffer(65535) As Byte
        Dim lobjResult = lobjSocket.ReceiveAsync(New ArraySegment(Of Byte)(lbytBuffer), New CancellationTokenSource(10000).Token).Result
        Return JObject.Parse(Encoding.UTF8.GetString(lbytBuffer, 0, lobjResult.Count))
    End Function

    Private Shared Sub Send(lobjSocket As ClientWebSocket, lstrMessage As String)
        lobjSocket.SendAsync(New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(lstrMessage)), WebSocketMessageType.Text, True, CancellationToken.None).Wait()
    End Sub

    <Fact>
    Public Sub GsxBridge_TabletCommandsBecomeLVarsAndEvents_MenuChangesArePushed()
        ' An MSFS 2024 install whose Community folder holds GSX's menu file.
        Dim lstrGsx = Path.Combine(WorkFolder, "gsx")
        Dim lstrCfg = Path.Combine(lstrGsx, "share", "Packages", "Microsoft.Limitless_8wekyb3d8bbwe", "LocalCache")
        Dim lstrPanel = Path.Combine(lstrGsx, "packages", "Community", "fsdreamteam-gsx-pro", "html_ui", "InGamePanels", "FSDT_GSX_Panel")
        Dim lstrMenu = Path.Combine(lstrPanel, "menu")
        Directory.CreateDirectory(lstrCfg)
        Directory.CreateDirectory(lstrPanel)
        File.WriteAllText(Path.Combine(lstrCfg, "UserCfg.opt"), $"InstalledPackagesPath ""{Path.Combine(lstrGsx, "packages")}""{vbLf}")
        File.WriteAllText(lstrMenu, "Select handling" & vbLf & "Request Boarding")
        Dim lstrDataHome = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(lstrGsx, "share"))
        Dim lstrLog = Path.Combine(WorkFolder, "simconnect-gsx.log")
        Dim lfrmMain As frmMain
        Try
            lfrmMain = Reconnect(Path.Combine(RepoRoot, "stubs", "scenario", "scenario.json"), lstrLog)
        Finally
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", lstrDataHome)
        End Try
        ' The bridge finds the program through Application.OpenForms, where Mono puts a form in its
        ' OnLoad; the tests start the program behind frmMain_Load, so it is put there as OnLoad would.
        OnUi(Sub()
                 If Application.OpenForms("frmMain") Is Nothing Then GetType(Application).GetMethod("AddForm", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, {lfrmMain})
                 lfrmMain.chkGSXPro.Checked = True
             End Sub)
        Try
            Using lobjSocket As New ClientWebSocket()
                lobjSocket.ConnectAsync(New Uri("ws://127.0.0.1:7070/"), CancellationToken.None).Wait()
                Send(lobjSocket, "REQUEST_GSX")
                Dim lobjMenu = Receive(lobjSocket)
                Assert.Equal("GSX_MENU", CStr(lobjMenu("type")))
                Assert.Equal("Select handling" & vbLf & "Request Boarding", CStr(lobjMenu("payload")))

                ' Entry 2 is choice 1; 250 ms later the choice is reset and the toggle event sent.
                Send(lobjSocket, "OPEN_GSX")
                Send(lobjSocket, "GSX_SELECT:2")
                Assert.True(WaitFor(Function() File.Exists(lstrLog) AndAlso SharedText(lstrLog).Contains("-> EXTERNAL_SYSTEM_TOGGLE data=2"), 10))
                Send(lobjSocket, "GSX_CLOSE")
                Send(lobjSocket, "GSX_RESET")
                Dim lstrExpected = {"L:FSDT_GSX_MENU_OPEN=1", "L:FSDT_GSX_MENU_CHOICE=1", "L:FSDT_GSX_MENU_CHOICE=-1",
                                    "L:FSDT_GSX_MENU_CHOICE=-1", "L:FSDT_GSX_MENU_OPEN=0", "L:FSDT_GSX_MENU_CHOICE=-2", "L:FSDT_GSX_MENU_OPEN=0"}
                Dim lfncWrites = Function() SharedText(lstrLog).Split(ControlChars.Lf).Where(Function(l) l.Contains(" SetDataOnSimObject object=0 ")).Select(Function(l) l.Substring(l.LastIndexOf(" "c) + 1)).ToArray()
                WaitFor(Function() lfncWrites().Length >= lstrExpected.Length, 10)
                Assert.Equal(lstrExpected, lfncWrites())

                ' GSX rewrites its menu file: the new menu reaches the tablet unasked.
                File.WriteAllText(lstrMenu, "Boarding in progress")
                Dim lobjPushed = Receive(lobjSocket)
                Assert.Equal("Boarding in progress", CStr(lobjPushed("payload")))
            End Using
        Finally
            OnUi(Sub() lfrmMain.chkGSXPro.Checked = False)
        End Try
    End Sub

End Class
