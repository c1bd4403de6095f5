' Works with the taxi network held in the form's facility dictionaries (points, paths, parking and
' names) and with the aircraft's position relative to an airport reference. The graph can be
' exported as GeoJSON or probed by diagnostics that log what lies around one parking spot.
' UpdateAircraftFacilityPosition turns latitude and longitude into local X/Z and stores it, and
' the route button's handler later reads that stored position to find the nearest parking. Two
' regex-based parsers turn an ATC taxi instruction into a TaxiClearanceInfo with gate, runway,
' taxiway and crossing fields. The remaining members check the age of a cached facility JSON file,
' export facility data once three completion flags are set, empty the application log, map a
' configured version to a process name and restart a timer that polls EFIS range.
Imports System.IO
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Newtonsoft.Json.Linq
Partial Public Class frmMain
    Inherits Form
#Region "EFIS Monitoring"

#End Region

#Region "MSFS Facility Taxi Graph"

    ''' <summary>
    ''' Builds a GeoJSON FeatureCollection string with one two-point LineString per kept path. Each
    ''' endpoint is placed by converting its facility offset around the given airport's latitude and
    ''' longitude. Returns an empty string when the point or path data is not loaded, and an empty
    ''' collection when no path passes the filters.
    ''' </summary>
    Private Function ExportFacilityNetworkToGeoJson(lobjAirport As BeyondATCAirport) As String
        If fobjFacilityTaxiPoints Is Nothing OrElse fobjFacilityTaxiPaths Is Nothing Then
            Return ""
        End If

        Dim lobjGeoConverter As New BeyondATCGeoConverter(lobjAirport.Latitude, lobjAirport.Longitude)

        Dim lobjFeatures As New JArray()

        For Each lobjPath In fobjFacilityTaxiPaths.Values
            ' Only paths of type 1, 2 or 4 are exported; every other type is skipped.
            If lobjPath.Type <> 1 AndAlso lobjPath.Type <> 2 AndAlso lobjPath.Type <> 4 Then Continue For

            Dim lintStartIndex As Integer = CInt(lobjPath.Start)
            Dim lintEndIndex As Integer = CInt(lobjPath.End)

            ' Endpoint indices are checked against 0 to Count-1 before the lookups below, so a
            ' path whose start or end falls outside that range is dropped instead of throwing.
            If lintStartIndex < 0 OrElse lintStartIndex >= fobjFacilityTaxiPoints.Count Then Continue For
            If lintEndIndex < 0 OrElse lintEndIndex >= fobjFacilityTaxiPoints.Count Then Continue For

            Dim lobjStartPoint = fobjFacilityTaxiPoints(lintStartIndex)
            Dim lobjEndPoint = fobjFacilityTaxiPoints(lintEndIndex)

            ' Native Facility-Koordinaten als Bias zur ARP verwenden
            Dim lstrStartLatLon = lobjGeoConverter.BiasToLatLon(lobjStartPoint.BiasX, lobjStartPoint.BiasZ)
            Dim lstrEndLatLon = lobjGeoConverter.BiasToLatLon(lobjEndPoint.BiasX, lobjEndPoint.BiasZ)

            Dim lobjCoordinates As New JArray()
            ' GeoJSON positions put longitude first, so Item2 of the lat/lon tuple is written
            ' before Item1.
            lobjCoordinates.Add(New JArray(lstrStartLatLon.Item2, lstrStartLatLon.Item1))
            lobjCoordinates.Add(New JArray(lstrEndLatLon.Item2, lstrEndLatLon.Item1))

            ' Properties keep the raw path type and both point indices so a feature can be matched
            ' back to its dictionary entries.
            Dim lobjFeature As New JObject From {
                {"type", "Feature"},
                {"properties", New JObject From {
                    {"pathType", lobjPath.Type},
                    {"start", lintStartIndex},
                    {"end", lintEndIndex}
                }},
                {"geometry", New JObject From {
                    {"type", "LineString"},
                    {"coordinates", lobjCoordinates}
                }}
            }

            lobjFeatures.Add(lobjFeature)
        Next

        Dim lobjFeatureCollection As New JObject From {
            {"type", "FeatureCollection"},
            {"features", lobjFeatures}
        }

        ' Newtonsoft's JObject.ToString writes indented JSON.
        Return lobjFeatureCollection.ToString()
    End Function

    ''' <summary>
    ''' Diagnostic that picks the first parking whose BiasX lies between 16000 and 16100. It then
    ''' logs the taxi point closest to it by straight-line distance in the X/Z plane, which the log
    ''' labels as metres.
    ''' </summary>
    Private Sub TestFindNearestTaxiPointToE44()
        Dim lobjParking = fobjFacilityTaxiParking.Values _
        .FirstOrDefault(Function(p) p.BiasX > 16000 AndAlso p.BiasX < 16100)

        Dim lintNearestTaxiPointIndex As Integer = -1
        Dim lintNearestDistance As Double = Double.MaxValue

        ' Linear scan over all points. The strict less-than keeps the first point on a tie, and
        ' the index stays -1 if the dictionary is empty.
        For Each lpair In fobjFacilityTaxiPoints
            Dim lobjPoint = lpair.Value

            Dim dx = CDbl(lobjPoint.BiasX) - CDbl(lobjParking.BiasX)
            Dim dz = CDbl(lobjPoint.BiasZ) - CDbl(lobjParking.BiasZ)

            Dim ldblDistance = Math.Sqrt(dx * dx + dz * dz)

            If ldblDistance < lintNearestDistance Then
                lintNearestDistance = ldblDistance
                lintNearestTaxiPointIndex = lpair.Key
            End If
        Next

        WriteLog("[FACILITY E44] Parking=" & lobjParking.BiasX.ToString("F3") & "," & lobjParking.BiasZ.ToString("F3") &
                 " | NearestTaxiPoint=" & lintNearestTaxiPointIndex.ToString() &
                 " | Distance=" & lintNearestDistance.ToString("F2") & " m")
    End Sub

    ''' <summary>
    ''' Diagnostic that uses the same parking filter and scores every path whose start and end both
    ''' exist as point keys. It logs the ten closest paths of any type, with a name when one is
    ''' found.
    ''' </summary>
    Private Sub TestFindTaxiPathsNearE44()
        Dim lpairParking = fobjFacilityTaxiParking _
        .FirstOrDefault(Function(p) p.Value.BiasX > 16000 AndAlso p.Value.BiasX < 16100)

        Dim lobjParking = lpairParking.Value

        WriteLog("[E44 PATH TEST] ParkingIndex=" & lpairParking.Key.ToString() &
                 " | X=" & lobjParking.BiasX.ToString("F3") &
                 " | Z=" & lobjParking.BiasZ.ToString("F3"))

        Dim lobjCandidates As New List(Of Tuple(Of Integer, Double, TaxiPathFacilityData))

        For Each lpair In fobjFacilityTaxiPaths
            Dim lintPathIndex = lpair.Key
            Dim lobjPath = lpair.Value

            Dim lintStart As Integer = CInt(lobjPath.Start)
            Dim lintEnd As Integer = CInt(lobjPath.End)

            If Not fobjFacilityTaxiPoints.ContainsKey(lintStart) OrElse
           Not fobjFacilityTaxiPoints.ContainsKey(lintEnd) Then
                Continue For
            End If

            Dim lobjStartPoint = fobjFacilityTaxiPoints(lintStart)
            Dim lobjEndPoint = fobjFacilityTaxiPoints(lintEnd)

            Dim dxStart As Double = CDbl(lobjStartPoint.BiasX) - CDbl(lobjParking.BiasX)
            Dim dzStart As Double = CDbl(lobjStartPoint.BiasZ) - CDbl(lobjParking.BiasZ)
            Dim ldblDistanceStart As Double = Math.Sqrt(dxStart * dxStart + dzStart * dzStart)

            Dim dxEnd As Double = CDbl(lobjEndPoint.BiasX) - CDbl(lobjParking.BiasX)
            Dim dzEnd As Double = CDbl(lobjEndPoint.BiasZ) - CDbl(lobjParking.BiasZ)
            Dim ldblDistanceEnd As Double = Math.Sqrt(dxEnd * dxEnd + dzEnd * dzEnd)

            ' A path counts as close if either end is close; for example, ends at 12 m and 80 m
            ' give a score of 12.
            Dim ldblBestDistance As Double = Math.Min(ldblDistanceStart, ldblDistanceEnd)

            lobjCandidates.Add(Tuple.Create(lintPathIndex, ldblBestDistance, lobjPath))
        Next

        For Each lobjCandidate In lobjCandidates _
        .OrderBy(Function(x) x.Item2) _
        .Take(10)

            Dim lintPathIndex = lobjCandidate.Item1
            Dim ldblDistance = lobjCandidate.Item2
            Dim lobjPath = lobjCandidate.Item3

            Dim lstrPathName As String = ""
            ' NameIndex is looked up as a key, and a path without a matching name entry logs an
            ' empty name.
            If fobjFacilityTaxiNames.ContainsKey(CInt(lobjPath.NameIndex)) Then
                lstrPathName = fobjFacilityTaxiNames(CInt(lobjPath.NameIndex)).Name
            End If

            WriteLog("[E44 PATH] Path=" & lintPathIndex.ToString() &
                     " | Distance=" & ldblDistance.ToString("F2") &
                     " m | Type=" & lobjPath.Type.ToString() &
                     " | Start=" & lobjPath.Start.ToString() &
                     " | End=" & lobjPath.End.ToString() &
                     " | NameIndex=" & lobjPath.NameIndex.ToString() &
                     " | Name=" & lstrPathName)
        Next
    End Sub

    ''' <summary>
    ''' Diagnostic that looks for a type 3 path touching the chosen parking's index at either end.
    ''' It logs the first one found, with the taxi point at the other end.
    ''' </summary>
    Private Sub TestFindParkingConnection_E44()
        Dim lpairParking = fobjFacilityTaxiParking _
        .FirstOrDefault(Function(p) p.Value.BiasX > 16000 AndAlso p.Value.BiasX < 16100)
        Dim lintParkingIndex As Integer = lpairParking.Key

        WriteLog("[E44 CONNECTION] ParkingIndex=" & lintParkingIndex.ToString())

        For Each lpair In fobjFacilityTaxiPaths
            Dim lintPathIndex = lpair.Key
            Dim lobjPath = lpair.Value

            If lobjPath.Type <> 3 Then
                Continue For
            End If

            ' End is tested before Start, so a path matching both is reported as Start->Parking.
            ' The method returns on the first hit in dictionary order.
            If lobjPath.End = CUInt(lintParkingIndex) Then
                WriteLog("[E44 CONNECTION] FOUND | Path=" & lintPathIndex.ToString() &
                         " | Parking=" & lintParkingIndex.ToString() &
                         " | TaxiPoint=" & lobjPath.Start.ToString() &
                         " | Direction=Start->Parking")
                Return
            End If

            If lobjPath.Start = CUInt(lintParkingIndex) Then
                WriteLog("[E44 CONNECTION] FOUND | Path=" & lintPathIndex.ToString() &
                         " | Parking=" & lintParkingIndex.ToString() &
                         " | TaxiPoint=" & lobjPath.End.ToString() &
                         " | Direction=Parking->End")
                Return
            End If
        Next

        WriteLog("[E44 CONNECTION] No parking connection found.")
    End Sub
    ''' <summary>
    ''' Converts the aircraft's latitude and longitude into the airport-relative X/Z frame of the
    ''' facility data and stores the result for later lookups. It also names the current gate when a
    ''' parking lies within 30 m.
    ''' </summary>
    Private Sub UpdateAircraftFacilityPosition(ldblAircraftLatitude As Double, ldblAircraftLongitude As Double)
        ' A reference of exactly 0 on either axis is treated as not set, so nothing is updated.
        If fdblAirportRefLatitude = 0 OrElse fdblAirportRefLongitude = 0 Then
            WriteLog("[AIRCRAFT LOCAL] Airport reference not available.")
            Return
        End If

        Dim ldblLatDiff As Double = ldblAircraftLatitude - fdblAirportRefLatitude
        Dim ldblLonDiff As Double = ldblAircraftLongitude - fdblAirportRefLongitude

        Dim ldblMetersPerDegLat As Double = 111320.0R

        ' Uses a flat-earth approximation: one degree is taken as 111320 m, and east-west degrees
        ' shrink by the cosine of the reference latitude. At a reference latitude of 60°, 0.001°
        ' of longitude gives 0.001 × 111320 × 0.5 = 55.66 m in X, and 0.001° of latitude gives
        ' 111.32 m in Z.
        Dim ldblAircraftX As Double = ldblLonDiff * 111320.0R * Math.Cos(fdblAirportRefLatitude * Math.PI / 180.0R)
        Dim ldblAircraftZ As Double = ldblLatDiff * ldblMetersPerDegLat

        fdblAircraftFacilityX = ldblAircraftX
        fdblAircraftFacilityZ = ldblAircraftZ
        ' The position is stored and flagged valid before the graph check, so
        ' TestMSFSFacilityRoute_CurrentParking can use it even when no graph is loaded.
        fbolAircraftFacilityPositionValid = True

        If fobjMSFSFacilityTaxiGraph Is Nothing Then
            WriteLog("[CURRENT PARKING] Facility graph not available.")
            Return
        End If

        Dim lobjParkingInfo As MSFSFacilityTaxiGraph.ParkingInfo
        lobjParkingInfo = fobjMSFSFacilityTaxiGraph.FindNearestParking(ldblAircraftX, ldblAircraftZ, 30.0R)

        ' When no parking is within 30 m, gstrCurrentFacilityGate keeps whatever value it had
        ' before.
        If lobjParkingInfo IsNot Nothing Then
            Dim dx As Double = lobjParkingInfo.BiasX - ldblAircraftX
            Dim dz As Double = lobjParkingInfo.BiasZ - ldblAircraftZ
            Dim ldblDistance As Double = Math.Sqrt(dx * dx + dz * dz)

            gstrCurrentFacilityGate = lobjParkingInfo.DisplayName
        End If
    End Sub

    ''' <summary>
    ''' Reads the position stored by UpdateAircraftFacilityPosition, which must have run first. It
    ''' logs the nearest parking within a wider 100 m radius together with its connecting taxi
    ''' point.
    ''' </summary>
    Private Sub TestMSFSFacilityRoute_CurrentParking()
        If fobjMSFSFacilityTaxiGraph Is Nothing Then
            WriteLog("[CURRENT ROUTE] Facility graph not available.")
            Return
        End If

        If Not fbolAircraftFacilityPositionValid Then
            WriteLog("[CURRENT ROUTE] Aircraft facility position not available.")
            Return
        End If

        Dim lobjParkingInfo As MSFSFacilityTaxiGraph.ParkingInfo
        lobjParkingInfo = fobjMSFSFacilityTaxiGraph.FindNearestParking(
            fdblAircraftFacilityX,
            fdblAircraftFacilityZ,
            100.0R)

        If lobjParkingInfo Is Nothing Then
            WriteLog("[CURRENT ROUTE] No parking found.")
            Return
        End If

        ' A negative TaxiPointIndex marks a parking without a taxi connector, so no start point
        ' can be given.
        If lobjParkingInfo.TaxiPointIndex < 0 Then
            WriteLog("[CURRENT ROUTE] Parking=" & lobjParkingInfo.DisplayName & " has no taxi connector.")
            Return
        End If

        WriteLog("[CURRENT ROUTE] Gate=" & lobjParkingInfo.DisplayName &
                 " | ParkingIndex=" & lobjParkingInfo.ParkingIndex.ToString() &
                 " | StartTaxiPoint=" & lobjParkingInfo.TaxiPointIndex.ToString())
    End Sub

    ''' <summary>
    ''' The route button only logs the current parking and its start taxi point; no route is
    ''' computed here.
    ''' </summary>
    Private Sub cmdRoute_Click(sender As Object, e As EventArgs) Handles cmdRoute.Click
        TestMSFSFacilityRoute_CurrentParking()
    End Sub
#End Region

#Region "ATC Parser"

    ''' <summary>
    ''' Extracts callsign, gate, holding point, runway, taxiways and crossing data through a fixed
    ''' order of regex passes. Later passes append to Taxiways, and the final "taxi to gate" pass
    ''' replaces the list, so the order of the blocks decides the result. Empty or whitespace input
    ''' returns an empty TaxiClearanceInfo.
    ''' </summary>
    Public Function ParseTaxiClearance_V2(lstrAtcText As String) As TaxiClearanceInfo
        Dim lobjInfo As New TaxiClearanceInfo

        If String.IsNullOrWhiteSpace(lstrAtcText) Then Return lobjInfo

        Dim lstrText As String = lstrAtcText.Trim()

        ' Callsign nur auswerten, wenn das Callsign im Text vorkommt

        If Not String.IsNullOrWhiteSpace(gstrCallsign) AndAlso
            lstrText.IndexOf(gstrCallsign, StringComparison.OrdinalIgnoreCase) >= 0 Then

            lobjInfo.Callsign = gstrCallsign
        End If

        ' Gate
        Dim lmatGate As Match = Regex.Match(
            lstrText,
            "\b(?:Gate|Ramp|Stand)\s+([A-Z0-9]+)",
            RegexOptions.IgnoreCase)

        ' Only the first Gate, Ramp or Stand in the text is used. IgnoreCase lets lowercase
        ' identifiers match, and they are upper-cased, so "stand b12" gives B12.
        If lmatGate.Success Then
            lobjInfo.Gate = lmatGate.Groups(1).Value.ToUpperInvariant()
        End If

        ' Holding Point
        Dim lmatHoldingPoint As Match
        lmatHoldingPoint = Regex.Match(
            lstrText,
            "\bholding\s+point\s+([A-Z0-9]+)\s*,?\s*runway\b",
            RegexOptions.IgnoreCase)

        ' The pattern requires "runway" after the point, so "holding point A1, runway 27" gives
        ' A1.
        If lmatHoldingPoint.Success Then
            lobjInfo.HoldingPoint = lmatHoldingPoint.Groups(1).Value.Trim().ToUpperInvariant()
        End If

        ' Runway
        Dim lmatRunway As Match = Regex.Match(
        lstrText,
        "(?<!cross\s)\brunway\s+([0-9]{1,2}[LRC]?)",
        RegexOptions.IgnoreCase)

        ' The lookbehind skips a runway number directly after "cross ", so in "cross runway 09,
        ' then runway 27" Runway is 27. Otherwise the first match wins.
        If lmatRunway.Success Then
            lobjInfo.Runway = lmatRunway.Groups(1).Value.ToUpperInvariant()
        End If

        ' Taxiway bestimmen
        If Not String.IsNullOrWhiteSpace(lobjInfo.Runway) AndAlso
        Regex.IsMatch(lstrText, "\btaxi(?:ing)?\b", RegexOptions.IgnoreCase) AndAlso
        Not Regex.IsMatch(lstrText, "\bcross\s+runway\b", RegexOptions.IgnoreCase) Then

            ' This pass runs only when a runway was found, the text says taxi or taxiing, and no
            ' "cross runway" occurs. The lazy capture after "via" stops at ", hold short of
            ' runway", at a trailing comma-word-number, at a full stop followed by a space, or at
            ' the end. For example, "taxi to runway 27 via A, B and C, hold short of runway 27"
            ' captures "A, B and C".
            Dim lmatVia As Match = Regex.Match(
            lstrText,
            "\bvia\s+((?:(?!\bcross\s+runway\b).)+?)(?=,\s*hold\s+short\s+of\s+runway\b|,\s*[A-Za-z]+\s+\d+\s*$|\.\s|$)",
            RegexOptions.IgnoreCase)

            If lmatVia.Success Then
                ' Splits on commas and on the whole word "and", so the example above yields A, B
                ' and C after trimming.
                Dim larrWays() As String = Regex.Split(lmatVia.Groups(1).Value, ",|\band\b", RegexOptions.IgnoreCase)

                For Each lstrWay In larrWays
                    Dim lstrCleanWay As String = lstrWay.Trim().TrimEnd("."c).ToUpperInvariant()

                    If Not String.IsNullOrWhiteSpace(lstrCleanWay) Then
                        lobjInfo.Taxiways.Add(lstrCleanWay)
                    End If
                Next
            End If
        End If

        ' Crossing Runway
        ' hier unterscheidet sich "V2" nicht:
        ' CrossingTaxiway = letzter Taxiway vor "cross runway"

        Dim lmatCr As Match = Regex.Match(
    lstrText,
    "\bcross\s+runway\s+([0-9]{1,2}[LRC]?)",
    RegexOptions.IgnoreCase)

        ' Set independently of Runway, which never takes this number because of the lookbehind
        ' above.
        If lmatCr.Success Then
            lobjInfo.CrossingRunway = lmatCr.Groups(1).Value.ToUpperInvariant()
        End If

        ' Captures everything from the first "via" up to "cross runway" and appends it to
        ' Taxiways. For example, "taxi via A, B, cross runway 09" gives Taxiways A, B,
        ' CrossingRunway 09 and CrossingTaxiway B.
        Dim lmatVia2 As Match = Regex.Match(
    lstrText,
    "\bvia\s+(.+?)\s*,?\s*cross\s+runway\b",
    RegexOptions.IgnoreCase)

        If lmatVia2.Success Then
            Dim larrWays() As String = Regex.Split(lmatVia2.Groups(1).Value, ",|\band\b", RegexOptions.IgnoreCase)

            For Each lstrWay In larrWays
                Dim lstrCleanWay As String = lstrWay.Trim().ToUpperInvariant()

                If Not String.IsNullOrWhiteSpace(lstrCleanWay) Then
                    lobjInfo.Taxiways.Add(lstrCleanWay)
                End If
            Next

            If lobjInfo.Taxiways.Count > 0 Then
                ' The first taxiway pass is skipped whenever "cross runway" appears, so the list
                ' here holds only this block's items and its last entry is the taxiway just before
                ' the crossing.
                lobjInfo.CrossingTaxiway = lobjInfo.Taxiways(lobjInfo.Taxiways.Count - 1)
            End If
        End If

        ' Continue-Taxiways

        Dim lmatContinue As Match = Regex.Match(
    lstrText,
    "\bcontinue\s+taxi(?:ing)?\s+via\s+(.+?)(?=,\s*hold\s+short\s+of\s+runway\b|[.]|$)",
    RegexOptions.IgnoreCase)

        ' Appends the taxiways after "continue taxi(ing) via", up to a hold-short clause, a full
        ' stop or the end; "continue taxiing via D and E." adds D and E.
        If lmatContinue.Success Then
            Dim larrWays() As String = Regex.Split(lmatContinue.Groups(1).Value, ",|\band\b", RegexOptions.IgnoreCase)

            For Each lstrWay In larrWays
                Dim lstrCleanWay As String = lstrWay.Trim().TrimEnd("."c).ToUpperInvariant()

                If Not String.IsNullOrWhiteSpace(lstrCleanWay) Then
                    lobjInfo.Taxiways.Add(lstrCleanWay)
                End If
            Next
        End If

        ' taxi to Gate ... via ...

        Dim lmatTaxiToGate As Match = Regex.Match(
    lstrText,
    "\btaxi\s+to\s+(?:Gate|Ramp|Stand)\s+[A-Z0-9]+\s+via\s+(.+?)(?:,\s*[A-Za-z]+\s+\d+\s*\.?$|$)",
    RegexOptions.IgnoreCase)

        ' Runs last and, when it yields any taxiway, replaces the whole list, so earlier passes
        ' count only if this one finds nothing. For example, "taxi to gate B12 via C, D" gives
        ' Taxiways C, D.
        If lmatTaxiToGate.Success Then
            Dim lstrVia As String = lmatTaxiToGate.Groups(1).Value

            ' Cuts the capture at the first "cross runway" or "crossing runway" with its number,
            ' drops everything after it, and then trims trailing commas and spaces.
            lstrVia = Regex.Replace(
        lstrVia,
        "\b(?:cross|crossing)\s+runway\s+[0-9]{1,2}[LRC]?\b.*$",
        "",
        RegexOptions.IgnoreCase).Trim().TrimEnd(","c, " "c)

            Dim larrResult As New List(Of String)
            Dim larrWays() As String = Regex.Split(lstrVia, ",|\band\b", RegexOptions.IgnoreCase)

            For Each lstrWay In larrWays
                Dim lstrCleanWay As String = lstrWay.Trim().TrimEnd("."c).ToUpperInvariant()

                If Not String.IsNullOrWhiteSpace(lstrCleanWay) Then
                    larrResult.Add(lstrCleanWay)
                End If
            Next

            If larrResult.Count > 0 Then
                lobjInfo.Taxiways = larrResult
            End If
        End If

        ' Logs the gate, the taxiways joined with arrows and the crossing data; callsign, runway
        ' and holding point are not in this line.
        TaxiLog.Info("[ATC PARSER RESULT]" &
             " Gate=" & Convert.ToString(lobjInfo.Gate) &
             " | Taxiways=" & String.Join(" -> ", lobjInfo.Taxiways) &
             " | CrossingRunway=" & Convert.ToString(lobjInfo.CrossingRunway) &
             " | CrossingTaxiway=" & Convert.ToString(lobjInfo.CrossingTaxiway))

        Return lobjInfo
    End Function

    ''' <summary>
    ''' Runs the same sequence of passes as ParseTaxiClearance_V2. The only difference is that
    ''' "taxi" and "taxiing" are tested as two separate patterns, which gives the same result for
    ''' any text.
    ''' </summary>
    Public Function ParseTaxiClearance(lstrAtcText As String) As TaxiClearanceInfo
        Dim lobjInfo As New TaxiClearanceInfo

        If String.IsNullOrWhiteSpace(lstrAtcText) Then Return lobjInfo

        Dim lstrText As String = lstrAtcText.Trim()

        If Not String.IsNullOrWhiteSpace(gstrCallsign) AndAlso
            lstrText.IndexOf(gstrCallsign, StringComparison.OrdinalIgnoreCase) >= 0 Then

            lobjInfo.Callsign = gstrCallsign
        End If

        ' Gate
        Dim lmatGate As Match = Regex.Match(
            lstrText,
            "\b(?:Gate|Ramp|Stand)\s+([A-Z0-9]+)",
            RegexOptions.IgnoreCase)

        If lmatGate.Success Then
            lobjInfo.Gate = lmatGate.Groups(1).Value.ToUpperInvariant()
        End If

        ' Holding Point
        Dim lmatHoldingPoint As Match
        lmatHoldingPoint = Regex.Match(
            lstrText,
            "\bholding\s+point\s+([A-Z0-9]+)\s*,?\s*runway\b",
            RegexOptions.IgnoreCase)

        If lmatHoldingPoint.Success Then
            lobjInfo.HoldingPoint = lmatHoldingPoint.Groups(1).Value.Trim().ToUpperInvariant()
        End If

        ' Runway
        Dim lmatRunway As Match = Regex.Match(
        lstrText,
        "(?<!cross\s)\brunway\s+([0-9]{1,2}[LRC]?)",
        RegexOptions.IgnoreCase)

        If lmatRunway.Success Then
            lobjInfo.Runway = lmatRunway.Groups(1).Value.ToUpperInvariant()
        End If

        ' Taxiway bestimmen
        ' As in V2, a "cross runway" in the text skips this block; the crossing block below reads
        ' those taxiways.
        If Not String.IsNullOrWhiteSpace(lobjInfo.Runway) AndAlso Not Regex.IsMatch(lstrText, "\bcross\s+runway\b", RegexOptions.IgnoreCase) Then
            If Regex.IsMatch(lstrText, "\btaxi\b", RegexOptions.IgnoreCase) OrElse
            Regex.IsMatch(lstrText, "\btaxiing\b", RegexOptions.IgnoreCase) Then

                Dim lmatVia As Match = Regex.Match(
                lstrText,
                "\bvia\s+((?:(?!\bcross\s+runway\b).)+?)(?=,\s*hold\s+short\s+of\s+runway\b|,\s*[A-Za-z]+\s+\d+\s*$|\.\s|$)",
                RegexOptions.IgnoreCase)

                If lmatVia.Success Then
                    Dim larrWays() As String = Regex.Split(lmatVia.Groups(1).Value, ",|\band\b", RegexOptions.IgnoreCase)

                    For Each lstrWay In larrWays
                        Dim lstrCleanWay As String = lstrWay.Trim().TrimEnd("."c).ToUpperInvariant()

                        If Not String.IsNullOrWhiteSpace(lstrCleanWay) Then
                            lobjInfo.Taxiways.Add(lstrCleanWay)
                        End If
                    Next
                End If
            End If
        End If

        ' Crossing Runway
        ' CrossingTaxiway = letzter Taxiway vor "cross runway"

        Dim lmatCr As Match = Regex.Match(
    lstrText,
    "\bcross\s+runway\s+([0-9]{1,2}[LRC]?)",
    RegexOptions.IgnoreCase)

        If lmatCr.Success Then
            lobjInfo.CrossingRunway = lmatCr.Groups(1).Value.ToUpperInvariant()
        End If

        Dim lmatVia2 As Match = Regex.Match(
    lstrText,
    "\bvia\s+(.+?)\s*,?\s*cross\s+runway\b",
    RegexOptions.IgnoreCase)

        If lmatVia2.Success Then
            Dim larrWays() As String = Regex.Split(lmatVia2.Groups(1).Value, ",|\band\b", RegexOptions.IgnoreCase)

            For Each lstrWay In larrWays
                Dim lstrCleanWay As String = lstrWay.Trim().ToUpperInvariant()

                If Not String.IsNullOrWhiteSpace(lstrCleanWay) Then
                    lobjInfo.Taxiways.Add(lstrCleanWay)
                End If
            Next

            If lobjInfo.Taxiways.Count > 0 Then
                lobjInfo.CrossingTaxiway = lobjInfo.Taxiways(lobjInfo.Taxiways.Count - 1)
            End If
        End If

        ' Continue-Taxiways

        Dim lmatContinue As Match = Regex.Match(
    lstrText,
    "\bcontinue\s+taxi(?:ing)?\s+via\s+(.+?)(?=,\s*hold\s+short\s+of\s+runway\b|[.]|$)",
    RegexOptions.IgnoreCase)

        If lmatContinue.Success Then
            Dim larrWays() As String = Regex.Split(lmatContinue.Groups(1).Value, ",|\band\b", RegexOptions.IgnoreCase)

            For Each lstrWay In larrWays
                Dim lstrCleanWay As String = lstrWay.Trim().TrimEnd("."c).ToUpperInvariant()

                If Not String.IsNullOrWhiteSpace(lstrCleanWay) Then
                    lobjInfo.Taxiways.Add(lstrCleanWay)
                End If
            Next
        End If

        ' taxi to Gate ... via ...

        Dim lmatTaxiToGate As Match = Regex.Match(
    lstrText,
    "\btaxi\s+to\s+(?:Gate|Ramp|Stand)\s+[A-Z0-9]+\s+via\s+(.+?)(?:,\s*[A-Za-z]+\s+\d+\s*\.?$|$)",
    RegexOptions.IgnoreCase)

        ' This last pass again replaces the taxiway list whenever it finds at least one entry.
        If lmatTaxiToGate.Success Then
            Dim lstrVia As String = lmatTaxiToGate.Groups(1).Value

            lstrVia = Regex.Replace(
        lstrVia,
        "\b(?:cross|crossing)\s+runway\s+[0-9]{1,2}[LRC]?\b.*$",
        "",
        RegexOptions.IgnoreCase).Trim().TrimEnd(","c, " "c)

            Dim larrResult As New List(Of String)
            Dim larrWays() As String = Regex.Split(lstrVia, ",|\band\b", RegexOptions.IgnoreCase)

            For Each lstrWay In larrWays
                Dim lstrCleanWay As String = lstrWay.Trim().TrimEnd("."c).ToUpperInvariant()

                If Not String.IsNullOrWhiteSpace(lstrCleanWay) Then
                    larrResult.Add(lstrCleanWay)
                End If
            Next

            If larrResult.Count > 0 Then
                lobjInfo.Taxiways = larrResult
            End If
        End If

        TaxiLog.Info("[ATC PARSER RESULT]" &
             " Gate=" & Convert.ToString(lobjInfo.Gate) &
             " | Taxiways=" & String.Join(" -> ", lobjInfo.Taxiways) &
             " | CrossingRunway=" & Convert.ToString(lobjInfo.CrossingRunway) &
             " | CrossingTaxiway=" & Convert.ToString(lobjInfo.CrossingTaxiway))

        Return lobjInfo
    End Function

#End Region

#Region "MSFS Facility Taxi Graph"

    ''' <summary>
    ''' Treats the cached facility JSON for an ICAO code as fresh when
    ''' webroot/MSFSFacility_&lt;ICAO&gt;.json under the application folder exists and was written
    ''' less than five days ago. A future write time gives a negative age and counts as stale. Any
    ''' exception, including one from a null icao, is logged and returns False.
    ''' </summary>
    Private Function IsFacilityCacheValid(icao As String) As Boolean
        Try
            ' The code is trimmed and upper-cased, so differently cased or padded input maps to
            ' one file name.
            Dim lstrFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "webroot", $"MSFSFacility_{icao.Trim.ToUpperInvariant}.json")

            If Not File.Exists(lstrFile) Then Return False

            Dim ldtmLastWrite As DateTime = File.GetLastWriteTime(lstrFile)
            Dim ldblAge As TimeSpan = DateTime.Now - ldtmLastWrite

            Return ldblAge.TotalDays >= 0 AndAlso ldblAge.TotalDays < 5
        Catch ex As Exception
            TaxiLog.Info($"[FACILITY CACHE] Check ERROR: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Export waits for three flags covering taxi, runway and reference data. The call does nothing
    ''' until all three are set, and it exports again on every call after that.
    ''' </summary>
    Private Sub TryExportFacilityTaxiData()
        If Not fbolFacilityTaxiComplete OrElse Not fbolFacilityRunwaysComplete OrElse Not fbolFacilityReferenceComplete Then Return

        TaxiLog.Info($"[FACILITY CACHE] All Facility data complete. Exporting {fstrFacilityICAO}")

        ExportFacilityTaxiData(fstrFacilityICAO)
    End Sub
    Private Sub ClearApplicationLog()
        Try
            Dim lstrLogPath As String = Path.Combine(Application.StartupPath, "Log")
            Dim lstrFile As String = Path.Combine(lstrLogPath, "ApplicationLog.log")

            ' CreateDirectory does nothing if the folder exists, and it lets the truncating write
            ' below succeed on a first run.
            Directory.CreateDirectory(lstrLogPath)

            ' Writing an empty string truncates the log instead of deleting the file.
            File.WriteAllText(lstrFile, String.Empty)
        Catch ex As Exception
            ' wenn Log nicht löschbar ist (z.B. in Benutzung), ignorieren
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Maps the configured version string to a process name; an unrecognised value is logged and
    ''' yields an empty string.
    ''' </summary>
    Private Function GetGalbeRiaProcessName() As String
        Select Case fstrGalbeRiaVersion
            Case "GalbeRia737NG"
                Return "GalbeRiaB738"
            Case "GalbeRia737MAX"
                Return "GalbeRiaB38M"
            Case "GalbeRiaA320"
                Return "GalbeRiaA322-System"
            Case Else
                WriteLog("[GALBERIA] Unknown version: " & fstrGalbeRiaVersion)
                Return String.Empty
        End Select
    End Function
    ''' <summary>
    ''' Restarts EFIS polling on a 200 ms WinForms timer, which ticks five times a second on the UI
    ''' thread. Any earlier timer is stopped and disposed first, so it does not keep ticking
    ''' alongside the new one.
    ''' </summary>
    Private Sub StartEfisMonitoring()
        If Not fobjEfisTimer Is Nothing Then
            fobjEfisTimer.Stop()
            fobjEfisTimer.Dispose()
        End If

        ' Reset to -1 on every start so no range from an earlier run carries over to the first
        ' tick.
        fintLastEfisRange = -1

        fobjEfisTimer = New Timer With {.Interval = 200}
        AddHandler fobjEfisTimer.Tick, AddressOf EfisTimer_Tick
        fobjEfisTimer.Start()

        WriteLog("[EFIS] RANGE monitoring started.")
    End Sub
End Class
