' Fetches aeroway features around one airport from the public Overpass API, turns them into a
' GeoJSON FeatureCollection and saves the result as <CODE>.geojson in the folder given to the
' constructor. The three public async methods run the same steps in the same order: normalise the
' code, build an Overpass QL query, POST it form-encoded to two servers in list order until one
' answers, deserialise the reply, map each element to a Point or LineString feature tagged with
' the code, and write the file. UpdateAirportGeoJson and UpdateAirportGeoJson_V2 have matching
' bodies; they search within 6000 m of elements carrying the code and skip servers whose reply has
' an empty elements array. UpdateAirportGeoJson_V1 searches inside the area tagged with the code
' and accepts the first 2xx reply whatever it contains. The only state shared between calls is the
' read-only folder path.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

''' <summary>
''' An instance holds nothing but the output folder, and each method builds and disposes its own
''' HttpClient, so the three methods can be called in any order and repeatedly.
''' </summary>
Public Class AirportDataManager
    ''' <summary>
    ''' Destination for every generated file; names come from the trimmed, upper-cased code, so "
    ''' ltfm" and "LTFM" write the same file.
    ''' </summary>
    Private ReadOnly _webRootPath As String
    Private Const BaseUrl As String = "https://raw.githubusercontent.com/vatsim-network/data-projects/master/airports/"

    ''' <summary>
    ''' Creates the folder up front so a new instance can write at once; a Nothing or invalid path
    ''' makes the Directory calls throw out of the constructor.
    ''' </summary>
    Public Sub New(webRootPath As String)
        Me._webRootPath = webRootPath
        If Not Directory.Exists(Me._webRootPath) Then Directory.CreateDirectory(Me._webRootPath)
    End Sub

    ''' <summary>
    ''' Returns True only after a file has been written. Returns False when no server gives a
    ''' non-empty reply, when the reply has no elements list, or when an exception occurs inside the
    ''' Try. A second call for the same code overwrites the earlier file.
    ''' </summary>
    Public Async Function UpdateAirportGeoJson(lstrAirportIcao As String) As Task(Of Boolean)
        ' The normalised code is used in the query, in the file name and in each feature's icao
        ' property. This line runs outside the Try, so a Nothing argument throws
        ' NullReferenceException to the caller instead of returning False.
        lstrAirportIcao = lstrAirportIcao.ToUpperInvariant().Trim()
        ' The folder is the path given to the constructor.
        Dim lstrWebRootPathForUpdate As String = Me._webRootPath
        ' Example: folder "C:\web\airports" and input " ltba " give
        ' "C:\web\airports\LTBA.geojson".
        Dim lstrFilePath As String = Path.Combine(lstrWebRootPathForUpdate, $"{lstrAirportIcao}.geojson")

        ' ServicePointManager.SecurityProtocol is a process-wide setting, so this assignment,
        ' repeated on each call, also applies to every other ServicePointManager-based connection
        ' in the process.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls13
        ' Checked again because the folder may have been removed after construction; without it
        ' WriteAllText would throw DirectoryNotFoundException and the method would return False.
        If Not Directory.Exists(lstrWebRootPathForUpdate) Then Directory.CreateDirectory(lstrWebRootPathForUpdate)

        ' The first statement stores every node, way and relation whose icao tag equals the code
        ' in the set .airport. The union gathers gate, parking_position and stand elements of any
        ' kind, plus taxiway, taxilane, runway, apron and hold_short ways, within 6000 m of that
        ' set; the ^( )$ anchors limit matches to exact tag values. Only the union is printed, and
        ' "out geom" attaches vertex coordinates to ways, which the mapping below depends on.
        Dim lstrQuery As String = $"[out:json][timeout:90];" &
$"nwr[""icao""=""{lstrAirportIcao}""]->.airport;" &
"(" &
"   nwr[""aeroway""~""^(gate|parking_position|stand)$""](around.airport:6000);" &  ' 6km Ã§apÄ±nda gates, stand, parking_position noktalarÄ±nÄ± getir.
"   way[""aeroway""~""^(taxiway|taxilane|runway|apron)$""](around.airport:6000);" & ' 6km Ã§ap iÃ§indeki "way" (yollarÄ±, pist kenarlarÄ±, sÄ±nÄ±r Ã§izgileri) objelerini getir.
"   way[""aeroway""=""hold_short""](around.airport:6000);" &
" ); out geom;"

        ' HttpClient takes ownership of this handler and disposes it when the Using block ends.
        Dim handler As New HttpClientHandler()
        ' Gzip or deflate replies are unpacked transparently, so ReadAsStringAsync returns plain
        ' JSON text.
        If handler.SupportsAutomaticDecompression Then handler.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate

        Using client As New HttpClient(handler)
            Try
                WriteLog($"[NETWORK] Fetching Airport Data for {lstrAirportIcao} (Using Anti-406 Headers)...")

                ' TarayÄ±cÄ± gibi davranmak iÃ§in baÅŸlÄ±klarÄ± zorunlu tutuyoruz
                client.DefaultRequestHeaders.Clear()
                ' Set on DefaultRequestHeaders so each POST in the failover loop sends the same
                ' User-Agent and asks for JSON.
                client.DefaultRequestHeaders.TryAddWithoutValidation("User-Agent", "TelreVex/1.0 (Contact: developer@mail.example)")
                client.DefaultRequestHeaders.TryAddWithoutValidation("Accept", "application/json")
                ' Applies to each PostAsync separately. HttpClient refuses changes to Timeout
                ' after its first request, so it must be set here before the loop. At 45 s it is
                ' shorter than the 90 s server-side query limit, so a slow server is dropped on
                ' this side and the next one is tried.
                client.Timeout = TimeSpan.FromSeconds(45)

                ' Veriyi x-www-form-urlencoded formatÄ±nda gÃ¶nderiyoruz (JSON'a gÃ¶re daha gÃ¼venli)
                Dim fullContent = $"data={Uri.EscapeDataString(lstrQuery)}"
                ' The whole query goes in one form field named data. EscapeDataString
                ' percent-encodes it, so "[out:json]" becomes "%5Bout%3Ajson%5D" and quotes,
                ' semicolons and spaces cannot break the form body. The same content object is
                ' posted to each server in turn.
                Dim stringContent = New StringContent(fullContent, System.Text.Encoding.UTF8, "application/x-www-form-urlencoded")

                ' Denenecek sunucular
                Dim lstrServers As New List(Of String) From {
                "https://overpass-api.de/api/interpreter",
                "https://overpass.kumi.systems/api/interpreter"
                }

                Dim response As HttpResponseMessage = Nothing
                ' Set together with lstrSuccessfulData, and only when a server returns a usable
                ' body; the loop stops at that moment.
                Dim lblnSuccess As Boolean = False
                Dim lstrSuccessfulData As String = ""

                ' SUNUCU DEÄÄ°ÅTÄ°RME DÃ–NGÃœSÃœ (Failover Logic)
                For Each lstrServer In lstrServers
                    ' Each server gets its own Try, so a failed connection or a timeout
                    ' (HttpClient reports one as TaskCanceledException) only moves on to the next
                    ' server instead of ending the method.
                    Try
                        WriteLog($"[OSM-TRY] Attempting to fetch data from: {lstrServer}")
                        response = Await client.PostAsync(lstrServer, stringContent)

                        ' For any non-2xx status the body is never read and the Else branch logs
                        ' the status code.
                        If response.IsSuccessStatusCode Then
                            ' A 2xx reply whose "elements" array is empty, with any whitespace
                            ' around the colon or between the brackets, counts as empty, and the
                            ' next server is tried.
                            Dim lstrData As String = Await response.Content.ReadAsStringAsync()
                            ' Sadece doluysa ve elements 0 deÄŸilse baÅŸarÄ±lÄ± say
                            If Not String.IsNullOrEmpty(lstrData) AndAlso
                               Not Regex.IsMatch(lstrData, """elements""\s*:\s*\[\s*\]") Then
                                ' Exit For below stops the loop with this body, so later servers
                                ' are not contacted once one has returned data.
                                lstrSuccessfulData = lstrData
                                lblnSuccess = True
                                WriteLog($"[OSM-SUCCESS] Successfully received data from: {lstrServer}")
                                Exit For
                            Else
                                WriteLog($"[OSM-WARN] Server {lstrServer} responded OK, but returned EMPTY data (0 elements). Trying next server...")
                            End If
                        Else
                            ' 406 veya 500 hatasÄ± alÄ±rsak buraya dÃ¼ÅŸer
                            WriteLog($"[OSM-WARN] Server {lstrServer} responded with status code: {response.StatusCode}. Trying next server...")
                        End If
                    Catch ex As Exception
                        ' Sunucuya ulaÅŸÄ±lamazsa
                        WriteLog($"[OSM-TIMEOUT] Server {lstrServer} unreachable or timed out. Trying next server...")
                    End Try
                Next

                ' EÄŸer tÃ¼m sunucular 406 verdiyse veya patladÄ±ysa
                If Not lblnSuccess OrElse String.IsNullOrEmpty(lstrSuccessfulData) Then
                    ' Reached when every server failed, threw or sent an empty array. Both tests
                    ' give the same answer because the flag and the body are set together. With
                    ' two servers listed, the message reports 2.
                    WriteLog($"[OSM-FATAL] None of the {lstrServers.Count} Overpass servers were successfully reached with valid data.")
                    Return False
                End If

                ' --- BAÅARILI VERÄ° Ä°ÅLEME BÃ–LÃœMÃœ ---

                Dim lobjOverpassResponse = JsonConvert.DeserializeObject(Of OverpassResponse)(lstrSuccessfulData)

                ' Json.NET throws on malformed JSON, and the outer Catch logs that. A literal null
                ' body, or a reply without an elements list, skips this If and falls through to
                ' Return False without any log line.
                If lobjOverpassResponse IsNot Nothing AndAlso lobjOverpassResponse.elements IsNot Nothing Then
                    ' Features are added in Overpass output order, and each element yields at most
                    ' one feature.
                    Dim lobjFeatureCollection As New FeatureCollection With {
                        .type = "FeatureCollection",
                        .features = New List(Of Feature)()
                    }

                    ' A way or relation with at least two vertices becomes a Point (gate,
                    ' parking_position, stand) or a LineString (everything else). A node becomes a
                    ' Point at its own position. Any other element, including a way with zero or
                    ' one vertex, adds nothing.
                    For Each lobjElement In lobjOverpassResponse.elements
                        ' DÃ–NÃœÅÃœM MANTIÄI
                        If lobjElement.type = "way" OrElse lobjElement.type = "relation" Then
                            ' EÄŸer nokta sayÄ±sÄ± 2 veya daha fazla ise Ã§izgi olarak, deÄŸilse (1 veya 0) iÅŸlemi geÃ§
                            If lobjElement.geometry?.Count >= 2 Then
                                ' When geometry is Nothing, geometry?.Count >= 2 evaluates to
                                ' Nothing, and If treats that as False. The element then reaches
                                ' the node test, fails it and is dropped. Tags are copied into a
                                ' new dictionary so the deserialised element stays unchanged, and
                                ' missing tags become an empty dictionary.
                                Dim lobjTags As New Dictionary(Of String, String)(If(lobjElement.tags, New Dictionary(Of String, String)()))
                                ' Indexer assignment replaces any icao tag the element already had
                                ' instead of throwing as Add would; a stand with no icao tag, for
                                ' example, gets icao="LTBA" here.
                                lobjTags("icao") = lstrAirportIcao ' ğŸš¨ KRÄ°TÄ°K: Her objeye soyut ICAO kimliÄŸi ekleniyor

                                ' --- GATE/PARKING NOKTASI DÃ–NÃœÅÃœMÃœ (TAM NOKTA OLARAK KORU) ---
                                If lobjTags.ContainsKey("aeroway") AndAlso
                                   (lobjTags("aeroway") = "gate" OrElse
                                    lobjTags("aeroway") = "parking_position" OrElse
                                    lobjTags("aeroway") = "stand") Then

                                    ' Point olarak dÃ¶ndÃ¼r (Tam konum)
                                    Dim centerLon As Double = lobjElement.geometry.Average(Function(n) n.lon)
                                    ' The centre is the plain mean of the vertices: (28.70,
                                    ' 41.25), (28.72, 41.25), (28.72, 41.27), (28.70, 41.27) give
                                    ' (28.71, 41.26).
                                    Dim centerLat As Double = lobjElement.geometry.Average(Function(n) n.lat)
                                    ' GeoJSON orders coordinates as [longitude, latitude], so lon
                                    ' comes first here and in the two other feature kinds.
                                    lobjFeatureCollection.features.Add(New Feature() With {
                                        .type = "Feature",
                                        .properties = lobjTags,
                                        .geometry = New Geometry() With {
                                            .type = "Point",
                                            .coordinates = New Double() {centerLon, centerLat}
                                        }
                                    })
                                    Continue For ' Sonraki elementa geÃ§ (Ã§izgi olarak eklemekten kaÃ§Ä±n)
                                End If
                                ' Every other qualifying way becomes a LineString, including
                                ' closed outlines such as aprons, with one [lon, lat] pair per
                                ' vertex in Overpass order; this mapping never produces a Polygon.
                                lobjFeatureCollection.features.Add(New Feature() With {
                                    .type = "Feature",
                                    .properties = lobjTags,
                                    .geometry = New Geometry() With {
                                        .type = "LineString",
                                        .coordinates = lobjElement.geometry.Select(Function(n) New Double() {n.lon, n.lat}).ToArray()
                                    }
                                })
                                Continue For ' SADECE GEÃ‡ERLÄ° Ã‡Ä°ZGÄ°LER Ä°Ã‡Ä°N DEVAM ET
                            End If
                        End If

                        ' Nodes need no vertex count, and their lon and lat are copied directly
                        ' without averaging. Gate, stand and parking_position nodes arrive here
                        ' along with every other matched node.
                        If lobjElement.type = "node" Then
                            Dim lobjTags As New Dictionary(Of String, String)(If(lobjElement.tags, New Dictionary(Of String, String)()))
                            lobjTags("icao") = lstrAirportIcao ' ğŸš¨ KRÄ°TÄ°K: Her objeye soyut ICAO kimliÄŸi ekleniyor

                            lobjFeatureCollection.features.Add(New Feature() With {
                                .type = "Feature",
                                .properties = lobjTags,
                                .geometry = New Geometry() With {
                                    .type = "Point",
                                    .coordinates = New Double() {lobjElement.lon, lobjElement.lat}
                                }
                            })
                        End If
                    Next

                    ' The whole text is built in memory before the disk is touched, so a
                    ' serialisation error leaves any earlier file as it was.
                    Dim lstrGeoJson As String = JsonConvert.SerializeObject(lobjFeatureCollection, Formatting.Indented)

                    ' Overwrites any earlier file for this code. Passing Encoding.UTF8 makes
                    ' WriteAllText write a byte-order mark before the JSON.
                    File.WriteAllText(lstrFilePath, lstrGeoJson, System.Text.Encoding.UTF8)
                    WriteLog($"[SUCCESS] {lstrAirportIcao}.geojson created and saved.")
                    ' Also returns True when every element was filtered out, for example when only
                    ' single-vertex ways came back; the file then holds an empty features list.
                    Return True
                End If
            Catch ex As Exception
                ' Only the exception message is logged. The text is identical in all three
                ' methods, so a log line alone does not show which method failed.
                WriteLog($"[FATAL] Error in UpdateAirportGeoJson: {ex.Message}")
            End Try
        End Using
        ' Reached after the Catch, or when the deserialised reply had no elements list.
        Return False
    End Function


    ' ----------------------------------------------------------------------------------
    ' VERSÄ°YON 2: DEBUG ve KESÄ°N (9. SatÄ±rda Ã§alÄ±ÅŸan Import OSM)
    ' Soyut ICAO kullanÄ±r, Ã§oklu sunucu denemesi yapar, Anti-406 baÅŸlÄ±klarÄ± iÃ§erir.
    ' ----------------------------------------------------------------------------------
    Public Async Function UpdateAirportGeoJson_V2(lstrAirportIcao As String) As Task(Of Boolean)
        ' From here on, this body matches UpdateAirportGeoJson statement for statement. A change
        ' to the query, headers or mapping in one needs the same change in the other, or their
        ' files will start to differ.
        lstrAirportIcao = lstrAirportIcao.ToUpperInvariant().Trim()
        Dim lstrWebRootPathForUpdate As String = Me._webRootPath
        Dim lstrFilePath As String = Path.Combine(lstrWebRootPathForUpdate, $"{lstrAirportIcao}.geojson")

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls13
        If Not Directory.Exists(lstrWebRootPathForUpdate) Then Directory.CreateDirectory(lstrWebRootPathForUpdate)

        ' For code "LTFM" the first statement becomes nwr["icao"="LTFM"]->.airport. If no element
        ' carries that tag, .airport is empty, the union finds nothing, and the reply's empty
        ' elements array counts as a failed server below.
        Dim lstrQuery As String = $"[out:json][timeout:90];" &
$"nwr[""icao""=""{lstrAirportIcao}""]->.airport;" &
"(" &
"   nwr[""aeroway""~""^(gate|parking_position|stand)$""](around.airport:6000);" &  ' 6km Ã§apÄ±nda gates, stand, parking_position noktalarÄ±nÄ± getir.
"   way[""aeroway""~""^(taxiway|taxilane|runway|apron)$""](around.airport:6000);" & ' 6km Ã§ap iÃ§indeki "way" (yollarÄ±, pist kenarlarÄ±, sÄ±nÄ±r Ã§izgileri) objelerini getir.
"   way[""aeroway""=""hold_short""](around.airport:6000);" &
" ); out geom;"

        Dim handler As New HttpClientHandler()
        If handler.SupportsAutomaticDecompression Then handler.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate

        Using client As New HttpClient(handler)
            Try
                WriteLog($"[NETWORK] Fetching Airport Data for {lstrAirportIcao} (Using Anti-406 Headers)...")

                ' TarayÄ±cÄ± gibi davranmak iÃ§in baÅŸlÄ±klarÄ± zorunlu tutuyoruz
                client.DefaultRequestHeaders.Clear()
                client.DefaultRequestHeaders.TryAddWithoutValidation("User-Agent", "TelreVex/1.0 (Contact: developer@mail.example)")
                client.DefaultRequestHeaders.TryAddWithoutValidation("Accept", "application/json")
                ' Must stay before the first PostAsync, because HttpClient rejects Timeout changes
                ' once a request has been sent.
                client.Timeout = TimeSpan.FromSeconds(45)

                ' Veriyi x-www-form-urlencoded formatÄ±nda gÃ¶nderiyoruz (JSON'a gÃ¶re daha gÃ¼venli)
                Dim fullContent = $"data={Uri.EscapeDataString(lstrQuery)}"
                ' Reused for both servers, so the second attempt sends exactly the same encoded
                ' query as the first.
                Dim stringContent = New StringContent(fullContent, System.Text.Encoding.UTF8, "application/x-www-form-urlencoded")

                ' Denenecek sunucular
                Dim lstrServers As New List(Of String) From {
                "https://overpass-api.de/api/interpreter",
                "https://overpass.kumi.systems/api/interpreter"
                }

                Dim response As HttpResponseMessage = Nothing
                ' Changes only together with lstrSuccessfulData, when a body passes the emptiness
                ' test.
                Dim lblnSuccess As Boolean = False
                Dim lstrSuccessfulData As String = ""

                ' SUNUCU DEÄÄ°ÅTÄ°RME DÃ–NGÃœSÃœ (Failover Logic)
                For Each lstrServer In lstrServers
                    ' Wrapping each attempt separately means a timeout on the first server still
                    ' leaves the second one to try.
                    Try
                        WriteLog($"[OSM-TRY] Attempting to fetch data from: {lstrServer}")
                        response = Await client.PostAsync(lstrServer, stringContent)

                        If response.IsSuccessStatusCode Then
                            ' Example: a body containing "elements": [ ] or "elements":[] matches
                            ' the pattern below and the next server is tried, while
                            ' "elements":[{"type":"node",...}] does not match and is accepted.
                            Dim lstrData As String = Await response.Content.ReadAsStringAsync()
                            ' Sadece doluysa ve elements 0 deÄŸilse baÅŸarÄ±lÄ± say
                            If Not String.IsNullOrEmpty(lstrData) AndAlso
                               Not Regex.IsMatch(lstrData, """elements""\s*:\s*\[\s*\]") Then
                                lstrSuccessfulData = lstrData
                                lblnSuccess = True
                                WriteLog($"[OSM-SUCCESS] Successfully received data from: {lstrServer}")
                                Exit For
                            Else
                                WriteLog($"[OSM-WARN] Server {lstrServer} responded OK, but returned EMPTY data (0 elements). Trying next server...")
                            End If
                        Else
                            ' 406 veya 500 hatasÄ± alÄ±rsak buraya dÃ¼ÅŸer
                            WriteLog($"[OSM-WARN] Server {lstrServer} responded with status code: {response.StatusCode}. Trying next server...")
                        End If
                    Catch ex As Exception
                        ' Sunucuya ulaÅŸÄ±lamazsa
                        WriteLog($"[OSM-TIMEOUT] Server {lstrServer} unreachable or timed out. Trying next server...")
                    End Try
                Next

                ' EÄŸer tÃ¼m sunucular 406 verdiyse veya patladÄ±ysa
                If Not lblnSuccess OrElse String.IsNullOrEmpty(lstrSuccessfulData) Then
                    ' Both servers either failed, threw, or returned only empty arrays.
                    WriteLog($"[OSM-FATAL] None of the {lstrServers.Count} Overpass servers were successfully reached with valid data.")
                    Return False
                End If

                ' --- BAÅARILI VERÄ° Ä°ÅLEME BÃ–LÃœMÃœ ---

                Dim lobjOverpassResponse = JsonConvert.DeserializeObject(Of OverpassResponse)(lstrSuccessfulData)

                ' Malformed JSON throws into the outer Catch; a missing elements list ends in
                ' Return False without a log line.
                If lobjOverpassResponse IsNot Nothing AndAlso lobjOverpassResponse.elements IsNot Nothing Then
                    Dim lobjFeatureCollection As New FeatureCollection With {
                        .type = "FeatureCollection",
                        .features = New List(Of Feature)()
                    }

                    For Each lobjElement In lobjOverpassResponse.elements
                        ' DÃ–NÃœÅÃœM MANTIÄI
                        If lobjElement.type = "way" OrElse lobjElement.type = "relation" Then
                            ' EÄŸer nokta sayÄ±sÄ± 2 veya daha fazla ise Ã§izgi olarak, deÄŸilse (1 veya 0) iÅŸlemi geÃ§
                            If lobjElement.geometry?.Count >= 2 Then
                                ' A Nothing geometry makes the Count comparison Nothing, which the
                                ' If treats as False, so the element is dropped. Copying the tags
                                ' keeps the deserialised element unchanged.
                                Dim lobjTags As New Dictionary(Of String, String)(If(lobjElement.tags, New Dictionary(Of String, String)()))
                                lobjTags("icao") = lstrAirportIcao ' ğŸš¨ KRÄ°TÄ°K: Her objeye soyut ICAO kimliÄŸi ekleniyor

                                ' --- GATE/PARKING NOKTASI DÃ–NÃœÅÃœMÃœ (TAM NOKTA OLARAK KORU) ---
                                If lobjTags.ContainsKey("aeroway") AndAlso
                                   (lobjTags("aeroway") = "gate" OrElse
                                    lobjTags("aeroway") = "parking_position" OrElse
                                    lobjTags("aeroway") = "stand") Then

                                    ' Point olarak dÃ¶ndÃ¼r (Tam konum)
                                    Dim centerLon As Double = lobjElement.geometry.Average(Function(n) n.lon)
                                    ' Arithmetic mean of all vertex coordinates, the same centre
                                    ' rule as in UpdateAirportGeoJson.
                                    Dim centerLat As Double = lobjElement.geometry.Average(Function(n) n.lat)
                                    lobjFeatureCollection.features.Add(New Feature() With {
                                        .type = "Feature",
                                        .properties = lobjTags,
                                        .geometry = New Geometry() With {
                                            .type = "Point",
                                            .coordinates = New Double() {centerLon, centerLat}
                                        }
                                    })
                                    Continue For ' Sonraki elementa geÃ§ (Ã§izgi olarak eklemekten kaÃ§Ä±n)
                                End If
                                ' Non-stand ways keep every vertex as a [lon, lat] pair in a
                                ' LineString.
                                lobjFeatureCollection.features.Add(New Feature() With {
                                    .type = "Feature",
                                    .properties = lobjTags,
                                    .geometry = New Geometry() With {
                                        .type = "LineString",
                                        .coordinates = lobjElement.geometry.Select(Function(n) New Double() {n.lon, n.lat}).ToArray()
                                    }
                                })
                                Continue For ' SADECE GEÃ‡ERLÄ° Ã‡Ä°ZGÄ°LER Ä°Ã‡Ä°N DEVAM ET
                            End If
                        End If

                        ' Nodes keep their exact coordinates and get the same icao tag as
                        ' way-derived features.
                        If lobjElement.type = "node" Then
                            Dim lobjTags As New Dictionary(Of String, String)(If(lobjElement.tags, New Dictionary(Of String, String)()))
                            lobjTags("icao") = lstrAirportIcao ' ğŸš¨ KRÄ°TÄ°K: Her objeye soyut ICAO kimliÄŸi ekleniyor

                            lobjFeatureCollection.features.Add(New Feature() With {
                                .type = "Feature",
                                .properties = lobjTags,
                                .geometry = New Geometry() With {
                                    .type = "Point",
                                    .coordinates = New Double() {lobjElement.lon, lobjElement.lat}
                                }
                            })
                        End If
                    Next

                    ' Serialisation finishes before the write, so a failure here leaves the
                    ' earlier file untouched.
                    Dim lstrGeoJson As String = JsonConvert.SerializeObject(lobjFeatureCollection, Formatting.Indented)

                    ' Replaces the file that UpdateAirportGeoJson and V1 also write for the same
                    ' code, with a UTF-8 byte-order mark.
                    File.WriteAllText(lstrFilePath, lstrGeoJson, System.Text.Encoding.UTF8)
                    WriteLog($"[SUCCESS] {lstrAirportIcao}.geojson created and saved.")
                    Return True
                End If
            Catch ex As Exception
                ' Covers parse, file-system and other errors raised after the headers are set; the
                ' method then returns False.
                WriteLog($"[FATAL] Error in UpdateAirportGeoJson: {ex.Message}")
            End Try
        End Using
        ' Reached after the Catch or when the reply lacked an elements list.
        Return False
    End Function


    ' ----------------------------------------------------------------------------------
    ' VERSÄ°YON 1: basit (area ICAO kullanÄ±r)
    ' ----------------------------------------------------------------------------------
    Public Async Function UpdateAirportGeoJson_V1(lstrAirportIcao As String) As Task(Of Boolean)
        ' Same normalisation as the other two methods, and likewise outside the Try, so a Nothing
        ' code throws to the caller.
        lstrAirportIcao = lstrAirportIcao.ToUpperInvariant().Trim()
        Dim lstrWebRootPathForUpdate As String = Me._webRootPath
        Dim lstrFilePath As String = Path.Combine(lstrWebRootPathForUpdate, $"{lstrAirportIcao}.geojson")

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls13
        If Not Directory.Exists(lstrWebRootPathForUpdate) Then Directory.CreateDirectory(lstrWebRootPathForUpdate)

        ' area["icao"=code] selects Overpass areas built from closed ways or relations carrying
        ' that tag, and results are limited to elements inside that outline rather than within a
        ' radius. Stands outside the mapped boundary are therefore left out, and an airport tagged
        ' only on a node yields no area and an empty result.
        Dim lstrQuery As String = $"[out:json][timeout:90];" &
$"area[""icao""=""{lstrAirportIcao}""]->.a;" &
"(" &
"   nwr[""aeroway""~""^(gate|parking_position|stand)$""](area.a);" &
"   way[""aeroway""~""^(taxiway|taxilane|runway|apron)$""](area.a);" &
"   way[""aeroway""=""hold_short""](area.a);" &
" ); out geom;"

        Dim handler As New HttpClientHandler()
        If handler.SupportsAutomaticDecompression Then handler.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate

        Using client As New HttpClient(handler)
            Try
                ' Sends the same two headers and the same timeout as the other two methods.
                WriteLog($"[NETWORK] Fetching Airport Data for {lstrAirportIcao} (Using Overpass-Turbo Headers)...")

                ' EKSÄ°K OLAN KRÄ°TÄ°K KISIM BURASIYDI: Overpass'in formatÄ±nÄ± zorunlu kÄ±lan baÅŸlÄ±klar!
                client.DefaultRequestHeaders.Clear()
                client.DefaultRequestHeaders.TryAddWithoutValidation("User-Agent", "TelreVex/1.0 (Contact: developer@mail.example)")
                client.DefaultRequestHeaders.TryAddWithoutValidation("Accept", "application/json")
                client.Timeout = TimeSpan.FromSeconds(45)

                Dim fullContent = $"data={Uri.EscapeDataString(lstrQuery)}"
                Dim stringContent = New StringContent(fullContent, System.Text.Encoding.UTF8, "application/x-www-form-urlencoded")

                ' Denenecek sunucular
                Dim lstrServers As New List(Of String) From {
                "https://overpass-api.de/api/interpreter",
                "https://overpass.kumi.systems/api/interpreter"
                }

                ' Kept after the loop because, unlike the other methods, this one reads the body
                ' only once the loop has finished.
                Dim response As HttpResponseMessage = Nothing
                Dim lblnSuccess As Boolean = False

                ' SUNUCU DEÄÄ°ÅTÄ°RME DÃ–NGÃœSÃœ
                For Each lstrServer In lstrServers
                    Try
                        WriteLog($"[OSM-TRY] Attempting to fetch data from: {lstrServer}")
                        response = Await client.PostAsync(lstrServer, stringContent)

                        If response.IsSuccessStatusCode Then
                            ' Any 2xx status counts without the body being read, so a reply with
                            ' an empty elements array also ends the loop and the second server is
                            ' never asked.
                            lblnSuccess = True
                            WriteLog($"[OSM-SUCCESS] Successfully received data from: {lstrServer}")
                            Exit For
                        Else
                            WriteLog($"[OSM-WARN] Server {lstrServer} responded with status code: {response.StatusCode}. Trying next server...")
                        End If
                    Catch ex As Exception
                        WriteLog($"[OSM-TIMEOUT] Server {lstrServer} unreachable or timed out. Trying next server...")
                    End Try
                Next

                ' The flag becomes True in the same iteration that assigns response, so both tests
                ' agree.
                If Not lblnSuccess OrElse response Is Nothing Then
                    WriteLog($"[OSM-FATAL] None of the {lstrServers.Count} Overpass servers were successfully reached.")
                    Return False
                End If

                ' A reply with "elements":[] passes through here and produces a file with an empty
                ' features list, and the method still returns True.
                Dim content = Await response.Content.ReadAsStringAsync()
                Dim lobjOverpassResponse = JsonConvert.DeserializeObject(Of OverpassResponse)(content)

                ' A literal null body or a missing elements list skips conversion and returns
                ' False without logging.
                If lobjOverpassResponse IsNot Nothing AndAlso lobjOverpassResponse.elements IsNot Nothing Then
                    Dim lobjFeatureCollection As New FeatureCollection With {
                        .type = "FeatureCollection",
                        .features = New List(Of Feature)()
                    }

                    ' Same mapping rules as the other two methods: a way with two or more vertices
                    ' becomes a Point or a LineString, a node becomes a Point, and everything else
                    ' is dropped.
                    For Each lobjElement In lobjOverpassResponse.elements
                        ' DÃ–NÃœÅÃœM MANTIÄI
                        If lobjElement.type = "way" OrElse lobjElement.type = "relation" Then
                            ' EÄŸer nokta sayÄ±sÄ± 2 veya daha fazla ise Ã§izgi olarak, deÄŸilse (1 veya 0) iÅŸlemi geÃ§
                            If lobjElement.geometry?.Count >= 2 Then
                                ' A Nothing geometry fails this test and the element is dropped.
                                ' The copied tags keep the deserialised element unchanged.
                                Dim lobjTags As New Dictionary(Of String, String)(If(lobjElement.tags, New Dictionary(Of String, String)()))
                                lobjTags("icao") = lstrAirportIcao ' ğŸš¨ KRÄ°TÄ°K: Her objeye soyut ICAO kimliÄŸi ekleniyor

                                ' --- GATE/PARKING NOKTASI DÃ–NÃœÅÃœMÃœ (TAM NOKTA OLARAK KORU) ---
                                If lobjTags.ContainsKey("aeroway") AndAlso
                                   (lobjTags("aeroway") = "gate" OrElse
                                    lobjTags("aeroway") = "parking_position" OrElse
                                    lobjTags("aeroway") = "stand") Then

                                    ' Point olarak dÃ¶ndÃ¼r (Tam konum)
                                    Dim centerLon As Double = lobjElement.geometry.Average(Function(n) n.lon)
                                    ' Centre is the mean of the vertex latitudes and longitudes,
                                    ' computed the same way as in the other two methods.
                                    Dim centerLat As Double = lobjElement.geometry.Average(Function(n) n.lat)
                                    lobjFeatureCollection.features.Add(New Feature() With {
                                        .type = "Feature",
                                        .properties = lobjTags,
                                        .geometry = New Geometry() With {
                                            .type = "Point",
                                            .coordinates = New Double() {centerLon, centerLat}
                                        }
                                    })
                                    Continue For ' Sonraki elementa geÃ§ (Ã§izgi olarak eklemekten kaÃ§Ä±n)
                                End If
                                ' All remaining qualifying ways become LineStrings with [lon, lat]
                                ' vertex pairs.
                                lobjFeatureCollection.features.Add(New Feature() With {
                                    .type = "Feature",
                                    .properties = lobjTags,
                                    .geometry = New Geometry() With {
                                        .type = "LineString",
                                        .coordinates = lobjElement.geometry.Select(Function(n) New Double() {n.lon, n.lat}).ToArray()
                                    }
                                })
                                Continue For ' SADECE GEÃ‡ERLÄ° Ã‡Ä°ZGÄ°LER Ä°Ã‡Ä°N DEVAM ET
                            End If
                        End If

                        ' Nodes found inside the area are written as Points at their own
                        ' coordinates.
                        If lobjElement.type = "node" Then
                            Dim lobjTags As New Dictionary(Of String, String)(If(lobjElement.tags, New Dictionary(Of String, String)()))
                            lobjTags("icao") = lstrAirportIcao ' ğŸš¨ KRÄ°TÄ°K: Her objeye soyut ICAO kimliÄŸi ekleniyor

                            lobjFeatureCollection.features.Add(New Feature() With {
                                .type = "Feature",
                                .properties = lobjTags,
                                .geometry = New Geometry() With {
                                    .type = "Point",
                                    .coordinates = New Double() {lobjElement.lon, lobjElement.lat}
                                }
                            })
                        End If
                    Next

                    ' Built entirely in memory before the file is opened.
                    Dim lstrGeoJson As String = JsonConvert.SerializeObject(lobjFeatureCollection, Formatting.Indented)

                    ' Overwrites whatever file either of the other methods wrote earlier for this
                    ' code.
                    File.WriteAllText(lstrFilePath, lstrGeoJson, System.Text.Encoding.UTF8)
                    WriteLog($"[SUCCESS] {lstrAirportIcao}.geojson created and saved.")
                    ' True here only means a 2xx reply was parsed and a file written; it can hold
                    ' zero features.
                    Return True
                End If
            Catch ex As Exception
                ' Same log text as the other methods; the method then returns False.
                WriteLog($"[FATAL] Error in UpdateAirportGeoJson: {ex.Message}")
            End Try
        End Using
        ' Reached after the Catch or when parsing gave no elements list.
        Return False
    End Function
End Class
