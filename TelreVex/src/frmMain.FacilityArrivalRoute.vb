' Builds taxi routes over the facility taxi graph held in `fobjMSFSFacilityTaxiGraph`. An arrival
' route runs from the aircraft (or a chosen test node) along a named taxiway sequence to a gate. A
' departure route runs from the gate along the taxiways up to a holding node before a runway
' crossing. Both chain segment searches: each segment's last node becomes the next start, and the
' previous taxiway name is passed into the next search. Both read the form's aircraft position,
' airport reference latitude/longitude and graph fields. Each logs its steps, writes the route as
' GeoJSON under the startup folder's webroot and returns it, or returns Nothing on any failure.
Imports Microsoft.Win32
Imports System.IO
Imports System.Text.Json

Imports System.Diagnostics.Eventing.Reader
Imports System.Net.Http
Imports System.Net.WebSockets
Imports System.Reflection.Emit

Imports System.Runtime.CompilerServices
Imports System.Runtime.Intrinsics.X86
Imports Microsoft.FlightSimulator.SimConnect
Imports SharpDX.XInput

Partial Public Class frmMain
    Inherits Form

#Region "ARRIVAL"

    ''' <summary>
    ''' Returns the ordered node list from the start node to the gate's connector node, or Nothing
    ''' when the graph, taxiways, start node, gate or any segment search fails. A non-negative
    ''' `lintTestStartNode` selects a start node by index so routing can run without a valid
    ''' aircraft position. The crossing runway/taxiway pair only drives logging of a holding node
    ''' and a crossing check. It never changes the returned route.
    ''' </summary>
    Public Function BuildMSFSFacilityArrivalRoute(
    ByVal lstrArrivalICAO As String,
    ByVal lstrGateName As String,
    ByVal lstrTaxiways As List(Of String),
    Optional ByVal lintTestStartNode As Integer = -1,
    Optional ByVal lstrCrossingRunway As String = Nothing,
    Optional ByVal lstrCrossingTaxiway As String = Nothing
) As List(Of MSFSFacilityTaxiGraph.Node)

        ' Any exception thrown inside, including from graph searches, is logged by the outer Catch
        ' and turned into a Nothing result.
        Try

            ' The graph must already be loaded; unlike the departure builder, this method never
            ' loads facility data itself.
            If fobjMSFSFacilityTaxiGraph Is Nothing Then

                TaxiLog.Info("[FACILITY ARRIVAL] Graph not available.")

                Return Nothing

            End If

            If lstrTaxiways Is Nothing OrElse lstrTaxiways.Count = 0 Then

                TaxiLog.Info("[FACILITY ARRIVAL] No taxiways supplied.")

                Return Nothing

            End If

            ' Taxiway names are normalised to trimmed upper case, so later comparisons such as the
            ' "R" check and the graph lookups see " r " and "R" alike.
            Dim lstrFinalTaxiways As New List(Of String)

            For Each lstrTaxiway As String In lstrTaxiways

                ' Blank entries are dropped rather than rejected, so a list like {"A", "", "B"}
                ' routes as A then B.
                If String.IsNullOrWhiteSpace(lstrTaxiway) Then
                    Continue For
                End If

                lstrFinalTaxiways.Add(lstrTaxiway.Trim.ToUpperInvariant)

            Next

            ' A list holding only blank entries ends here with Nothing, and without a log line.
            If lstrFinalTaxiways.Count = 0 Then

                Return Nothing

            End If

            Dim lobjStartNode As MSFSFacilityTaxiGraph.Node = Nothing

            ' Test mode: the start node comes straight from the graph's node dictionary by index,
            ' skipping the aircraft position and distance checks.
            If lintTestStartNode >= 0 Then

                If fobjMSFSFacilityTaxiGraph.Nodes.TryGetValue(lintTestStartNode, lobjStartNode) = False Then

                    TaxiLog.Info("[FACILITY ARRIVAL] Offline start node not found.")

                    Return Nothing

                End If

                TaxiLog.Info(
            "[FACILITY ARRIVAL] Offline start node = " &
            lobjStartNode.Index.ToString
        )

            Else

                ' Live mode depends on the form fields `fbolAircraftFacilityPositionValid` and
                ' `fdblAircraftFacilityX`/`Z` having been set beforehand in the same X/Z frame as
                ' the graph nodes.
                If fbolAircraftFacilityPositionValid = False Then

                    TaxiLog.Info("[FACILITY ARRIVAL] Aircraft position not valid.")

                    Return Nothing

                End If

                lobjStartNode = fobjMSFSFacilityTaxiGraph.FindNearestRoutableNode(
            fdblAircraftFacilityX,
            fdblAircraftFacilityZ
        )

                If lobjStartNode Is Nothing Then
                    Return Nothing
                End If

                ' The distance is recomputed here from the node's BiasX/BiasZ as a plain Euclidean
                ' distance, used both for the debug log and the range check below.
                Dim ldblStartDX As Double =
            lobjStartNode.BiasX - fdblAircraftFacilityX

                Dim ldblStartDZ As Double =
            lobjStartNode.BiasZ - fdblAircraftFacilityZ

                Dim ldblStartDistance As Double =
            Math.Sqrt(
                ldblStartDX * ldblStartDX +
                ldblStartDZ * ldblStartDZ
            )

                TaxiLog.Info(
            "[FACILITY ARRIVAL START DEBUG] " &
            "AircraftX=" & fdblAircraftFacilityX.ToString("F1") &
            " | AircraftZ=" & fdblAircraftFacilityZ.ToString("F1") &
            " | NodeX=" & lobjStartNode.BiasX.ToString("F1") &
            " | NodeZ=" & lobjStartNode.BiasZ.ToString("F1") &
            " | Distance=" & ldblStartDistance.ToString("F1") & " m"
        )

                ' The start is rejected when the nearest routable node is more than 100 (metres,
                ' per the log) away. For example, aircraft at (0,0) and node at (60,80) gives
                ' exactly 100 and is accepted; a node at (60,81) gives about 100.8 and is
                ' rejected.
                If ldblStartDistance > 100 Then
                    TaxiLog.Info("[FACILITY ARRIVAL] Start node too far. Distance=" & ldblStartDistance.ToString("F1") & " m")
                    Return Nothing
                End If

            End If

            ' ==========================================================
            ' PHASE 2B: CROSSING-RUNWAY HOLDING-NODE DETECTION (TEST)
            ' ==========================================================
            If String.IsNullOrWhiteSpace(lstrCrossingRunway) = False AndAlso
            String.IsNullOrWhiteSpace(lstrCrossingTaxiway) = False Then

                ' This block runs only when both crossing runway and crossing taxiway are given. A
                ' missing runway is logged, but arrival routing continues.
                Dim lobjCrossingRunway As RunwayFacilityData? =
                FindFacilityRunwayByNumber(lstrCrossingRunway)

                If lobjCrossingRunway.HasValue Then

                    Dim lrwy As RunwayFacilityData = lobjCrossingRunway.Value

                    ' The reference latitude is converted to radians because Math.Cos expects
                    ' radians when scaling longitude differences to east distance.
                    Dim ldblRefLatitudeRad As Double =
                    fdblAirportRefLatitude * Math.PI / 180.0

                    ' Equirectangular approximation with a 6,371,000 m Earth radius converts the
                    ' runway position into east metres from the airport reference point. For
                    ' example, a 0.001° longitude difference at a reference latitude of 60° gives
                    ' 0.001 × π/180 × 6371000 × cos 60° ≈ 55.6 m.
                    Dim ldblRunwayEastM As Double =
                    (lrwy.Longitude - fdblAirportRefLongitude) *
                    Math.PI / 180.0 *
                    6371000.0 *
                    Math.Cos(ldblRefLatitudeRad)

                    ' North metres need no cosine factor. A 0.001° latitude difference gives about
                    ' 111.2 m.
                    Dim ldblRunwayNorthM As Double =
                    (lrwy.Latitude - fdblAirportRefLatitude) *
                    Math.PI / 180.0 *
                    6371000.0

                    ' The search starts from the initial start node, before any taxiway segment is
                    ' routed. The node it finds is only logged.
                    Dim lobjHoldingNode As MSFSFacilityTaxiGraph.Node =
                    fobjMSFSFacilityTaxiGraph.FindArrivalCrossingHoldingNode(
                        lobjStartNode,
                        lstrCrossingTaxiway,
                        ldblRunwayEastM,
                        ldblRunwayNorthM,
                        lrwy.Heading,
                        lrwy.Length,
                        lrwy.Width
                    )

                    If lobjHoldingNode IsNot Nothing Then

                        TaxiLog.Info(
                        "[FACILITY ARRIVAL CROSSING] " &
                        "Runway=" & lstrCrossingRunway &
                        " | Taxiway=" & lstrCrossingTaxiway &
                        " | Holding Node=" & lobjHoldingNode.Index
                    )

                    Else

                        TaxiLog.Info("[FACILITY ARRIVAL CROSSING] No suitable holding point found.")

                    End If

                Else

                    TaxiLog.Info("[FACILITY ARRIVAL CROSSING] Runway not found: " & lstrCrossingRunway)

                End If

            End If

            ' The gate is looked up by display name, and its `TaxiPointIndex` gives the graph node
            ' where the final segment must end.
            Dim lobjGate As MSFSFacilityTaxiGraph.ParkingInfo = fobjMSFSFacilityTaxiGraph.FindParkingByDisplayName(
        lstrGateName
    )

            If lobjGate Is Nothing Then

                TaxiLog.Info("[FACILITY ARRIVAL] Gate not found: " & lstrGateName)

                Return Nothing

            End If

            Dim lobjGateNode As MSFSFacilityTaxiGraph.Node = Nothing

            If fobjMSFSFacilityTaxiGraph.Nodes.TryGetValue(
            lobjGate.TaxiPointIndex,
            lobjGateNode
        ) = False Then

                TaxiLog.Info("[FACILITY ARRIVAL] Gate connector not found.")

                Return Nothing

            End If

            ' The route is built by appending each segment's nodes to a list that already contains
            ' the start node.
            Dim lobjMSFSFacilityArrivalRoute As New List(Of MSFSFacilityTaxiGraph.Node)

            lobjMSFSFacilityArrivalRoute.Add(lobjStartNode)

            Dim ldblFullArrivalRouteLengthMetres As Double = 0

            ' Holds the last taxiway actually routed or accepted as the start taxiway. It starts
            ' empty, which is what lets the start-taxiway check below fire only before the first
            ' segment.
            Dim lstrPreviousArrivalTaxiway As String = ""

            ' Taxiways are processed strictly in the given order, and each segment's search starts
            ' from where the previous one ended.
            For Each lstrTaxiName As String In lstrFinalTaxiways

                ' ==========================================================
                ' SKIP START TAXIWAY IF AIRCRAFT IS ALREADY ON IT
                ' ==========================================================
                If lobjMSFSFacilityArrivalRoute.Count = 1 AndAlso
       String.IsNullOrWhiteSpace(lstrPreviousArrivalTaxiway) AndAlso
       fobjMSFSFacilityTaxiGraph.NodeTouchesTaxiway(
            lobjStartNode,
            lstrTaxiName
       ) Then
                    TaxiLog.Info(
                "[FACILITY ARRIVAL] Start already on " &
                lstrTaxiName
            )
                    lstrPreviousArrivalTaxiway = lstrTaxiName
                    Continue For
                End If

                ' Consecutive duplicates are skipped case-insensitively. For example, {"A", "A",
                ' "B"} routes A once, then B; a non-adjacent repeat such as A, B, A is routed
                ' again.
                If String.Equals(
           lstrPreviousArrivalTaxiway,
           lstrTaxiName,
           StringComparison.OrdinalIgnoreCase
       ) Then
                    TaxiLog.Info(
                "[FACILITY ARRIVAL] Repeated taxiway skipped: " &
                lstrTaxiName
            )
                    Continue For
                End If

                Dim lobjTaxiwayRoute As List(Of MSFSFacilityTaxiGraph.Node)

                ' When the taxiway is R, each node of a fixed index list that exists in the graph
                ' is logged with all its outgoing edges, their taxiway names and lengths. The
                ' routing itself is unaffected.
                If lstrTaxiName = "R" Then

                    Dim larrRDebugNodes() As Integer = {
                                364,
                                755,
                                661,
                                376
                            }

                    For Each lintRDebugNode As Integer In larrRDebugNodes

                        Dim lobjRDebugNode As MSFSFacilityTaxiGraph.Node = Nothing

                        If fobjMSFSFacilityTaxiGraph.Nodes.TryGetValue(
                            lintRDebugNode,
                            lobjRDebugNode
                        ) Then

                            TaxiLog.Info(
                                "[FACILITY R NODE] " &
                                "Node=" & lintRDebugNode
                            )

                            For Each lobjRDebugEdge As MSFSFacilityTaxiGraph.Edge In lobjRDebugNode.Edges

                                TaxiLog.Info(
                                    "[FACILITY R CONNECTION] " &
                                    lintRDebugNode & " -> " &
                                    lobjRDebugEdge.ToNode.Index &
                                    " | Taxiway=" & lobjRDebugEdge.Taxiway &
                                    " | Length=" &
                                    lobjRDebugEdge.Length.ToString("F1")
                                )

                            Next

                        End If

                    Next

                End If

                ' The previous taxiway name goes into the search along with the current one, so
                ' the search can take into account which taxiway the aircraft arrives from. No
                ' blocked-edge set is passed for arrivals.
                lobjTaxiwayRoute =
            fobjMSFSFacilityTaxiGraph.FindRouteToTaxiwayArrival(
                lobjStartNode,
                lstrPreviousArrivalTaxiway,
                lstrTaxiName,
                Nothing
            )

                ' A segment must contain at least two nodes. A single-node or empty result means
                ' no movement onto the taxiway, and the whole arrival route fails.
                If lobjTaxiwayRoute Is Nothing OrElse lobjTaxiwayRoute.Count < 2 Then

                    TaxiLog.Info(
                "[FACILITY ARRIVAL] Route to " &
                lstrTaxiName &
                " FAILED."
            )

                    Return Nothing

                End If

                ' ==========================================================
                ' ARRIVAL DISTANCE SUMMARY
                ' ==========================================================
                ldblFullArrivalRouteLengthMetres +=
    GetFacilityRouteLength(lobjTaxiwayRoute)

                AppendFacilityRoute(
        lobjMSFSFacilityArrivalRoute,
        lobjTaxiwayRoute
    )

                ' The segment's last node becomes the start for the next taxiway search and, after
                ' the loop, for the gate search.
                lobjStartNode =
            lobjTaxiwayRoute.Last

                ' ==========================================================
                ' BACKTRACK DETECTION
                ' ==========================================================
                Dim lobjRepeatedNodes As List(Of Integer) =
    lobjMSFSFacilityArrivalRoute _
        .GroupBy(Function(n) n.Index) _
        .Where(Function(g) g.Count > 1) _
        .Select(Function(g) g.Key) _
        .ToList

                ' Node indices that appear more than once in the route accumulated so far are only
                ' logged; the route is not altered at this point.
                If lobjRepeatedNodes.Count > 0 Then
                    TaxiLog.Info(
            "[FACILITY ARRIVAL BACKTRACK] Taxiway=" &
            lstrTaxiName &
            " | RepeatedNodes=" &
            String.Join(",", lobjRepeatedNodes)
        )
                End If

                ' The previous taxiway is updated only after a successful segment, so skipped
                ' duplicates and the start-taxiway case keep the right value for the next search.
                lstrPreviousArrivalTaxiway = lstrTaxiName

                TaxiLog.Info(
            "[FACILITY ARRIVAL CLEARANCE] Taxiway=" &
            lstrTaxiName &
            " | Node=" &
            lobjStartNode.Index.ToString
        )

            Next

            ' The final leg goes from the last reached node to the gate connector. It passes the
            ' last taxiway so the search can continue from it.
            Dim lobjFinalRoute As List(Of MSFSFacilityTaxiGraph.Node) =
        fobjMSFSFacilityTaxiGraph.FindRouteToNode(
            lobjStartNode,
            lobjGateNode,
            lstrPreviousArrivalTaxiway,
            Nothing
        )

            ' Unlike taxiway segments, a one-node result is accepted here, which covers the case
            ' where the last node reached is already the gate connector.
            If lobjFinalRoute Is Nothing OrElse
           lobjFinalRoute.Count = 0 Then

                TaxiLog.Info("[FACILITY ARRIVAL] Final gate route FAILED.")

                Return Nothing

            End If

            ' ==========================================================
            ' ARRIVAL DISTANCE SUMMARY
            ' ==========================================================
            ldblFullArrivalRouteLengthMetres +=
    GetFacilityRouteLength(lobjFinalRoute)

            AppendFacilityRoute(
    lobjMSFSFacilityArrivalRoute,
    lobjFinalRoute
)

            ' The node count is captured before loop removal so the log can show how many nodes
            ' the cleanup dropped.
            Dim lintArrivalNodesBeforeCleanup As Integer =
                lobjMSFSFacilityArrivalRoute.Count

            lobjMSFSFacilityArrivalRoute =
                RemoveFacilityArrivalLoops(
                    lobjMSFSFacilityArrivalRoute
                )

            TaxiLog.Info(
                "[FACILITY ARRIVAL LOOP CHECK] " &
                "NodesBefore=" & lintArrivalNodesBeforeCleanup &
                " | NodesAfter=" & lobjMSFSFacilityArrivalRoute.Count
            )

            ' The length is recomputed over the cleaned route and replaces the running sum of
            ' segment lengths, so the logged metres match the nodes actually returned.
            ldblFullArrivalRouteLengthMetres =
                GetFacilityRouteLength(
                    lobjMSFSFacilityArrivalRoute
                )

            TaxiLog.Info(
                "[FACILITY ARRIVAL ROUTE] " &
                "Gate=" & lobjGate.DisplayName &
                " | Taxiways=" &
                String.Join(
                    " -> ",
                    lstrFinalTaxiways
                ) &
                " | Nodes=" &
                lobjMSFSFacilityArrivalRoute.Count.ToString &
                " | Metres=" &
                ldblFullArrivalRouteLengthMetres.ToString("F1")
            )

            DebugFacilityArrivalEdges(
    lobjMSFSFacilityArrivalRoute
)

            ' The crossing check only needs the runway. Unlike the holding-node block above, it
            ' runs even when no crossing taxiway was given.
            If String.IsNullOrWhiteSpace(
    lstrCrossingRunway
) = False Then

                Dim lobjCrossingRunway As RunwayFacilityData? =
        FindFacilityRunwayByNumber(
            lstrCrossingRunway
        )

                If lobjCrossingRunway.HasValue Then

                    DebugFacilityRunwayCrossing(
            lobjMSFSFacilityArrivalRoute,
            lobjCrossingRunway.Value
        )

                End If

            End If

            ' The gate's BiasX/BiasZ and the airport reference coordinates go to the exporter
            ' alongside the nodes, so it can place the route relative to the airport reference
            ' point.
            Dim lstrGeoJson As String =
                BeyondATCGeoJsonExporter.ExportFacilityArrivalRouteToGeoJson(
                    lobjMSFSFacilityArrivalRoute,
                    fdblAirportRefLatitude,
                    fdblAirportRefLongitude,
                    lobjGate.BiasX,
                    lobjGate.BiasZ
                )

            ' Arrival and departure both write airport_taxi_<icao>.geojson, so for the same
            ' airport the latest route replaces the earlier file. If the webroot folder does not
            ' exist, the write error is logged and the computed route is still returned.
            Dim lstrGeoJsonPath As String =
                Path.Combine(
                    Application.StartupPath,
                    "webroot",
                    "airport_taxi_" &
                    lstrArrivalICAO.ToLowerInvariant &
                    ".geojson"
                )

            ' The file write has its own Try, so an I/O failure is logged without falling into the
            ' outer Catch that would discard the route.
            Try
                IO.File.WriteAllText(
    lstrGeoJsonPath,
    lstrGeoJson
)

                TaxiLog.Info(
    "[FACILITY ARRIVAL GEOJSON] Route saved: " &
    lstrGeoJsonPath
)
            Catch lobjGeoEx As Exception
                TaxiLog.Info("[FACILITY ARRIVAL GEOJSON] ERROR: " & lobjGeoEx.ToString())
            End Try

            ' The cleaned route is returned, not the raw appended one.
            Return lobjMSFSFacilityArrivalRoute

        Catch ex As Exception

            ' The full exception text, including the stack trace, is logged before Nothing is
            ' returned.
            TaxiLog.Info(
                "[FACILITY ARRIVAL] ERROR: " &
                ex.ToString
            )

            Return Nothing

        End Try

    End Function

#End Region

#Region "DEPARTURE HOLDING NODE TEST"

    ''' <summary>
    ''' Returns the node list from the gate's connector node to the holding node before the crossing
    ''' runway, or Nothing on any failure. Only the taxiways up to and including the crossing
    ''' taxiway are routed, each segment avoiding edges blocked by the crossing runway. The
    ''' departure runway appears only in the start log, and `lstrHoldingPoint` is not read in the
    ''' method body.
    ''' </summary>
    Public Function BuildMSFSFacilityDepartureHoldingRoute(
    ByVal lstrDepartureRunway As String,
    ByVal lstrTaxiways As List(Of String),
    ByVal lstrCrossingRunway As String,
    ByVal lstrCrossingTaxiway As String,
    ByVal lstrHoldingPoint As String
) As List(Of MSFSFacilityTaxiGraph.Node)

        Try

            TaxiLog.Info(
            "[DEPARTURE HOLD TEST] START | " &
            "DepartureRWY=" & lstrDepartureRunway &
            " | CrossingRWY=" & lstrCrossingRunway
        )

            ' The departure ICAO comes from the shared `modFunction.gstrSimBriefDepartureICAO`
            ' value; a Nothing value becomes an empty string and fails the next check.
            Dim lstrICAO As String =
            If(modFunction.gstrSimBriefDepartureICAO, "").Trim.ToUpperInvariant

            If String.IsNullOrWhiteSpace(lstrICAO) Then

                TaxiLog.Info("[DEPARTURE HOLD TEST] ICAO missing.")

                Return Nothing

            End If

            ' The graph is reloaded whenever none is loaded or it belongs to a different airport
            ' than the departure ICAO. On success, `fstrFacilityICAO` is set so the next call with
            ' the same ICAO reuses the loaded graph.
            If fobjMSFSFacilityTaxiGraph Is Nothing OrElse
           String.Equals(
               fstrFacilityICAO,
               lstrICAO,
               StringComparison.OrdinalIgnoreCase
           ) = False Then

                If LoadFacilityTaxiDataFromJson(lstrICAO) = False Then

                    TaxiLog.Info("[DEPARTURE HOLD TEST] Facility load failed.")

                    Return Nothing

                End If

                fstrFacilityICAO = lstrICAO

            End If

            ' Unlike the arrival builder, crossing runway and crossing taxiway are required here.
            ' An empty taxiway list gets past this check, but then fails the crossing-index lookup
            ' below.
            If String.IsNullOrWhiteSpace(lstrCrossingRunway) OrElse
           String.IsNullOrWhiteSpace(lstrCrossingTaxiway) OrElse
           lstrTaxiways Is Nothing Then

                TaxiLog.Info("[DEPARTURE HOLD TEST] Crossing data missing.")

                Return Nothing

            End If

            ' Blank names are dropped and the rest trimmed and upper-cased, matching the arrival
            ' normalisation.
            Dim lstrFinalTaxiways As List(Of String) =
            lstrTaxiways _
                .Where(Function(t) String.IsNullOrWhiteSpace(t) = False) _
                .Select(Function(t) t.Trim.ToUpperInvariant) _
                .ToList

            ' FindIndex returns the first case-insensitive match. If the crossing taxiway appears
            ' twice, the earlier position decides where routing stops.
            Dim lintCrossingIndex As Integer =
            lstrFinalTaxiways.FindIndex(
                Function(t) String.Equals(
                    t,
                    lstrCrossingTaxiway,
                    StringComparison.OrdinalIgnoreCase
                )
            )

            If lintCrossingIndex < 0 Then

                TaxiLog.Info("[DEPARTURE HOLD TEST] Crossing taxiway missing.")

                Return Nothing

            End If

            ' Taxiways up to and including the crossing taxiway are kept. For example, {"A", "B",
            ' "C"} with crossing taxiway B gives index 1, and Take(2) yields A, B.
            Dim lstrTaxiwaysBeforeCrossing As List(Of String) =
            lstrFinalTaxiways.Take(lintCrossingIndex + 1).ToList

            TaxiLog.Info(
            "[DEPARTURE HOLD TEST] BeforeCrossing=" &
            String.Join(" -> ", lstrTaxiwaysBeforeCrossing)
        )

            Dim lobjCrossingRunway As RunwayFacilityData? =
            FindFacilityRunwayByNumber(lstrCrossingRunway)

            If lobjCrossingRunway.HasValue = False Then

                TaxiLog.Info("[DEPARTURE HOLD TEST] Crossing runway not found.")

                Return Nothing

            End If

            Dim lrwy As RunwayFacilityData =
            lobjCrossingRunway.Value

            ' The same equirectangular conversion as in the arrival builder turns the runway's
            ' latitude/longitude into east and north metres from the airport reference point.
            Dim ldblRefLatitudeRad As Double =
            fdblAirportRefLatitude * Math.PI / 180.0

            Dim ldblRunwayEastM As Double =
            (lrwy.Longitude - fdblAirportRefLongitude) * Math.PI / 180.0 *
            6371000.0 *
            Math.Cos(ldblRefLatitudeRad)

            Dim ldblRunwayNorthM As Double =
            (lrwy.Latitude - fdblAirportRefLatitude) * Math.PI / 180.0 *
            6371000.0

            ' The blocked-edge set is built once from the runway position, heading, length, width
            ' and the fixed argument 12. It is then passed to every taxiway segment search and to
            ' both holding-node route searches.
            Dim lobjBlockedEdges As HashSet(Of String) =
            fobjMSFSFacilityTaxiGraph.BuildRunwayBlockedEdges(
                ldblRunwayEastM,
                ldblRunwayNorthM,
                lrwy.Heading,
                lrwy.Length,
                lrwy.Width,
                12
            )

            TaxiLog.Info(
            "[DEPARTURE HOLD TEST] BlockedEdges=" & lobjBlockedEdges.Count
        )

            Dim lobjGate As MSFSFacilityTaxiGraph.ParkingInfo = Nothing

            ' The gate is preferably the nearest parking found within 30 of the aircraft's
            ' facility position. This only applies when that position is valid.
            If fbolAircraftFacilityPositionValid Then
                lobjGate =
                fobjMSFSFacilityTaxiGraph.FindNearestParking(
                    fdblAircraftFacilityX,
                    fdblAircraftFacilityZ,
                    30
                )
            End If

            ' The named gate in `modFunction.gstrCurrentFacilityGate` is the fallback when no
            ' nearby parking was found or the position was not valid.
            If lobjGate Is Nothing AndAlso
           String.IsNullOrWhiteSpace(
               modFunction.gstrCurrentFacilityGate
           ) = False Then
                lobjGate =
                fobjMSFSFacilityTaxiGraph.FindParkingByDisplayName(
                    modFunction.gstrCurrentFacilityGate
                )
            End If

            If lobjGate Is Nothing Then

                TaxiLog.Info("[DEPARTURE HOLD TEST] Gate not found.")

                Return Nothing

            End If

            Dim lobjStartNode As MSFSFacilityTaxiGraph.Node = Nothing

            ' The departure starts at the gate's connector node, not at the aircraft position.
            If fobjMSFSFacilityTaxiGraph.Nodes.TryGetValue(
                lobjGate.TaxiPointIndex,
                lobjStartNode
            ) = False Then

                TaxiLog.Info("[DEPARTURE HOLD TEST] Gate connector missing.")

                Return Nothing

            End If

            TaxiLog.Info(
            "[DEPARTURE HOLD TEST] Gate=" &
            lobjGate.DisplayName &
            " | StartNode=" &
            lobjStartNode.Index
        )

            Dim lobjMSFSFacilityDepartureRoute As New List(Of MSFSFacilityTaxiGraph.Node)

            ' The first list element stays the gate connector, which the direct test below reads
            ' back through First.
            lobjMSFSFacilityDepartureRoute.Add(lobjStartNode)

            Dim lstrPreviousTaxiway As String = ""

            For Each lstrTaxiName As String In lstrTaxiwaysBeforeCrossing

                ' Here the duplicate check runs before the start-taxiway check. For a first
                ' taxiway this order makes no difference, because the previous name is still
                ' empty.
                If String.Equals(
                lstrPreviousTaxiway,
                lstrTaxiName,
                StringComparison.OrdinalIgnoreCase
            ) Then
                    Continue For
                End If

                ' If the gate connector already touches the first taxiway, no segment is routed
                ' for it. That taxiway just becomes the previous taxiway for the next search.
                If lobjMSFSFacilityDepartureRoute.Count = 1 AndAlso
                String.IsNullOrWhiteSpace(lstrPreviousTaxiway) AndAlso
                fobjMSFSFacilityTaxiGraph.NodeTouchesTaxiway(
                    lobjStartNode,
                    lstrTaxiName
                ) Then

                    lstrPreviousTaxiway = lstrTaxiName
                    Continue For

                End If

                ' The departure segment search receives the runway's blocked edges, so segments
                ' avoid the edges in that set.
                Dim lobjTaxiwayRoute As List(Of MSFSFacilityTaxiGraph.Node) =
                fobjMSFSFacilityTaxiGraph.FindRouteToTaxiwayDeparture(
                    lobjStartNode,
                    lstrPreviousTaxiway,
                    lstrTaxiName,
                    lobjBlockedEdges
                )

                If lobjTaxiwayRoute Is Nothing OrElse
               lobjTaxiwayRoute.Count < 2 Then

                    TaxiLog.Info(
                    "[DEPARTURE HOLD TEST] Route to " &
                    lstrTaxiName &
                    " FAILED."
                )

                    Return Nothing

                End If

                AppendFacilityRoute(
                lobjMSFSFacilityDepartureRoute,
                lobjTaxiwayRoute
            )

                ' The segment end becomes the next search start. The name becomes the previous
                ' taxiway both for the next search and for the holding-node lookup after the loop.
                lobjStartNode = lobjTaxiwayRoute.Last
                lstrPreviousTaxiway = lstrTaxiName

                TaxiLog.Info(
                "[DEPARTURE HOLD TEST] Taxiway=" &
                lstrTaxiName &
                " | Node=" &
                lobjStartNode.Index
            )

            Next

            ' The holding node is searched from the last reached node on the last routed taxiway,
            ' which is normally the crossing taxiway unless it was skipped as the start taxiway.
            Dim lobjHoldingNode As MSFSFacilityTaxiGraph.Node =
            fobjMSFSFacilityTaxiGraph.FindDepartureCrossingHoldingNode(
                lobjStartNode,
                lstrPreviousTaxiway,
                ldblRunwayEastM,
                ldblRunwayNorthM,
                lrwy.Heading,
                lrwy.Length,
                lrwy.Width
            )

            If lobjHoldingNode Is Nothing Then

                TaxiLog.Info("[DEPARTURE HOLD TEST] No holding found.")

                Return Nothing

            End If

            ' ==========================================================
            ' DIRECT TEST: GATE DIRECTLY TO HOLDING NODE (NO TAXIWAYS)
            ' ==========================================================
            Dim lobjDirectTestRoute As List(Of MSFSFacilityTaxiGraph.Node) =
                fobjMSFSFacilityTaxiGraph.FindRouteToNode(
                    lobjMSFSFacilityDepartureRoute.First,
                    lobjHoldingNode,
                    "",
                    lobjBlockedEdges
                )

            ' The direct gate-to-holding route is only logged for comparison. It is searched
            ' without a previous taxiway, and the route that is returned does not use it.
            If lobjDirectTestRoute IsNot Nothing AndAlso
               lobjDirectTestRoute.Count > 1 Then

                TaxiLog.Info(
                    "[DEPARTURE DIRECT TEST] | " &
                    "StartNode=" & lobjDirectTestRoute.First.Index &
                    " | HoldingNode=" & lobjDirectTestRoute.Last.Index &
                    " | Nodes=" & lobjDirectTestRoute.Count &
                    " | Metres=" &
                    GetFacilityRouteLength(lobjDirectTestRoute).ToString("F1")
                )

            Else

                TaxiLog.Info(
                    "[DEPARTURE DIRECT TEST] No route found."
                )

            End If

            ' The real final leg runs from the last reached node to the holding node, keeping the
            ' previous taxiway and the blocked edges.
            Dim lobjHoldingRoute As List(Of MSFSFacilityTaxiGraph.Node) =
            fobjMSFSFacilityTaxiGraph.FindRouteToNode(
                lobjStartNode,
                lobjHoldingNode,
                lstrPreviousTaxiway,
                lobjBlockedEdges
            )

            ' A one-node result is accepted, which covers the case where the last reached node is
            ' itself the holding node.
            If lobjHoldingRoute Is Nothing OrElse
           lobjHoldingRoute.Count = 0 Then

                TaxiLog.Info("[DEPARTURE HOLD TEST] Holding route FAILED.")

                Return Nothing

            End If

            AppendFacilityRoute(
            lobjMSFSFacilityDepartureRoute,
            lobjHoldingRoute
        )

            TaxiLog.Info(
"[DEPARTURE HOLD TEST] SUCCESS | " &
"Gate=" & lobjGate.DisplayName &
" | Taxiways=" &
String.Join(" -> ", lstrTaxiwaysBeforeCrossing) &
" | CrossingRWY=" & lstrCrossingRunway &
" | HoldingNode=" & lobjHoldingNode.Index &
" | Nodes=" & lobjMSFSFacilityDepartureRoute.Count &
" | Metres=" &
GetFacilityRouteLength(
    lobjMSFSFacilityDepartureRoute
).ToString("F1")
)

            ' Every route node is logged with its step number and X/Z position, starting with the
            ' gate connector at step 0.
            For lintStep As Integer = 0 To lobjMSFSFacilityDepartureRoute.Count - 1

                Dim lobjRouteNode As MSFSFacilityTaxiGraph.Node =
        lobjMSFSFacilityDepartureRoute(lintStep)

                TaxiLog.Info(
        "[DEPARTURE ROUTE NODE] " &
        "Step=" & lintStep &
        " | Node=" & lobjRouteNode.Index &
        " | X=" & lobjRouteNode.BiasX.ToString("F1") &
        " | Z=" & lobjRouteNode.BiasZ.ToString("F1")
    )

            Next

            ' Consecutive node pairs are checked from step 1 so each pair has a predecessor. A
            ' route of one node logs no pairs.
            For lintStep As Integer = 1 To lobjMSFSFacilityDepartureRoute.Count - 1

                Dim lobjFromNode As MSFSFacilityTaxiGraph.Node =
        lobjMSFSFacilityDepartureRoute(lintStep - 1)

                Dim lobjToNode As MSFSFacilityTaxiGraph.Node =
        lobjMSFSFacilityDepartureRoute(lintStep)

                ' Edges are matched by node reference (Is), not by index. This works because route
                ' nodes and edge targets come from the same graph instance.
                Dim lobjEdge As MSFSFacilityTaxiGraph.Edge =
                lobjFromNode.Edges.FirstOrDefault(
                    Function(e) e.ToNode Is lobjToNode
                )

                ' A pair with no direct edge between its nodes is skipped without logging.
                If lobjEdge IsNot Nothing Then

                    TaxiLog.Info(
                "[DEPARTURE ROUTE TAXIWAY] | " &
                lobjFromNode.Index &
                " -> " &
                lobjToNode.Index &
                " | Taxiway=" & lobjEdge.Taxiway &
                " | PathType=" & lobjEdge.PathType
            )

                End If

            Next

            Dim lstrGeoJson As String =
            BeyondATCGeoJsonExporter.ExportFacilityDepartureRouteToGeoJson(
                lobjMSFSFacilityDepartureRoute,
                fdblAirportRefLatitude,
                fdblAirportRefLongitude,
                lobjGate.BiasX,
                lobjGate.BiasZ
            )

            ' The path uses the shared ICAO value lower-cased, which is non-null here because of
            ' the earlier check. It is the same file name the arrival builder writes for that
            ' airport.
            Dim lstrGeoJsonPath As String =
            Path.Combine(
                Application.StartupPath,
                "webroot",
                "airport_taxi_" &
                gstrSimBriefDepartureICAO.ToLowerInvariant &
                ".geojson"
            )

            ' As in the arrival builder, a failed write is logged locally so the computed route is
            ' still returned.
            Try
                File.WriteAllText(lstrGeoJsonPath, lstrGeoJson)

                TaxiLog.Info(
            "[DEPARTURE HOLD GEOJSON] Route gespeichert: " &
            lstrGeoJsonPath
        )
            Catch lobjGeoEx As Exception
                TaxiLog.Info("[DEPARTURE HOLD GEOJSON] ERROR: " & lobjGeoEx.ToString())
            End Try

            Return lobjMSFSFacilityDepartureRoute

        Catch ex As Exception

            ' Any unexpected exception is logged in full, and the method returns Nothing instead
            ' of a partial route.
            TaxiLog.Info(
            "[DEPARTURE HOLD TEST] ERROR: " & ex.ToString
        )

            Return Nothing

        End Try

    End Function

#End Region

End Class
