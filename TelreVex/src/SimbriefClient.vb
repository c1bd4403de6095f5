' Pulls a flight plan from the SimBrief XML fetcher for a user ID and copies its fields, localized
' city names, times, coordinates and waypoint list into Plan and a few shared values. It also
' wraps three small web lookups: a text translation, an airport geocode and a fix-coordinate
' fetch. The flight-plan load, the translation and the geocode share one HttpClient. The loader
' and the lookups are independent, so none of them needs another to run first. The loader reports
' failure by showing a message box and returning False rather than throwing.
Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Text.Json
Imports System.Xml

Public Class SimBriefClient
    ''' <summary>
    ''' Shared by every instance and by the Shared methods, so all requests except GetFixLatLonAsync
    ''' reuse one connection pool; a request that takes longer than 10 seconds is cancelled with an
    ''' exception.
    ''' </summary>
    Private Shared ReadOnly _simbriefClient As New HttpClient() With {
         .Timeout = TimeSpan.FromSeconds(10)
     }
    ''' <summary>
    ''' Flat holder for one loaded plan; LoadSimBriefFlightPlanRoute fills most properties, but
    ''' DepartureName, DestinationName, Aircraft, CaptainName, DepartureAirport and ArrivalAirport
    ''' are not set by it.
    ''' </summary>
    Public Class SimBriefFlightPlan
        Property CallSign As String
        Property CruiseAltitude As String
        Property DepartureName As String
        Property DepartureNameEN As String
        Property DepartureNameDE As String
        Property DepartureNameFR As String
        Property DepartureNameES As String
        Property DepartureNameIT As String
        Property DepartureNamePT As String
        Property DestinationName As String
        Property DestinationNameEN As String
        Property DestinationNameDE As String
        Property DestinationNameFR As String
        Property DestinationNameES As String
        Property DestinationNameIT As String
        Property DestinationNamePT As String
        Property Origin As String
        Property Destination As String
        Property Aircraft As String
        Property Airline As String
        Property FlightNumber As String
        Property CaptainName As String
        Property DepartureAirport As String
        Property ArrivalAirport As String
        Property AirlineLanguage As String
        Property AirlineCountry As String
        Property Route As List(Of Waypoint)
        Property DepartureLat As Double
        Property DepartureLon As Double
        Property ArrivalLat As Double
        Property ArrivalLon As Double
        Property DepartureICAO As String
        Property ArrivalICAO As String
        Property RouteString As String
        Property FlightTime As String
        Property ArrivalTime As String
    End Class
    ''' <summary>
    ''' One navlog fix kept in SimBriefFlightPlan.Route, with decimal-degree coordinates parsed in
    ''' invariant culture.
    ''' </summary>
    Public Class Waypoint
        Property Name As String
        Property Latitude As Double
        Property Longitude As Double
    End Class
    ''' <summary>
    ''' Returns True only when every step up to the arrival coordinates finishes; fields are written
    ''' to Plan as they are read, so a failure part-way leaves the earlier fields already
    ''' overwritten with the new flight's values.
    ''' </summary>
    Public Async Function LoadSimBriefFlightPlanRoute(lstrUserid As String) As Task(Of Boolean)
        Dim lbolResult As Boolean
        Dim lstrSimbriefAPIURL As String
        ' The base URL comes from frmMain.Config("SimBriefUrl") when the config or key yields a
        ' value, otherwise from the built-in fetcher address; the user ID is appended as given,
        ' without URL encoding.
        lstrSimbriefAPIURL = $"{If(frmMain.Config?("SimBriefUrl"), "https://www.simbrief.com/api/xml.fetcher.php")}?userid={lstrUserid}"
        Try
            Dim request = New HttpRequestMessage(HttpMethod.Get, lstrSimbriefAPIURL)

            ' ResponseHeadersRead returns once the headers arrive, and the body is then streamed
            ' straight into XmlDocument.Load.
            Using response = Await _simbriefClient.SendAsync(request, HttpCompletionOption.ResponseHeadersRead)
                response.EnsureSuccessStatusCode()

                Using stream = Await response.Content.ReadAsStreamAsync()

                    Dim xmlDoc As New XmlDocument()
                    xmlDoc.Load(stream)
                    Plan.Airline = xmlDoc.SelectSingleNode("//airline")?.InnerText
                    Plan.FlightNumber = xmlDoc.SelectSingleNode("//flight_number")?.InnerText
                    ' The call sign is looked up from the airline ICAO code in the airline
                    ' element, the same value stored in Plan.Airline one line above.
                    Plan.CallSign = AirlineDatabase.GetCallSignByICAO(xmlDoc.SelectSingleNode("//airline")?.InnerText)
                    Plan.CruiseAltitude = xmlDoc.SelectSingleNode("//initial_altitude")?.InnerText
                    Plan.DepartureICAO = xmlDoc.SelectSingleNode("//orig")?.InnerText
                    Plan.ArrivalICAO = xmlDoc.SelectSingleNode("//dest")?.InnerText
                    Plan.RouteString = xmlDoc.SelectSingleNode("//route")?.InnerText

                    Plan.Origin = xmlDoc.SelectSingleNode("//origin/name")?.InnerText
                    Plan.Destination = xmlDoc.SelectSingleNode("//destination/name")?.InnerText
                    ' The English city name is resolved from the origin ICAO code, and each
                    ' localized name below is keyed on that English name plus a two-letter
                    ' language code.
                    Plan.DepartureNameEN = AirportDatabase.GetCityByICAO(xmlDoc.SelectSingleNode("//orig")?.InnerText)
                    Plan.DepartureNameDE = CityNameDatabase.GetName(Plan.DepartureNameEN, "de")
                    Plan.DepartureNameFR = CityNameDatabase.GetName(Plan.DepartureNameEN, "fr")
                    Plan.DepartureNameES = CityNameDatabase.GetName(Plan.DepartureNameEN, "es")
                    Plan.DepartureNameIT = CityNameDatabase.GetName(Plan.DepartureNameEN, "it")
                    Plan.DepartureNamePT = CityNameDatabase.GetName(Plan.DepartureNameEN, "pt")
                    Plan.DestinationNameEN = AirportDatabase.GetCityByICAO(xmlDoc.SelectSingleNode("//dest")?.InnerText)
                    Plan.DestinationNameDE = CityNameDatabase.GetName(Plan.DestinationNameEN, "de")
                    Plan.DestinationNameFR = CityNameDatabase.GetName(Plan.DestinationNameEN, "fr")
                    Plan.DestinationNameES = CityNameDatabase.GetName(Plan.DestinationNameEN, "es")
                    Plan.DestinationNameIT = CityNameDatabase.GetName(Plan.DestinationNameEN, "it")
                    Plan.DestinationNamePT = CityNameDatabase.GetName(Plan.DestinationNameEN, "pt")

                    Plan.AirlineCountry = AirlineDatabase.GetCountryByICAO(Plan.Airline)
                    Plan.AirlineLanguage = AirlineDatabase.GetLanguageByICAO(Plan.Airline)

                    ' Copies the altitude string into gintCruiseAltitude, so the shared value
                    ' changes on every load.
                    gintCruiseAltitude = Plan.CruiseAltitude
                    Dim lintFlightTimeSeconds As Integer
                    ' A missing est_time_enroute node hands Nothing to Integer.Parse, which throws
                    ' and ends the load through the catch; the raw seconds, for example 5400, are
                    ' also kept in gdblFlightTime.
                    lintFlightTimeSeconds = Integer.Parse(xmlDoc.SelectSingleNode("//times/est_time_enroute")?.InnerText)
                    Dim formattedTime As Date = SecondsToHMS(lintFlightTimeSeconds)
                    Plan.FlightTime = formattedTime.ToString("HH:mm")
                    gdblFlightTime = lintFlightTimeSeconds
                    Dim unixTime As Long = Long.Parse(xmlDoc.SelectSingleNode("//times/est_on")?.InnerText)
                    ' The arrival time is computed with the destination timezone value.
                    Dim timeZone As Integer = Integer.Parse(xmlDoc.SelectSingleNode("//times/dest_timezone")?.InnerText)
                    Dim convertedTime As DateTime = UnixTimeToDateTime(unixTime, timeZone)
                    Plan.ArrivalTime = convertedTime.ToString("HH:mm")


                    ' All four position nodes are looked up before the route is read, but the
                    ' arrival pair is only applied after the waypoint loop, so an exception inside
                    ' the loop leaves the arrival coordinates unchanged.
                    Dim lobjDepartureLatNode As XmlNode = xmlDoc.SelectSingleNode("//origin/pos_lat")
                    Dim lobjDepartureLonNode As XmlNode = xmlDoc.SelectSingleNode("//origin/pos_long")
                    Dim lobjArrivalLatNode As XmlNode = xmlDoc.SelectSingleNode("//destination/pos_lat")
                    Dim lobjArrivalLonNode As XmlNode = xmlDoc.SelectSingleNode("//destination/pos_long")

                    If lobjDepartureLatNode IsNot Nothing AndAlso lobjDepartureLonNode IsNot Nothing Then
                        Dim ldblDepartureLatTestValue As Double
                        ' Only the latitude text is tested; if it parses, the longitude is parsed
                        ' without a test, so a non-numeric longitude throws and goes to the catch.
                        If Double.TryParse(lobjDepartureLatNode.InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, ldblDepartureLatTestValue) Then
                            Plan.DepartureLat = Double.Parse(lobjDepartureLatNode.InnerText, CultureInfo.InvariantCulture)
                            Plan.DepartureLon = Double.Parse(lobjDepartureLonNode.InnerText, CultureInfo.InvariantCulture)
                        End If
                    End If

                    ' Lade alle Wegpunkte
                    Dim waypoints As XmlNodeList = xmlDoc.SelectNodes("/OFP/navlog/fix")
                    ' A fresh list replaces any route from an earlier load, so waypoints never
                    ' pile up across calls.
                    Plan.Route = New List(Of Waypoint)
                    For Each waypoint As XmlNode In waypoints
                        ' Each fix must have a type child, or InnerText on Nothing throws and
                        ' aborts the whole load; only fixes whose type is exactly "wpt" become
                        ' Waypoint entries.
                        Dim type = waypoint.SelectSingleNode("type").InnerText
                        If type = "wpt" Then
                            Dim ident = waypoint.SelectSingleNode("ident").InnerText
                            Dim lat = Double.Parse(waypoint.SelectSingleNode("pos_lat").InnerText, CultureInfo.InvariantCulture)
                            Dim lon = Double.Parse(waypoint.SelectSingleNode("pos_long").InnerText, CultureInfo.InvariantCulture)
                            Plan.Route.Add(New Waypoint With {.Name = ident, .Latitude = lat, .Longitude = lon})
                        End If
                    Next

                    If lobjArrivalLatNode IsNot Nothing AndAlso lobjArrivalLonNode IsNot Nothing Then
                        Dim ldblArrivalLatTestValue As Double
                        If Double.TryParse(lobjArrivalLatNode.InnerText, NumberStyles.Any, CultureInfo.InvariantCulture, ldblArrivalLatTestValue) Then
                            Plan.ArrivalLat = Double.Parse(lobjArrivalLatNode.InnerText, CultureInfo.InvariantCulture)
                            Plan.ArrivalLon = Double.Parse(lobjArrivalLonNode.InnerText, CultureInfo.InvariantCulture)
                        End If
                    End If

                    lbolResult = True
                End Using
            End Using

        Catch ex As Exception
            ' The error is shown to the user and swallowed, so callers only see False and never
            ' the exception.
            MessageBox.Show("Error loading SimBrief Flight Plan: " & ex.Message, "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            lbolResult = False
        End Try

        Return lbolResult
    End Function

    Public Shared Async Function Google_Translate(lstrInputText As String, lstrFromLangID As String, lstrToLangID As String) As Task(Of String)
        Dim lstrResult As String
        ' The source language is left to auto-detection (sl=auto); lstrFromLangID only fills the
        ' hl parameter, and the input text is URL-encoded before it is appended.
        Dim translationUrl As String = $"https://translate.googleapis.com/translate_a/single?client=gtx&sl=auto&tl={lstrToLangID}&hl={lstrFromLangID}&dt=t&dt=bd&dj=1&source=icon&q={WebUtility.UrlEncode(lstrInputText)}"
        Dim request = New HttpRequestMessage(HttpMethod.Get, translationUrl)
        Using response = Await _simbriefClient.SendAsync(request, HttpCompletionOption.ResponseHeadersRead)
            response.EnsureSuccessStatusCode()
            Dim jsonResponse = Await response.Content.ReadAsStringAsync()
            Using doc = JsonDocument.Parse(jsonResponse)
                ' Only the first entry of the sentences array is returned, so longer input that
                ' comes back in several segments yields just its first segment's translation; a
                ' missing property throws to the caller because this method has no catch.
                lstrResult = doc.RootElement _
                    .GetProperty("sentences")(0) _
                    .GetProperty("trans") _
                    .GetString()
            End Using
        End Using
        Return lstrResult
    End Function
    ''' <summary>
    ''' Returns Nothing for blank input, for an empty or non-array result and for any exception, and
    ''' otherwise returns the first search hit's coordinates.
    ''' </summary>
    Public Shared Async Function GeocodeAirportICAO(lstrICAO As String) As Task(Of (Double, Double)?)
        If String.IsNullOrWhiteSpace(lstrICAO) Then Return Nothing

        Try
            ' For example, "EDDF" becomes the query "EDDF airport", which WebUtility.UrlEncode
            ' sends as "EDDF+airport".
            Dim searchQuery = WebUtility.UrlEncode(lstrICAO & " airport")
            Dim url = $"https://nominatim.openstreetmap.org/search.php?q={searchQuery}&format=jsonv2"
            Dim request = New HttpRequestMessage(HttpMethod.Get, url)
            request.Headers.UserAgent.ParseAdd("YourEFBName/1.0 (contact@efb-mail.example)") ' Pflicht!
            Using response = Await _simbriefClient.SendAsync(request, HttpCompletionOption.ResponseHeadersRead)
                response.EnsureSuccessStatusCode()
                Using stream = Await response.Content.ReadAsStreamAsync()
                    Using doc = Await JsonDocument.ParseAsync(stream)
                        Dim arr = doc.RootElement
                        ' Only the first match is used; an empty array skips to the final Return
                        ' Nothing.
                        If arr.ValueKind = JsonValueKind.Array AndAlso arr.GetArrayLength() > 0 Then
                            Dim obj = arr(0)
                            ' The code reads lat and lon as JSON strings and parses them with
                            ' invariant culture so a dot is always the decimal separator.
                            Dim lat = Double.Parse(obj.GetProperty("lat").GetString(), CultureInfo.InvariantCulture)
                            Dim lon = Double.Parse(obj.GetProperty("lon").GetString(), CultureInfo.InvariantCulture)
                            Return (lat, lon)
                        End If
                    End Using
                End Using
            End Using
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike the other requests, this one creates and disposes its own HttpClient on each call, so
    ''' the shared 10-second timeout does not apply.
    ''' </summary>
    Public Async Function GetFixLatLonAsync(fixCode As String) As Task(Of (Double, Double)?)
        Try
            Using client As New HttpClient()
                Dim url As String = $"https://example.com/fixes/{fixCode}.json"
                Dim response As HttpResponseMessage = Await client.GetAsync(url)

                ' A non-success status skips parsing and falls through to Return Nothing without
                ' throwing.
                If response.IsSuccessStatusCode Then
                    Dim json As String = Await response.Content.ReadAsStringAsync()
                    ' Every value in the JSON object must be numeric to fit Dictionary(Of String,
                    ' Double), and both lat and lon keys must exist; otherwise the exception is
                    ' swallowed and Nothing is returned.
                    Dim data = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Double))(json)
                    Return (data("lat"), data("lon"))
                End If
            End Using
        Catch ex As Exception
        End Try

        ' Reached on a non-success status or after any swallowed exception.
        Return Nothing
    End Function

End Class
