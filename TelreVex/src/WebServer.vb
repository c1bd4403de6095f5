Imports Newtonsoft.Json
Imports System.Net
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Net.Sockets
Imports System.Net.Http
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Windows.Forms
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions
Imports TelreVex.frmMain

''' <summary>
''' Serves the tablet web front end over HttpListener: static files from webroot, JSON status
''' endpoints built from WinForms labels, globals and the Aircraft snapshot, and POST endpoints that
''' turn ATC text into gate, runway and taxi-route data. Start opens the listener and hands off to
''' ListenLoop, which passes each context to HandleRequest, and HandleRequest dispatches on the
''' lower-cased path. State shared between requests lives in fields (detected gate, last target
''' ICAO, taxi clearance key and time), in module-level globals and in the Shared
''' LastCalculatedRoute.
''' </summary>
Public Class WebServer
    ''' <summary>
    ''' Created in Start and read by ListenLoop and Stop; it stays Nothing until Start runs.
    ''' </summary>
    Private listener As HttpListener

    ''' <summary>
    ''' The controls below are captured by the constructor. The labels are only read, through
    ''' GetSafeLabelText, when /getlabels is requested; /getchecklists reads the lists on
    ''' frmMain.MainForm rather than these two fields.
    ''' </summary>
    Private lstCheckList As CheckedListBox
    Private lstCheckPhrase As CheckedListBox
    Private lblOnGround As Label
    Private lblNAVLights As Label
    Private lblVerticalSpeed As Label
    Private lblAltitude As Label
    Private lblPushbackStatus As Label
    Private lblParkingBrakes As Label
    Private lblGroundSpeed As Label
    Private lblRAASProMaster As Label
    Private lblSmokingSign As Label
    Private lblSeatbeltSign As Label
    Private lblTurbulence As Label
    Private lblFPS As ToolStripLabel

    ''' <summary>
    ''' Reported as Online by /getfooter; within this class it is set only by this initializer.
    ''' </summary>
    Private OnlineStatus As Boolean = True
    Private fintServerPort As Integer = 6060
    Private ReadOnly baseDir As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Set once in the constructor; every file-serving route resolves its paths against this folder
    ''' and checks that they stay inside it.
    ''' </summary>
    Private ReadOnly webRoot As String
    ''' <summary>
    ''' Guards fstrLastTaxiClearanceKey and fdtLastTaxiClearanceTime, which /api/taxi reads for
    ''' duplicate detection and writes after a route is built, so the pair is always read and
    ''' written together.
    ''' </summary>
    Private ReadOnly fobjTaxiClearanceLock As New Object()
    ''' <summary>
    ''' Key of the last taxi clearance that produced a route, shaped "ICAO|IsArrival|normalized
    ''' text". It starts empty, and since every built key contains "|", the first request can never
    ''' count as a duplicate.
    ''' </summary>
    Private fstrLastTaxiClearanceKey As String = ""
    ''' <summary>
    ''' Nothing for a Date is Date.MinValue, so before the first stored route the elapsed time is
    ''' far beyond the three-second duplicate window.
    ''' </summary>
    Private fdtLastTaxiClearanceTime As Date = Nothing

    ''' <summary>
    ''' Holds the phase logic and a gate cache for one airport (CurrentAirportGates plus its
    ''' fstrCurrentAirportICAO); /mapdata fills that cache and the ATC and taxi handlers query it.
    ''' </summary>
    Private FlightLogic As New FlightLogicProcessor()

    ''' <summary>
    ''' Live aircraft state: UpdateAircraftPosition writes position fields, and /api/aircraft adds
    ''' phase, target, gate and plan values before serializing the whole object, so every public
    ''' property becomes a JSON key for the tablet.
    ''' </summary>
    Public Property Aircraft As New AircraftPosition()
    Private clients As New List(Of TcpClient)()
    ''' <summary>
    ''' Receives the START and NEXT commands of /update_checklist.
    ''' </summary>
    Private Checklist As New Checklist
    ''' <summary>
    ''' JSON shape of an empty checklist reply; the same text appears as the fallback body in
    ''' /getchecklists.
    ''' </summary>
    Private fstrChecklistJsonCache As String = "{""Combo1Index"":-1,""Combo2Index"":-1,""Combo1Items"":[],""Combo2Items"":[]}"

    Private ReadOnly fobjChecklistCacheLock As New Object()
    ''' <summary>
    ''' Single-slot semaphore for /update_checklist. The handler tries it with a zero timeout, so a
    ''' second command arriving while one runs is answered 429 instead of queueing.
    ''' </summary>
    Private ReadOnly fobjChecklistCommandLock As New SemaphoreSlim(1, 1)

    Public Property fstrCurrentAirportICAO As String
    ''' <summary>
    ''' Gate found for the current target airport, or "---" when none. Set by /api/atc and cleared
    ''' when the target airport changes, by ResetFlight and by /api/set-flightplan.
    ''' </summary>
    Public fstrDetectedGate As String = "---"
    ''' <summary>
    ''' Last airport /api/aircraft used as its target; a change to a different non-empty target
    ''' clears all stored gate values.
    ''' </summary>
    Private fstrLastTargetICAO As String = ""
    Public Property fstrDepartureAirportICAO As String
    Public Property fstrArrivalAirportICAO As String
    Public Property fstrDetectedAirportICAO As String = ""
    Public Property CurrentAirport As Airport
    Public Property fstrAirportsCSVPath As String = "airports.csv"
    Public Property fstrRunwaysCSVPath As String = "runways.csv"

    ''' <summary>
    ''' 32 hex digits without dashes ("N" format). ResetFlight replaces it, and /api/aircraft
    ''' reports it as FlightSessionId so the tablet can tell one flight from the next.
    ''' </summary>
    Private fstrFlightSessionId As String = Guid.NewGuid().ToString("N")
    Public ReadOnly Property FlightSessionId As String
        Get
            Return fstrFlightSessionId
        End Get
    End Property

    ''' <summary>
    ''' Reads FlightLogic's stored phase field; this is not the value GetEffectivePhase computes per
    ''' request.
    ''' </summary>
    Public ReadOnly Property CurrentFlightPhase As String
        Get
            Return FlightLogic.fstrCurrentFlightPhase
        End Get
    End Property

    ''' <summary>
    ''' Only stores the controls and builds webRoot; no listener exists until Start is called.
    ''' </summary>
    Public Sub New(cb1 As CheckedListBox,
               cb2 As CheckedListBox,
               lblOnGround As Label,
               lblNAVLights As Label,
               lblVerticalSpeed As Label,
               lblAltitude As Label,
               lblPushbackStatus As Label,
               lblParkingBrakes As Label,
               lblGroundSpeed As Label,
               lblRAASProMaster As Label,
               lblSmokingSign As Label,
               lblSeatbeltSign As Label,
               lblTurbulence As Label,
               lblFPS As ToolStripLabel)

        lstCheckList = cb1
        lstCheckPhrase = cb2
        Me.lblOnGround = lblOnGround
        Me.lblNAVLights = lblNAVLights
        Me.lblVerticalSpeed = lblVerticalSpeed
        Me.lblAltitude = lblAltitude
        Me.lblPushbackStatus = lblPushbackStatus
        Me.lblParkingBrakes = lblParkingBrakes
        Me.lblGroundSpeed = lblGroundSpeed
        Me.lblRAASProMaster = lblRAASProMaster
        Me.lblSmokingSign = lblSmokingSign
        Me.lblSeatbeltSign = lblSeatbeltSign
        Me.lblTurbulence = lblTurbulence
        Me.lblFPS = lblFPS
        ' Built from the AppDomain base directory, so webroot is found independently of the
        ' process working directory.
        Me.webRoot = System.IO.Path.Combine(baseDir, "webroot")
    End Sub

    ''' <summary>
    ''' Opens the listener for all host names on fintServerPort and returns right away; requests are
    ''' then processed by ListenLoop on a thread-pool task. Only HttpListenerException is caught,
    ''' and it is logged rather than rethrown, so the caller sees no exception when binding fails.
    ''' </summary>
    Public Sub Start()
        Try
            ' The "+" wildcard makes HttpListener accept any host name on this port; on Windows
            ' such a prefix needs a URL ACL reservation unless the process is elevated.
            Dim lstrUrlPrefix As String = $"http://+:{fintServerPort}/"

            EnsureFirewallRule(fintServerPort)

            If IsPortInUse(fintServerPort) Then
                WriteLog($"Port {fintServerPort} is already in use. Start aborted..")
            End If

            ' The reservation step runs before listener.Start because starting with the "+" prefix
            ' requires the reservation to exist at that moment.
            If Not UrlAclExists(fintServerPort) Then
                WriteLog("ACL Web Server is set…")
                SetUrlAcl(lstrUrlPrefix, fintServerPort)
            End If

            listener = New HttpListener()
            listener.Prefixes.Add($"http://+:{fintServerPort}/")
            listener.Start()
            WriteLog($"WebServer is running http://{gstrServerIP}:{fintServerPort}/")
            ' ListenLoop is started with Task.Run and not awaited, so Start does not block the
            ' calling thread.
            Task.Run(Sub() ListenLoop())
        Catch ex As HttpListenerException
            WriteLog("HttpListener WebServer could not start: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads a label's text from any thread: a null or disposed label gives "---", a cross-thread
    ''' call is marshalled with Invoke, and any exception gives "???", so /getlabels always has a
    ''' string for every field.
    ''' </summary>
    Private Function GetSafeLabelText(lbl As Label) As String
        Try
            If lbl Is Nothing OrElse lbl.IsDisposed Then Return "---"

            If lbl.InvokeRequired Then
                Return lbl.Invoke(Function() lbl.Text).ToString()
            Else
                Return lbl.Text
            End If
        Catch
            Return "???"
        End Try
    End Function

    ''' <summary>
    ''' A ToolStripItem has no InvokeRequired of its own, so the owning ToolStrip from
    ''' GetCurrentParent decides and performs the marshalling; an item with no current parent is
    ''' read directly. Null gives "---" and any exception "???".
    ''' </summary>
    Private Function GetSafeToolStripText(item As ToolStripItem) As String
        Try
            If item Is Nothing Then Return "---"

            Dim parent = item.GetCurrentParent()
            If parent IsNot Nothing AndAlso parent.InvokeRequired Then
                Return parent.Invoke(Function() item.Text).ToString()
            Else
                Return item.Text
            End If
        Catch
            Return "???"
        End Try
    End Function

    ''' <summary>
    ''' Serializes data with Newtonsoft and writes it as a UTF-8 body of exact length. Disposing the
    ''' output stream through Using completes the response, so nothing may be written to res
    ''' afterwards. Every exception is swallowed, so a failed write ends silently.
    ''' </summary>
    Private Sub SendAiTrafficJson(res As HttpListenerResponse, data As Object)
        Try
            If res Is Nothing Then
                Exit Sub
            End If

            Dim json As String = JsonConvert.SerializeObject(data)
            Dim buffer As Byte() = Encoding.UTF8.GetBytes(json)

            res.ContentType = "application/json"
            res.ContentLength64 = buffer.Length

            Using stream = res.OutputStream
                stream.Write(buffer, 0, buffer.Length)
            End Using
        Catch ex As System.Net.Http.HttpRequestException
        Catch ex As ObjectDisposedException
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Main JSON writer: UTF-8 content type, exact length, keep-alive off and a wildcard CORS
    ''' header, then the stream and the response are both closed. Every exception is swallowed,
    ''' including the ObjectDisposedException raised when res was already closed.
    ''' </summary>
    Private Sub SendJson(res As HttpListenerResponse, data As Object)
        Try

            If res Is Nothing Then
                Exit Sub
            End If

            Dim json As String = JsonConvert.SerializeObject(data)
            Dim buffer As Byte() = Encoding.UTF8.GetBytes(json)

            ' The status stays as the caller set it (200 unless an error was set).
            res.ContentType = "application/json; charset=utf-8"
            res.ContentEncoding = Encoding.UTF8
            res.ContentLength64 = buffer.Length
            res.KeepAlive = False
            ' The wildcard origin lets the page read this JSON even when it is loaded from a
            ' different origin or port.
            res.AddHeader("Access-Control-Allow-Origin", "*")

            res.OutputStream.Write(buffer, 0, buffer.Length)
            res.OutputStream.Close()

            ' After this close res cannot be reused; a later SendJson on the same response ends in
            ' one of the catch blocks and writes nothing.
            res.Close()

        Catch ex As ObjectDisposedException
        Catch ex As HttpListenerException
        Catch ex As InvalidOperationException
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same serialization as SendAiTrafficJson plus the wildcard CORS header; it neither closes res
    ''' nor changes keep-alive.
    ''' </summary>
    Private Sub SendJson_V1(res As HttpListenerResponse, data As Object)
        Try
            If res Is Nothing Then
                Exit Sub
            End If

            Dim json As String = JsonConvert.SerializeObject(data)
            Dim buffer As Byte() = Encoding.UTF8.GetBytes(json)

            res.ContentType = "application/json"
            res.ContentLength64 = buffer.Length
            res.AddHeader("Access-Control-Allow-Origin", "*")

            Using stream = res.OutputStream
                stream.Write(buffer, 0, buffer.Length)
            End Using
        Catch ex As Net.Http.HttpRequestException
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stopping the listener makes the pending GetContextAsync fail, which ListenLoop treats as its
    ''' signal to exit.
    ''' </summary>
    Public Sub [Stop]()
        listener.Stop()
    End Sub

    ''' <summary>
    ''' Scans airports.csv for a row whose second column, with quotes removed and case ignored,
    ''' equals the ICAO, and returns an anonymous object with the fifth and sixth columns as
    ''' latitude and longitude plus empty runway and gate lists. No return type is declared, so
    ''' callers get Object; Nothing means no file or no matching row.
    ''' </summary>
    Private Function LoadAirport(lstrIcao As String)
        If Not File.Exists(fstrAirportsCSVPath) Then Return Nothing

        For Each line In File.ReadAllLines(fstrAirportsCSVPath)
            Dim parts = line.Split(","c)
            If parts(1).Trim().Replace("""", "").ToUpper() = lstrIcao.ToUpper() Then
                Dim lat As Double = CDbl(parts(4).Trim())
                Dim lon As Double = CDbl(parts(5).Trim())

                Dim emptyRunways = New List(Of Object)()

                Return New With {
                .CurrentAirportICAO = lstrIcao,
                .AirportLat = lat,
                .AirportLon = lon,
                .Runways = emptyRunways,
                .Gates = New List(Of Gate)()
            }
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds one airport's runway list from runways.csv. A row counts only when it has at least 17
    ''' columns, its third column matches the ICAO, and indexes 9/10 and 15/16 parse as
    ''' invariant-culture doubles for the two runway ends. Failing rows are skipped, and a blank
    ''' ICAO or missing file gives an empty list, never Nothing.
    ''' </summary>
    Private Function LoadRunways(lstrIcao As String) As List(Of Runway)
        Dim lRunways As New List(Of Runway)()

        If String.IsNullOrWhiteSpace(lstrIcao) Then
            Console.WriteLine("LoadRunways: ICAO fehlt.")
            Return lRunways
        End If

        ' Normalizing once lets each row be compared with plain equality against an upper-cased,
        ' trimmed value.
        lstrIcao = lstrIcao.Trim().ToUpperInvariant()

        If Not IO.File.Exists(fstrRunwaysCSVPath) Then
            Console.WriteLine("Runways CSV not found: " & fstrRunwaysCSVPath)
            Return lRunways
        End If

        ' ReadLines streams the file, so only one row is held in memory at a time.
        For Each lstrLine As String In IO.File.ReadLines(fstrRunwaysCSVPath)
            If String.IsNullOrWhiteSpace(lstrLine) Then Continue For

            Dim lstrParts = lstrLine.Split(","c)

            Dim ladblStartLat As Double
            Dim ladblStartLon As Double
            Dim ladblEndLat As Double
            Dim ladblEndLon As Double

            ' AndAlso short-circuits: the index reads rely on the Length test running first, and
            ' each TryParse runs only when the earlier ones succeeded.
            If lstrParts.Length >= 17 AndAlso
           lstrParts(2).Replace("""", "").Trim().ToUpperInvariant() = lstrIcao AndAlso
           Not String.IsNullOrWhiteSpace(lstrParts(9)) AndAlso
           Not String.IsNullOrWhiteSpace(lstrParts(10)) AndAlso
           Not String.IsNullOrWhiteSpace(lstrParts(15)) AndAlso
           Not String.IsNullOrWhiteSpace(lstrParts(16)) AndAlso
           Double.TryParse(lstrParts(9), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, ladblStartLat) AndAlso
           Double.TryParse(lstrParts(10), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, ladblStartLon) AndAlso
           Double.TryParse(lstrParts(15), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, ladblEndLat) AndAlso
           Double.TryParse(lstrParts(16), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, ladblEndLon) Then

                ' Indexes 8 and 14 hold the identifiers of the two ends; quotes are removed before
                ' they are joined, so "07L" and "25R" produce the name "07L/25R".
                Dim lstrStartIdent As String = lstrParts(8).Replace("""", "").Trim()
                Dim lstrEndIdent As String = lstrParts(14).Replace("""", "").Trim()

                lRunways.Add(New Runway() With {
                    .StartLat = ladblStartLat,
                    .StartLon = ladblStartLon,
                    .EndLat = ladblEndLat,
                    .EndLon = ladblEndLon,
                    .Name = $"{lstrStartIdent}/{lstrEndIdent}"
                })
            End If
        Next

        Return lRunways
    End Function

    ''' <summary>
    ''' Runway parsing with the same column indexes as LoadRunways, reading the whole file with
    ''' ReadAllLines and comparing the ICAO through culture-sensitive ToUpper.
    ''' </summary>
    Private Function LoadRunways_V1(lstrIcao As String) As List(Of Runway)
        Dim lstrRunways As New List(Of Runway)()
        Dim llistGates = New List(Of Object)
        If Not IO.File.Exists(fstrRunwaysCSVPath) Then
            Console.WriteLine("Runways CSV not found: " & fstrRunwaysCSVPath)
            Return lstrRunways
        End If

        For Each lstrLine In IO.File.ReadAllLines(fstrRunwaysCSVPath)
            Dim lstrParts = lstrLine.Split(","c)
            Dim ladblStartLat As Double
            Dim ladblStartLon As Double
            Dim ladblEndLat As Double
            Dim ladblEndLon As Double

            If lstrParts.Length >= 14 AndAlso
           lstrParts(2).Replace("""", "").Trim().ToUpper() = lstrIcao.ToUpper() AndAlso
           Not String.IsNullOrWhiteSpace(lstrParts(9)) AndAlso
           Not String.IsNullOrWhiteSpace(lstrParts(10)) AndAlso
           Not String.IsNullOrWhiteSpace(lstrParts(12)) AndAlso
           Not String.IsNullOrWhiteSpace(lstrParts(13)) AndAlso
           Double.TryParse(lstrParts(9), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, ladblStartLat) AndAlso
           Double.TryParse(lstrParts(10), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, ladblStartLon) AndAlso
           Double.TryParse(lstrParts(15), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, ladblEndLat) AndAlso
           Double.TryParse(lstrParts(16), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, ladblEndLon) Then
                Dim lstrStartIdent As String = lstrParts(8).Replace("""", "").Trim()
                Dim lstrEndIdent As String = lstrParts(14).Replace("""", "").Trim()

                lstrRunways.Add(New Runway With {
                .StartLat = ladblStartLat,
                .StartLon = ladblStartLon,
                .EndLat = ladblEndLat,
                .EndLon = ladblEndLon,
                .Name = $"{lstrStartIdent}/{lstrEndIdent}"
            })
            End If
        Next

        Return lstrRunways
    End Function

    ''' <summary>
    ''' Writes an already-serialized JSON string with a plain application/json type; unlike SendJson
    ''' it adds no CORS header or charset. Disposing the stream completes the response, the status
    ''' stays as set, and exceptions are swallowed.
    ''' </summary>
    Private Sub WriteJson(ctx As HttpListenerContext, lstrJson As String)
        Try
            If ctx Is Nothing OrElse ctx.Response Is Nothing Then Exit Sub

            Dim buffer = System.Text.Encoding.UTF8.GetBytes(lstrJson)
            ctx.Response.ContentType = "application/json"
            ctx.Response.ContentLength64 = buffer.Length
            Using stream = ctx.Response.OutputStream
                stream.Write(buffer, 0, buffer.Length)
            End Using
        Catch ex As System.Net.Http.HttpRequestException
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies the latest position values into the shared Aircraft object; altitude fields are not
    ''' touched here. onGround arrives as an integer flag, and any non-zero value means on the
    ''' ground.
    ''' </summary>
    Public Sub UpdateAircraftPosition(lat As Double, lon As Double, heading As Double, speed As Single, onGround As Integer)
        Aircraft.Latitude = lat
        Aircraft.Longitude = lon
        Aircraft.GroundSpeed = speed
        Aircraft.TrueHeading = heading
        Aircraft.OnGround = (onGround <> 0)
    End Sub

    ''' <summary>
    ''' Replaces CurrentAirport with an Airport centred on the aircraft's current position rather
    ''' than on the airport's reference point, with runways from runways.csv and no gates. A blank
    ''' ICAO clears CurrentAirport and fstrCurrentAirportICAO instead.
    ''' </summary>
    Public Sub SetCurrentAirport(lstrIcao As String)
        If String.IsNullOrWhiteSpace(lstrIcao) Then
            CurrentAirport = Nothing
            fstrCurrentAirportICAO = String.Empty
            Exit Sub
        End If

        ' Trimming and upper-casing make "eddf " and "EDDF" load the same runways and store the
        ' same ICAO.
        lstrIcao = lstrIcao.Trim().ToUpperInvariant()

        fstrCurrentAirportICAO = lstrIcao
        ' Radius 6000 is stored as given; this class never reads it back.
        CurrentAirport = New Airport() With {
        .ICAO = lstrIcao,
        .Latitude = Aircraft.Latitude,
        .Longitude = Aircraft.Longitude,
        .Radius = 6000,
        .Runways = LoadRunways(lstrIcao),
        .Gates = New List(Of Gate)
    }
    End Sub

    ''' <summary>
    ''' Stores the ICAO exactly as passed, with no trimming, upper-casing or blank handling, then
    ''' builds the same Airport as SetCurrentAirport.
    ''' </summary>
    Public Sub SetCurrentAirport_V1(lstrIcao As String)
        fstrCurrentAirportICAO = lstrIcao
        CurrentAirport = New Airport() With {
                .ICAO = lstrIcao,
                .Latitude = Aircraft.Latitude,
                .Longitude = Aircraft.Longitude,
                .Radius = 6000,
                .Runways = LoadRunways(lstrIcao),
                .Gates = New List(Of Gate)
            }
    End Sub

    ''' <summary>
    ''' Returns the name of the runway with the smallest weighted distance. For each runway the
    ''' distance to its nearer end is taken; with a heading, that distance is scaled by 1 +
    ''' misalignment/180, so an aligned runway keeps its distance and a reversed one doubles it. An
    ''' airport with no runways gives "".
    ''' </summary>
    Private Function GetDepartureRunwayForAirport(flyLat As Double, flyLon As Double,
                                              airport As Airport,
                                              Optional heading As Double? = Nothing) As String
        Dim bestRunway As String = ""
        Dim bestDist As Double = Double.MaxValue

        For Each rwy In airport.Runways
            Dim d1 = GetDistance(flyLat, flyLon, rwy.StartLat, rwy.StartLon)
            Dim d2 = GetDistance(flyLat, flyLon, rwy.EndLat, rwy.EndLon)

            Dim dist = Math.Min(d1, d2)

            If heading.HasValue Then
                Dim rwHeading = GetBearing(rwy.StartLat, rwy.StartLon, rwy.EndLat, rwy.EndLon)
                ' The bearing always runs from the start end to the end end, so both directions of
                ' one runway share a single bearing. Example: heading 350 against bearing 10 gives
                ' a raw difference of 340, folded to 20, so 1000 m becomes 1000 × (1 + 20/180) ≈
                ' 1111.
                Dim angleDiff = Math.Abs(heading.Value - rwHeading)
                If angleDiff > 180 Then angleDiff = 360 - angleDiff
                dist *= 1 + (angleDiff / 180)
            End If

            If dist < bestDist Then
                bestDist = dist
                bestRunway = rwy.Name
            End If
        Next

        Return bestRunway
    End Function

    ''' <summary>
    ''' Haversine great-circle distance in metres, with 6371000 m as the mean Earth radius. Example:
    ''' two points 0.01° of latitude apart on one meridian give dLat ≈ 0.0001745 rad and a distance
    ''' of about 1112 m.
    ''' </summary>
    Private Function GetDistance(lat1 As Double, lon1 As Double,
                             lat2 As Double, lon2 As Double) As Double
        Const R = 6371000
        Dim dLat = (lat2 - lat1) * Math.PI / 180
        Dim dLon = (lon2 - lon1) * Math.PI / 180

        lat1 = lat1 * Math.PI / 180
        lat2 = lat2 * Math.PI / 180

        Dim a = Math.Sin(dLat / 2) ^ 2 +
            Math.Cos(lat1) * Math.Cos(lat2) * Math.Sin(dLon / 2) ^ 2
        ' Atan2 of sqrt(a) and sqrt(1 − a) yields the central angle and stays stable when a is
        ' near 0 or 1.
        Dim c = 2 * Math.Atan2(Math.Sqrt(a), Math.Sqrt(1 - a))

        Return R * c
    End Function

    ''' <summary>
    ''' Initial great-circle bearing from point 1 to point 2, in degrees clockwise from north.
    ''' </summary>
    Private Function GetBearing(lat1 As Double, lon1 As Double,
                            lat2 As Double, lon2 As Double) As Double
        lat1 = lat1 * Math.PI / 180
        lat2 = lat2 * Math.PI / 180
        Dim dLon = (lon2 - lon1) * Math.PI / 180

        Dim y = Math.Sin(dLon) * Math.Cos(lat2)
        Dim x = Math.Cos(lat1) * Math.Sin(lat2) -
            Math.Sin(lat1) * Math.Cos(lat2) * Math.Cos(dLon)

        Dim brng = Math.Atan2(y, x) * 180 / Math.PI
        ' Atan2 returns −180..180; adding 360 and taking Mod 360 maps it into 0..360. Example: −90
        ' becomes 270 and 45 stays 45.
        Return (brng + 360) Mod 360
    End Function

    ''' <summary>
    ''' Serves webroot/&lt;ICAO&gt;.geojson. The ICAO is upper-cased to form the name, and the
    ''' resolved path must stay inside webRoot, so an ICAO carrying "..\" segments gets 404 instead
    ''' of another file. The output stream is closed on every path, including read failures that set
    ''' 500.
    ''' </summary>
    Public Sub SendAirportGeoJsonFromFile(context As HttpListenerContext, webRoot As String, lstrICAO As String)
        Dim response = context.Response
        Dim lstrPath = IO.Path.Combine(webRoot, $"{lstrICAO.ToUpperInvariant()}.geojson")

        If Not IsPathInsideFolder(webRoot, lstrPath) OrElse Not IO.File.Exists(lstrPath) Then
            response.StatusCode = 404
            response.OutputStream.Close()
            Exit Sub
        End If

        Try
            Dim bytes = IO.File.ReadAllBytes(lstrPath)
            response.ContentType = "application/geo+json"
            response.ContentLength64 = bytes.Length
            response.OutputStream.Write(bytes, 0, bytes.Length)
        Catch ex As Exception
            Console.WriteLine($"[SendAirportGeoJsonFromFile] Fehler: {ex.Message}")
            response.StatusCode = 500
        Finally
            response.OutputStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Resolves both paths to absolute form and checks, ignoring case, that the file path starts
    ''' with the base folder plus a separator. The trailing separator keeps a sibling such as
    ''' webroot2 from counting as inside webroot. An empty base means the current directory, and any
    ''' exception from GetFullPath returns False.
    ''' </summary>
    Private Function IsPathInsideFolder(lstrBasePath As String, lstrFilePath As String) As Boolean
        Try
            Dim lstrRoot As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(lstrBasePath), ".", lstrBasePath)).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
            Return IO.Path.GetFullPath(lstrFilePath).StartsWith(lstrRoot, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole body in the request's declared encoding; the input stream can be consumed
    ''' only once, so this must be the only read of the body for that request.
    ''' </summary>
    Private Function ReadRequestBody(context As HttpListenerContext) As String
        Using reader As New IO.StreamReader(context.Request.InputStream, context.Request.ContentEncoding)
            Return reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Starts a new flight session: a fresh session id, FlightLogic's phase reset, gate, runway,
    ''' pushback and clearance globals back to "---" or False, and the phase text set to PREFLIGHT.
    ''' Aircraft gets the same values so the next /api/aircraft reply shows the reset at once.
    ''' LastCalculatedRoute is left as is; /api/reset clears it separately.
    ''' </summary>
    Public Sub ResetFlight()
        fstrFlightSessionId = Guid.NewGuid().ToString("N")

        FlightLogic.ResetFlightPhase()

        Me.fstrDetectedGate = "---"
        Me.fstrLastTargetICAO = ""

        ' /api/aircraft copies this flag into Aircraft.HasBeenAirborne, which the ATC and taxi
        ' handlers use to pick the arrival or departure ICAO when a request names no airport.
        gbolHasBeenAirborne = False
        gstrCurrentFacilityGate = "---"
        gstrBeyondATCGate = "---"
        gstrBeyondATCRunway = "---"
        gstrDepartureRunway = "---"
        gstrArrivalRunway = "---"
        gbolPushbackApproved = False
        gbolPushbackStarted = False

        gstrBeyondATCClearedAltitude = "---"
        gstrBeyondATCSID = "---"
        gstrBeyondATCSTAR = "---"
        gstrBeyondATCTransition = "---"
        gstrBeyondATCQnh = "---"

        gstrCurrentFlightPhase = "PREFLIGHT"

        If Aircraft IsNot Nothing Then
            Aircraft.LastDetectedGate = "---"
            Aircraft.HasBeenAirborne = False
            Aircraft.Phase = "PREFLIGHT"
            Aircraft.Target = "---"
            Aircraft.FlightSessionId = fstrFlightSessionId
        End If

        WriteLog("[SYSTEM] ResetFlight executed: New Session=" & fstrFlightSessionId)

    End Sub

    ''' <summary>
    ''' Converts each route node's BiasX/BiasZ pair through a BeyondATCGeoConverter anchored at the
    ''' airport's coordinates, keeping node order. A missing route or airport yields an empty list,
    ''' never Nothing.
    ''' </summary>
    Private Function ConvertBeyondRouteToTabletRoute(route As BeyondATCTaxiRoute,
                                                 airport As BeyondATCAirport) As List(Of Object)

        Dim tabletRoute As New List(Of Object)

        If route Is Nothing OrElse airport Is Nothing Then
            Return tabletRoute
        End If

        Dim converter As New BeyondATCGeoConverter(
        airport.Latitude,
        airport.Longitude
    )

        For Each node In route.Nodes
            Dim latLon = converter.BiasToLatLon(node.BiasX, node.BiasZ)

            tabletRoute.Add(New With {
            .Lat = latLon.Item1,
            .Lon = latLon.Item2
        })
        Next

        Return tabletRoute
    End Function

    ''' <summary>
    ''' Plain-text reply that closes stream and response; it leaves the status alone, so
    ''' /update_checklist assigns 429, 400 or 500 before calling it.
    ''' </summary>
    Private Sub SendTextResponse(response As HttpListenerResponse, lstrText As String)
        Dim buffer = System.Text.Encoding.UTF8.GetBytes(lstrText)
        response.ContentType = "text/plain; charset=utf-8"
        response.ContentLength64 = buffer.Length
        response.OutputStream.Write(buffer, 0, buffer.Length)
        response.OutputStream.Close()
        response.Close()
    End Sub
    ''' <summary>
    ''' Body of POST /api/atc and /api/taxi, bound by Newtonsoft from JSON. Airport, Gate and Runway
    ''' may arrive blank, "---" or "undefined" and are then filled from globals; in /api/taxi, Lat
    ''' and Lon of 0 count as absent and are replaced by the aircraft position.
    ''' </summary>
    Public Class TaxiRequestModel
        Public Property Airport As String
        Public Property Gate As String
        Public Property Runway As String
        ''' <summary>
        ''' In /api/taxi, Inbound decides arrival versus departure only when the airport matches
        ''' both planned ICAOs or neither.
        ''' </summary>
        Public Property Inbound As Boolean
        Public Property Lat As Double
        Public Property Lon As Double
        Public Property RawText As String

    End Class

    ''' <summary>
    ''' Lower-case property names match the "origin" and "destination" keys of the
    ''' /api/set-flightplan body.
    ''' </summary>
    Public Class FlightPlanModel
        Public Property origin As String
        Public Property destination As String
    End Class

    ''' <summary>
    ''' Serialized in full by /api/aircraft, so renaming or adding a property changes the JSON the
    ''' tablet reads.
    ''' </summary>
    Public Class AircraftPosition
        Public Property Latitude As Double
        Public Property Longitude As Double
        Public Property GroundSpeed As Single
        Public Property TrueHeading As Double
        Public Property OnGround As Boolean
        Public Property AltitudeAGL As Double
        Public Property Altitude As Double
        Public Property CruiseAltitude As Double = 0
        Public Property SimBriefID As String

        Public Property Phase As String

        Public Property Target As String

        Public Property LastDetectedGate As String

        Public Property HasBeenAirborne As Boolean = False

        ''' <summary>
        ''' Stays −1 until /api/aircraft copies gintEfisRange into it.
        ''' </summary>
        Public Property EfisRange As Integer = -1

        ''' <summary>
        ''' Set by ResetFlight; /api/aircraft also overwrites this key in its JSON with the server's
        ''' current session id.
        ''' </summary>
        Public Property FlightSessionId As String = ""


    End Class

    ''' <summary>
    ''' Built by SetCurrentAirport: Runways comes from runways.csv and Gates starts empty.
    ''' </summary>
    Public Class Airport
        Public Property ICAO As String
        Public Property Latitude As Double
        Public Property Longitude As Double
        Public Property Radius As Double
        Public Property Runways As List(Of Runway)
        Public Property Gates As List(Of Gate)
    End Class

    ''' <summary>
    ''' Map payload shape: aircraft position and heading, airport centre and radius, runways and
    ''' gates.
    ''' </summary>
    Public Class MapData
        Public Property lat As Double
        Public Property lon As Double
        Public Property heading As Double
        Public Property airportLat As Double
        Public Property airportLon As Double
        Public Property airportRadius As Double
        Public Property runways As List(Of Runway)
        Public Property gates As List(Of Gate)
    End Class

    ''' <summary>
    ''' One runway as two end coordinates; Name joins the two end identifiers with "/", and the
    ''' runway bearing is taken from start to end.
    ''' </summary>
    Public Class Runway
        Public Property StartLat As Double
        Public Property StartLon As Double
        Public Property EndLat As Double
        Public Property EndLon As Double
        Public Property Name As String
    End Class

    ''' <summary>
    ''' A gate position carrying only its coordinates.
    ''' </summary>
    Public Class Gate
        Public Property Lat As Double
        Public Property Lon As Double
    End Class

    ''' <summary>
    ''' Accepts requests until the listener stops. HandleRequest is an Async Sub that is not
    ''' awaited, so it runs synchronously up to its first Await: routes without an Await finish
    ''' before the next request is accepted, while METAR, FMS and checklist work continues after the
    ''' loop moves on. HttpListenerException and ObjectDisposedException, raised once Stop runs, end
    ''' the loop; other errors are logged and the loop continues.
    ''' </summary>
    Private Async Sub ListenLoop()
        While listener IsNot Nothing AndAlso listener.IsListening
            Try
                Dim context As HttpListenerContext = Await listener.GetContextAsync()
                HandleRequest(context)
            Catch ex As HttpListenerException
                Exit While
            Catch ex As ObjectDisposedException
                Exit While
            Catch ex As Exception
                WriteLog("[WEBSERVER] ListenLoop Error: " & ex.ToString())
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Accept-and-dispatch loop like ListenLoop; an exception from GetContextAsync leaves the loop.
    ''' </summary>
    Private Async Sub ListenLoop_V1()
        While listener.IsListening
            Dim context As HttpListenerContext = Await listener.GetContextAsync()
            HandleRequest(context)
        End While
    End Sub

    ''' <summary>
    ''' Routes every request by its lower-cased absolute path. Each Case writes and closes its own
    ''' response, most Cases catch everything and answer with a fallback body, and unmatched paths
    ''' fall through to static file serving from webRoot.
    ''' </summary>
    Private Async Sub HandleRequest(context As HttpListenerContext)
        Dim request As System.Net.HttpListenerRequest = context.Request
        Dim res = context.Response
        ' "query" is lower-cased so ?query=FMS and ?query=fms behave the same; a missing parameter
        ' leaves mode Nothing.
        Dim mode As String = request.QueryString("query")?.ToLower()
        ' Lower-casing makes route matching case-insensitive, so /API/Reset reaches the reset
        ' handler; static files still use the original-case LocalPath.
        Dim requestPath As String = request.Url.AbsolutePath.ToLower()

        Select Case requestPath
            Case "/xml"
                If mode = "fms" Then
                    ' The FMS proxy runs only when gstrAircraftProvider equals the compared
                    ' provider string; otherwise an error JSON names the current provider.
                    If gstrAircraftProvider <> "GalbeRia" Then
                        SendJson(res, New With {.[error] = "FMS data not available", .provider = gstrAircraftProvider})
                        Return
                    End If
                    Try
                        ' GetFMSData returns Nothing on any fetch error; LoadXml then throws and
                        ' the catch sends the message in the error JSON's details.
                        Dim xmlString = Await GetFMSData()
                        Dim xmlDoc As New Xml.XmlDocument()
                        xmlDoc.LoadXml(xmlString)
                        ' SerializeXmlNode converts the XML into Newtonsoft's XML-to-JSON form,
                        ' which is parsed into a JObject so SendJson writes it as a JSON object
                        ' rather than a string.
                        Dim jsonObj = JsonConvert.DeserializeObject(Of JObject)(JsonConvert.SerializeXmlNode(xmlDoc))
                        SendJson(res, jsonObj)
                    Catch ex As Exception
                        SendJson(res, New With {.[error] = "GalbeRia Error", .details = ex.Message})
                    End Try
                    Return
                End If
            ' Reports the main form's two checklist lists: both selected indexes and every item as
            ' text. The snapshot is built inside frmMain.MainForm.UI, and on any failure an empty
            ' structure with indexes −1 is sent with status 200, so the tablet always receives the
            ' same shape.
            Case "/getchecklists"
                Try
                    Dim cachedData = frmMain.MainForm.UI(Function()
                                                             Dim checklistItems = If(frmMain.MainForm.lstCheckList.Items, Nothing)
                                                             Dim phraseItems = If(frmMain.MainForm.lstCheckPhrase.Items, Nothing)
                                                             Return New With {
                                                                    .Combo1Index = frmMain.MainForm.lstCheckList.SelectedIndex,
                                                                    .Combo2Index = frmMain.MainForm.lstCheckPhrase.SelectedIndex,
                                                                    .Combo1Items = If(checklistItems Is Nothing, New List(Of String), checklistItems.Cast(Of Object)().Select(Function(x) x.ToString()).ToList()),
                                                                    .Combo2Items = If(phraseItems Is Nothing, New List(Of String), phraseItems.Cast(Of Object)().Select(Function(x) x.ToString()).ToList())
                                                                }
                                                         End Function)

                    Dim json As String = Newtonsoft.Json.JsonConvert.SerializeObject(cachedData)
                    Dim buffer As Byte() = Encoding.UTF8.GetBytes(json)

                    res.StatusCode = 200
                    res.ContentType = "application/json; charset=utf-8"
                    res.ContentLength64 = buffer.Length
                    res.KeepAlive = False
                    res.OutputStream.Write(buffer, 0, buffer.Length)
                    res.OutputStream.Close()
                    res.Close()
                Catch ex As Exception
                    Try
                        ' Same text as the initial value of fstrChecklistJsonCache.
                        Dim emergencyJson As String = "{""Combo1Index"":-1,""Combo2Index"":-1,""Combo1Items"":[],""Combo2Items"":[]}"
                        Dim buffer As Byte() = Encoding.UTF8.GetBytes(emergencyJson)
                        res.StatusCode = 200
                        res.ContentType = "application/json; charset=utf-8"
                        res.ContentLength64 = buffer.Length
                        res.KeepAlive = False
                        res.OutputStream.Write(buffer, 0, buffer.Length)
                        res.OutputStream.Close()
                        res.Close()
                    Catch
                    End Try
                End Try

            ' Runs one checklist command at a time: START and NEXT call the Checklist methods and
            ' answer OK, anything else gets 400, and an exception is logged and answered 500. The
            ' Finally releases the semaphore on every path after acquisition, including the early
            ' Return for unknown commands.
            Case "/update_checklist"
                ' WaitAsync(0) never waits; it returns False at once while a command is running,
                ' and that request is answered 429 without touching the semaphore.
                Dim acquired As Boolean = Await fobjChecklistCommandLock.WaitAsync(0)
                If Not acquired Then
                    res.StatusCode = 429
                    SendTextResponse(res, "CHECKLIST BUSY")
                    Return
                End If

                Try
                    ' Appending "" turns a missing parameter into an empty string, which falls to
                    ' the unknown-command branch; trimming and upper-casing let " next " match
                    ' NEXT.
                    Dim command As String =
                    (context.Request.QueryString("command") & "").
                    Trim().
                    ToUpperInvariant()

                    Select Case command
                        Case "START"
                            Await Checklist.ManualChecklistStartAsync()

                        Case "NEXT"
                            Await Checklist.ManualChecklistNextAsync()

                        Case Else
                            res.StatusCode = 400
                            SendTextResponse(res, "UNKNOWN COMMAND")
                            Return
                    End Select

                    SendTextResponse(res, "OK")

                Catch ex As Exception
                    WriteLog("[CHECKLIST API] " & ex.ToString())
                    res.StatusCode = 500
                    SendTextResponse(res, "ERROR")
                Finally
                    fobjChecklistCommandLock.Release()
                End Try
            ' Snapshot of the status label texts plus the local time. Each read goes through
            ' GetSafeLabelText or GetSafeToolStripText, so one unreadable label yields "---" or
            ' "???" in its own field rather than failing the request.
            Case "/getlabels"
                Try
                    Dim lblOnGroundText As String = GetSafeLabelText(lblOnGround)
                    Dim lblNAVLightsText As String = GetSafeLabelText(lblNAVLights)
                    Dim lblVerticalSpeedText As String = GetSafeLabelText(lblVerticalSpeed)
                    Dim lblAltitudeText As String = GetSafeLabelText(lblAltitude)
                    Dim lblPushbackStatusText As String = GetSafeLabelText(lblPushbackStatus)
                    Dim lblParkingBrakesText As String = GetSafeLabelText(lblParkingBrakes)
                    Dim lblGroundSpeedText As String = GetSafeLabelText(lblGroundSpeed)
                    Dim lblRAASProMasterText As String = GetSafeLabelText(lblRAASProMaster)
                    Dim lblSmokingSignText As String = GetSafeLabelText(lblSmokingSign)
                    Dim lblSeatbeltSignText As String = GetSafeLabelText(lblSeatbeltSign)
                    Dim lblTurbulenceText As String = GetSafeLabelText(lblTurbulence)
                    Dim lblFPSText As String = GetSafeToolStripText(lblFPS)

                    Dim response = New With {
                    .OnGround = lblOnGroundText,
                    .NAVLights = lblNAVLightsText,
                    .VerticalSpeed = lblVerticalSpeedText,
                    .Altitude = lblAltitudeText,
                    .PushbackStatus = lblPushbackStatusText,
                    .ParkingBrakes = lblParkingBrakesText,
                    .GroundSpeed = lblGroundSpeedText,
                    .RAASProMaster = lblRAASProMasterText,
                    .SmokingSign = lblSmokingSignText,
                    .SeatbeltSign = lblSeatbeltSignText,
                    .Turbulence = lblTurbulenceText,
                    .FPS = lblFPSText,
                    .Timestamp = DateTime.Now.ToString("HH:mm:ss")
                }
                    res.StatusCode = 200
                    SendJson(res, response)
                Catch ex As Exception
                    res.StatusCode = 500
                    SendJson(res, New With {.Status = "Error", .Message = ex.Message})
                End Try
            ' Footer data: OnlineStatus, aircraft name and callsign with placeholders when empty,
            ' local time and Unix seconds. On error the fallback still answers 200, with Online
            ' False and no UnixTime key.
            Case "/getfooter"
                Try
                    Dim syncConnected As Boolean = OnlineStatus
                    Dim aircraftName As String = If(Not String.IsNullOrEmpty(gstrAircraftName), gstrAircraftName, "No Aircraft")
                    Dim callsign As String = If(Not String.IsNullOrEmpty(gstrCallsign), gstrCallsign, "No Callsign")

                    Dim response = New With {
                    .Online = syncConnected,
                    .Aircraft = aircraftName,
                    .Callsign = callsign,
                    .Time = DateTime.Now.ToString("HH:mm:ss"),
                    .UnixTime = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
                }
                    res.StatusCode = 200
                    SendJson(res, response)
                Catch ex As Exception
                    Try
                        res.StatusCode = 200
                        SendJson(res, New With {
                        .Online = False,
                        .Aircraft = "Error",
                        .Callsign = "---",
                        .Time = DateTime.Now.ToString("HH:mm:ss")
                    })
                    Catch
                    End Try
                End Try

            ' Builds the aircraft JSON the tablet polls: the phase is recomputed, the target
            ' airport chosen from it, gate state reset when the target changes, and the serialized
            ' Aircraft then enriched with runways, procedures, QNH, pushback and map flags, each
            ' "---" when blank. An empty result answers 204, and any exception answers an error
            ' JSON with the status left at its default.
            Case "/api/aircraft"
                Dim lstrAircraftJson As String = ""
                Try
                    If Me.Aircraft Is Nothing Then
                        res.StatusCode = 503
                        res.Close()
                        Return
                    End If

                    Dim altAGL As Double = Me.Aircraft.AltitudeAGL
                    ' Called with empty ATC text, so the phase here depends only on ground state,
                    ' altitudes and ground speed.
                    Dim effectivePhase As String = Me.FlightLogic.GetEffectivePhase(
                        Aircraft.OnGround,
                        altAGL,
                        Me.Aircraft.Altitude,
                        Me.Aircraft.GroundSpeed,
                        ""
                    )
                    Me.Aircraft.Phase = effectivePhase

                    ' ARRIVAL and DESCENT target gstrSimBriefArrivalICAO and every other phase
                    ' targets gstrSimBriefDepartureICAO. Example: with departure EDDF and arrival
                    ' EDDM, DESCENT gives EDDM, and the block below then clears the gate detected
                    ' at EDDF.
                    Dim target As String = If(Me.Aircraft.Phase = "ARRIVAL" OrElse Me.Aircraft.Phase = "DESCENT",
                                gstrSimBriefArrivalICAO,
                                gstrSimBriefDepartureICAO)

                    ' A new non-empty target clears every stored gate so a departure gate is not
                    ' reported at the arrival airport; a blank target leaves the gates as they
                    ' are.
                    If Not String.IsNullOrEmpty(target) AndAlso target <> fstrLastTargetICAO Then
                        fstrDetectedGate = "---"
                        gstrCurrentFacilityGate = "---"
                        Me.Aircraft.LastDetectedGate = "---"
                        gstrBeyondATCGate = "---"
                        fstrLastTargetICAO = target
                    End If

                    ' A real gstrCurrentFacilityGate takes precedence over the gate /api/atc
                    ' stored in fstrDetectedGate.
                    If Not String.IsNullOrWhiteSpace(gstrCurrentFacilityGate) AndAlso gstrCurrentFacilityGate <> "---" Then
                        Me.Aircraft.LastDetectedGate = gstrCurrentFacilityGate
                    Else
                        Me.Aircraft.LastDetectedGate = fstrDetectedGate
                    End If

                    ' If(target, "---") replaces only Nothing; an empty-string target stays empty.
                    Me.Aircraft.Target = If(target, "---")
                    Me.Aircraft.HasBeenAirborne = gbolHasBeenAirborne
                    Me.Aircraft.EfisRange = gintEfisRange
                    ' CDbl throws when the value cannot be converted, which sends the request to
                    ' the outer error JSON.
                    Me.Aircraft.CruiseAltitude = CDbl(Plan.CruiseAltitude)

                    SyncLock Me.Aircraft
                        Try
                            ' Invariant culture keeps decimal points regardless of system locale,
                            ' and FloatFormatHandling.DefaultValue writes NaN or infinite doubles
                            ' as 0 so the output stays valid JSON.
                            Dim jsonSettings As New Newtonsoft.Json.JsonSerializerSettings With {
                                    .Culture = System.Globalization.CultureInfo.InvariantCulture,
                                    .FloatFormatHandling = Newtonsoft.Json.FloatFormatHandling.DefaultValue,
                                    .ReferenceLoopHandling = Newtonsoft.Json.ReferenceLoopHandling.Ignore,
                                    .NullValueHandling = Newtonsoft.Json.NullValueHandling.Include
                                }

                            lstrAircraftJson = Newtonsoft.Json.JsonConvert.SerializeObject(Me.Aircraft, jsonSettings)

                            ' Serialized and then reparsed as a JObject so keys that are not
                            ' Aircraft properties can be added or overwritten before the text is
                            ' written.
                            Dim jsonObj = Newtonsoft.Json.Linq.JObject.Parse(lstrAircraftJson)
                            jsonObj("FlightSessionId") = fstrFlightSessionId
                            jsonObj("DepartureRunway") = If(String.IsNullOrWhiteSpace(gstrDepartureRunway), "---", gstrDepartureRunway)
                            jsonObj("ArrivalRunway") = If(String.IsNullOrWhiteSpace(gstrArrivalRunway), "---", gstrArrivalRunway)
                            jsonObj("SID") = If(String.IsNullOrWhiteSpace(gstrBeyondATCSID), "---", gstrBeyondATCSID)
                            jsonObj("STAR") = If(String.IsNullOrWhiteSpace(gstrBeyondATCSTAR), "---", gstrBeyondATCSTAR)
                            jsonObj("Transition") = If(String.IsNullOrWhiteSpace(gstrBeyondATCTransition), "---", gstrBeyondATCTransition)
                            jsonObj("QNH") = If(String.IsNullOrWhiteSpace(gstrBeyondATCQnh), "---", gstrBeyondATCQnh)
                            jsonObj("ClearedAltitude") = If(String.IsNullOrWhiteSpace(gstrBeyondATCClearedAltitude), "---", gstrBeyondATCClearedAltitude)
                            jsonObj("PushbackApproved") = gbolPushbackApproved
                            jsonObj("PushbackStarted") = gbolPushbackStarted
                            ' True only when both gbolGSXProChecked and gbolSimConnect are set.
                            jsonObj("GSXAvailable") = (gbolGSXProChecked AndAlso gbolSimConnect)
                            jsonObj("AITrafficMap") = gbolAITrafficMap
                            jsonObj("GroundTrafficMap") = gbolGroundTrafficMap

                            ' Runway keys are added only for a real detected runway, so otherwise
                            ' Runway and LastDetectedRunway are absent rather than "---"; a real
                            ' gstrBeyondATCGate likewise overrides LastDetectedGate.
                            Dim detectedRunway As String = gstrBeyondATCRunway
                            If Not String.IsNullOrWhiteSpace(detectedRunway) AndAlso detectedRunway <> "---" Then
                                jsonObj("Runway") = detectedRunway
                                jsonObj("LastDetectedRunway") = detectedRunway
                            End If

                            Dim detectedGate As String = gstrBeyondATCGate
                            If Not String.IsNullOrWhiteSpace(detectedGate) AndAlso detectedGate <> "---" Then
                                jsonObj("LastDetectedGate") = detectedGate
                            End If

                            lstrAircraftJson = jsonObj.ToString(Newtonsoft.Json.Formatting.None)
                        Catch ex As Exception
                            Throw
                        End Try
                    End SyncLock

                    ' WriteJson sends the text with the default 200 status; the 204 branch sends
                    ' no body.
                    If Not String.IsNullOrEmpty(lstrAircraftJson) Then
                        WriteJson(context, lstrAircraftJson)
                    Else
                        res.StatusCode = 204
                        res.Close()
                    End If
                Catch ex As Exception
                    Try
                        Dim lstrErrorJson = "{""Status"":""Error"",""Message"":""Aircraft Data Locked or Missing""}"
                        WriteJson(context, lstrErrorJson)
                    Catch
                    End Try
                End Try

            ' METAR proxy. ids must hold one or two distinct four-letter codes after upper-casing,
            ' splitting on commas and trimming; anything else gets 400. The upstream JSON is
            ' passed through unchanged, and any failure is logged and answered 502.
            Case "/api/metar"
                Try
                    Dim idsRaw As String = context.Request.QueryString("ids")
                    If String.IsNullOrWhiteSpace(idsRaw) Then
                        context.Response.StatusCode = 400
                        context.Response.Close()
                        Return
                    End If

                    ' Example: "eddf, EDDM,eddf" becomes ["EDDF","EDDM"]; empty entries such as
                    ' those from ",," are dropped before counting.
                    Dim icaoIds = idsRaw.ToUpperInvariant().
                             Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).
                             Select(Function(x) x.Trim()).
                             Distinct().
                             ToArray()
                    If icaoIds.Length = 0 OrElse icaoIds.Length > 2 OrElse icaoIds.Any(Function(x) Not Regex.IsMatch(x, "^[A-Z]{4}$")) Then
                        context.Response.StatusCode = 400
                        context.Response.Close()
                        Return
                    End If

                    ' The base URL is the "MetarUrl" config entry when present, otherwise the
                    ' built-in default; the validated codes are rejoined with commas and
                    ' format=json is appended.
                    Dim targetUrl As String = If(frmMain.Config?("MetarUrl"), "https://aviationweather.gov/api/data/metar") & "?ids=" & String.Join(",", icaoIds) & "&format=json"

                    ' A new HttpClient is created and disposed per request with a 15-second
                    ' timeout, whereas GetFMSData reuses the Shared _fmsClient.
                    Using client As New System.Net.Http.HttpClient()
                        client.Timeout = TimeSpan.FromSeconds(15)

                        client.DefaultRequestHeaders.UserAgent.ParseAdd("TelreVex/1.0 (Flight Simulator Companion)")
                        client.DefaultRequestHeaders.Accept.ParseAdd("application/json")

                        ' GetStringAsync throws on a non-success status, so upstream HTTP errors
                        ' end in the 502 branch rather than being passed through.
                        Dim jsonContent = Await client.GetStringAsync(targetUrl)

                        Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(jsonContent)
                        context.Response.StatusCode = 200
                        context.Response.ContentType = "application/json"
                        context.Response.ContentEncoding = System.Text.Encoding.UTF8
                        context.Response.ContentLength64 = buffer.Length
                        Await context.Response.OutputStream.WriteAsync(buffer, 0, buffer.Length)
                        context.Response.Close()
                    End Using

                Catch ex As Exception
                    WriteLog("[WEATHER] METAR ERROR: " & ex.Message)
                    Try
                        context.Response.StatusCode = 502
                        context.Response.Close()
                    Catch
                    End Try
                End Try

            ' Serves webroot/MSFSFacility_<ICAO>.json for ?icao= and, as a side effect, loads that
            ' file's gates into FlightLogic when its cache is empty or holds another airport. A
            ' missing parameter gives 400, a missing file 404 and any exception 500.
            Case "/mapdata"
                Dim lstrIcao As String = ""
                Try
                    Dim icaoParam As String = context.Request.QueryString("icao")
                    If Not String.IsNullOrEmpty(icaoParam) Then
                        lstrIcao = icaoParam.Trim().ToUpper()
                    Else
                        context.Response.StatusCode = 400
                        context.Response.Close()
                        Return
                    End If

                    Dim geoJsonFileName = $"MSFSFacility_{lstrIcao}.json"
                    Dim geoJsonPath = System.IO.Path.Combine(Me.webRoot, geoJsonFileName)
                    Dim geoJsonInsideWebRoot As Boolean = IsPathInsideFolder(Me.webRoot, geoJsonPath)

                    ' The cache reloads only when the ICAO changes, so repeated map polls for one
                    ' airport do not reparse the file; when the file is missing, the old cache and
                    ' ICAO remain.
                    If Me.FlightLogic.CurrentAirportGates Is Nothing OrElse Me.FlightLogic.fstrCurrentAirportICAO <> lstrIcao Then
                        If geoJsonInsideWebRoot AndAlso System.IO.File.Exists(geoJsonPath) Then
                            Me.FlightLogic.CurrentAirportGates = Me.FlightLogic.LoadGatesFromGeoJson(geoJsonPath)
                            Me.FlightLogic.fstrCurrentAirportICAO = lstrIcao
                        End If
                    End If

                    ' The file is sent byte for byte with the CORS header; the containment check
                    ' keeps an icao like "..\x" from reading outside webroot.
                    If geoJsonInsideWebRoot AndAlso System.IO.File.Exists(geoJsonPath) Then
                        Dim fileBytes As Byte() = System.IO.File.ReadAllBytes(geoJsonPath)
                        context.Response.AddHeader("Access-Control-Allow-Origin", "*")
                        context.Response.ContentType = "application/json"
                        context.Response.ContentLength64 = fileBytes.Length
                        context.Response.OutputStream.Write(fileBytes, 0, fileBytes.Length)
                        context.Response.OutputStream.Close()
                    Else
                        context.Response.StatusCode = 404
                        context.Response.Close()
                    End If
                Catch ex As Exception
                    context.Response.StatusCode = 500
                    context.Response.Close()
                End Try

            ' AI traffic list for the map. The shared list is copied to an array under trafficLock
            ' so the lock is held only for the copy, entries whose cleaned title contains the
            ' filtered marker are dropped, and the rest are wrapped in AiTrafficDto and sent with
            ' Status, Count, Traffic and Timestamp. Count is the filtered count.
            Case "/aitraffic"
                Dim jsonResponse As String = ""
                Dim currentTraffic() As frmMain.AiTrafficStruct = Nothing

                Try
                    SyncLock frmMain.trafficLock
                        If frmMain.finalTrafficList IsNot Nothing AndAlso frmMain.finalTrafficList.Count > 0 Then
                            currentTraffic = frmMain.finalTrafficList.ToArray()
                        Else
                            ' New T(−1) {} creates an empty array, so the loop below always has a
                            ' non-null array.
                            currentTraffic = New frmMain.AiTrafficStruct(-1) {}
                        End If
                    End SyncLock

                    Dim filteredList As New List(Of AiTrafficDto)()

                    If currentTraffic IsNot Nothing Then
                        For Each entry In currentTraffic

                            Try
                                ' Null characters are removed, then the title is trimmed and
                                ' upper-cased, so the Contains test ignores case, padding and
                                ' embedded NULs.
                                Dim safeTitle As String = If(entry.AircraftTitle IsNot Nothing,
                                                            entry.AircraftTitle.Replace(vbNullChar, "").Trim().ToUpper(),
                                                            "")

                                If safeTitle.Contains("GALBERIA") Then Continue For

                                ' A failure building one DTO skips only that entry; the others are
                                ' still sent.
                                filteredList.Add(New AiTrafficDto(entry))

                            Catch innerEx As Exception
                            End Try
                        Next
                    End If

                    Dim responseData As New Dictionary(Of String, Object) From {
                        {"Status", "OK"},
                        {"Count", filteredList.Count},
                        {"Traffic", filteredList}
                    }
                    responseData.Add("Timestamp", DateTime.Now.ToString("HH:mm:ss"))
                    jsonResponse = JsonConvert.SerializeObject(responseData)

                    Try
                        SendAiTrafficJson(res, responseData)
                    Catch ioEx As Exception
                    End Try

                Catch ex As System.Net.Http.HttpRequestException

                Catch ex As Exception
                    Try
                        Dim jsonResponseError As String = "{""Status"":""Error"",""Message"":""Server Error"",""Traffic"":[]}"
                        WriteJson(context, jsonResponseError)
                    Catch
                    End Try
                End Try

            ' Ground vehicle list. When gbolGroundTrafficMap is off, a "Disabled" reply with an
            ' empty array is sent without touching the shared list; otherwise the list is copied
            ' under groundVehicleLock and sent whole. Errors answer Status "Error" with an empty
            ' array, so the Vehicles key is always present.
            Case "/api/groundvehicles"
                Try

                    If Not gbolGroundTrafficMap Then
                        Dim emptyResponse = New Dictionary(Of String, Object)
                        emptyResponse.Add("Status", "Disabled")
                        emptyResponse.Add("Count", 0)
                        emptyResponse.Add("Vehicles", New frmMain.GroundVehicleInfo(-1) {})
                        SendAiTrafficJson(res, emptyResponse)
                        Return
                    End If

                    Dim currentVehicles() As frmMain.GroundVehicleInfo
                    SyncLock frmMain.groundVehicleLock
                        If frmMain.finalGroundVehicleList IsNot Nothing Then
                            currentVehicles = frmMain.finalGroundVehicleList.ToArray()
                        Else
                            currentVehicles = New frmMain.GroundVehicleInfo(-1) {}
                        End If
                    End SyncLock

                    Dim responseData As New Dictionary(Of String, Object)
                    responseData.Add("Status", "OK")
                    responseData.Add("Count", currentVehicles.Length)
                    responseData.Add("Vehicles", currentVehicles)
                    responseData.Add("Timestamp", DateTime.Now.ToString("HH:mm:ss"))
                    SendAiTrafficJson(res, responseData)

                Catch ex As Exception
                    Try
                        Dim errData = New Dictionary(Of String, Object)
                        errData.Add("Status", "Error")
                        errData.Add("Count", 0)
                        errData.Add("Vehicles", New frmMain.GroundVehicleInfo(-1) {})
                        SendAiTrafficJson(res, errData)
                    Catch
                    End Try
                End Try

            ' Interprets an ATC message for the tablet; only POST is processed and other methods
            ' return at once. It settles the airport, phase, detected runway and gate, clears
            ' implausible gates, and replies with Phase, Airport, DetectedGate, Runway and
            ' NeedsRoute. The handled flag keeps the catch from sending a second reply after a
            ' successful one.
            Case "/api/atc"
                If request.HttpMethod.ToUpper() <> "POST" Then Return
                Dim handled As Boolean = False
                Try
                    Dim requestBody As String = ""
                    Using reader As New IO.StreamReader(request.InputStream, request.ContentEncoding)
                        requestBody = reader.ReadToEnd()
                    End Using
                    ' An empty body or "{}" is answered "Ignored" with 200, so a post without
                    ' content is not an error.
                    If String.IsNullOrWhiteSpace(requestBody) OrElse requestBody = "{}" Then
                        SendJson(res, New With {.Status = "Ignored", .Message = "No data"})
                        Exit Sub
                    End If
                    Dim req = JsonConvert.DeserializeObject(Of TaxiRequestModel)(requestBody)
                    If req Is Nothing Then
                        SendJson(res, New With {.Status = "Error", .Message = "Could not parse request"})
                        Exit Sub
                    End If

                    Dim airportIcao As String = If(req.Airport, "").Trim().ToUpperInvariant()
                    ' A missing, "---" or "UNDEFINED" airport becomes the arrival ICAO once
                    ' Aircraft.HasBeenAirborne is set and the departure ICAO before that. Example:
                    ' after takeoff with arrival EDDM, an empty Airport becomes EDDM.
                    If String.IsNullOrWhiteSpace(airportIcao) OrElse airportIcao = "---" OrElse airportIcao = "UNDEFINED" Then
                        If Me.Aircraft.HasBeenAirborne Then
                            airportIcao = If(gstrSimBriefArrivalICAO, "").Trim().ToUpperInvariant()
                        Else
                            airportIcao = If(gstrSimBriefDepartureICAO, "").Trim().ToUpperInvariant()
                        End If
                    End If
                    If String.IsNullOrWhiteSpace(airportIcao) OrElse airportIcao = "---" Then
                        SendJson(res, New With {.Status = "Error", .Message = "Airport ICAO not available"})
                        Exit Sub
                    End If
                    req.Airport = airportIcao

                    Dim rawText As String = If(req.RawText, "").Trim()

                    Dim isOnGround As Boolean = Me.Aircraft.OnGround
                    If Not String.IsNullOrWhiteSpace(rawText) Then
                        ' Only non-empty text overwrites gstrLastBeyondATCText, so a message
                        ' without text keeps the previous one.
                        gstrLastBeyondATCText = rawText
                    End If
                    Dim altAGL As Double = Me.Aircraft.AltitudeAGL
                    Dim effectivePhase As String = Me.FlightLogic.GetEffectivePhase(
                        isOnGround,
                        altAGL,
                        Me.Aircraft.Altitude,
                        Me.Aircraft.GroundSpeed,
                        rawText
                    )
                    ' The runway global changes only for a real value that differs ignoring case,
                    ' so repeated or empty messages keep the last runway.
                    Dim detectedRunway As String = Me.FlightLogic.GetDetectedRunway(rawText, gstrCallsign)
                    If Not String.IsNullOrWhiteSpace(detectedRunway) AndAlso
                       detectedRunway <> "---" AndAlso
                       Not String.Equals(gstrDetectedRunway, detectedRunway, StringComparison.OrdinalIgnoreCase) Then
                        gstrDetectedRunway = detectedRunway
                    End If
                    ' Gate detection runs only for ARRIVAL on the ground. A real gstrBeyondATCGate
                    ' wins; otherwise FlightLogic parses the text. fstrDetectedGate and req.Gate
                    ' change only when the result is real and differs ignoring case.
                    If effectivePhase = "ARRIVAL" Then
                        If isOnGround Then
                            Dim detectedGateToSend As String = "---"
                            Dim beyondGate As String = If(gstrBeyondATCGate, "---").Trim()
                            If Not String.IsNullOrWhiteSpace(beyondGate) AndAlso
           beyondGate <> "---" Then
                                detectedGateToSend = beyondGate
                            Else
                                detectedGateToSend = Me.FlightLogic.ProcessGateDetection(
        rawText,
        effectivePhase,
        isOnGround,
        airportIcao
    )
                            End If
                            If Not String.IsNullOrWhiteSpace(detectedGateToSend) AndAlso
           detectedGateToSend <> "---" AndAlso
           Not String.Equals(detectedGateToSend, Me.fstrDetectedGate, StringComparison.OrdinalIgnoreCase) Then

                                Me.fstrDetectedGate = detectedGateToSend
                                req.Gate = Me.fstrDetectedGate
                            End If
                        End If
                    End If
                    If Me.fstrDetectedGate <> "---" Then
                        ' Checks on the stored gate: it is dropped while airborne above 2500 AGL,
                        ' and then dropped again when it equals the detected runway or is numeric
                        ' with the same number as the runway, since such a value names the runway
                        ' rather than a gate.
                        If Not isOnGround AndAlso altAGL > 2500 Then
                            Me.fstrDetectedGate = "---"
                        End If
                        If Me.fstrDetectedGate <> "---" Then
                            Dim normalizedRunway As String = gstrDetectedRunway.Replace(" ", "").ToUpper()
                            Dim normalizedGate As String = Me.fstrDetectedGate.Replace(" ", "").ToUpper()
                            If normalizedGate = normalizedRunway Then
                                Me.fstrDetectedGate = "---"
                            End If
                            If Me.fstrDetectedGate <> "---" AndAlso IsNumeric(normalizedGate) Then
                                ' Example: runway "07L" and gate "7" — the first digit run "07"
                                ' loses its leading zero to "7", the gate stays "7", they match
                                ' and the gate is cleared. Gate "12" with runway "25R" stays.
                                Dim runwayNumber As String = Regex.Match(normalizedRunway, "\d+").Value.TrimStart("0"c)
                                Dim gateNumber As String = normalizedGate.TrimStart("0"c)
                                If runwayNumber = gateNumber Then
                                    Me.fstrDetectedGate = "---"
                                End If
                            End If
                        End If
                    End If
                    ' NeedsRoute is True only for ARRIVAL with a known gate on the ground; e.g.
                    ' ARRIVAL with gate "A12" on the ground gives True, the same in the air gives
                    ' False.
                    Dim resp = New With {
                        .Status = "OK",
                        .Phase = effectivePhase,
                        .Airport = airportIcao,
                        .DetectedGate = Me.fstrDetectedGate,
                        .Runway = gstrDetectedRunway,
                        .NeedsRoute = If(effectivePhase <> "ARRIVAL" OrElse Me.fstrDetectedGate = "---", False, isOnGround)
                    }
                    SendJson(res, resp)
                    handled = True

                Catch ex As Exception
                    ' Skips the error reply when the normal reply was already sent.
                    If Not handled Then
                        Try
                            SendJson(res, New With {.Status = "Error", .Message = "Internal Server Error"})
                            handled = True
                        Catch
                        End Try
                    End If
                End Try
            ' Builds a taxi route. POST settles the airport, direction, runway, gate and clearance
            ' text, reuses the last route for duplicates within three seconds, parses the
            ' clearance, builds an arrival, arrival hold-short or departure route through
            ' frmMain.MainForm, converts it to tablet points and stores it in LastCalculatedRoute.
            ' GET returns the stored route, or Status "Empty" with an empty TaxiRoute.
            Case "/api/taxi"
                If context.Request.HttpMethod.Equals("POST", StringComparison.OrdinalIgnoreCase) Then
                    Try
                        Dim requestBody As String
                        Using reader As New StreamReader(context.Request.InputStream, context.Request.ContentEncoding)
                            requestBody = reader.ReadToEnd()
                        End Using

                        ' An empty body is answered "Waiting" with 200, so posts without data
                        ' never reach the parser.
                        If String.IsNullOrWhiteSpace(requestBody) OrElse requestBody.Trim() = "{}" Then
                            SendJson(res, New With {.Status = "Waiting", .Message = "No data from BeyondATC"})
                            Exit Sub
                        End If

                        Dim data As TaxiRequestModel = JsonConvert.DeserializeObject(Of TaxiRequestModel)(requestBody)

                        If data Is Nothing Then
                            res.StatusCode = 400
                            SendJson(res, New With {.[error] = "Invalid taxi request"})
                            Exit Sub
                        End If
                        ' Same fallback as /api/atc: blank, "---" or "undefined" becomes the
                        ' arrival ICAO after Aircraft.HasBeenAirborne is set and the departure
                        ' ICAO before it; the result is validated below because that ICAO can be
                        ' empty too.
                        If String.IsNullOrWhiteSpace(data.Airport) OrElse data.Airport = "---" OrElse
                            data.Airport.Equals("undefined", StringComparison.OrdinalIgnoreCase) Then
                            If Me.Aircraft.HasBeenAirborne Then
                                data.Airport = gstrSimBriefArrivalICAO
                            Else
                                data.Airport = gstrSimBriefDepartureICAO
                            End If
                        End If

                        Dim airportIcao As String = If(data.Airport, "").Trim().ToUpperInvariant()

                        If String.IsNullOrWhiteSpace(airportIcao) OrElse airportIcao = "---" OrElse airportIcao = "UNDEFINED" Then
                            res.StatusCode = 400
                            SendJson(res, New With {.[error] = "Airport missing"})
                            Exit Sub
                        End If

                        data.Airport = airportIcao

                        ' An absent Lat or Lon deserializes as 0, so those coordinates come from
                        ' the aircraft position and feed the nearest-gate fallback below.
                        If data.Lat = 0 Then data.Lat = Aircraft.Latitude
                        If data.Lon = 0 Then data.Lon = Aircraft.Longitude

                        ' -------------------------------------------------
                        ' DEPARTURE / ARRIVAL SAFE DETECTION
                        ' -------------------------------------------------

                        Dim departureAirport As String =
    If(gstrSimBriefDepartureICAO, "").Trim().ToUpperInvariant()

                        Dim arrivalAirport As String =
    If(gstrSimBriefArrivalICAO, "").Trim().ToUpperInvariant()

                        Dim isArrivalTaxi As Boolean

                        ' Direction comes from matching the airport against the plan:
                        ' departure-only means a departure taxi, arrival-only an arrival taxi.
                        ' Example: plan EDDF to EDDM with airport EDDM gives True; plan EDDF to
                        ' EDDF, or no plan, falls back to data.Inbound.
                        If airportIcao = departureAirport AndAlso
   airportIcao <> arrivalAirport Then

                            isArrivalTaxi = False

                        ElseIf airportIcao = arrivalAirport AndAlso
                           airportIcao <> departureAirport Then

                            isArrivalTaxi = True

                        Else
                            ' Falls Departure == Arrival oder beide leer
                            isArrivalTaxi = data.Inbound

                        End If

                        ' A blank runway takes gstrBeyondATCRunway, which also becomes the
                        ' departure fallback for atc.Runway further down.
                        If String.IsNullOrWhiteSpace(data.Runway) OrElse
                            data.Runway = "---" OrElse
                            data.Runway.Equals("undefined", StringComparison.OrdinalIgnoreCase) Then
                            data.Runway = gstrBeyondATCRunway
                        End If

                        ' Gate fallback order: the request's gate, then gstrBeyondATCGate, then
                        ' Aircraft.LastDetectedGate, then the nearest gate FlightLogic finds from
                        ' data.Lat and data.Lon. For arrivals the gate from the clearance replaces
                        ' it later.
                        If String.IsNullOrWhiteSpace(data.Gate) OrElse data.Gate = "---" OrElse
                           data.Gate.Equals("undefined", StringComparison.OrdinalIgnoreCase) Then

                            Dim beyondGate As String = If(gstrBeyondATCGate, "").Trim()

                            If Not String.IsNullOrWhiteSpace(beyondGate) AndAlso beyondGate <> "---" Then
                                data.Gate = beyondGate

                            ElseIf Not String.IsNullOrWhiteSpace(Me.Aircraft.LastDetectedGate) AndAlso
           Me.Aircraft.LastDetectedGate <> "---" Then

                                data.Gate = Me.Aircraft.LastDetectedGate

                            Else
                                data.Gate = Me.FlightLogic.GetNearestGate(data.Lat, data.Lon)
                            End If
                        End If

                        Dim taxiRawText As String = ""

                        ' Text from the request wins; otherwise gstrLastAtcText is used, which is
                        ' a different global from the gstrLastBeyondATCText that /api/atc writes.
                        If Not String.IsNullOrWhiteSpace(data.RawText) Then
                            taxiRawText = data.RawText.Trim()
                        ElseIf Not String.IsNullOrWhiteSpace(gstrLastAtcText) Then
                            taxiRawText = gstrLastAtcText.Trim()
                        End If

                        ' Combines airport, direction and the upper-cased clearance with
                        ' whitespace runs collapsed, so "taxi  via A" and "TAXI VIA A" produce the
                        ' same key, e.g. "EDDF|False|TAXI VIA A".
                        Dim atcKey As String =
    airportIcao & "|" &
    isArrivalTaxi.ToString() & "|" &
    Regex.Replace(taxiRawText.Trim().ToUpperInvariant(), "\s+", " ")

                        Dim duplicateClearance As Boolean = False

                        ' A request is a duplicate only when its key matches the stored one, less
                        ' than three seconds have passed and a route is still stored; the lock
                        ' keeps key and time consistent with each other.
                        SyncLock fobjTaxiClearanceLock
                            If atcKey = fstrLastTaxiClearanceKey Then

                                Dim diff = DateTime.UtcNow - fdtLastTaxiClearanceTime

                                If diff.TotalSeconds < 3 AndAlso LastCalculatedRoute IsNot Nothing Then
                                    duplicateClearance = True
                                End If

                            End If
                        End SyncLock

                        ' The stored route is resent without reparsing, and key and time are not
                        ' refreshed, so the window still counts from the original calculation.
                        If duplicateClearance Then
                            TaxiLog.Info("[TAXI DUPLICATE] Reusing previous route.")
                            SendJson(res, LastCalculatedRoute)
                            Exit Sub
                        End If

                        Dim atc = frmMain.MainForm.ParseTaxiClearance(taxiRawText)

                        Dim facilityRoute As List(Of MSFSFacilityTaxiGraph.Node) = Nothing
                        Dim tabletRoute As List(Of Object) = Nothing

                        TaxiLog.Info(
    "[TAXI REQUEST DEBUG]" &
    " Airport=" & airportIcao &
    " | IsArrival=" & isArrivalTaxi.ToString() &
    " | RawText=" & Convert.ToString(data.RawText) &
    " | LastAtcText=" & Convert.ToString(gstrLastAtcText)
)

                        TaxiLog.Info(
    "[TAXI REQUEST PARSED]" &
    " Gate=" & Convert.ToString(atc.Gate) &
    " | Taxiways=" & String.Join(" -> ", atc.Taxiways)
)

                        ' Arrival routes need taxiways in the clearance. A "hold short of runway"
                        ' phrase without a gate builds a route to the runway holding point;
                        ' otherwise a gate is required and the route ends there, with the crossing
                        ' runway and taxiway passed through.
                        If isArrivalTaxi Then

                            If atc Is Nothing OrElse atc.Taxiways Is Nothing OrElse atc.Taxiways.Count = 0 Then
                                SendJson(res, New With {.[error] = "Arrival taxi clearance missing!"})
                                Exit Sub
                            End If

                            ' The \b anchors match the phrase only as whole words and IgnoreCase
                            ' accepts any capitalisation, e.g. "Hold short of Runway 25R".
                            Dim holdingPointArrival As Boolean =
        System.Text.RegularExpressions.Regex.IsMatch(
            taxiRawText,
            "\bhold\s+short\s+of\s+runway\b",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase
        )

                            Dim atcArrivalGate As String = If(atc.Gate, "").Trim()

                            If holdingPointArrival AndAlso String.IsNullOrWhiteSpace(atcArrivalGate) Then

                                Dim holdingRunway As String = If(atc.Runway, "").Trim()

                                If String.IsNullOrWhiteSpace(holdingRunway) OrElse holdingRunway = "---" Then
                                    SendJson(res, New With {.[error] = "Arrival holding runway missing!"})
                                    Exit Sub
                                End If

                                TaxiLog.Info(
            "[FACILITY ARRIVAL HOLD SHORT]" &
            " Airport=" & airportIcao &
            " | Runway=" & holdingRunway &
            " | Taxiways=" & String.Join(" -> ", atc.Taxiways)
        )

                                facilityRoute =
            frmMain.MainForm.BuildMSFSFacilityArrivalHoldingRoute(
                airportIcao,
                holdingRunway,
                atc.Taxiways,
                -1
            )

                            Else

                                If String.IsNullOrWhiteSpace(atcArrivalGate) Then
                                    SendJson(res, New With {.[error] = "Arrival gate missing in ATC clearance!"})
                                    Exit Sub
                                End If

                                TaxiLog.Info(
            "[FACILITY ARRIVAL ATC]" &
            " Gate=" & atcArrivalGate &
            " | Taxiways=" & String.Join(" -> ", atc.Taxiways) &
            " | CrossingRunway=" & Convert.ToString(atc.CrossingRunway) &
            " | CrossingTaxiway=" & Convert.ToString(atc.CrossingTaxiway)
        )

                                facilityRoute =
            frmMain.MainForm.BuildMSFSFacilityArrivalRoute(
                airportIcao,
                atcArrivalGate,
                atc.Taxiways,
                -1,
                Convert.ToString(atc.CrossingRunway),
                Convert.ToString(atc.CrossingTaxiway)
            )

                                ' The clearance's gate overrides whatever the fallback chain
                                ' chose, so the stored route names the gate from ATC.
                                data.Gate = atcArrivalGate

                            End If

                        Else

                            ' Departures need a parsed clearance, a runway from the clearance or
                            ' the fallbacks, and at least one taxiway.
                            If atc Is Nothing Then
                                SendJson(res, New With {.[error] = "Taxi clearance could not be parsed!"})
                                Exit Sub
                            End If

                            ' A clearance without a runway takes data.Runway, which already fell
                            ' back to gstrBeyondATCRunway; a runway still missing ends the request
                            ' with an error JSON.
                            If String.IsNullOrWhiteSpace(atc.Runway) OrElse atc.Runway = "---" Then
                                atc.Runway = data.Runway
                            End If

                            If String.IsNullOrWhiteSpace(atc.Runway) OrElse atc.Runway = "---" Then
                                SendJson(res, New With {.[error] = "Departure runway missing"})
                                Exit Sub
                            End If

                            If atc.Taxiways Is Nothing OrElse atc.Taxiways.Count = 0 Then
                                SendJson(res, New With {.[error] = "Departure taxiways missing"})
                                Exit Sub
                            End If

                            facilityRoute =
        frmMain.MainForm.BuildMSFSFacilityDepartureRoute(
            atc.Runway,
            atc.Taxiways,
            atc.CrossingRunway,
            atc.CrossingTaxiway,
            atc.HoldingPoint
        )

                            ' Written back so the stored route reports the runway the route was
                            ' built for.
                            data.Runway = atc.Runway

                        End If

                        ' A route needs at least two nodes to form a path; the same minimum is
                        ' checked again after conversion to tablet points.
                        If facilityRoute Is Nothing OrElse facilityRoute.Count < 2 Then
                            SendJson(res, New With {.[error] = "Facility taxi route could not be calculated!"})
                            Exit Sub
                        End If

                        tabletRoute = frmMain.MainForm.ConvertFacilityRouteToTabletRoute(facilityRoute)

                        If tabletRoute Is Nothing OrElse tabletRoute.Count < 2 Then
                            SendJson(res, New With {.[error] = "Taxi route is invalid"})
                            Exit Sub
                        End If

                        ' Stored in the Shared field so GET /api/taxi and duplicate requests can
                        ' return it; the anonymous object serializes as Airport, Gate, Runway and
                        ' TaxiRoute.
                        LastCalculatedRoute = New With {
                            .Airport = data.Airport,
                            .Gate = data.Gate,
                            .Runway = data.Runway,
                            .TaxiRoute = tabletRoute
                        }
                        ' Key and time are recorded only after a route was built and stored, so
                        ' failed requests never open a duplicate window.
                        SyncLock fobjTaxiClearanceLock
                            fstrLastTaxiClearanceKey = atcKey
                            fdtLastTaxiClearanceTime = DateTime.UtcNow
                        End SyncLock
                        SendJson(res, LastCalculatedRoute)

                    Catch ex As Exception
                        ' The exception message is returned in details alongside status 500.
                        res.StatusCode = 500
                        SendJson(res, New With {
                            .[error] = "Internal Server Error",
                            .details = ex.Message
                        })
                    End Try
                    Exit Sub
                End If

                ' Returns the stored route with 200, or an "Empty" object whose TaxiRoute is an
                ' empty list.
                If context.Request.HttpMethod.Equals("GET", StringComparison.OrdinalIgnoreCase) Then
                    Try
                        If LastCalculatedRoute IsNot Nothing Then
                            context.Response.StatusCode = 200
                            SendJson(res, LastCalculatedRoute)
                        Else
                            context.Response.StatusCode = 200
                            SendJson(res, New With {
                                .Status = "Empty",
                                .TaxiRoute = New List(Of Object)()
                            })
                        End If
                    Catch ex As Exception
                        context.Response.StatusCode = 500
                        SendJson(res, New With {.Status = "Error", .Message = "Internal Server Error"})
                    End Try
                End If

            ' Starts a new session through ResetFlight and also drops the stored taxi route, which
            ' ResetFlight leaves in place.
            Case "/api/reset"
                Try
                    Me.ResetFlight()
                    LastCalculatedRoute = Nothing
                    res.StatusCode = 200
                    SendJson(res, New With {.status = "Reset complete", .time = DateTime.Now.ToString("HH:mm:ss")})
                Catch ex As Exception
                    res.StatusCode = 500
                    SendJson(res, New With {.Status = "Error", .Message = ex.Message})
                End Try

            ' Passes origin and destination to FlightLogic, then clears gate state and the stored
            ' taxi route so nothing from the previous plan is reported. A body that deserializes
            ' to Nothing, such as "null" or an empty body, becomes an exception answered 400 with
            ' its message; malformed JSON takes the same path.
            Case "/api/set-flightplan"
                Try
                    Dim lstrBodyJson As String = Me.ReadRequestBody(context)
                    Dim planArgs As FlightPlanModel = JsonConvert.DeserializeObject(Of FlightPlanModel)(lstrBodyJson)

                    If planArgs IsNot Nothing Then
                        Me.FlightLogic.SetFlightPlan(planArgs.origin, planArgs.destination)
                        Me.fstrDetectedGate = "---"
                        Me.fstrLastTargetICAO = ""
                        If Me.Aircraft IsNot Nothing Then Me.Aircraft.LastDetectedGate = "---"
                        LastCalculatedRoute = Nothing

                        res.StatusCode = 200
                        SendJson(res, New With {.Status = "OK", .Message = "Flightplan loaded"})
                    Else
                        Throw New Exception("Invalid flight schedule data (Data is Nothing)")
                    End If
                Catch ex As Exception
                    res.StatusCode = 400
                    SendJson(res, New With {.Status = "Error", .Message = ex.Message})
                End Try

            ' Serves index.html as UTF-8 text: 404 when missing, and on failure 500 with an HTML
            ' page carrying the exception message.
            Case "/", "/index.html"
                Dim filePath As String = System.IO.Path.Combine(Me.webRoot, "index.html")
                Try
                    If System.IO.File.Exists(filePath) Then
                        Dim htmlContent As String = ""
                        ' FileShare.ReadWrite lets the file be read while another process holds it
                        ' open for writing.
                        Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                            Using sr As New StreamReader(fs, System.Text.Encoding.UTF8)
                                htmlContent = sr.ReadToEnd()
                            End Using
                        End Using
                        Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(htmlContent)
                        res.ContentType = "text/html; charset=utf-8"
                        res.ContentLength64 = buffer.Length
                        res.StatusCode = 200
                        res.OutputStream.Write(buffer, 0, buffer.Length)
                        res.OutputStream.Close()
                    Else
                        res.StatusCode = 404
                        res.OutputStream.Close()
                    End If
                Catch ex As Exception
                    res.StatusCode = 500
                    Try
                        Dim errorHtml As String = "<html><body><h1>500 Internal Server Error</h1><p>" & ex.Message & "</p></body></html>"
                        Dim errorBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(errorHtml)
                        res.OutputStream.Write(errorBytes, 0, errorBytes.Length)
                        res.OutputStream.Close()
                    Catch
                    End Try
                End Try
            ' Static files. LocalPath is the decoded path in its original case, resolved under
            ' webRoot and served only when it stays inside it; an empty path maps to index.html.
            ' The extension picks the content type, with application/octet-stream for anything
            ' unlisted.
            Case Else
                Dim filePath As String = context.Request.Url.LocalPath.TrimStart("/"c)
                If String.IsNullOrEmpty(filePath) Then filePath = "index.html"
                Dim fullPath As String = System.IO.Path.Combine(Me.webRoot, filePath)
                Dim isInsideWebRoot As Boolean = False
                Try
                    ' Same containment rule as IsPathInsideFolder, inlined; a path that resolves
                    ' above webroot, or one GetFullPath rejects, leaves isInsideWebRoot False and
                    ' ends in 404.
                    Dim rootPath As String = System.IO.Path.GetFullPath(Me.webRoot).TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
                    isInsideWebRoot = System.IO.Path.GetFullPath(fullPath).StartsWith(rootPath, StringComparison.OrdinalIgnoreCase)
                Catch
                End Try
                If isInsideWebRoot AndAlso System.IO.File.Exists(fullPath) Then
                    Dim ext As String = System.IO.Path.GetExtension(fullPath).ToLower()
                    Dim contentType As String = "application/octet-stream"
                    Select Case ext
                        Case ".html", ".htm" : contentType = "text/html; charset=utf-8"
                        Case ".js" : contentType = "text/javascript; charset=utf-8"
                        Case ".css" : contentType = "text/css; charset=utf-8"
                        Case ".png" : contentType = "image/png"
                        Case ".jpg", ".jpeg" : contentType = "image/jpeg"
                        Case ".json", ".geojson" : contentType = "application/json"
                        Case ".svg" : contentType = "image/svg+xml; charset=utf-8"
                    End Select
                    Try
                        Dim fileBytes As Byte() = System.IO.File.ReadAllBytes(fullPath)
                        res.AddHeader("Access-Control-Allow-Origin", "*")
                        res.ContentType = contentType
                        res.ContentLength64 = fileBytes.Length
                        res.OutputStream.Write(fileBytes, 0, fileBytes.Length)
                        res.OutputStream.Close()
                    Catch ex As Exception
                        res.StatusCode = 500
                        Try
                            res.OutputStream.Close()
                        Catch
                        End Try
                    End Try
                    ' Skips the 404 branch below once the file was sent or its read failed with
                    ' 500.
                    Exit Sub
                End If
                res.StatusCode = 404
                Try
                    res.OutputStream.Close()
                Catch
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' Fetches the FMS XML from the "GalbeRiaXmlUrl" config entry or the local default, with
    ''' query=fms appended. Any failure, including the client's ten-second timeout, returns Nothing,
    ''' which the /xml handler turns into an error reply.
    ''' </summary>
    Public Async Function GetFMSData() As Task(Of String)
        Try
            Return Await _fmsClient.GetStringAsync(If(frmMain.Config?("GalbeRiaXmlUrl"), "http://127.0.0.1:8080/xml") & "?query=fms")
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Shared across all WebServer instances: written by POST /api/taxi, cleared by /api/reset and
    ''' /api/set-flightplan, and read by GET /api/taxi and the duplicate check. It holds an
    ''' anonymous object, hence the Object type.
    ''' </summary>
    Public Shared LastCalculatedRoute As Object = Nothing

    ''' <summary>
    ''' One HttpClient reused for every FMS request, created once with a ten-second timeout.
    ''' </summary>
    Private Shared ReadOnly _fmsClient As New System.Net.Http.HttpClient With {
    .Timeout = TimeSpan.FromSeconds(10)
}

End Class
