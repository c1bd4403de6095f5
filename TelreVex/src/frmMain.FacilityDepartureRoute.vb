' Builds the ground route from the aircraft's parking spot to the departure runway's holding
' point, as an ordered list of taxi graph nodes. It reloads the airport taxi graph only when the
' cached airport differs, then picks a start node from the live aircraft position or the stored
' gate name. It walks the cleared taxiways in order, handles an optional runway crossing, and then
' either follows an explicit holding point or searches for a runway holding candidate. The
' finished node list is written to a GeoJSON file and returned. Every failure path logs a reason
' and returns Nothing instead of throwing.
Imports System.Reflection
Imports TelreVex.LVCCommon
Imports Microsoft.FlightSimulator.SimConnect
Imports NAudio.Wave
Imports System.IO
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ProgressBar
Imports Newtonsoft.Json.Linq
Imports System.Drawing

Partial Public Class frmMain
    Inherits Form


    ''' <summary>
    ''' Returns the full node list, or Nothing when any step fails. Each stage starts from
    ''' larrSelectedStartNode, and that node moves to the end of every accepted segment. The
    ''' crossing runway and taxiway are optional, but they only take effect when both are set and
    ''' the taxiway also appears in the cleared list. lstrHoldingPoint is optional too; when it is
    ''' blank, a holding node near the departure runway is searched for instead.
    ''' </summary>
    Public Function BuildMSFSFacilityDepartureRoute(
    lstrDepartureRunway As String,
    lstrTaxiways As List(Of String),
    lstrCrossingRunway As String,
    lstrCrossingTaxiway As String,
    lstrHoldingPoint As String
) As List(Of MSFSFacilityTaxiGraph.Node)

        ' The outer Try turns any exception into a logged error and a Nothing result, so callers
        ' never see an exception from this method. For example, a clearance list made only of
        ' blank entries fails later when the last taxiway is indexed, and that failure ends here.
        Try

            TaxiLog.Info(
            "[FACILITY DEPARTURE] ROUTE START | RWY=" & lstrDepartureRunway &
            " | Taxiways=" &
            If(lstrTaxiways Is Nothing,
               "---",
               String.Join(",",
                           lstrTaxiways
               )
            )
        )


            ' A null or empty list stops the method here. A list that holds only blank strings
            ' passes this check and is emptied by the filter below.
            If lstrTaxiways Is Nothing OrElse lstrTaxiways.Count = 0 Then

                modFunction.WriteLog(
                "[FACILITY ROUTE] No taxiways supplied."
            )

                Return Nothing

            End If


            ' Blank entries are dropped, and every name is trimmed and upper-cased. Later
            ' comparisons, such as finding the crossing taxiway, depend on this normalised form.
            Dim lstrClearanceTaxiways As List(Of String) =
            lstrTaxiways _
                .Where(Function(t) Not String.IsNullOrWhiteSpace(t)) _
                .Select(Function(t) t.Trim.ToUpperInvariant()) _
                .ToList()


            ' A null global ICAO is treated as an empty string, so Trim cannot throw on it.
            Dim lstrDepartureICAO As String =
            If(
                modFunction.gstrSimBriefDepartureICAO,
                ""
            ). _
            Trim().ToUpperInvariant()


            If String.IsNullOrWhiteSpace(lstrDepartureICAO) Then

                TaxiLog.Info("[FACILITY DEPARTURE] Departure ICAO missing.")

                Return Nothing

            End If


            ' The taxi graph is cached per airport. It is reloaded only when no graph exists yet
            ' or the cached ICAO differs, and the ICAO comparison ignores case.
            If fobjMSFSFacilityTaxiGraph Is Nothing _
            OrElse
            Not String.Equals(
            fstrFacilityICAO,
            lstrDepartureICAO,
            StringComparison.OrdinalIgnoreCase
        ) Then

                TaxiLog.Info(
                "[FACILITY DEPARTURE] Loading Facility data: " & lstrDepartureICAO
            )
                ' When the load fails, fstrFacilityICAO keeps its old value. Because it is updated
                ' only after a successful load, a failed airport is retried on the next call.
                If LoadFacilityTaxiDataFromJson(lstrDepartureICAO) = False Then

                    TaxiLog.Info(
                    "[FACILITY DEPARTURE] Facility JSON not available: " & lstrDepartureICAO
                )

                    Return Nothing

                End If
                fstrFacilityICAO = lstrDepartureICAO
            End If


            ' The converter is built after the load step from the airport reference fields. It
            ' turns runway latitude and longitude into X/Z values, which are then passed together
            ' with node BiasX/BiasZ coordinates to the graph searches.
            Dim lobjConverter As New BeyondATCGeoConverter(
            fdblAirportRefLatitude,
            fdblAirportRefLongitude
        )


            ' The departure runway has to exist in the facility data. Its position is used further
            ' down, when searching for a holding node near the runway.
            Dim larrDepartureRunway As RunwayFacilityData? =
            FindFacilityRunwayByNumber(lstrDepartureRunway)

            If Not larrDepartureRunway.HasValue Then

                TaxiLog.Info(
                "[FACILITY DEPARTURE] Runway " &
                lstrDepartureRunway &
                " not found in Facility data."
            )

                Return Nothing

            End If


            '------------------------------------------------------------
            ' AKTUELLE LIVE-POSITION DES FLUGZEUGS
            ' Wichtig für ACARS-Start: FSX kann vom letzten Gate abfahren.
            '------------------------------------------------------------
            Dim larrCurrentFacilityParking As MSFSFacilityTaxiGraph.ParkingInfo = Nothing

            ' When a valid live position is known, the nearest parking spot is searched for,
            ' passing 30 as the search limit. Without a valid position, this step is skipped and
            ' the gate-name fallback below is used.
            If fbolAircraftFacilityPositionValid Then

                larrCurrentFacilityParking =
                fobjMSFSFacilityTaxiGraph.FindNearestParking(
                    fdblAircraftFacilityX,
                    fdblAircraftFacilityZ,
                    30
                )

                If larrCurrentFacilityParking Is Nothing Then

                    TaxiLog.Info(
                    "[FACILITY LIVE START] No parking within 100 m."
                )

                End If

            End If


            ' The fallback looks up the parking spot by the stored gate display name. It runs only
            ' when the live search found nothing or was skipped.
            If larrCurrentFacilityParking Is Nothing Then

                If Not String.IsNullOrWhiteSpace(modFunction.gstrCurrentFacilityGate) Then

                    TaxiLog.Info(
                    "[FACILITY GATE FALLBACK] Searching Gate=" &
                    modFunction.gstrCurrentFacilityGate
                )

                    larrCurrentFacilityParking =
                    fobjMSFSFacilityTaxiGraph.FindParkingByDisplayName(
                        modFunction.gstrCurrentFacilityGate
                    )

                End If

            End If


            ' With neither a live match nor a gate match there is no starting point at all. The
            ' log records the gate, the validity flag and the coordinates to help trace why.
            If larrCurrentFacilityParking Is Nothing Then

                TaxiLog.Info(
                "[FACILITY START] No parking found. " &
                "| Gate=" & modFunction.gstrCurrentFacilityGate &
                " | PositionValid=" & fbolAircraftFacilityPositionValid.ToString() &
                " | X=" & fdblAircraftFacilityX.ToString("F2") &
                " | Z=" & fdblAircraftFacilityZ.ToString("F2")
            )

                Return Nothing

            End If


            ' A negative TaxiPointIndex means the parking spot has no link into the taxi graph, so
            ' no route can start from it.
            If larrCurrentFacilityParking.TaxiPointIndex < 0 Then

                TaxiLog.Info(
                    "[FACILITY LIVE START] Parking " &
                    larrCurrentFacilityParking.DisplayName &
                    " has no taxi connector."
                )

                Return Nothing

            End If


            '------------------------------------------------------------
            ' START-NODE DEFINIEREN
            ' Ab hier wird nur noch die aktuelle SimConnect-Position verwendet.
            ' Es wird kein "Last OnGround Parking / GroundStart" verwendet.
            '------------------------------------------------------------
            Dim larrSelectedStartNode As MSFSFacilityTaxiGraph.Node = Nothing

            ' The parking's taxi point index is resolved to an actual graph node. That node
            ' becomes the first node of the route and the starting point of the first search.
            If fobjMSFSFacilityTaxiGraph.Nodes.TryGetValue(
            larrCurrentFacilityParking.TaxiPointIndex,
            larrSelectedStartNode
        ) = False Then

                TaxiLog.Info(
                "[FACILITY LIVE START] Parking TaxiPoint " &
                larrCurrentFacilityParking.TaxiPointIndex.ToString() &
                " not found in graph. Parking connector must be checked."
            )

                Return Nothing

            End If


            ' The snap distance stays 0 when the start came from the gate fallback. Example: BiasX
            ' 10 and aircraft X 7 give a difference of 3, and BiasZ 20 and aircraft Z 16 give 4,
            ' so the distance is sqrt(9 + 16) = 5 m.
            Dim ldblStartToParkingDistance As Double = 0

            If fbolAircraftFacilityPositionValid Then

                Dim ldblDiffX As Double =
                larrCurrentFacilityParking.BiasX - fdblAircraftFacilityX

                Dim ldblDiffZ As Double =
                larrCurrentFacilityParking.BiasZ - fdblAircraftFacilityZ

                ldblStartToParkingDistance =
                Math.Sqrt(
                    ldblDiffX * ldblDiffX +
                    ldblDiffZ * ldblDiffZ
                )

            End If

            TaxiLog.Info(
            "[FACILITY LIVE START] Gate=" &
            larrCurrentFacilityParking.DisplayName &
            " | ParkingIndex=" & larrCurrentFacilityParking.ParkingIndex.ToString() &
            " | ParkingTaxiPoint=" & larrCurrentFacilityParking.TaxiPointIndex.ToString() &
            " | StartTaxiPoint=" &
            If(larrSelectedStartNode Is Nothing, "---", larrSelectedStartNode.Index.ToString()) &
            " | Distance=" & ldblStartToParkingDistance.ToString("F2") & " m"
        )


            '------------------------------------------------------------
            ' DEPARTURE ROUTE BAUEN
            '------------------------------------------------------------
            Dim lobjFinalRoute As New List(Of MSFSFacilityTaxiGraph.Node)

            ' The route always starts with the parking connector node. Every later segment is
            ' appended after it.
            lobjFinalRoute.Add(larrSelectedStartNode)

            ' This running total is raised by the pre-crossing segments, the crossing-hold segment
            ' and the final holding segments. It is logged at the end, together with the snap
            ' distance.
            Dim ldblTotalRouteMetres As Double = 0

            ' FindIndex compares exactly against the trimmed, upper-cased list. The crossing
            ' taxiway must already be in that form, or its index is -1 and no crossing is used.
            Dim lintCrossingTaxiwayIndex As Integer =
            lstrClearanceTaxiways.FindIndex(
                Function(t) t = lstrCrossingTaxiway
            )


            ' A crossing needs a runway name, a taxiway name, and that taxiway present in the
            ' clearance. If any of the three is missing, the crossing is ignored and the whole
            ' clearance is routed in one pass.
            Dim lbolHasCrossing As Boolean =
            Not String.IsNullOrWhiteSpace(lstrCrossingRunway) _
            AndAlso Not String.IsNullOrWhiteSpace(lstrCrossingTaxiway) _
            AndAlso Not lintCrossingTaxiwayIndex < 0


            If lbolHasCrossing Then

                TaxiLog.Info(
                "[FACILITY ROUTE] Runway crossing detected: " &
                "RWY=" & lstrCrossingRunway &
                " | Taxiway=" & lstrCrossingTaxiway
            )

            Else

                TaxiLog.Info(
                "[FACILITY ROUTE] No runway crossing in clearance."
            )

            End If


            Dim lstrBeforeCrossingTaxiways As List(Of String)
            Dim lstrAfterCrossingTaxiways As List(Of String)

            ' The clearance is split just after the crossing taxiway. Example: A,B,C,D with
            ' crossing taxiway B (index 1) gives Take(2) = A,B before the crossing and Skip(2) =
            ' C,D after it.
            If lbolHasCrossing Then

                lstrBeforeCrossingTaxiways =
                lstrClearanceTaxiways _
                    .Take(lintCrossingTaxiwayIndex + 1) _
                    .ToList()

                lstrAfterCrossingTaxiways =
                lstrClearanceTaxiways _
                    .Skip(lintCrossingTaxiwayIndex + 1) _
                    .ToList()

            Else

                ' Without a crossing, every cleared taxiway is routed before the crossing stage
                ' and none after it. ToList makes a separate copy of the list.
                lstrBeforeCrossingTaxiways =
                lstrClearanceTaxiways.ToList()

                lstrAfterCrossingTaxiways =
                New List(Of String)()

            End If


            ' An empty current taxiway means no taxiway has been joined yet. The logs print it as
            ' START, and it is passed as is to the first route search.
            Dim lstrCurrentTaxiway As String = ""

            For Each lstrTargetTaxiway In lstrBeforeCrossingTaxiways

                ' If the current node already lies on the target taxiway, no movement is needed.
                ' Only the current taxiway name changes, so the next search continues along that
                ' taxiway from the same node.
                If fobjMSFSFacilityTaxiGraph.NodeTouchesTaxiway(
                larrSelectedStartNode,
                lstrTargetTaxiway
            ) Then

                    TaxiLog.Info(
                    "[FACILITY CLEARANCE] Already on " &
                    lstrTargetTaxiway
                )

                    lstrCurrentTaxiway =
                    lstrTargetTaxiway

                Else

                    TaxiLog.Info(
                    "[FACILITY CLEARANCE] " &
                    If(String.IsNullOrWhiteSpace(lstrCurrentTaxiway), "START", lstrCurrentTaxiway) &
                    " -> " &
                    lstrTargetTaxiway
                )

                    ' The graph searches from the current node, leaving along the current taxiway,
                    ' until it reaches the target taxiway. The last argument is Nothing.
                    Dim lobjRouteToTargetTaxiway =
                    fobjMSFSFacilityTaxiGraph.FindRouteToTaxiwayDeparture(
                        larrSelectedStartNode,
                        lstrCurrentTaxiway,
                        lstrTargetTaxiway,
                        Nothing
                    )

                    ' A result with fewer than two nodes has no movement in it, so it counts as a
                    ' failure. One unreachable taxiway ends the whole route.
                    If lobjRouteToTargetTaxiway Is Nothing _
                    OrElse lobjRouteToTargetTaxiway.Count < 2 Then

                        TaxiLog.Info(
                        "[FACILITY CLEARANCE] " &
                        If(String.IsNullOrWhiteSpace(lstrCurrentTaxiway), "START", lstrCurrentTaxiway) &
                        " -> " &
                        lstrTargetTaxiway &
                        " FAILED."
                    )

                        Return Nothing

                    End If


                    Dim ldblRouteMetres =
                    GetFacilityRouteLength(
                        lobjRouteToTargetTaxiway
                    )


                    ldblTotalRouteMetres += ldblRouteMetres


                    TaxiLog.Info(
                    "[FACILITY CLEARANCE] " &
                    If(String.IsNullOrWhiteSpace(lstrCurrentTaxiway), "START", lstrCurrentTaxiway) &
                    " -> " &
                    lstrTargetTaxiway &
                    " | Nodes=" & lobjRouteToTargetTaxiway.Count.ToString() &
                    " | Metres=" & ldblRouteMetres.ToString("F1") &
                    " | Target=" & lobjRouteToTargetTaxiway(
                lobjRouteToTargetTaxiway.Count - 1
            ).Index.ToString()
                )

                    ' The segment is joined to the route being built, and its length has already
                    ' been added to the total. The segment's last node then becomes the start of
                    ' the next search.
                    AppendFacilityRoute(
                    lobjFinalRoute,
                    lobjRouteToTargetTaxiway
                )


                    larrSelectedStartNode =
                    lobjRouteToTargetTaxiway(
                        lobjRouteToTargetTaxiway.Count - 1
                    )


                    lstrCurrentTaxiway =
                    lstrTargetTaxiway

                End If

            Next

            ' This block is for logging only. When a crossing is used and the route has at least
            ' one move, the crossing runway is looked up and the route is checked against it for
            ' diagnostics.
            If lbolHasCrossing AndAlso lobjFinalRoute.Count >= 2 Then

                Dim larrCrossingRunwayDebug As RunwayFacilityData? =
                FindFacilityRunwayByNumber(
                    lstrCrossingRunway
                )

                If larrCrossingRunwayDebug.HasValue Then

                    TaxiLog.Info(
                    "[FACILITY PRE-CROSSING CHECK] " &
                    "Runway=" & lstrCrossingRunway &
                    " | RouteNodes=" & lobjFinalRoute.Count.ToString()
                )

                    DebugFacilityRunwayCrossing(
                    lobjFinalRoute,
                    larrCrossingRunwayDebug.Value
                )

                End If

            End If

            ' The last cleared taxiway is taken as the taxiway that leads to the departure runway.
            ' This throws when the filtered clearance is empty, and the outer Catch then returns
            ' Nothing.
            Dim lstrDepartureTaxiway As String =
            lstrClearanceTaxiways(
                lstrClearanceTaxiways.Count - 1
            )

            ' The departure runway position is converted to X/Z so the holding search can measure
            ' distances to nodes on the departure taxiway.
            Dim larrDepartureRunwayBias =
            lobjConverter.LatLonToBias(
                larrDepartureRunway.Value.Latitude,
                larrDepartureRunway.Value.Longitude
            )

            ' This search result is only logged. The final holding node is chosen further down by
            ' other searches.
            Dim larrDepartureRunwayHoldingNodeDebug =
            fobjMSFSFacilityTaxiGraph.FindClosestHoldingNodeOnTaxiway(
                lstrDepartureTaxiway,
                larrDepartureRunwayBias.Item1,
                larrDepartureRunwayBias.Item2
            )

            If larrDepartureRunwayHoldingNodeDebug IsNot Nothing Then
                TaxiLog.Info(
        "[FACILITY RWY HOLD DIAG] " &
        "RWY=" & lstrDepartureRunway &
        " | Taxiway=" & lstrDepartureTaxiway &
        " | Node=" & larrDepartureRunwayHoldingNodeDebug.Index.ToString() &
        " | X=" & larrDepartureRunwayHoldingNodeDebug.BiasX.ToString("F1") &
        " | Z=" & larrDepartureRunwayHoldingNodeDebug.BiasZ.ToString("F1")
    )
            Else
                TaxiLog.Info("[FACILITY RWY HOLD DIAG] No candidate found.")
            End If

            Dim lbolDepartureCrossingCompleted As Boolean = False
            Dim lobjPreviousFinalHoldingNode As MSFSFacilityTaxiGraph.Node = Nothing
            Dim lobjFinalHoldingNode As MSFSFacilityTaxiGraph.Node = Nothing

            lbolDepartureCrossingCompleted = False

            ' The route built so far may already pass over the crossing runway. In that case the
            ' separate crossing stage below is skipped. The check needs at least two nodes,
            ' because a single node cannot cross anything.
            If lbolHasCrossing AndAlso lobjFinalRoute.Count >= 2 Then

                Dim larrDepartureCrossingRunwayCheck As RunwayFacilityData? =
        FindFacilityRunwayByNumber(lstrCrossingRunway)

                If larrDepartureCrossingRunwayCheck.HasValue Then

                    lbolDepartureCrossingCompleted =
            IsFacilityDepartureRunwayCrossingCompleted(
                lobjFinalRoute,
                larrDepartureCrossingRunwayCheck.Value
            )

                    TaxiLog.Info(
            "[FACILITY DEPARTURE CROSSING STATUS] " &
            "Runway=" & lstrCrossingRunway &
            " | Completed=" & lbolDepartureCrossingCompleted.ToString()
        )

                End If

            End If

            ' The crossing stage runs only when a crossing was cleared and the route has not yet
            ' passed it. Otherwise the else branch takes the final approach nodes from the route
            ' as it stands.
            If lbolHasCrossing AndAlso Not lbolDepartureCrossingCompleted Then

                Dim larrCrossingRunway As RunwayFacilityData? =
                    FindFacilityRunwayByNumber(
                        lstrCrossingRunway
                    )

                If Not larrCrossingRunway.HasValue Then

                    TaxiLog.Info(
                    "[FACILITY CROSSING] Runway " & lstrCrossingRunway &
                    " not found in Facility data."
                )

                    Return Nothing

                End If


                ' The crossing runway position in X/Z is used both for the crossing-edge test and
                ' for picking the holding node closest to that runway on the crossing taxiway.
                Dim larrCrossingRunwayBias =
                lobjConverter.LatLonToBias(
                    larrCrossingRunway.Value.Latitude,
                    larrCrossingRunway.Value.Longitude
                )


                TaxiLog.Info(
                "[FACILITY CROSSING RWY" & lstrCrossingRunway & "] " &
                "Lat=" & larrCrossingRunway.Value.Latitude.ToString("F10") &
                " | Lon=" & larrCrossingRunway.Value.Longitude.ToString("F10") &
                " | X=" & larrCrossingRunwayBias.Item1.ToString("F1") &
                " | Z=" & larrCrossingRunwayBias.Item2.ToString("F1")
            )
                ' The edge found here is only logged and does not change the route.
                Dim larrRunwayCrossingTestEdge =
    fobjMSFSFacilityTaxiGraph.FindRunwayCrossingOnTaxiway(
        lstrCrossingTaxiway,
        larrCrossingRunwayBias.Item1,
        larrCrossingRunwayBias.Item2,
        larrCrossingRunway.Value.Heading,
        larrCrossingRunway.Value.Length,
        larrCrossingRunway.Value.Width
    )

                If larrRunwayCrossingTestEdge IsNot Nothing Then

                    TaxiLog.Info(
        "[FACILITY CROSSING TEST] " &
        "Edge=" &
        larrRunwayCrossingTestEdge.FromNode.Index &
        " -> " &
        larrRunwayCrossingTestEdge.ToNode.Index
    )

                End If

                ' This is the holding node on the crossing taxiway closest to the crossing runway
                ' position. Without one the crossing cannot be sequenced, so the method gives up.
                Dim larrHoldingPointNode =
                    fobjMSFSFacilityTaxiGraph.FindClosestHoldingNodeOnTaxiway(
                        lstrCrossingTaxiway,
                        larrCrossingRunwayBias.Item1,
                        larrCrossingRunwayBias.Item2
                    )

                If larrHoldingPointNode Is Nothing Then

                    TaxiLog.Info(
                    "[FACILITY HOLD] No holding node found on " &
                    lstrCrossingTaxiway &
                    " for runway " &
                    lstrCrossingRunway &
                    "."
                )

                    Return Nothing

                End If


                TaxiLog.Info(
                "[FACILITY HOLD RWY" & lstrCrossingRunway & "] " &
                "Taxiway=" & lstrCrossingTaxiway &
                " | Node=" & larrHoldingPointNode.Index.ToString() &
                " | X=" & larrHoldingPointNode.BiasX.ToString("F1") &
                " | Z=" & larrHoldingPointNode.BiasZ.ToString("F1")
            )

                ' The route runs from the current node to that holding node, with the crossing
                ' taxiway given as the taxiway to use. A result with fewer than two nodes fails
                ' the whole route.
                Dim lobjCrossingHoldingRoute =
                    fobjMSFSFacilityTaxiGraph.FindRouteToNode(
                        larrSelectedStartNode,
                        larrHoldingPointNode,
                        lstrCrossingTaxiway,
                        Nothing
                    )

                Dim ldblCrossingHoldingLength As Double

                If lobjCrossingHoldingRoute Is Nothing OrElse
lobjCrossingHoldingRoute.Count < 2 Then

                    TaxiLog.Info(
    "[FACILITY CLEARANCE] " &
    lstrCrossingTaxiway &
    " -> HOLD RWY" &
    lstrCrossingRunway &
    " FAILED."
)

                    Return Nothing

                End If

                ldblCrossingHoldingLength =
                GetFacilityRouteLength(
                    lobjCrossingHoldingRoute
                )

                ldblTotalRouteMetres +=
                ldblCrossingHoldingLength

                TaxiLog.Info(
    "[FACILITY CLEARANCE] " &
    lstrCrossingTaxiway &
    " -> HOLD RWY" &
    lstrCrossingRunway &
    " | Nodes=" &
    lobjCrossingHoldingRoute.Count.ToString() &
    " | Metres=" &
    ldblCrossingHoldingLength.ToString("F1") &
    " | Target=" &
    larrHoldingPointNode.Index.ToString()
)

                ' At least three nodes are needed to read the direction of travel. The
                ' third-to-last and second-to-last nodes are passed as previous and current, so
                ' the graph can look for a holding node ahead of them on the crossing taxiway.
                If lobjCrossingHoldingRoute.Count >= 3 Then

                    Dim lobjPreviousCurrentNode As MSFSFacilityTaxiGraph.Node =
    lobjCrossingHoldingRoute(
        lobjCrossingHoldingRoute.Count - 3
    )


                    Dim lobjRouteCurrentNode As MSFSFacilityTaxiGraph.Node =
    lobjCrossingHoldingRoute(
        lobjCrossingHoldingRoute.Count - 2
    )


                    Dim lobjForwardHoldingAfterRunwaySync As MSFSFacilityTaxiGraph.Node =
    fobjMSFSFacilityTaxiGraph.FindForwardHoldingNode(
        lobjPreviousCurrentNode,
        lobjRouteCurrentNode,
        lstrCrossingTaxiway
    )


                    Dim lintOldRunwaySyncHoldingIndex As Integer =
    larrHoldingPointNode.Index


                    TaxiLog.Info(
    "[FACILITY FORWARD HOLD] " &
    "Previous=" &
    lobjPreviousCurrentNode.Index.ToString() &
    " | Current=" &
    lobjRouteCurrentNode.Index.ToString() &
    " | OldHolding=" &
    lintOldRunwaySyncHoldingIndex.ToString() &
    " | NewHolding=" &
    If(lobjForwardHoldingAfterRunwaySync Is Nothing,
       "NONE",
       lobjForwardHoldingAfterRunwaySync.Index.ToString()
    )
)
                    ' When a forward holding node is found, it replaces the route's original last
                    ' node, and later steps start from it. The route length was measured before
                    ' this swap, so the total still reflects the original target.
                    If lobjForwardHoldingAfterRunwaySync IsNot Nothing Then

                        lobjCrossingHoldingRoute.RemoveAt(
        lobjCrossingHoldingRoute.Count - 1
    )


                        lobjCrossingHoldingRoute.Add(
        lobjForwardHoldingAfterRunwaySync
    )


                        larrHoldingPointNode =
        lobjForwardHoldingAfterRunwaySync


                        TaxiLog.Info(
        "[FACILITY HOLD CORRECTED] " &
        "Old=" &
        lintOldRunwaySyncHoldingIndex.ToString() &
        " | New=" &
        larrHoldingPointNode.Index.ToString()
    )

                    End If

                End If


                ' The crossing-hold route is appended. The next search then starts from the
                ' holding node, which may be the corrected one.
                AppendFacilityRoute(
    lobjFinalRoute,
    lobjCrossingHoldingRoute
)


                larrSelectedStartNode =
    larrHoldingPointNode


                ' The crossing taxiway was the last cleared taxiway, so nothing is left to route
                ' after the runway. The method returns Nothing rather than ending at the crossing
                ' hold.
                If lstrAfterCrossingTaxiways.Count = 0 Then

                    TaxiLog.Info(
    "[FACILITY CROSSING] No taxiways after crossing. " &
    "| FinalHolding=" & lstrHoldingPoint &
    " | CrossingHoldingNode=" &
    larrHoldingPointNode.Index.ToString()
)

                    Return Nothing

                End If

                ' After the runway, only the taxiways cleared beyond the crossing may be used. The
                ' set ignores case when matching taxiway names.
                Dim lobjAllowedAfterRunwayCrossingTaxiways As HashSet(Of String) =
    New HashSet(Of String)(
        lstrAfterCrossingTaxiways,
        StringComparer.OrdinalIgnoreCase
    )


                TaxiLog.Info(
    "[FACILITY AFTER CROSSING DEBUG] " &
    "StartNode=" &
    larrHoldingPointNode.Index.ToString() &
    " | FinalTaxiway=" &
    lstrDepartureTaxiway &
    " | AllowedTaxiways=" &
    String.Join(
        ",",
        lobjAllowedAfterRunwayCrossingTaxiways
    )
)

                ' This searches from the crossing holding node to the departure taxiway using only
                ' the allowed taxiways. The False and 500 arguments are passed unchanged to the
                ' graph.
                Dim lobjRunwayCrossingRouteToDepartureTaxiway =
    fobjMSFSFacilityTaxiGraph.FindFacilityClearanceRoute(
        larrHoldingPointNode,
        lstrDepartureTaxiway,
        lobjAllowedAfterRunwayCrossingTaxiways,
        False,
        500
    )
                If lobjRunwayCrossingRouteToDepartureTaxiway IsNot Nothing AndAlso
lobjRunwayCrossingRouteToDepartureTaxiway.Count > 1 Then

                    TaxiLog.Info(
        "[FACILITY AFTER CROSSING] " &
        "Nodes=" &
        String.Join(
            " -> ",
            lobjRunwayCrossingRouteToDepartureTaxiway _
                .Select(Function(n) n.Index)
        )
    )

                    TaxiLog.Info(
        "[FACILITY AFTER CROSSING] " &
        "Metres=" &
        GetFacilityRouteLength(
            lobjRunwayCrossingRouteToDepartureTaxiway
        ).ToString("F1")
    )

                Else

                    TaxiLog.Info(
        "[FACILITY AFTER CROSSING] No route found without foreign taxiways."
    )

                End If


                ' The log above only reports the outcome; this check is the one that rejects a
                ' missing route or a route with fewer than two nodes.
                If lobjRunwayCrossingRouteToDepartureTaxiway Is Nothing OrElse
lobjRunwayCrossingRouteToDepartureTaxiway.Count < 2 Then

                    TaxiLog.Info(
        "[FACILITY AFTER CROSSING] FAILED."
    )

                    Return Nothing

                End If

                AppendFacilityRoute(
    lobjFinalRoute,
    lobjRunwayCrossingRouteToDepartureTaxiway
)


                ' The last two nodes of the after-crossing route give the approach node and the
                ' node before it. Both are used later to search for the runway holding point and
                ' to log the direction of travel.
                lobjFinalHoldingNode =
    lobjRunwayCrossingRouteToDepartureTaxiway(
        lobjRunwayCrossingRouteToDepartureTaxiway.Count - 1
    )


                lobjPreviousFinalHoldingNode =
    lobjRunwayCrossingRouteToDepartureTaxiway(
        lobjRunwayCrossingRouteToDepartureTaxiway.Count - 2
    )

            Else

                ' Here the route must contain at least one movement. If the start node was already
                ' on every cleared taxiway, the route is just the parking node, and the final
                ' approach direction cannot be found.
                If lobjFinalRoute.Count < 2 Then

                    TaxiLog.Info(
                    "[FACILITY DEPARTURE] Not enough route nodes for final holding point."
                )

                    Return Nothing

                End If


                lobjFinalHoldingNode =
                lobjFinalRoute(lobjFinalRoute.Count - 1)


                lobjPreviousFinalHoldingNode =
                lobjFinalRoute(lobjFinalRoute.Count - 2)

            End If


            '------------------------------------------------------------
            ' Explizites Taxiway-Holding aus RouteData
            ' BC_B_S => BC_B_S1.B_S.1
            '------------------------------------------------------------
            Dim lblnExplicitHoldingRouteApplied As Boolean = False

            ' An explicit holding point takes priority over the runway holding search below. When
            ' a route to it is applied, the later search is skipped entirely.
            If Not String.IsNullOrWhiteSpace(lstrHoldingPoint) Then

                Dim larrHoldingTaxiwayNodeIndexes As HashSet(Of Integer) = Nothing

                ' This loop is diagnostic. It logs each node on the holding point's taxiway whose
                ' Type is 2, 4, 5 or 6. The trimmed name is used for this lookup only, while the
                ' search below uses the name as given.
                If fobjMSFSFacilityTaxiGraph.TaxiwayNodes.TryGetValue(
                    lstrHoldingPoint.Trim(),
                    larrHoldingTaxiwayNodeIndexes
                ) Then

                    For Each lintHoldingNodeIndex In larrHoldingTaxiwayNodeIndexes

                        Dim larrHoldingNode As MSFSFacilityTaxiGraph.Node = Nothing

                        If fobjMSFSFacilityTaxiGraph.Nodes.TryGetValue(
            lintHoldingNodeIndex,
            larrHoldingNode
        ) Then

                            If larrHoldingNode.Type = 2 _
                 OrElse larrHoldingNode.Type = 4 _
                 OrElse larrHoldingNode.Type = 5 _
                 OrElse larrHoldingNode.Type = 6 Then

                                TaxiLog.Info(
                    "[FACILITY HOLD CANDIDATE] " &
                    "Taxiway=" & lstrHoldingPoint &
                    " | RWY=" & lstrDepartureRunway &
                    " | Node=" & larrHoldingNode.Index.ToString() &
                    " | Type=" & larrHoldingNode.Type.ToString() &
                    " | BiasX=" & larrHoldingNode.BiasX.ToString("F1") &
                    " | BiasZ=" & larrHoldingNode.BiasZ.ToString("F1")
                )

                            End If

                        End If

                    Next

                End If

                Dim larrExplicitHoldingNode As MSFSFacilityTaxiGraph.Node =
        fobjMSFSFacilityTaxiGraph.FindHoldingNodeForTaxiway(
            lstrHoldingPoint
        )


                If larrExplicitHoldingNode IsNot Nothing Then

                    TaxiLog.Info(
            "[FACILITY EXPLICIT HOLD] " &
            "HoldingPoint=" & lstrHoldingPoint &
            " | RWY=" & lstrDepartureRunway &
            " | Node=" &
            larrExplicitHoldingNode.Index.ToString() &
            " | Type=" &
            larrExplicitHoldingNode.Type.ToString()
        )


                    ' The allowed set is every cleared taxiway plus the holding point's own
                    ' taxiway, so the final leg may turn onto the holding taxiway.
                    Dim lobjAllowedExplicitHoldingTaxiways As HashSet(Of String) =
    New HashSet(Of String)(
        StringComparer.OrdinalIgnoreCase
    )


                    For Each lstrClearanceTaxiway In lstrClearanceTaxiways

                        lobjAllowedExplicitHoldingTaxiways.Add(
        lstrClearanceTaxiway
    )

                    Next


                    lobjAllowedExplicitHoldingTaxiways.Add(
    lstrHoldingPoint
)


                    ' This is the strict search from the approach node to the explicit holding
                    ' node. The fourth argument is False here, and the fallback below repeats the
                    ' search with it set to True. The other arguments are the same in both calls.
                    Dim lobjExplicitHoldingRoute As List(Of MSFSFacilityTaxiGraph.Node) =
    fobjMSFSFacilityTaxiGraph.FindFacilityDepartureRouteToNode(
        lobjFinalHoldingNode,
        larrExplicitHoldingNode,
        lobjAllowedExplicitHoldingTaxiways,
        False,
        5000,
        lstrHoldingPoint,
        False,
        Nothing
    )


                    ' The fallback is tried only when the strict search returned nothing or an
                    ' empty list.
                    If lobjExplicitHoldingRoute Is Nothing OrElse
lobjExplicitHoldingRoute.Count = 0 Then

                        TaxiLog.Info(
        "[FACILITY DEPARTURE HOLD] Strict route failed. Trying connector fallback."
    )


                        lobjExplicitHoldingRoute =
        fobjMSFSFacilityTaxiGraph.FindFacilityDepartureRouteToNode(
            lobjFinalHoldingNode,
            larrExplicitHoldingNode,
            lobjAllowedExplicitHoldingTaxiways,
            True,
            5000,
            lstrHoldingPoint,
            False,
            Nothing
        )

                    End If

ValidateFacilityDepartureHoldingRoute(
    lobjExplicitHoldingRoute,
    lobjFinalHoldingNode,
    larrExplicitHoldingNode,
    lobjAllowedExplicitHoldingTaxiways
)

                    ' This check only counts, for the log, edges on taxiways outside the allowed
                    ' set and their total length. It does not reject the route. Edge taxiway names
                    ' are trimmed and upper-cased before the case-insensitive lookup.
                    If lobjExplicitHoldingRoute IsNot Nothing AndAlso
lobjExplicitHoldingRoute.Count >= 2 Then

                        Dim lobjExplicitHoldingForeignWays As New HashSet(Of String)(
    StringComparer.OrdinalIgnoreCase
)


                        Dim ldblExplicitHoldingForeignWayLength As Double = 0


                        For lintHoldingWayIndex As Integer = 0 To lobjExplicitHoldingRoute.Count - 2

                            Dim lobjHoldingWayEdge As MSFSFacilityTaxiGraph.Edge =
        fobjMSFSFacilityTaxiGraph.FindEdgeBetweenNodes(
            lobjExplicitHoldingRoute(lintHoldingWayIndex),
            lobjExplicitHoldingRoute(lintHoldingWayIndex + 1)
        )


                            ' A pair of nodes with no edge between them is logged and skipped, so
                            ' it adds neither a taxiway name nor any length.
                            If lobjHoldingWayEdge Is Nothing Then

                                TaxiLog.Info(
            "[FACILITY HOLD VALIDATION] Missing edge: " &
            lobjExplicitHoldingRoute(lintHoldingWayIndex).Index.ToString() &
            " -> " &
            lobjExplicitHoldingRoute(lintHoldingWayIndex + 1).Index.ToString()
        )

                                Continue For
                            End If


                            Dim lstrHoldingWay As String =
        If(lobjHoldingWayEdge.Taxiway, "").Trim().ToUpperInvariant()


                            If lstrHoldingWay <> "" AndAlso
       Not lobjAllowedExplicitHoldingTaxiways.Contains(
            lstrHoldingWay
        ) Then

                                lobjExplicitHoldingForeignWays.Add(
            lstrHoldingWay
        )


                                ldblExplicitHoldingForeignWayLength +=
            lobjHoldingWayEdge.Length

                            End If

                        Next


                        TaxiLog.Info(
    "[FACILITY HOLD VALIDATION] ForeignTaxiways=" &
    If(lobjExplicitHoldingForeignWays.Count = 0,
       "(none)",
       String.Join(",", lobjExplicitHoldingForeignWays)
    ) &
    " | ForeignMetres=" &
    ldblExplicitHoldingForeignWayLength.ToString("F1")
)

                    End If


                    ' Unlike the checks above, a single-node route is accepted here. That happens
                    ' when the approach node is already the holding node.
                    If lobjExplicitHoldingRoute IsNot Nothing AndAlso
lobjExplicitHoldingRoute.Count >= 1 Then


                        Dim ldblExplicitHoldingRouteLength As Double =
    GetFacilityRouteLength(
        lobjExplicitHoldingRoute
    )


                        ' The search may end somewhere other than the requested node. The log
                        ' compares the two, and the route is applied either way.
                        Dim lobjActualTargetNode As MSFSFacilityTaxiGraph.Node =
    lobjExplicitHoldingRoute.Last()


                        TaxiLog.Info(
    "[FACILITY HOLD TARGET CHECK] " &
    "Requested=" & larrExplicitHoldingNode.Index.ToString() &
    " | Actual=" & lobjActualTargetNode.Index.ToString() &
    " | RequestedType=" & larrExplicitHoldingNode.Type.ToString() &
    " | ActualType=" & lobjActualTargetNode.Type.ToString() &
    " | ExactMatch=" & (lobjActualTargetNode.Index = larrExplicitHoldingNode.Index).ToString()
)

                        ' Each consecutive pair of nodes is logged with its edge taxiway, path
                        ' type, path index and length, so the chosen holding leg can be traced hop
                        ' by hop.
                        For lintHoldindex As Integer = 1 To lobjExplicitHoldingRoute.Count - 1

                            Dim lobjFromNode As MSFSFacilityTaxiGraph.Node =
    lobjExplicitHoldingRoute(lintHoldindex - 1)

                            Dim lobjToNode As MSFSFacilityTaxiGraph.Node =
    lobjExplicitHoldingRoute(lintHoldindex)

                            Dim lobjHoldingEdge As MSFSFacilityTaxiGraph.Edge =
    fobjMSFSFacilityTaxiGraph.FindEdgeBetweenNodes(
        lobjFromNode,
        lobjToNode
    )

                            If lobjHoldingEdge IsNot Nothing Then
                                TaxiLog.Info(
        "[FACILITY HOLD EDGE] " &
        lobjFromNode.Index.ToString() &
        " -> " &
        lobjToNode.Index.ToString() &
        " | Taxiway=" & lobjHoldingEdge.Taxiway &
        " | PathType=" & lobjHoldingEdge.PathType.ToString() &
        " | PathIndex=" & lobjHoldingEdge.PathIndex.ToString() &
        " | Length=" & lobjHoldingEdge.Length.ToString("F1") & " m"
    )
                            Else
                                TaxiLog.Info(
        "[FACILITY HOLD EDGE] " &
        lobjFromNode.Index.ToString() &
        " -> " &
        lobjToNode.Index.ToString() &
        " | EDGE NOT FOUND"
    )
                            End If

                        Next

                        TaxiLog.Info(
    "[FACILITY EXPLICIT HOLD ROUTE] " &
    "Start=" &
    lobjFinalHoldingNode.Index.ToString() &
    " | Target=" &
    larrExplicitHoldingNode.Index.ToString() &
    " | Nodes=" &
    lobjExplicitHoldingRoute.Count.ToString() &
    " | Metres=" &
    ldblExplicitHoldingRouteLength.ToString("F1") &
    " | Route=" &
    String.Join(
        " -> ",
        lobjExplicitHoldingRoute.Select(
            Function(n) n.Index.ToString()
        )
    )
)

                        ' The holding leg's length is added to the running total. Setting the flag
                        ' skips the runway holding search that follows.
                        AppendFacilityRoute(
    lobjFinalRoute,
    lobjExplicitHoldingRoute
)

                        ldblTotalRouteMetres +=
    ldblExplicitHoldingRouteLength


                        larrSelectedStartNode =
    lobjExplicitHoldingRoute.Last()

                        lblnExplicitHoldingRouteApplied = True


                        TaxiLog.Info(
    "[FACILITY EXPLICIT HOLD ROUTE] Applied. " &
    "CurrentNode=" &
    larrSelectedStartNode.Index.ToString() &
    " | TotalMetres=" &
    ldblTotalRouteMetres.ToString("F1")
)

                    Else

                        TaxiLog.Info(
        "[FACILITY EXPLICIT HOLD ROUTE] No route found. " &
        "Start=" &
        lobjFinalHoldingNode.Index.ToString() &
        " | Target=" &
        larrExplicitHoldingNode.Index.ToString()
    )

                    End If


                Else

                    TaxiLog.Info(
        "[FACILITY EXPLICIT HOLD] No holding node found for " &
        lstrHoldingPoint
    )

                End If

            End If

            If lblnExplicitHoldingRouteApplied Then

                '------------------------------------------------------------
                ' Explizites Taxiway-Holding nicht überschreiben
                ' BC_B_S => Holding-Node wurde bereits aus RouteData erzeugt
                '------------------------------------------------------------

            Else

                ' This loop is diagnostic. It logs every node already in the route whose Type is
                ' 2, 4, 5 or 6, together with its position in the list.
                Dim larrExistingHoldingIndex As Integer = lobjFinalRoute.Count - 1


                For lintHoldingIndex As Integer = 0 To larrExistingHoldingIndex

                    Dim larrHoldingNode As MSFSFacilityTaxiGraph.Node =
                lobjFinalRoute(lintHoldingIndex)

                    If larrHoldingNode.Type = 2 _
               OrElse larrHoldingNode.Type = 4 _
               OrElse larrHoldingNode.Type = 5 _
               OrElse larrHoldingNode.Type = 6 Then

                        TaxiLog.Info(
                    "[FACILITY EXISTING HOLD] " &
                    "| Position=" & lintHoldingIndex.ToString() &
                    " | Node=" & larrHoldingNode.Index.ToString() &
                    " | Type=" & larrHoldingNode.Type.ToString() &
                    " | X=" & larrHoldingNode.BiasX.ToString("F1") &
                    " | Z=" & larrHoldingNode.BiasZ.ToString("F1")
                )

                    End If

                Next

                TaxiLog.Info(
            "[FACILITY FINAL DIRECTION] " &
            "Taxiway=" & lstrDepartureTaxiway &
            " | Previous=" & lobjPreviousFinalHoldingNode.Index.ToString() &
            " | Start=" & lobjFinalHoldingNode.Index.ToString() &
            " | RWY=" & lstrDepartureRunway
        )

                TaxiLog.Info(
            "[FACILITY G DEBUG] Node=" &
            lobjFinalHoldingNode.Index.ToString()
        )


                ' Both loops over the approach node's edges only log them, including the taxiway
                ' and target node type, to explain which branch the holding search may take.
                For Each lobjDebugEdge In lobjFinalHoldingNode.Edges

                    If lobjDebugEdge.ToNode IsNot Nothing Then

                        TaxiLog.Info(
                    "[FACILITY G DEBUG] " &
                    lobjFinalHoldingNode.Index.ToString() &
                    " -> " &
                    lobjDebugEdge.ToNode.Index.ToString() &
                    " | Taxiway=" & lobjDebugEdge.Taxiway &
                    " | PathType=" & lobjDebugEdge.PathType.ToString() &
                    " | TargetType=" & lobjDebugEdge.ToNode.Type.ToString()
                )

                    End If

                Next


                For Each lobjHoldingBranch In lobjFinalHoldingNode.Edges

                    If lobjHoldingBranch.ToNode IsNot Nothing Then

                        TaxiLog.Info(
                "[FACILITY FINAL BRANCH] " &
                "From=" & lobjFinalHoldingNode.Index.ToString() &
                " | To=" & lobjHoldingBranch.ToNode.Index.ToString() &
                " | Taxiway=" & lobjHoldingBranch.Taxiway &
                " | Type=" & lobjHoldingBranch.ToNode.Type.ToString() &
                " | X=" & lobjHoldingBranch.ToNode.BiasX.ToString("F1") &
                " | Z=" & lobjHoldingBranch.ToNode.BiasZ.ToString("F1")
            )

                    End If

                Next

                TaxiLog.Info(
        "[FACILITY FINAL HOLD INPUT] " &
        "| Runway=" & lstrDepartureRunway &
        " | Taxiway=" & lstrDepartureTaxiway &
        " | PreviousNode=" & lobjPreviousFinalHoldingNode.Index &
        " | StartNode=" & lobjFinalHoldingNode.Index &
        " | PreviousType=" & lobjPreviousFinalHoldingNode.Type &
        " | StartType=" & lobjFinalHoldingNode.Type
    )

                ' The holding candidate for the departure runway is looked up from the approach
                ' node. Without one, the method returns Nothing below.
                Dim larrHoldingPointNode As MSFSFacilityTaxiGraph.Node =
            FindDepartureRunwayHoldingCandidate(
                lstrDepartureRunway,
                lobjFinalHoldingNode
            )
                If larrHoldingPointNode IsNot Nothing Then

                    TaxiLog.Info(
        "[FACILITY HOLD TARGET] " &
        "| Runway=" & lstrDepartureRunway &
        " | ApproachNode=" & lobjFinalHoldingNode.Index &
        " | HoldingNode=" & larrHoldingPointNode.Index
    )

                End If

                Dim lobjHoldingConnectionRoute As List(Of MSFSFacilityTaxiGraph.Node)

                Dim lintExistingTaxiwayIndex As Integer = -1

                lobjHoldingConnectionRoute = Nothing

                If larrHoldingPointNode Is Nothing Then

                    TaxiLog.Info(
                "[FACILITY FINAL HOLD] No runway holding candidate."
            )

                    Return Nothing

                End If

                ' This searches backwards from the end of the route for an anchor node that can
                ' reach the holding node without revisiting earlier nodes. The latest anchor that
                ' works wins, which keeps as much of the built route as possible.
                For lintExistingIndex As Integer = lobjFinalRoute.Count - 1 To 0 Step -1

                    Dim larrCandidateAnchorNode As MSFSFacilityTaxiGraph.Node =
    lobjFinalRoute(lintExistingIndex)

                    Dim lobjCandidateRoute As List(Of MSFSFacilityTaxiGraph.Node) =
    fobjMSFSFacilityTaxiGraph.FindFacilityShortestRouteToNode(
        larrCandidateAnchorNode,
        larrHoldingPointNode,
        Nothing
    )

                    If lobjCandidateRoute IsNot Nothing AndAlso
       lobjCandidateRoute.Count >= 2 Then


                        ' Only nodes before the anchor are forbidden. The candidate's first node
                        ' is the anchor itself, so Skip(1) keeps it from counting as a repeat.
                        Dim lobjExistingRouteSet As HashSet(Of Integer) =
           New HashSet(Of Integer)(
               lobjFinalRoute.Take(lintExistingIndex) _
               .Select(Function(n) n.Index)
           )


                        If Not lobjCandidateRoute _
           .Skip(1) _
           .Any(Function(n) lobjExistingRouteSet.Contains(n.Index)) Then

                            lintExistingTaxiwayIndex = lintExistingIndex
                            lobjHoldingConnectionRoute = lobjCandidateRoute

                            Exit For

                        End If

                    End If

                Next

                ' When no anchor leads to the holding node without looping back, the route is
                ' rejected.
                If lintExistingTaxiwayIndex < 0 Then

                    TaxiLog.Info(
                "[FACILITY FINAL HOLD] No valid connection."
            )

                    Return Nothing

                End If

                ' Logging
                TaxiLog.Info(
            "[FACILITY FINAL HOLD] " &
            "| Anchor=" & lobjFinalRoute(lintExistingTaxiwayIndex).Index &
            " | Target=" & larrHoldingPointNode.Index
        )


                ' Everything after the anchor is cut, and its length is removed from the total
                ' first. Example: with 10 nodes and anchor 6, GetRange(6, 4) measures nodes 6 to
                ' 9, and RemoveRange(7, 3) leaves nodes 0 to 6.
                If lintExistingTaxiwayIndex < lobjFinalRoute.Count - 1 Then

                    ldblTotalRouteMetres -=
                GetFacilityRouteLength(
                    lobjFinalRoute.GetRange(
                        lintExistingTaxiwayIndex,
                        lobjFinalRoute.Count - lintExistingTaxiwayIndex
                    )
                )

                    lobjFinalRoute.RemoveRange(
                lintExistingTaxiwayIndex + 1,
                lobjFinalRoute.Count - lintExistingTaxiwayIndex - 1
            )

                End If


                TaxiLog.Info(
            "[FACILITY HOLD TRACE] Nodes=" & lobjHoldingConnectionRoute.Count &
            " | Route=" & String.Join(
                " -> ",
                lobjHoldingConnectionRoute.Select(Function(n) n.Index.ToString())
            ) &
    " | LastType=" &
    (If(lobjHoldingConnectionRoute.Count > 0,
        lobjHoldingConnectionRoute.Last().Type.ToString(), "NONE"))
)


                If lobjHoldingConnectionRoute Is Nothing OrElse
lobjHoldingConnectionRoute.Count < 2 Then

                    TaxiLog.Info(
            "[FACILITY DEPARTURE] No forward holding point found on " &
            lstrDepartureTaxiway &
            " for runway " &
            lstrDepartureRunway &
            "."
        )

                    Return Nothing

                End If


                ' The holding node is the last node of the connection route, and its length is
                ' added to the total.
                Dim lobjHoldingPointNode As MSFSFacilityTaxiGraph.Node =
lobjHoldingConnectionRoute(
    lobjHoldingConnectionRoute.Count - 1
)


                Dim ldblHoldingConnectionLength As Double =
GetFacilityRouteLength(
    lobjHoldingConnectionRoute
)


                ldblTotalRouteMetres +=
ldblHoldingConnectionLength


                TaxiLog.Info(
            "[FACILITY DEPARTURE] " &
            lstrDepartureTaxiway &
            " -> HOLD RWY" &
            lstrDepartureRunway &
            " | Node=" &
            lobjHoldingPointNode.Index.ToString() &
            " | Type=" &
            lobjHoldingPointNode.Type.ToString() &
            " | Orientation=" &
            lobjHoldingPointNode.Orientation.ToString() &
            " | Metres=" &
            ldblHoldingConnectionLength.ToString("F1")
        )

                Dim lintRepeatedHoldingPosition As Integer = -1

                ' After trimming, the last route node is the anchor, so the loop checks every
                ' earlier position. The last match wins, because the loop keeps running after a
                ' match.
                For lintHistoryIndex As Integer = 0 To lobjFinalRoute.Count - 2

                    If lobjFinalRoute(lintHistoryIndex).Index =
   lobjHoldingPointNode.Index Then

                        lintRepeatedHoldingPosition = lintHistoryIndex

                    End If

                Next

                ' If the holding node already appears earlier in the route, everything after that
                ' occurrence is dropped instead of appending the connection. The total is then
                ' recomputed from the whole route plus the snap distance.
                If lintRepeatedHoldingPosition >= 0 Then

                    TaxiLog.Info(
        "[FACILITY HOLD LOOP] Existing holding node=" &
        lobjHoldingPointNode.Index.ToString() &
        " | Position=" &
        lintRepeatedHoldingPosition.ToString() &
        " | Removing repeated route."
    )

                    lobjFinalRoute.RemoveRange(
        lintRepeatedHoldingPosition + 1,
        lobjFinalRoute.Count - lintRepeatedHoldingPosition - 1
    )

                    ldblTotalRouteMetres =
        GetFacilityRouteLength(
            lobjFinalRoute
        ) +
        ldblStartToParkingDistance

                Else

                    AppendFacilityRoute(
        lobjFinalRoute,
        lobjHoldingConnectionRoute
    )

                End If


                ' The holding node becomes the current node that is reported in the final summary
                ' log.
                larrSelectedStartNode =
            lobjHoldingPointNode

            End If

            TaxiLog.Info(
            "[FACILITY ROUTE] ============================="
        )

            TaxiLog.Info(
            "[FACILITY ROUTE] " &
            "Gate=" &
            larrCurrentFacilityParking.DisplayName &
            " | Taxiways=" &
            String.Join(
                " -> ",
                lstrClearanceTaxiways
            ) &
            " | Departure RWY=" &
            lstrDepartureRunway
        )

            TaxiLog.Info(
            "[FACILITY ROUTE] " &
            "CurrentNode=" &
            larrSelectedStartNode.Index.ToString() &
            " | Metres=" &
            ldblTotalRouteMetres.ToString("F1") &
            " | Snap=" &
            ldblStartToParkingDistance.ToString("F1") &
            " m"
        )

            TaxiLog.Info(
            "[FACILITY ROUTE] Nodes: " &
            String.Join(
                " -> ",
                lobjFinalRoute.Select(Function(n) n.Index.ToString())
            )
        )

            TaxiLog.Info(
            "[FACILITY ROUTE] ============================="
        )


            ' The export runs outside the inner Try. An export failure therefore reaches the outer
            ' Catch and discards the route, while a failed file write is only logged.
            Dim lstrGeoJson =
                BeyondATCGeoJsonExporter.ExportFacilityDepartureRouteToGeoJson(
                    lobjFinalRoute,
                    fdblAirportRefLatitude,
                    fdblAirportRefLongitude,
                    larrCurrentFacilityParking.BiasX,
                    larrCurrentFacilityParking.BiasZ
                )

            ' The file name uses the departure ICAO in lower case. If the webroot folder does not
            ' exist, the write error is logged and the complete route is still returned.
            Try

                Dim lstrGeoPath = Path.Combine(Application.StartupPath, "webroot", "airport_taxi_" & gstrSimBriefDepartureICAO.ToLowerInvariant() + ".geojson")

                File.WriteAllText(
                    lstrGeoPath,
                    lstrGeoJson
                )

                TaxiLog.Info(
                    "[FACILITY GEOJSON] Route gespeichert: " &
                    lstrGeoPath
                )

            Catch lobjGeoEx As Exception

                TaxiLog.Info(
                    "[FACILITY GEOJSON] ERROR: " & lobjGeoEx.ToString()
                )

            End Try
            ' The returned route begins at the parking connector node and ends at the chosen
            ' holding node. It may also end at the crossing-route end, or at the explicit holding
            ' leg's last node.
            Return lobjFinalRoute

        Catch ex As Exception

            TaxiLog.Info(
            "[FACILITY FULL ROUTE] ERROR: " & ex.ToString()
        )

            Return Nothing

        End Try

    End Function
End Class
