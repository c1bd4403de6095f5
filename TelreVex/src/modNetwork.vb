' Fetches airport features from the Overpass API for an ICAO code and stores them in the
' application's webroot folder. DownloadAirportGates saves the raw response and reuses that file
' when it exists, while UpdateAirportGeoJson converts the response to a GeoJSON FeatureCollection
' and overwrites its file each call. Both escape the code with EscapeOverpassString and use
' IsInsideFolder to keep the target file inside webroot. The conversion turns ways into
' LineStrings or centre Points and nodes into Points, and adds two hold-short lines per runway via
' GenerateHoldShorts. Failures are logged and returned as an empty string or Nothing, not thrown.
Imports System.Text
Imports System.Net
Imports System.IO
Imports Newtonsoft.Json
Imports System.Net.Http

' ===============================================================================
' modNetwork - OpenStreetMap Airport Data Integration
' -------------------------------------------------------------------------------
' Provides functionality to download, process, and serve airport layout data
' (GeoJSON) from OpenStreetMap for use in cockpit map displays.
' ===============================================================================
Public Module modNetwork

    ''' <summary>
    ''' Created once in the module constructor and used only by UpdateAirportGeoJson;
    ''' DownloadAirportGates makes its own client per call.
    ''' </summary>
    Private ReadOnly _httpClient As HttpClient

    Sub New()
        _httpClient = New HttpClient(New HttpClientHandler() With {
            .AutomaticDecompression = System.Net.DecompressionMethods.GZip Or System.Net.DecompressionMethods.Deflate
        })
        ' The 100-second local limit sits above the query's 90-second server timeout. Expiry
        ' surfaces as a TaskCanceledException, which UpdateAirportGeoJson logs as a local timeout.
        _httpClient.Timeout = TimeSpan.FromSeconds(100)
        _httpClient.DefaultRequestHeaders.UserAgent.ParseAdd("TelreVex/5.0")
    End Sub

    Private Function IsInsideFolder(lstrBaseFolder As String, lstrFilePath As String) As Boolean
        Dim lstrBase As String = Path.GetFullPath(lstrBaseFolder)
        ' The trailing separator stops a sibling folder whose name merely starts with the base
        ' name, such as webroot2, from passing the prefix test.
        If Not lstrBase.EndsWith(Path.DirectorySeparatorChar) Then lstrBase &= Path.DirectorySeparatorChar
        Return Path.GetFullPath(lstrFilePath).StartsWith(lstrBase, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function EscapeOverpassString(lstrValue As String) As String
        If lstrValue Is Nothing Then Return ""
        ' Backslashes are doubled before quotes are escaped, so the backslashes added for quotes
        ' are not doubled again: a"b becomes a\"b and a\b becomes a\\b. Nothing gives an empty
        ' string.
        Return lstrValue.Replace("\", "\\").Replace("""", "\""")
    End Function

    Private Function GenerateHoldShorts(runway As OverpassElement) As List(Of Feature)
        Dim runwayFeatures As New List(Of Feature)()
        ' Only the end vertices are used, and they are treated as points on a flat degree grid, so
        ' a bent runway becomes the straight segment between its ends. The caller only passes ways
        ' with at least two vertices.
        Dim firstNode = runway.geometry.First()
        Dim lastNode = runway.geometry.Last()

        Const ldblHoldShortOffset As Double = 0.0009

        Dim deltaLon As Double = lastNode.lon - firstNode.lon
        Dim deltaLat As Double = lastNode.lat - firstNode.lat
        Dim length As Double = Math.Sqrt(deltaLon * deltaLon + deltaLat * deltaLat)

        ' Coinciding end points would divide by zero below, so that runway gets no hold shorts.
        If length = 0 Then Return runwayFeatures

        ' Steps inward from each end by the fixed offset along the runway direction. For a runway
        ' from (0, 0) to (0, 0.01), length is 0.01 and the factor 0.09, giving points (0, 0.0009)
        ' and (0, 0.0091).
        Dim holdShort1Lon As Double = firstNode.lon + deltaLon * (ldblHoldShortOffset / length)
        Dim holdShort1Lat As Double = firstNode.lat + deltaLat * (ldblHoldShortOffset / length)

        Dim holdShort2Lon As Double = lastNode.lon - deltaLon * (ldblHoldShortOffset / length)
        Dim holdShort2Lat As Double = lastNode.lat - deltaLat * (ldblHoldShortOffset / length)

        Dim runwayRef As String = "unknown"
        If runway.tags IsNot Nothing AndAlso runway.tags.ContainsKey("ref") Then
            runwayRef = runway.tags("ref")
        End If

        ' Each hold short is a two-point LineString from the inward point back to the runway end.
        ' It is tagged with the runway ref plus _start or _end, or unknown_start and unknown_end
        ' when there is no ref tag.
        runwayFeatures.Add(New Feature With {
            .type = "Feature",
            .properties = New Dictionary(Of String, String) From {{"aeroway", "hold_short"}, {"ref", runwayRef & "_start"}},
            .geometry = New Geometry With {
                .type = "LineString",
                .coordinates = New Double(1)() {New Double() {holdShort1Lon, holdShort1Lat}, New Double() {firstNode.lon, firstNode.lat}}
            }
        })

        runwayFeatures.Add(New Feature With {
            .type = "Feature",
            .properties = New Dictionary(Of String, String) From {{"aeroway", "hold_short"}, {"ref", runwayRef & "_end"}},
            .geometry = New Geometry With {
                .type = "LineString",
                .coordinates = New Double(1)() {New Double() {holdShort2Lon, holdShort2Lat}, New Double() {lastNode.lon, lastNode.lat}}
            }
        })

        Return runwayFeatures
    End Function

    Public Async Function DownloadAirportGates(lstrAirportIcao As String) As Task(Of String)

        ' Check if file exists, if so, return it
        Dim lstrLocalFile As String = Path.Combine(Application.StartupPath, "webroot", lstrAirportIcao & "_gates.json")

        ' Runs before the cache check, so a code resolving outside webroot returns an empty string
        ' without touching the disk or network.
        If Not IsInsideFolder(Path.Combine(Application.StartupPath, "webroot"), lstrLocalFile) Then
            Return ""
        End If

        ' A cached file is returned unchanged and never refreshed here; only deleting it makes the
        ' next call download again.
        If File.Exists(lstrLocalFile) = True Then
            Return File.ReadAllText(lstrLocalFile)
        End If

        ' Selects gate, stand and parking-position elements of any kind, plus taxiway, runway,
        ' taxilane, apron and hold-short ways inside the area whose icao tag matches. The out geom
        ' clause puts each way's vertex coordinates inline.
        Dim lstrQuery As String = "[out:json][timeout:90];" &
                                  "area[""icao""=""" & EscapeOverpassString(lstrAirportIcao) & """]->.a;" &
                                  "(  nwr[""aeroway""~""^(gate|parking_position|stand)$""](area.a);" &
                                  "  way[""aeroway""~""^(taxiway|runway|taxilane|apron)$""](area.a);" &
                                  "  way[""aeroway""=""hold_short""](area.a);" &
                                  ");" &
                                  "out geom;"

        Try
            modFunction.WriteLog($"[NETWORK] Starting Gate-Download for {lstrAirportIcao}...")

            Dim lstrBaseUrl As String = "https://overpass.kumi.systems/api/interpreter"

            Using httpClient As New HttpClient()

                httpClient.Timeout = TimeSpan.FromMinutes(2)

                ' The query travels as a form field, so it is URL-escaped to keep its quotes,
                ' brackets and semicolons intact.
                Dim lstrPostString As String = "data=" & Uri.EscapeDataString(lstrQuery)
                Dim httpContent As New StringContent(lstrPostString, Encoding.UTF8, "application/x-www-form-urlencoded")

                Dim response As HttpResponseMessage = Await httpClient.PostAsync(lstrBaseUrl, httpContent)

                ' A non-success status is not logged; it falls through to the empty-string return.
                If response.IsSuccessStatusCode Then

                    Dim Result As String = Await response.Content.ReadAsStringAsync()

                    ' Create folder if it does not exist
                    Directory.CreateDirectory(Path.GetDirectoryName(lstrLocalFile))

                    ' The raw Overpass JSON is saved as received, unlike UpdateAirportGeoJson,
                    ' which writes converted GeoJSON.
                    File.WriteAllText(lstrLocalFile, Result)

                    Return Result
                End If
            End Using
        Catch ex As Exception
            modFunction.WriteLog($"[NETWORK] Gate-Download failed for {lstrAirportIcao}: {ex.Message}")
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Writes webroot\&lt;CODE&gt;.geojson with the code in upper case and overwrites it on every
    ''' call. Returns Nothing for an invalid code, an error status, a local timeout or any other
    ''' error.
    ''' </summary>
    Public Async Function UpdateAirportGeoJson(lstrAirportIcao As String) As Task(Of WebServer.MapData)
        Dim lstrWebRootPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "webroot")
        Dim lclsReturnData As New WebServer.MapData

        If Not Directory.Exists(lstrWebRootPath) Then
            Directory.CreateDirectory(lstrWebRootPath)
        End If

        Dim overpassQuery As String = "[out:json][timeout:90];" &
            String.Format("area[""icao""=""{0}""]->.a;", EscapeOverpassString(lstrAirportIcao)) &
            "(   nwr[""aeroway""~""^(gate|parking_position|stand)$""](area.a);   way[""aeroway""~""^(taxiway|taxilane|runway|apron)$""](area.a);   way[""aeroway""=""hold_short""](area.a); ); out geom;"

        Try
            ' Upper-cased as in the final file name, so the checked path is the one written later.
            ' A Nothing code throws here and ends in the general handler with Nothing.
            If Not IsInsideFolder(lstrWebRootPath, Path.Combine(lstrWebRootPath, lstrAirportIcao.ToUpperInvariant() & ".geojson")) Then
                modFunction.WriteLog("Error in UpdateAirportGeoJson: invalid airport code.")
                Return Nothing
            End If

            modFunction.WriteLog($"[NETWORK] Starting Airport-Download for {lstrAirportIcao}...")
            Dim baseUrl As String = "https://overpass.kumi.systems/api/interpreter"
            Dim postString As String = "data=" & Uri.EscapeDataString(overpassQuery)
            Dim httpContent As New StringContent(postString, System.Text.Encoding.UTF8, "application/x-www-form-urlencoded")
            Dim response As HttpResponseMessage = Await _httpClient.PostAsync(baseUrl, httpContent)

            ' Tested before IsSuccessStatusCode so a 504 gets its own message; other failure
            ' statuses are logged in the Else branch.
            If response.StatusCode = HttpStatusCode.GatewayTimeout Then
                modFunction.WriteLog("[OSM] Server timeout (504). The API is currently overloaded.")
                Return Nothing
            End If

            If response.IsSuccessStatusCode Then
                Dim jsonResponse As String = Await response.Content.ReadAsStringAsync()
                Dim overpassData As OverpassResponse = JsonConvert.DeserializeObject(Of OverpassResponse)(jsonResponse)

                If overpassData IsNot Nothing AndAlso overpassData.elements IsNot Nothing Then
                    Dim geoJsonFeatures As New FeatureCollection With {.type = "FeatureCollection", .features = New List(Of Feature)()}

                    For Each element As OverpassElement In overpassData.elements

                        ' When geometry is Nothing, the null-propagated comparison fails. Ways or
                        ' relations with fewer than two vertices are dropped, since the ElseIf
                        ' accepts only nodes.
                        If (element.type = "way" OrElse element.type = "relation") AndAlso element.geometry?.Count >= 2 Then

                            ' Copying the tags keeps the icao key out of the deserialized element;
                            ' missing tags become an empty dictionary.
                            Dim enhancedTags As New Dictionary(Of String, String)(If(element.tags, New Dictionary(Of String, String)()))
                            enhancedTags("icao") = lstrAirportIcao.ToUpperInvariant()

                            If enhancedTags.ContainsKey("aeroway") Then
                                ' Convert gates and parking positions to points at center
                                If enhancedTags("aeroway") = "gate" OrElse enhancedTags("aeroway") = "parking_position" OrElse enhancedTags("aeroway") = "stand" Then

                                    ' The centre is the plain average of all listed vertices, so a
                                    ' repeated vertex counts twice. The ring
                                    ' (0,0),(0,2),(2,2),(2,0),(0,0) gives a centre longitude of
                                    ' 0.8, not 1.
                                    Dim centerLon As Double = element.geometry.Average(Function(n) n.lon)
                                    Dim centerLat As Double = element.geometry.Average(Function(n) n.lat)

                                    geoJsonFeatures.features.Add(New Feature With {
                                                                    .type = "Feature",
                                                                    .properties = enhancedTags,
                                                                    .geometry = New Geometry With {.type = "Point", .coordinates = New Double() {centerLon, centerLat}}
                                                                })
                                    ' Skipping the rest of the body keeps gate-like ways from also
                                    ' being written as LineStrings or getting hold shorts.
                                    Continue For
                                End If
                            End If

                            Dim allWayCoords As Double()() = element.geometry.Select(Function(n) New Double() {n.lon, n.lat}).ToArray()
                            geoJsonFeatures.features.Add(New Feature With {.type = "Feature", .properties = enhancedTags, .geometry = New Geometry With {.type = "LineString", .coordinates = allWayCoords}})

                            ' Runways keep their full LineString and also get the two hold-short
                            ' lines.
                            If enhancedTags.ContainsKey("aeroway") AndAlso enhancedTags("aeroway") = "runway" Then
                                Dim holdShortFeatures As List(Of Feature) = GenerateHoldShorts(element)
                                For Each holdShort In holdShortFeatures
                                    If holdShort.properties Is Nothing Then holdShort.properties = New Dictionary(Of String, String)()
                                    holdShort.properties("icao") = lstrAirportIcao.ToUpperInvariant()
                                    geoJsonFeatures.features.Add(holdShort)
                                Next
                            End If
                        ElseIf element.type = "node" Then

                            Dim enhancedNodeTags As New Dictionary(Of String, String)(If(element.tags, New Dictionary(Of String, String)()))
                            enhancedNodeTags("icao") = lstrAirportIcao.ToUpperInvariant()

                            geoJsonFeatures.features.Add(New Feature With {.type = "Feature", .properties = enhancedNodeTags, .geometry = New Geometry With {.type = "Point", .coordinates = New Double() {element.lon, element.lat}}})
                        End If
                    Next

                    ' The collection is written even when nothing qualified, giving an empty
                    ' features list, and any earlier file for the code is replaced.
                    Dim geoJsonString As String = JsonConvert.SerializeObject(geoJsonFeatures, Formatting.Indented)
                    Dim filePath As String = Path.Combine(lstrWebRootPath, lstrAirportIcao.ToUpperInvariant() & ".geojson")
                    File.WriteAllText(filePath, geoJsonString, System.Text.Encoding.UTF8)

                    Await modFunction.WriteLogAsync(lstrAirportIcao.ToUpperInvariant() & ".geojson was created successfully!")
                End If
            Else
                modFunction.WriteLog("[OSM] Server error: " & CInt(response.StatusCode).ToString())
                Return Nothing
            End If
        Catch ex As TaskCanceledException
            modFunction.WriteLog("[OSM] Local timeout - server took too long.")
            Return Nothing
        Catch ex As Exception
            modFunction.WriteLog("Error in UpdateAirportGeoJson: " & ex.Message)
            Return Nothing
        End Try

        ' Reached after a successful write, and also when the body has no elements list, in which
        ' case no file is written. Either way the caller gets the instance created at the start.
        Return lclsReturnData
    End Function


End Module
