' Saves and reloads an airport's facility taxi data as indented JSON under the application's
' webroot folder, and provides helpers that measure, log and join routes made of taxi-graph nodes.
' ExportFacilityTaxiData writes the shared point, name, path, parking and runway dictionaries
' together with the airport reference coordinates. LoadFacilityTaxiDataFromJson reads the same
' file back into those fields and then rebuilds the taxi graph. The route helpers walk consecutive
' node pairs and look up the edge joining them. DebugFacilityRunwayCrossing projects route
' segments onto a runway's local axes to log where a route crosses that runway.
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Logs each route segment that crosses the runway's centreline within the runway's length.
    ''' Node offsets and the runway position are both turned into east/north metres from the airport
    ''' reference, then projected onto an along-runway axis and a sideways axis. Routes with fewer
    ''' than two nodes have no segments and return at once.
    ''' </summary>
    Private Sub DebugFacilityRunwayCrossing(pRoute As List(Of MSFSFacilityTaxiGraph.Node), pRunway As RunwayFacilityData)
        If pRoute Is Nothing OrElse pRoute.Count < 2 Then Exit Sub

        Dim dblAirportRefLatRad = fdblAirportRefLatitude * Math.PI / 180.0

        ' Turns the runway's offset in degrees into metres with an equirectangular approximation
        ' on a 6371000 m Earth radius. The east offset is scaled by the cosine of the reference
        ' latitude, so it matches the node BiasX/BiasZ frame only near the airport.
        Dim dblRunwayBiasX = ((pRunway.Longitude - fdblAirportRefLongitude) * Math.PI / 180.0) * 6371000 * Math.Cos(dblAirportRefLatRad)
        Dim dblRunwayBiasZ = ((pRunway.Latitude - fdblAirportRefLatitude) * Math.PI / 180.0) * 6371000

        Dim dblHeadingRad = pRunway.Heading * Math.PI / 180.0

        ' Unit vector along the runway heading, with X pointing east and Z pointing north. At a
        ' heading of 90 it is (1, 0), due east.
        Dim dblRunwayAlongX = Math.Sin(dblHeadingRad)
        Dim dblRunwayAlongZ = Math.Cos(dblHeadingRad)

        ' Perpendicular unit vector, so a point's dot product with it is its signed distance from
        ' the centreline. At a heading of 90 it is (0, -1).
        Dim dblRunwaySideX = Math.Cos(dblHeadingRad)
        Dim dblRunwaySideZ = -Math.Sin(dblHeadingRad)

        Dim dblRunwayHalfLength = pRunway.Length / 2.0
        Dim dblRunwayHalfWidth = pRunway.Width / 2.0

        TaxiLog.Info("[FACILITY CROSSING CHECK] Checking runway geometry")

        For iIndex = 0 To pRoute.Count - 2

            Dim objA = pRoute(iIndex)
            Dim objB = pRoute(iIndex + 1)

            Dim dblAX = objA.BiasX - dblRunwayBiasX
            Dim dblAZ = objA.BiasZ - dblRunwayBiasZ

            Dim dblBX = objB.BiasX - dblRunwayBiasX
            Dim dblBZ = objB.BiasZ - dblRunwayBiasZ

            Dim dblAAlong = (dblAX * dblRunwayAlongX) + (dblAZ * dblRunwayAlongZ)
            Dim dblBAlong = (dblBX * dblRunwayAlongX) + (dblBZ * dblRunwayAlongZ)

            Dim dblASide = (dblAX * dblRunwaySideX) + (dblAZ * dblRunwaySideZ)
            Dim dblBSide = (dblBX * dblRunwaySideX) + (dblBZ * dblRunwaySideZ)

            ' The sideways distance changes sign, or touches zero, only when the segment meets the
            ' centreline's infinite line. The along-runway check further down limits this to the
            ' runway's actual length.
            If (dblASide <= 0.0 AndAlso dblBSide >= 0.0) OrElse (dblASide >= 0.0 AndAlso dblBSide <= 0.0) Then

                Dim dblSideDifference = dblASide - dblBSide

                ' A segment that lies on the centreline, or touches it at both ends, has no single
                ' crossing point, and dividing by its near-zero difference would blow up, so it is
                ' skipped.
                If Math.Abs(dblSideDifference) < 0.000001 Then
                    Continue For
                End If

                ' Fraction of the way from A to B where the side distance reaches zero. Example:
                ' SideA = 20 and SideB = -10 give t = 20 / 30 = 0.667. With AAlong = 100 and
                ' BAlong = 130 the crossing is at Along = 120 m, which is logged when the half
                ' length is at least 120 m.
                Dim dblT = dblASide / dblSideDifference

                Dim dblCrossAlong = dblAAlong + (dblT * (dblBAlong - dblAAlong))

                If Math.Abs(dblCrossAlong) <= dblRunwayHalfLength Then

                    ' Adds an extra log line for any crossing segment that touches the node whose
                    ' index is 1754.
                    If objA.Index = 1754 OrElse objB.Index = 1754 Then
                        TaxiLog.Info(
                            "[FACILITY HOLD CHECK] Node 1754 near runway crossing | From=" & objA.Index & " | To=" & objB.Index &
                            " | SideA=" & dblASide.ToString("F1") &
                            " | SideB=" & dblBSide.ToString("F1")
                        )
                    End If

                    TaxiLog.Info(
                        "[FACILITY RUNWAY CROSSING] " & objA.Index & " -> " & objB.Index &
                        " | Along=" & dblCrossAlong.ToString("F1") & "m" &
                        " | SideA=" & dblASide.ToString("F1") & "m" &
                        " | SideB=" & dblBSide.ToString("F1") & "m"
                    )

                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Sums the stored edge lengths between consecutive nodes. Each edge is the first one on the
    ''' earlier node whose ToNode is the same object as the next node. A pair with no such edge adds
    ''' nothing, so a broken route reports a shorter length rather than failing.
    ''' </summary>
    Private Function GetFacilityRouteLength(route As List(Of MSFSFacilityTaxiGraph.Node)) As Double

        If route Is Nothing OrElse route.Count < 2 Then
            Return 0.0
        End If

        Dim dblTotal = 0.0

        For iLoop = 0 To route.Count - 2
            Dim oA = route(iLoop)
            Dim oB = route(iLoop + 1)

            Dim edge = oA.Edges.FirstOrDefault(Function(ee) ee.ToNode Is oB)

            If edge IsNot Nothing Then
                dblTotal += edge.Length
            End If
        Next

        Return dblTotal

    End Function

    ''' <summary>
    ''' Writes one log line per route edge with its taxiway name, path type, length and running
    ''' total, then a summary line. The summary gives the total metres and how many of them lie off
    ''' the preferred taxiway. Pairs with no joining edge are logged as not found and left out of
    ''' both sums.
    ''' </summary>
    Private Sub LogFacilityRouteEdges(
        route As List(Of MSFSFacilityTaxiGraph.Node),
        preferredTaxiway As String,
        segmentName As String
    )

        If route Is Nothing OrElse route.Count < 2 Then
            WriteLog($"[FACILITY EDGE] {segmentName} | No edges.")
            Exit Sub
        End If

        ' A null preferred name becomes blank. Both names are then trimmed and upper-cased so the
        ' later comparison ignores spacing and case.
        Dim strPreferredTaxiway = If(preferredTaxiway, "").Trim.ToUpperInvariant
        Dim dblTotal As Double = 0.0
        Dim dblOffName As Double = 0.0

        WriteLog($"[FACILITY EDGE] ===== {segmentName} | Preferred={strPreferredTaxiway} =====")

        For iLoop = 0 To route.Count - 2
            Dim oA = route(iLoop)
            Dim oB = route(iLoop + 1)
            Dim oEdge = oA.Edges.FirstOrDefault(Function(ee) ee.ToNode Is oB)

            If oEdge Is Nothing Then
                WriteLog($"[FACILITY EDGE] {oA.Index.ToString} -> {oB.Index.ToString} | EDGE NOT FOUND")
                Continue For
            End If

            Dim strTaxiway = If(oEdge.Taxiway, "").Trim.ToUpperInvariant
            ' A blank taxiway name counts as off-name unless the preferred name is blank too. Any
            ' named edge counts as off-name when no preferred taxiway is given.
            Dim blnOffName = Not String.Equals(strTaxiway, strPreferredTaxiway, StringComparison.OrdinalIgnoreCase)

            dblTotal += oEdge.Length
            If blnOffName Then dblOffName += oEdge.Length

            WriteLog($"[FACILITY EDGE] {oA.Index.ToString} -> {oB.Index.ToString} | Taxiway={If(strTaxiway = "", "<blank>", strTaxiway)} | Type={oEdge.PathType.ToString} | Length={oEdge.Length.ToString("F1")} m | OffName={blnOffName.ToString} | Sum={dblTotal.ToString("F1")} m")
        Next

        WriteLog($"[FACILITY EDGE] ===== {segmentName} COMPLETE | Metres={dblTotal.ToString("F1")} | OffName={dblOffName.ToString("F1")} =====")

    End Sub

    ''' <summary>
    ''' Joins a route segment onto the end of the complete route in place. When the segment starts
    ''' at the node the route already ends on, that shared node is skipped so it is not listed
    ''' twice. Example: [5, 8, 12] plus [12, 15] gives [5, 8, 12, 15].
    ''' </summary>
    Private Sub AppendFacilityRoute(
        completeRoute As List(Of MSFSFacilityTaxiGraph.Node),
        segment As List(Of MSFSFacilityTaxiGraph.Node)
    )
        If completeRoute Is Nothing OrElse segment Is Nothing OrElse segment.Count = 0 Then
            Exit Sub
        End If

        Dim iStartIndex = 0

        ' Nodes are matched by Index here, not by object identity, so equal indexes from different
        ' node instances still count as the same node.
        If completeRoute.Count > 0 AndAlso
       completeRoute(completeRoute.Count - 1).Index = segment(0).Index Then
            iStartIndex = 1
        End If

        For iLoop = iStartIndex To segment.Count - 1
            completeRoute.Add(segment(iLoop))
        Next

    End Sub

    ''' <summary>
    ''' Returns the metres of route edges whose trimmed, upper-cased taxiway name differs from the
    ''' preferred one, using the same edge lookup as GetFacilityRouteLength. This matches the
    ''' OffName total that LogFacilityRouteEdges logs for the same route.
    ''' </summary>
    Private Function GetFacilityRouteOffNameLength(route As List(Of MSFSFacilityTaxiGraph.Node), preferredTaxiway As String) As Double

        If route Is Nothing OrElse route.Count < 2 Then
            Return 0.0
        End If

        Dim dblTotal As Double = 0.0

        For iLoop = 0 To route.Count - 2
            Dim oA = route(iLoop)
            Dim oB = route(iLoop + 1)
            Dim edge = oA.Edges.FirstOrDefault(Function(ee) ee.ToNode Is oB)

            If edge IsNot Nothing Then
                Dim strTaxiway = If(edge.Taxiway, "").Trim.ToUpperInvariant
                Dim strPreferredTaxiway = If(preferredTaxiway, "").Trim.ToUpperInvariant

                If strTaxiway <> strPreferredTaxiway Then
                    dblTotal += edge.Length
                End If
            End If
        Next

        Return dblTotal

    End Function

    ''' <summary>
    ''' Serialises the facility dictionaries and reference coordinates into
    ''' MSFSFacility_&lt;ICAO&gt;.json, replacing any existing file. Any exception is logged and
    ''' swallowed, so callers get no sign of failure beyond the log.
    ''' </summary>
    Private Sub ExportFacilityTaxiData(pstrICAO As String)
        Try
            Dim objRoot As New JObject
            objRoot("icao") = pstrICAO
            objRoot("referenceLatitude") = fdblAirportRefLatitude
            objRoot("referenceLongitude") = fdblAirportRefLongitude

            ' Points
            Dim objPoints As New JArray
            ' Each section is written in ascending key order, so exports of the same data give
            ' identical files. The dictionary key is stored as "index" so the loader can rebuild
            ' the same keys.
            For Each objItem In fobjFacilityTaxiPoints.OrderBy(Function(x) x.Key)
                Dim objPoint As New JObject
                Dim iIndex = objItem.Key
                Dim objData = objItem.Value

                objPoint("index") = iIndex
                objPoint("type") = objData.Type
                objPoint("orientation") = objData.Orientation
                objPoint("biasX") = objData.BiasX
                objPoint("biasZ") = objData.BiasZ

                objPoints.Add(objPoint)
            Next
            objRoot("points") = objPoints

            ' Names
            Dim objNames As New JArray
            For Each objItem In fobjFacilityTaxiNames.OrderBy(Function(x) x.Key)
                Dim objNameEntry As New JObject
                Dim iIndex = objItem.Key
                Dim objNameData = objItem.Value

                objNameEntry("index") = iIndex
                objNameEntry("name") = If(objNameData.Name, String.Empty)

                objNames.Add(objNameEntry)
            Next
            objRoot("names") = objNames

            ' Paths
            Dim objPaths As New JArray
            For Each objItem In fobjFacilityTaxiPaths.OrderBy(Function(x) x.Key)
                Dim objPath As New JObject
                Dim iIndex = objItem.Key
                Dim objPathData = objItem.Value

                objPath("index") = iIndex
                objPath("type") = objPathData.Type
                objPath("width") = objPathData.Width
                objPath("start") = objPathData.Start
                objPath("end") = objPathData.End
                objPath("nameIndex") = objPathData.NameIndex

                Dim strName = String.Empty
                ' Resolves the path's name index against the names dictionary so the file carries
                ' a readable name. When the index has no entry the name is written as blank, while
                ' nameIndex is still kept for the loader.
                If fobjFacilityTaxiNames.ContainsKey(CInt(objPathData.NameIndex)) Then
                    strName = If(fobjFacilityTaxiNames(CInt(objPathData.NameIndex)).Name, String.Empty)
                End If
                objPath("name") = strName

                objPaths.Add(objPath)
            Next
            objRoot("paths") = objPaths

            ' Parking
            Dim objParking As New JArray
            For Each objItem In fobjFacilityTaxiParking.OrderBy(Function(x) x.Key)
                Dim objParkingEntry As New JObject
                Dim iIndex = objItem.Key
                Dim objData = objItem.Value

                objParkingEntry("index") = iIndex
                objParkingEntry("type") = objData.Type
                objParkingEntry("taxiPointType") = objData.TaxiPointType
                objParkingEntry("name") = objData.Name
                objParkingEntry("suffix") = objData.Suffix
                objParkingEntry("number") = objData.Number
                objParkingEntry("orientation") = objData.Orientation
                objParkingEntry("heading") = objData.Heading
                objParkingEntry("radius") = objData.Radius
                objParkingEntry("biasX") = objData.BiasX
                objParkingEntry("biasZ") = objData.BiasZ

                ' Latitude and longitude are added only when both reference coordinates are
                ' non-zero. They use 111320 metres per degree, scaled by the cosine of the
                ' reference latitude for longitude, and are for readers of the file only; the
                ' loader ignores them.
                If fdblAirportRefLatitude <> 0 AndAlso fdblAirportRefLongitude <> 0 Then
                    Dim dblLatitude = fdblAirportRefLatitude + (objData.BiasZ / 111320.0)
                    Dim dblLongitude = fdblAirportRefLongitude + (objData.BiasX / (111320.0 * Math.Cos(fdblAirportRefLatitude * Math.PI / 180.0)))
                    objParkingEntry("latitude") = dblLatitude
                    objParkingEntry("longitude") = dblLongitude
                End If

                objParking.Add(objParkingEntry)
            Next
            objRoot("parking") = objParking

            ' Runways
            Dim objRunways As New JArray

            For Each objItem In fobjFacilityRunways.OrderBy(Function(x) x.Key)

                Dim objRunwayEntry As New JObject
                objRunwayEntry("index") = objItem.Key
                objRunwayEntry("latitude") = objItem.Value.Latitude
                objRunwayEntry("longitude") = objItem.Value.Longitude
                objRunwayEntry("heading") = objItem.Value.Heading
                objRunwayEntry("length") = objItem.Value.Length
                objRunwayEntry("width") = objItem.Value.Width
                objRunwayEntry("primaryNumber") = objItem.Value.PrimaryNumber
                objRunwayEntry("primaryDesignator") = objItem.Value.PrimaryDesignator
                objRunwayEntry("secondaryNumber") = objItem.Value.SecondaryNumber
                objRunwayEntry("secondaryDesignator") = objItem.Value.SecondaryDesignator
                objRunways.Add(objRunwayEntry)

            Next

            objRoot("runways") = objRunways

            ' Write file to webroot
            Dim strFacilityFile = "MSFSFacility_" & pstrICAO.ToUpperInvariant & ".json"
            ' Relative to the application's startup folder, so export and load find the same file
            ' whatever the working directory.
            Dim strWebRoot = Path.Combine(Application.StartupPath, "webroot")

            If Not Directory.Exists(strWebRoot) Then
                Directory.CreateDirectory(strWebRoot)
            End If

            File.WriteAllText(Path.Combine(strWebRoot, strFacilityFile), objRoot.ToString(Formatting.Indented), System.Text.Encoding.UTF8)

            WriteLog(
                "[FACILITY EXPORT] " & strFacilityFile & " created. | Points=" & fobjFacilityTaxiPoints.Count.ToString &
                " | Names=" & fobjFacilityTaxiNames.Count.ToString &
                " | Paths=" & fobjFacilityTaxiPaths.Count.ToString &
                " | Parking=" & fobjFacilityTaxiParking.Count.ToString &
                " | Runways=" & fobjFacilityRunways.Count.ToString
            )

        Catch ex As Exception
            WriteLog("[FACILITY EXPORT] ERROR: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the facility dictionaries and reference coordinates from the file written by
    ''' ExportFacilityTaxiData, then builds the taxi graph from them. It returns False if the file
    ''' is missing, if any exception occurs, or if no graph results. After an exception the
    ''' dictionaries may be only partly filled.
    ''' </summary>
    Private Function LoadFacilityTaxiDataFromJson(pstrICAO As String) As Boolean

        Try

            Dim strFacilityFile = "MSFSFacility_" & pstrICAO.ToUpperInvariant & ".json"
            Dim strFullPath = Path.Combine(Application.StartupPath, "webroot", strFacilityFile)

            If Not File.Exists(strFullPath) Then
                TaxiLog.Info("[FACILITY OFFLINE] File not found: " & strFullPath)
                Return False
            End If

            TaxiLog.Info("[FACILITY OFFLINE] Loading " & strFullPath)

            Dim objRoot = JObject.Parse(File.ReadAllText(strFullPath))

            ' The reference coordinates are restored before the graph build, because node offsets
            ' are measured from them.
            fdblAirportRefLatitude = CDbl(objRoot("referenceLatitude"))
            fdblAirportRefLongitude = CDbl(objRoot("referenceLongitude"))

            ' Clearing first matters because Dictionary.Add throws on a key that already exists. A
            ' file that repeats an index still throws, and the catch below turns that into a False
            ' result.
            fobjFacilityTaxiPoints.Clear()
            fobjFacilityTaxiNames.Clear()
            fobjFacilityTaxiPaths.Clear()
            fobjFacilityTaxiParking.Clear()

            ' Restore Points
            For Each objToken In CType(objRoot("points"), JArray)
                Dim objPointObject = CType(objToken, JObject)
                Dim objData As New TaxiPointFacilityData
                objData.Type = CUInt(objPointObject("type"))
                objData.Orientation = CUInt(objPointObject("orientation"))
                objData.BiasX = CSng(objPointObject("biasX"))
                objData.BiasZ = CSng(objPointObject("biasZ"))
                ' Each key comes from the stored "index" rather than the array position, so gaps
                ' in the numbering are kept.
                fobjFacilityTaxiPoints.Add(CInt(objPointObject("index")), objData)
            Next

            ' Restore Names
            For Each objToken In CType(objRoot("names"), JArray)
                Dim objNameObject = CType(objToken, JObject)
                Dim objData As New TaxiNameFacilityData
                objData.Name = CStr(objNameObject("name"))
                fobjFacilityTaxiNames.Add(CInt(objNameObject("index")), objData)
            Next

            ' Restore Paths
            For Each objToken In CType(objRoot("paths"), JArray)
                Dim objPathObject = CType(objToken, JObject)
                Dim objData As New TaxiPathFacilityData
                objData.Type = CUInt(objPathObject("type"))
                objData.Width = CSng(objPathObject("width"))
                objData.Start = CUInt(objPathObject("start"))
                objData.End = CUInt(objPathObject("end"))
                objData.NameIndex = CUInt(objPathObject("nameIndex"))
                fobjFacilityTaxiPaths.Add(CInt(objPathObject("index")), objData)
            Next

            ' Restore Parking
            For Each objToken In CType(objRoot("parking"), JArray)
                Dim objParkingObject = CType(objToken, JObject)
                Dim objData As New TaxiParkingFacilityData
                objData.Type = CUInt(objParkingObject("type"))
                objData.TaxiPointType = CUInt(objParkingObject("taxiPointType"))
                objData.Name = CUInt(objParkingObject("name"))
                objData.Suffix = CUInt(objParkingObject("suffix"))
                objData.Number = CUInt(objParkingObject("number"))
                objData.Orientation = CUInt(objParkingObject("orientation"))
                objData.Heading = CSng(objParkingObject("heading"))
                objData.Radius = CSng(objParkingObject("radius"))
                objData.BiasX = CSng(objParkingObject("biasX"))
                objData.BiasZ = CSng(objParkingObject("biasZ"))
                fobjFacilityTaxiParking.Add(CInt(objParkingObject("index")), objData)
            Next

            ' Restore Runways
            fobjFacilityRunways.Clear()

            ' The runways array is optional. If it is missing, the runways dictionary stays empty
            ' and the load still goes ahead.
            Dim objRunways = objRoot("runways")
            If objRunways IsNot Nothing Then
                For Each objToken In CType(objRunways, JArray)
                    Dim objRWY = CType(objToken, JObject)
                    Dim objData As New RunwayFacilityData
                    objData.Latitude = CDbl(objRWY("latitude"))
                    objData.Longitude = CDbl(objRWY("longitude"))
                    objData.Heading = CSng(objRWY("heading"))
                    objData.Length = CSng(objRWY("length"))
                    objData.Width = CSng(objRWY("width"))
                    objData.PrimaryNumber = CInt(objRWY("primaryNumber"))
                    objData.PrimaryDesignator = CInt(objRWY("primaryDesignator"))
                    objData.SecondaryNumber = CInt(objRWY("secondaryNumber"))
                    objData.SecondaryDesignator = CInt(objRWY("secondaryDesignator"))
                    fobjFacilityRunways.Add(CInt(objRWY("index")), objData)
                Next
            End If

            For Each objRunway In fobjFacilityRunways
                TaxiLog.Info(
                                "[FACILITY RUNWAY] " &
                                "Index=" & objRunway.Key &
                                " | Primary=" & objRunway.Value.PrimaryNumber &
                                " | Secondary=" & objRunway.Value.SecondaryNumber &
                                " | Heading=" & objRunway.Value.Heading.ToString("F1") &
                                " | Length=" & objRunway.Value.Length.ToString("F1") &
                                " | Width=" & objRunway.Value.Width.ToString("F1") &
                                " | Lat=" & objRunway.Value.Latitude.ToString("F6") &
                                " | Lon=" & objRunway.Value.Longitude.ToString("F6") &
                                " | PrimaryDesignator=" & objRunway.Value.PrimaryDesignator &
                                " | SecondaryDesignator=" & objRunway.Value.SecondaryDesignator
                            )
            Next

            TaxiLog.Info("[FACILITY CACHE] " & pstrICAO.ToUpperInvariant & " loaded successfully. | " &
            "Points=" & fobjFacilityTaxiPoints.Count.ToString & " | " &
            "Names=" & fobjFacilityTaxiNames.Count.ToString & " | " &
            "Paths=" & fobjFacilityTaxiPaths.Count.ToString & " | " &
            "Parking=" & fobjFacilityTaxiParking.Count.ToString & " | " &
            "Runways=" & fobjFacilityRunways.Count.ToString
            )

            ' Must come after all dictionaries are filled. Success is judged only by whether the
            ' graph field is set afterwards.
            BuildMSFSFacilityTaxiGraph()

            If fobjMSFSFacilityTaxiGraph Is Nothing Then
                TaxiLog.Info("[FACILITY OFFLINE] Graph build failed.")
                Return False
            End If

            TaxiLog.Info("[FACILITY OFFLINE] Graph ready. Nodes=" & fobjMSFSFacilityTaxiGraph.Nodes.Count.ToString)

            Return True
        Catch ex As Exception
            TaxiLog.Info("[FACILITY OFFLINE] ERROR: " & ex.ToString())
            Return False
        End Try
    End Function

End Class
