Imports System.Net
Imports System.Net.Http
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' The tablet page's routes on port 6060, through the WebServer the program starts behind the gate.
''' </summary>
Public Class WebRouteTests

    Private Const Base As String = "http://127.0.0.1:6060"
    ''' <summary>
    ''' Tests write temporary files into this folder and delete them in Finally.
    ''' </summary>
    Private Shared ReadOnly WebRoot As String = Path.Combine(WorkFolder, "webroot")

    ''' <summary>
    ''' Reads the server instance the started form keeps in its private myWebServer field.
    ''' </summary>
    Private Shared Function Server() As WebServer
        Return CType(GetType(frmMain).GetField("myWebServer", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(StartedMainForm()), WebServer)
    End Function

    Private Shared Function [Get](lstrPath As String) As (Status As HttpStatusCode, Body As String)
        Dim lobjResponse = Http.GetAsync(Base & lstrPath).Result
        Return (lobjResponse.StatusCode, lobjResponse.Content.ReadAsStringAsync().Result)
    End Function

    Private Shared Function Post(lstrPath As String, lstrBody As String) As (Status As HttpStatusCode, Body As String)
        Dim lobjResponse = Http.PostAsync(Base & lstrPath, New StringContent(lstrBody, Encoding.UTF8, "application/json")).Result
        Return (lobjResponse.StatusCode, lobjResponse.Content.ReadAsStringAsync().Result)
    End Function

    ''' <summary>
    ''' The page served at "/" has to mention the aircraft route, which shows it is the tablet page.
    ''' </summary>
    <Fact>
    Public Sub PageAndStaticFiles_ServedFromWebroot_TraversalAndUnknownPaths404()
        StartedMainForm()
        Dim lobjPage = [Get]("/")
        Assert.Equal(HttpStatusCode.OK, lobjPage.Status)
        Assert.Contains("/api/aircraft", lobjPage.Body)

        ' A temporary file in the webroot has to be served with the application/json media type.
        Dim lstrFile = Path.Combine(WebRoot, "ZZZZ.geojson")
        File.WriteAllText(lstrFile, "{""type"":""FeatureCollection"",""features"":[]}")
        Try
            Dim lobjResponse = Http.GetAsync(Base & "/ZZZZ.geojson").Result
            Assert.Equal("application/json", lobjResponse.Content.Headers.ContentType.MediaType)
            Assert.Contains("FeatureCollection", lobjResponse.Content.ReadAsStringAsync().Result)
        Finally
            File.Delete(lstrFile)
        End Try

        ' A file beside the webroot stays out of reach, however the "../" is written.
        Assert.True(File.Exists(Path.Combine(WorkFolder, "appsettings.json")))
        ' Covers an encoded slash, an encoded backslash and encoded dots. Each has to answer 404
        ' even though appsettings.json sits one level above the webroot.
        For Each lstrPath In {"/..%2fappsettings.json", "/..%5cappsettings.json", "/%2e%2e/appsettings.json"}
            Assert.Equal(HttpStatusCode.NotFound, [Get](lstrPath).Status)
        Next
        Assert.Equal(HttpStatusCode.NotFound, [Get]("/nothing-here.txt").Status)
    End Sub

    <Fact>
    Public Sub LabelsAndFooter_AnswerTheFormsState()
        Dim lfrmMain = StartedMainForm()
        Dim lobjLabels = JObject.Parse([Get]("/getlabels").Body)
        For Each lstrName In {"SeatbeltSign", "Altitude"}
            ' Each label is read from the server's private field and compared on the UI thread
            ' with what /getlabels returns.
            Dim lobjLabel = CType(GetType(WebServer).GetField("lbl" & lstrName, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Server()), Label)
            Assert.Equal(OnUi(Function() Task.FromResult(lobjLabel.Text)), CStr(lobjLabels(lstrName)))
        Next

        Dim lobjFooter = JObject.Parse([Get]("/getfooter").Body)
        Assert.Equal(gstrCallsign, CStr(lobjFooter("Callsign")))
        ' A callsign that is not empty keeps the equality check above from passing on two empty
        ' values.
        Assert.False(String.IsNullOrEmpty(gstrCallsign))
    End Sub

    <Fact>
    Public Sub Aircraft_AnswersFlightState_503WithoutData()
        Dim lobjServer = Server()
        Dim lobjAircraft = JObject.Parse([Get]("/api/aircraft").Body)
        ' The aircraft's target has to be either the departure or the arrival airport.
        Assert.Contains(CStr(lobjAircraft("Target")), {gstrSimBriefDepartureICAO, gstrSimBriefArrivalICAO})
        Assert.Equal(lobjServer.FlightSessionId, CStr(lobjAircraft("FlightSessionId")))

        ' On the UI thread, so the simulator's position updates wait until the data is back.
        OnUi(Sub()
                 ' The server has to answer while the UI thread is blocked here. A route that
                 ' needed the UI thread would hang until OnUi's timeout. The aircraft is restored
                 ' in Finally.
                 Dim lobjSaved = lobjServer.Aircraft
                 lobjServer.Aircraft = Nothing
                 Try
                     Assert.Equal(HttpStatusCode.ServiceUnavailable, [Get]("/api/aircraft").Status)
                 Finally
                     lobjServer.Aircraft = lobjSaved
                 End Try
             End Sub)
    End Sub

    <Fact>
    Public Sub Checklists_ListStartNext_UnknownCommand400_Busy429()
        Dim lfrmMain = StartedMainForm()
        Dim lobjLists = JObject.Parse([Get]("/getchecklists").Body)
        ' The list count has to equal the number of items in the form's checklist phrase list.
        Assert.Equal(OnUi(Function() Task.FromResult(lfrmMain.lstCheckPhrase.Items.Count)), lobjLists("Combo2Items").Count())

        ' The response checkbox is saved, switched on for the commands and restored in Finally.
        Dim lbolPlayResponse = OnUi(Function() Task.FromResult(lfrmMain.chkPlayResponse.Checked))
        OnUi(Sub() lfrmMain.chkPlayResponse.Checked = True)
        Try
            ' "start" selects the first item. "NEXT" ticks it and moves to index 1, so both lower-
            ' and upper-case commands are accepted.
            Assert.Equal("OK", [Get]("/update_checklist?command=start").Body)
            Assert.Equal(0, OnUi(Function() Task.FromResult(lfrmMain.lstCheckPhrase.SelectedIndex)))
            Assert.Equal("OK", [Get]("/update_checklist?command=NEXT").Body)
            Assert.True(OnUi(Function() Task.FromResult(lfrmMain.lstCheckPhrase.GetItemChecked(0) AndAlso lfrmMain.lstCheckPhrase.SelectedIndex = 1)))
        Finally
            OnUi(Sub() lfrmMain.chkPlayResponse.Checked = lbolPlayResponse)
        End Try

        Assert.Equal((HttpStatusCode.BadRequest, "UNKNOWN COMMAND"), [Get]("/update_checklist?command=BACK"))
        ' Holding the server's checklist semaphore makes the route answer 429 "CHECKLIST BUSY".
        ' Releasing it in Finally keeps later checklist calls working.
        Dim lobjLock = CType(GetType(WebServer).GetField("fobjChecklistCommandLock", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Server()), SemaphoreSlim)
        lobjLock.Wait()
        Try
            Assert.Equal((CType(429, HttpStatusCode), "CHECKLIST BUSY"), [Get]("/update_checklist?command=NEXT"))
        Finally
            lobjLock.Release()
        End Try
    End Sub

    <Fact>
    Public Sub Metar_RelaysTheServiceAndRefusesBadIds()
        StartedMainForm()
        Dim lobjMetar = JArray.Parse([Get]("/api/metar?ids=eddf").Body)
        Assert.StartsWith("EDDF 010920Z", CStr(lobjMetar(0)("rawOb")))
        Assert.Equal(HttpStatusCode.BadRequest, [Get]("/api/metar?ids=EDDF,EDDM,LOWW").Status)
    End Sub

    <Fact>
    Public Sub MapData_ServesFacilityFile_400WithoutIcao_404Unknown()
        StartedMainForm()
        ' The facility file is named with the upper-case ICAO, yet the lower-case query finds it.
        ' A missing icao gives 400 and an unknown one gives 404.
        Dim lstrFile = Path.Combine(WebRoot, "MSFSFacility_ZZZY.json")
        File.WriteAllText(lstrFile, "{""icao"":""ZZZY"",""referenceLatitude"":50.0,""points"":[]}")
        Try
            Assert.Equal(50.0, CDbl(JObject.Parse([Get]("/mapdata?icao=zzzy").Body)("referenceLatitude")))
        Finally
            File.Delete(lstrFile)
        End Try
        Assert.Equal(HttpStatusCode.BadRequest, [Get]("/mapdata").Status)
        Assert.Equal(HttpStatusCode.NotFound, [Get]("/mapdata?icao=ZZZX").Status)
    End Sub

    <Fact>
    Public Sub TrafficAndGroundVehicles_AnswerTheLists()
        StartedMainForm()
        ' On the UI thread, so a simulator's replies can't replace the lists until they are restored.
        OnUi(Sub()
                 ' The shared lists, the map flag and the lock are saved here and all restored in
                 ' Finally.
                 Dim lobjSavedTraffic = frmMain.finalTrafficList
                 Dim lobjSavedVehicles = frmMain.finalGroundVehicleList
                 Dim lbolGroundMap = gbolGroundTrafficMap
                 Dim lobjSavedLock = frmMain.trafficLock
                 ' Two entries, of which the second is the user's own aircraft, so the route
                 ' reports a count of 1.
                 frmMain.finalTrafficList = New List(Of frmMain.AiTrafficStruct) From {
                     New frmMain.AiTrafficStruct With {.AtcId = "DLH456", .Latitude = 50.04, .Longitude = 8.57},
                     New frmMain.AiTrafficStruct With {.AircraftTitle = "GalbeRia 737", .AtcId = "OWN1"}}
                 frmMain.finalGroundVehicleList = New List(Of frmMain.GroundVehicleInfo) From {New frmMain.GroundVehicleInfo With {.ObjectID = 201, .VehicleType = "FUEL"}}
                 Try
                     ' The user's own aircraft (GalbeRia) is left out.
                     Dim lobjTraffic = JObject.Parse([Get]("/aitraffic").Body)
                     Assert.Equal(1, CInt(lobjTraffic("Count")))
                     Assert.Equal("DLH456", CStr(lobjTraffic("Traffic")(0)("DisplayLabel")))
                     ' Without its lock the route fails and answers its error object.
                     frmMain.trafficLock = Nothing
                     Assert.Equal("Error", CStr(JObject.Parse([Get]("/aitraffic").Body)("Status")))

                     ' With the flag off the route reports "Disabled". With it on, the vehicle
                     ' list is returned.
                     gbolGroundTrafficMap = False
                     Assert.Equal("Disabled", CStr(JObject.Parse([Get]("/api/groundvehicles").Body)("Status")))
                     gbolGroundTrafficMap = True
                     Assert.Equal("FUEL", CStr(JObject.Parse([Get]("/api/groundvehicles").Body)("Vehicles")(0)("VehicleType")))
                 Finally
                     frmMain.trafficLock = lobjSavedLock
                     gbolGroundTrafficMap = lbolGroundMap
                     frmMain.finalTrafficList = lobjSavedTraffic
                     frmMain.finalGroundVehicleList = lobjSavedVehicles
                 End Try
             End Sub)
    End Sub

    <Fact>
    Public Sub AtcTaxiResetFlightplan_AnswerAsTheirCodeSays()
        Dim lobjServer = Server()
        ' An empty body is ignored. The airport is returned in upper case. The runway "25C" is
        ' taken from the landing clearance text.
        Assert.Equal("Ignored", CStr(JObject.Parse(Post("/api/atc", "{}").Body)("Status")))
        Dim lobjAtc = JObject.Parse(Post("/api/atc", "{""Airport"":""eddf"",""RawText"":""Lufthansa 100, taxi to runway 25C via L""}").Body)
        Assert.Equal("EDDF", CStr(lobjAtc("Airport")))
        Assert.Equal("OK", CStr(lobjAtc("Status")))
        Assert.Equal("25C", CStr(JObject.Parse(Post("/api/atc", "{""Airport"":""EDDF"",""RawText"":""Lufthansa 100, cleared to land runway 25C wind 240 at 8""}").Body)("Runway")))

        ' An empty object gives "Waiting", while the JSON literal null gives 400. The route set
        ' through the shared LastCalculatedRoute is then returned by GET.
        Assert.Equal("Waiting", CStr(JObject.Parse(Post("/api/taxi", "{}").Body)("Status")))
        Assert.Equal(HttpStatusCode.BadRequest, Post("/api/taxi", "null").Status)
        WebServer.LastCalculatedRoute = New With {.Airport = "EDDF", .TaxiRoute = New List(Of Object)}
        Assert.Equal("EDDF", CStr(JObject.Parse([Get]("/api/taxi").Body)("Airport")))

        ' Reset starts a new session and forgets the route; a flight plan needs a body.
        Dim lstrSession = lobjServer.FlightSessionId
        ' Reset has to change the session id and drop the stored route, so the taxi route then
        ' reports "Empty".
        Assert.Equal("Reset complete", CStr(JObject.Parse([Get]("/api/reset").Body)("status")))
        Assert.NotEqual(lstrSession, lobjServer.FlightSessionId)
        Assert.Equal("Empty", CStr(JObject.Parse([Get]("/api/taxi").Body)("Status")))
        Assert.Equal("OK", CStr(JObject.Parse(Post("/api/set-flightplan", "{""origin"":""EDDF"",""destination"":""EDDM""}").Body)("Status")))
        Assert.Equal(HttpStatusCode.BadRequest, Post("/api/set-flightplan", "").Status)
    End Sub

    <Fact>
    Public Sub Start_AddsTheFirewallRule_NextStartFindsIt()
        StartedMainForm()
        Dim lstrRules = Path.Combine(WorkFolder, "firewall-rules-test.txt")
        ' A rule that blocks the port doesn't count as one that allows it.
        File.WriteAllText(lstrRules, "name=Block6061 dir=in action=block protocol=TCP localport=6061" & vbLf)
        Environment.SetEnvironmentVariable("TELREVEX_FIREWALL_RULES", lstrRules)
        Dim lintLog = LogText().Length
        Try
            For i = 1 To 2
                ' A separate server with every constructor argument set to Nothing, moved to port
                ' 6061 through its private field so the running server on 6060 is untouched. It is
                ' started and stopped twice: the first start has to add the allow rule, the second
                ' has to find it.
                Dim lobjServer As New WebServer(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                GetType(WebServer).GetField("fintServerPort", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(lobjServer, 6061)
                lobjServer.Start()
                lobjServer.Stop()
            Next
            ' Exactly one allow rule for 6061 may exist after both starts, and the new log text
            ' must say exactly once that it already existed.
            Assert.Single(File.ReadAllLines(lstrRules), Function(l) l.Contains("dir=in action=allow protocol=TCP localport=6061"))
            Assert.Single(Regex.Matches(LogText().Substring(lintLog), "A firewall rule for port 6061 already exists\."))
        Finally
            Environment.SetEnvironmentVariable("TELREVEX_FIREWALL_RULES", Nothing)
        End Try
    End Sub

End Class
