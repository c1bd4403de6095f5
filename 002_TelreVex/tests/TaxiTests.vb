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
        Environment.SetEnvironmentVariable("TELREVEX_SCENARIO", lstrScenario)
        Environment.SetEnvironmentVariable("TELREVEX_SIMCONNECT_LOG", lstrLog)
        File.Delete(lstrLog)
        OnUi(Sub()
                 GetType(frmMain).GetMethod("CloseConnection", Flags).Invoke(lfrmMain, Nothing)
                 Click(lfrmMain.cmdConnect)
             End Sub)
        Assert.True(WaitFor(Function() gbolSimConnect AndAlso OnUi(Function() Task.FromResult(lfrmMain.ToolStripStatusLabel.Text)) = "Ready...", 20))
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
        Assert.Contains("| ParkingIndex=2 | StartTaxiPoint=2", LogText())

        Dim lobjRoute = PostTaxi("{""Airport"":""EDDF"",""RawText"":""Lufthansa 100, taxi to runway 25C via L, N8""}")
        Assert.Equal("25C", CStr(lobjRoute("Runway")))
        ' Taxi points 2 -> 3 -> 4 along L, 5 -> 6 along N8 to the holding point of 25C.
        Dim lobjPoints = lobjRoute("TaxiRoute").Select(Function(p) (Lat:=CDbl(p("Lat")), Lon:=CDbl(p("Lon")))).ToList()
        Assert.Equal(5, lobjPoints.Count)
        Assert.Equal(50.033333 + 1379 / 111320.0, lobjPoints.Last().Lat, 4)
        Assert.Equal(8.570556 + 1152 / (111320.0 * Math.Cos(50.033333 * Math.PI / 180)), lobjPoints.Last().Lon, 4)

        ' The route's GeoJSON: [lon, lat] from the stand, then the route's nodes.
        Dim lobjLine = JObject.Parse(File.ReadAllText(Path.Combine(WebRoot, "airport_taxi_eddf.geojson")))("features")(0)("geometry")("coordinates")
        Assert.Equal(6, lobjLine.Count())
        Assert.Equal(lobjPoints.Last().Lon, CDbl(lobjLine.Last()(0)), 4)
        Assert.Equal(lobjPoints.Last().Lat, CDbl(lobjLine.Last()(1)), 4)
    End Sub

End Class
