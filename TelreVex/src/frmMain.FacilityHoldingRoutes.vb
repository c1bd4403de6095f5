' Plans a taxi route for an arriving aircraft: it starts from the node nearest the aircraft, or
' from a given test node, follows the cleared taxiways in order, ends at a holding node chosen
' near the runway, and saves the route as GeoJSON. Positions are in a local metre frame: X is east
' and Z is north of the airport reference latitude/longitude. The routines share several form
' fields: the facility taxi graph, the runway dictionary, the airport reference and the aircraft's
' facility position. Runway lookup by designator feeds both the arrival planner and diagnostic
' routines, which compute a runway threshold and log the nodes of types 2, 4, 5 and 6 nearest to
' it. Loop removal and edge logging work on a route list that has already been built.
Imports TelreVex.BeyondATCGeoJsonExporter
Imports TelreVex.MSFSFacilityTaxiGraph

Partial Public Class frmMain
    Inherits Form

#Region "THis is code for MSFS Vehicle Drive - imported data and code"

    ' Position palette exprimée dans le repère XZ local de l'aéroport


    Public Function BuildMSFSFacilityArrivalHoldingRoute(
        lstrArrivalICAO As String,
        lstrRunway As String,
        lstrTaxiways As List(Of String),
        Optional lintTestStartNode As Integer = -1) As List(Of Node)

        ' The outer Try turns any exception into a log line and a Nothing result, so callers see
        ' every failure the same way: as Nothing.
        Try
            ' The graph must already be loaded into the form field before this is called;
            ' otherwise no route is attempted.
            If fobjMSFSFacilityTaxiGraph Is Nothing Then
                TaxiLog.Info("[FACILITY HOLD] Graph not available.")
                Return Nothing
            End If

            If lstrTaxiways Is Nothing OrElse lstrTaxiways.Count = 0 Then
                TaxiLog.Info("[FACILITY HOLD] No taxiways supplied.")
                Return Nothing
            End If

            ' Normalises the clearance by dropping blank entries, trimming, and upper-casing with
            ' the invariant culture. For example, {" a ", "", "B"} becomes {"A", "B"}. Repeated
            ' names are kept here; the loop below skips consecutive repeats.
            Dim lstrTaxiwayClearance =
                lstrTaxiways _
            .Where(Function(t) Not String.IsNullOrWhiteSpace(t)) _
            .Select(Function(t) t.Trim().ToUpperInvariant()) _
            .ToList()

            ' A list holding only blank names leaves nothing to route, so the method returns
            ' Nothing without logging.
            If lstrTaxiwayClearance.Count = 0 Then Return Nothing

            ' ------------------------
            ' Runway facility
            ' ------------------------

            Dim lobjArrivalFacilityRunway = FindFacilityRunwayByNumber(lstrRunway)

            ' The lookup returns a Nullable structure; an unknown or badly formed designator ends
            ' the plan here.
            If Not lobjArrivalFacilityRunway.HasValue Then
                TaxiLog.Info("[FACILITY HOLD] Runway not found: " & lstrRunway)
                Return Nothing
            End If

            Dim lobjRunwayData = lobjArrivalFacilityRunway.Value

            ' Reference latitude in radians, used to shrink longitude degrees to metres at this
            ' latitude.
            Dim r = fdblAirportRefLatitude * Math.PI / 180.0

            ' Equirectangular projection of the runway's latitude/longitude to an east offset in
            ' metres. For example, 0.001° of longitude at 45° latitude gives 0.001 × π/180 ×
            ' 6371000 × 0.7071 ≈ 78.6 m.
            Dim lstrArrivalFacilityBiasX =
                (lobjRunwayData.Longitude - fdblAirportRefLongitude) * Math.PI / 180.0 * 6371000 * Math.Cos(r)

            ' North offset in metres. Here 0.001° of latitude is about 111.2 m.
            Dim lstrArrivalFacilityBiasZ =
                (lobjRunwayData.Latitude - fdblAirportRefLatitude) * Math.PI / 180.0 * 6371000

            ' ------------------------
            ' Runway blocked edges
            ' ------------------------

            Dim lstRunwayBlockedFacilityEdges As HashSet(Of String) =
                 fobjMSFSFacilityTaxiGraph.BuildRunwayBlockedEdges(
                lstrArrivalFacilityBiasX,
                lstrArrivalFacilityBiasZ,
                lobjRunwayData.Heading,
                lobjRunwayData.Length,
                lobjRunwayData.Width,
                12)


            ' The same blocked-edge set is passed to both route searches below, so the whole route
            ' is planned around the same runway exclusion.
            TaxiLog.Info(
                "[FACILITY HOLD] Runway=" &
                lstrRunway &
                " | BlockedEdges=" &
                lstRunwayBlockedFacilityEdges.Count)

            ' ------------------------
            ' Start node
            ' ------------------------

            Dim lobjCurrentNode As Node = Nothing

            ' Test offline
            If lintTestStartNode >= 0 Then

                ' Offline test path: a non-negative index takes the start node straight from the
                ' graph's Nodes dictionary. This skips the aircraft-position check and the 100 m
                ' distance check.
                If Not fobjMSFSFacilityTaxiGraph.Nodes.TryGetValue(lintTestStartNode, lobjCurrentNode) Then

                    TaxiLog.Info("[FACILITY HOLD] Offline start node not found: " & lintTestStartNode)
                    Return Nothing

                End If

                TaxiLog.Info("[FACILITY HOLD] Offline start node=" & lobjCurrentNode.Index)

            Else

                ' Live path: the aircraft's facility X/Z must have been marked valid before it is
                ' used.
                If Not fbolAircraftFacilityPositionValid Then

                    TaxiLog.Info("[FACILITY HOLD] Aircraft position not valid.")
                    Return Nothing

                End If

                ' The graph returns its nearest routable node to the aircraft; Nothing ends the
                ' plan without a log line.
                lobjCurrentNode =
            fobjMSFSFacilityTaxiGraph.FindNearestRoutableNode(
                fdblAircraftFacilityX,
                fdblAircraftFacilityZ)

                If lobjCurrentNode Is Nothing Then Return Nothing

                ' Straight-line distance in the XZ plane between the aircraft and the chosen start
                ' node.
                Dim lstrStartDistanceBiasX = lobjCurrentNode.BiasX - fdblAircraftFacilityX
                Dim lstrStartDistanceBiasZ = lobjCurrentNode.BiasZ - fdblAircraftFacilityZ

                Dim lstStartDistance =
            Math.Sqrt(
                lstrStartDistanceBiasX * lstrStartDistanceBiasX +
                lstrStartDistanceBiasZ * lstrStartDistanceBiasZ)

                ' A start node more than 100 m away is rejected. For example, a node 60 m east and
                ' 90 m north gives √(3600 + 8100) ≈ 108.2 m, so it is refused.
                If lstStartDistance > 100 Then
                    TaxiLog.Info("[FACILITY HOLD] Start node too far.")
                    Return Nothing
                End If

            End If

            ' ------------------------
            ' Final route
            ' ------------------------

            Dim lstrArrivalHoldingRoute As New List(Of Node)
            ' The route begins with the start node; each later segment is merged in through
            ' AppendFacilityRoute.
            lstrArrivalHoldingRoute.Add(lobjCurrentNode)

            ' An empty name means the route is not yet on any cleared taxiway; it is passed as the
            ' taxiway being left in the first segment search.
            Dim lstrCurrentTaxiway = ""

            ' ------------------------
            ' Clearance
            ' ------------------------

            For Each lstrTaxiway In lstrTaxiwayClearance

                ' Skips consecutive repeats, so a clearance of A, A, B routes to A once and then
                ' to B.
                If String.Equals(
            lstrCurrentTaxiway,
            lstrTaxiway,
            StringComparison.OrdinalIgnoreCase) Then

                    Continue For

                End If

                ' ------------------------------------------------
                ' Départ déjà sur la première taxiway clearance
                ' ------------------------------------------------
                If lstrArrivalHoldingRoute.Count = 1 AndAlso
   String.IsNullOrWhiteSpace(lstrCurrentTaxiway) AndAlso
   fobjMSFSFacilityTaxiGraph.NodeTouchesTaxiway(lobjCurrentNode, lstrTaxiway) Then

                    ' Applies only to the first taxiway while the route still holds just the start
                    ' node. If that node already touches the taxiway, no segment is searched and
                    ' the taxiway simply becomes current.
                    TaxiLog.Info("[FACILITY HOLD] Start already on " & lstrTaxiway)

                    lstrCurrentTaxiway = lstrTaxiway

                    Continue For

                End If

                ' Searches from the current node, leaving the current taxiway, to reach the next
                ' cleared taxiway without using the blocked runway edges.
                Dim routeToClearedTaxiway =
            fobjMSFSFacilityTaxiGraph.FindRouteToTaxiwayArrival(
                lobjCurrentNode,
                lstrCurrentTaxiway,
                lstrTaxiway,
                lstRunwayBlockedFacilityEdges)

                ' A segment with fewer than two nodes means no movement, so it counts as failure.
                ' The whole plan is dropped, and no partial route is returned.
                If routeToClearedTaxiway Is Nothing OrElse
                routeToClearedTaxiway.Count < 2 Then

                    TaxiLog.Info("[FACILITY HOLD] Route to " & lstrTaxiway & " FAILED.")
                    Return Nothing

                End If

                Call AppendFacilityRoute(lstrArrivalHoldingRoute, routeToClearedTaxiway)

                ' The segment's last node becomes the start of the next search, so the segments
                ' chain end to end.
                lobjCurrentNode = routeToClearedTaxiway.Last()
                lstrCurrentTaxiway = lstrTaxiway

                TaxiLog.Info(
    "[FACILITY HOLD CLEARANCE] Taxiway=" & lstrTaxiway &
    " | Node=" & lobjCurrentNode.Index)

            Next

            ' ------------------------
            ' Holding
            ' ------------------------

            Dim objArrivalHoldingNode =
    fobjMSFSFacilityTaxiGraph.FindArrivalCrossingHoldingNode(
        lobjCurrentNode,
        lstrCurrentTaxiway,
        lstrArrivalFacilityBiasX,
        lstrArrivalFacilityBiasZ,
        lobjRunwayData.Heading,
        lobjRunwayData.Length,
        lobjRunwayData.Width)

            ' The graph picks the holding node from the last cleared position and taxiway plus the
            ' runway centre, heading, length and width; without one, there is nothing to finish
            ' the route with.
            If objArrivalHoldingNode Is Nothing Then

                TaxiLog.Info("[FACILITY HOLD] No holding candidate found.")
                Return Nothing

            End If

            TaxiLog.Info(
    "[FACILITY HOLD] Holding candidate=" &
    objArrivalHoldingNode.Index)

            ' Unlike the taxiway segments, only an empty result is rejected here, so a one-node
            ' result (for example, when already at the holding node) is accepted.
            Dim routeToHoldingNode =
                fobjMSFSFacilityTaxiGraph.FindRouteToNode(
                lobjCurrentNode,
                objArrivalHoldingNode,
                lstrCurrentTaxiway,
                lstRunwayBlockedFacilityEdges)

            If routeToHoldingNode Is Nothing OrElse
               routeToHoldingNode.Count = 0 Then

                TaxiLog.Info("[FACILITY HOLD] Final holding route FAILED.")

                Return Nothing

            End If

            Call AppendFacilityRoute(lstrArrivalHoldingRoute, routeToHoldingNode)

            ' The length is summed over the whole merged route after the holding segment has been
            ' appended.
            TaxiLog.Info(
            "[FACILITY HOLD ROUTE] " &
            "Runway=" & lstrRunway &
            " | Taxiways=" & String.Join(" -> ", lstrTaxiwayClearance) &
            " | EndNode=" & objArrivalHoldingNode.Index &
            " | Nodes=" & lstrArrivalHoldingRoute.Count &
            " | Metres=" & GetFacilityRouteLength(lstrArrivalHoldingRoute).ToString("F1"))

            ' Logs every edge of the final route so its taxiway and path type can be checked.
            DebugFacilityArrivalEdges(lstrArrivalHoldingRoute)

            Dim lobjLastArrivalNode = lstrArrivalHoldingRoute.Last()

            ' The export receives the airport reference so it can convert X/Z back to geographic
            ' coordinates, plus the X/Z of the route's last node, which is the holding end.
            Dim lstrExportedArrivalRoute =
                ExportFacilityArrivalRouteToGeoJson(
                    lstrArrivalHoldingRoute,
                    fdblAirportRefLatitude,
                    fdblAirportRefLongitude,
                    lobjLastArrivalNode.BiasX,
                    lobjLastArrivalNode.BiasZ)

            ' The file name uses the lower-cased ICAO, so each airport has one file that is
            ' overwritten on every call. If the webroot folder does not exist, the write error is
            ' logged and the route is still returned.
            Dim lstrExportedArrivalRoutePath = IO.Path.Combine(
                            Application.StartupPath,
                            "webroot",
                            "airport_taxi_" & lstrArrivalICAO.ToLowerInvariant() & ".geojson")

            Try
                IO.File.WriteAllText(lstrExportedArrivalRoutePath, lstrExportedArrivalRoute)

                TaxiLog.Info("[FACILITY HOLD GEOJSON] Route saved: " & lstrExportedArrivalRoutePath)
            Catch lobjGeoEx As Exception
                TaxiLog.Info("[FACILITY HOLD GEOJSON] ERROR: " & lobjGeoEx.ToString())
            End Try

            ' This is the same list that was exported, from the start node to the holding node.
            Return lstrArrivalHoldingRoute

        Catch ex As Exception

            TaxiLog.Info("[FACILITY HOLD] ERROR: " & ex.ToString())

            Return Nothing

        End Try

    End Function

    ' Supprime les boucles créées par la fusion de chemins pendant l'arrivée.
    ' Le visiting set est respecté "au moment où la route est fusionnée" :
    ' chaque noeud final ne peut apparaître qu'une seule fois.
    '
    ' Cas handlé :
    '
    ' Lorsqu'un noeud déjà présent dans la route est revisité,
    ' on coupe toute la portion créée entre ces deux passages.
    Private Function RemoveFacilityArrivalLoops(
        route As List(Of Node)) As List(Of Node)

        ' Routes with fewer than two nodes are returned as the same list instance, not a copy.
        If route Is Nothing OrElse route.Count < 2 Then Return route

        Dim result As New List(Of Node)
        ' Maps each node Index to its position in the result list; the two are kept in step so
        ' that a lookup always gives a valid cut point.
        Dim indexMap As New Dictionary(Of Integer, Integer)

        For Each node In route

            Dim existingIndex As Integer

            ' On a revisit, the result is cut back to just after the first visit. For example,
            ' 1,2,3,4,2,5 becomes [1,2] when node 2 is seen again, and then 5 is appended, giving
            ' 1,2,5.
            If indexMap.TryGetValue(node.Index, existingIndex) Then

                While result.Count > existingIndex + 1

                    Dim lastIndex = result.Count - 1

                    ' Each node is removed from the map before it is dropped from the list, so a
                    ' later visit to 3 or 4 is treated as new.
                    indexMap.Remove(result(lastIndex).Index)
                    result.RemoveAt(lastIndex)

                End While

                TaxiLog.Info(
                "[FACILITY ARRIVAL LOOP] " &
                "Removed loop at Node=" & node.Index
            )

            Else

                indexMap.Add(node.Index, result.Count)
                result.Add(node)

            End If

        Next

        Return result

    End Function

    ''' <summary>
    ''' Logs diagnostics for up to pintCandidateCount nodes of types 2, 4, 5 and 6 nearest the
    ''' reference node. For each one, it logs the runway geometry, the shortest route from the start
    ''' node, the heading of the route's last leg and the route length.
    ''' </summary>
    Private Sub DiagnoseDepartureHoldingRoutes(
        pstrRunway As String,
        pobjStartNode As Node,
        pobjReferenceHolding As Node,
        Optional pintCandidateCount As Integer = 5)

        If fobjMSFSFacilityTaxiGraph Is Nothing Then Return
        If pobjStartNode Is Nothing Then Return
        If pobjReferenceHolding Is Nothing Then Return

        ' Ranks every graph node of the candidate types by its distance to the reference holding
        ' node; Take returns fewer nodes when there are fewer candidates.
        Dim lstrCandidates =
        fobjMSFSFacilityTaxiGraph.Nodes.Values _
        .Where(Function(n) n.Type = 2 OrElse n.Type = 4 OrElse n.Type = 5 OrElse n.Type = 6) _
        .OrderBy(Function(n) n.DistanceTo(pobjReferenceHolding)) _
        .Take(pintCandidateCount) _
        .ToList()

        TaxiLog.Info(
        "[FACILITY HOLD ROUTE TEST] Start=" & pobjStartNode.Index &
        " | Reference=" & pobjReferenceHolding.Index &
        " | Candidates=" & lstrCandidates.Count
    )

        For Each lobjCandidate In lstrCandidates

            DiagnoseHoldingRunwayGeometry(pstrRunway, lobjCandidate)

            ' Nothing is passed where the arrival planner passes the blocked runway edges.
            Dim route =
            fobjMSFSFacilityTaxiGraph.FindFacilityShortestRouteToNode(
                pobjStartNode,
                lobjCandidate,
                Nothing)

            If route Is Nothing OrElse route.Count < 2 Then

                TaxiLog.Info(
                "[FACILITY HOLD ROUTE TEST] " &
                "Node=" & lobjCandidate.Index &
                " | No route"
            )

                Continue For

            End If

            ' The last two nodes of the route give the direction of the final approach leg into
            ' the candidate.
            Dim lobjPreviousNode =
            route(route.Count - 2)

            Dim lobjLastNode =
            route(route.Count - 1)

            Dim lstrDeltaX =
            lobjLastNode.BiasX - lobjPreviousNode.BiasX

            Dim lstrDeltaZ =
            lobjLastNode.BiasZ - lobjPreviousNode.BiasZ

            ' Heading in degrees clockwise from +Z (north), normalised to 0–360. For example,
            ' dX=10, dZ=0 gives 90; dX=0, dZ=-10 gives 180; and dX=-10, dZ=0 gives -90 + 360 =
            ' 270. It is logged next to the node's Orientation.
            Dim lstrHeading =
            (Math.Atan2(lstrDeltaX, lstrDeltaZ) * 180.0 / Math.PI + 360.0) Mod 360.0

            TaxiLog.Info(
            "[FACILITY HOLD APPROACH] " &
            "| Node=" & lobjLastNode.Index &
            " | From=" & lobjPreviousNode.Index &
            " | Heading=" & lstrHeading.ToString("F1") &
            " | Orientation=" & lobjLastNode.Orientation
        )

            Dim lstMetres =
            GetFacilityRouteLength(route)

            TaxiLog.Info(
                "[FACILITY HOLD ROUTE TEST] " &
                "Node=" & lobjCandidate.Index &
                " | Type=" & lobjCandidate.Type &
                " | Orientation=" & lobjCandidate.Orientation &
                " | Nodes=" & route.Count &
                " | Metres=" & lstMetres.ToString("F1")
            )

        Next

    End Sub

    ''' <summary>
    ''' Returns the node of type 2, 4, 5 or 6 closest to the threshold of the requested runway end.
    ''' It returns Nothing if the graph, runway, designator parse or airport reference is missing.
    ''' </summary>
    Private Function FindDepartureRunwayHoldingCandidate(
        pstrRunway As String,
        Optional pobjApproachNode As Node = Nothing) As Node

        If fobjMSFSFacilityTaxiGraph Is Nothing Then Return Nothing

        Dim lobjFacilityRunway = FindFacilityRunwayByNumber(pstrRunway)

        If Not lobjFacilityRunway.HasValue Then Return Nothing

        ' ------------------------------------------------------------
        ' ANCHOR 1 — Runway threshold
        ' ------------------------------------------------------------
        '
        ' Le code runway (18C, etc.) fournit :
        '   - le numéro de piste
        '   - le côté primary / secondary
        '
        ' Exemple :
        '
        '   18C -> secondary
        '   36C -> primary
        '
        ' Nous utilisons ce côté pour déterminer le seuil concerné.
        '
        ' ------------------------------------------------------------

        Dim lstrRunwayInput As String =
        pstrRunway.Trim().ToUpperInvariant()

        ' Accepts an optional leading zero, one or two digits and an optional L, R or C. So "09L"
        ' gives 9 and L, "9" gives 9 with no letter, and "18X" fails.
        Dim lstrMatch As System.Text.RegularExpressions.Match =
        System.Text.RegularExpressions.Regex.Match(
            lstrRunwayInput,
            "^0?(\d{1,2})([LRC]?)$")

        If Not lstrMatch.Success Then Return Nothing

        Dim lintRunwayNumber As Integer =
        Integer.Parse(lstrMatch.Groups(1).Value)

        ' Designator codes are 0 for none, 1 for L, 2 for R and 3 for C; they are compared
        ' directly with the runway's stored designators.
        Dim lintRunwayDesignator As Integer = 0

        Select Case lstrMatch.Groups(2).Value
            Case "L" : lintRunwayDesignator = 1
            Case "R" : lintRunwayDesignator = 2
            Case "C" : lintRunwayDesignator = 3
        End Select

        ' Détermine si le code correspond au côté primaire
        Dim lbolIsPrimarySide As Boolean =
        lobjFacilityRunway.Value.PrimaryNumber = lintRunwayNumber AndAlso
        lobjFacilityRunway.Value.PrimaryDesignator = lintRunwayDesignator

        ' ------------------------------------------------------------
        ' Conversion Lat/Lon -> Bias X/Z local (m)
        ' ------------------------------------------------------------
        If fdblAirportRefLatitude = 0 OrElse fdblAirportRefLongitude = 0 Then
            ' A zero reference latitude or longitude is treated as not set, and no threshold is
            ' computed.
            Return Nothing
        End If

        ' The runway latitude/longitude is projected to a north offset (Z) and, below, an east
        ' offset (X). It is then treated as the runway centre.
        Dim lstrDeltaLatitude As Double =
        (lobjFacilityRunway.Value.Latitude - fdblAirportRefLatitude) * Math.PI / 180.0 * 6371000

        Dim lstrDeltaLongitude As Double =
        (lobjFacilityRunway.Value.Longitude - fdblAirportRefLongitude) * Math.PI / 180.0 * 6371000 *
        Math.Cos(fdblAirportRefLatitude * Math.PI / 180.0)

        ' ------------------------------------------------------------
        ' ANCHOR 2 — Threshold exact
        ' ------------------------------------------------------------
        '
        ' Right Handed heading : 
        '
        ' X = Nord/Sud     Z = Est/Ouest
        '
        '                   Hauteur
        '            RWY     /\
        '             |       |
        '             |       |
        ' Ouest <---- Y ------+------> Est
        '             |
        '             \
        '              \
        '               / <- Heading
        '               Sud
        ' ------------------------------------------------------------

        Dim lstrHeadingRad As Double =
        lobjFacilityRunway.Value.Heading * Math.PI / 180.0

        ' The threshold lies half the runway length from the centre, along the heading line.
        Dim lstrHalfLength As Double =
        lobjFacilityRunway.Value.Length / 2.0

        ' direction du seuil :
        '
        ' primary   -> identique au heading
        ' secondary -> opposé au heading

        Dim lstrDirectionFactor As Double =
        If(lbolIsPrimarySide, -1.0, 1.0)

        ' The primary end moves against the heading and the secondary end moves with it. For
        ' example, heading 90°, length 3000 m, primary side: X = centre X − 1500 and Z ≈ centre Z,
        ' so the threshold is 1500 m west of the centre.
        Dim lstrThresholdBiasX As Double =
        lstrDeltaLongitude + Math.Sin(lstrHeadingRad) * lstrHalfLength * lstrDirectionFactor

        Dim lstrThresholdBiasZ As Double =
        lstrDeltaLatitude + Math.Cos(lstrHeadingRad) * lstrHalfLength * lstrDirectionFactor

        ' ------------------------------------------------------------
        ' Recherche du candidate le plus proche du threshold
        ' (Distance ; peut être configurable ou améliorer)
        ' ------------------------------------------------------------

        Dim lobjBestCandidate As Node = Nothing
        ' The linear scan uses strict <, so on equal distances the first node found in the
        ' dictionary's enumeration order is kept.
        Dim lstBestDistance As Double = Double.MaxValue

        For Each lstObjNode In fobjMSFSFacilityTaxiGraph.Nodes.Values

            If lstObjNode.Type = 2 OrElse
           lstObjNode.Type = 4 OrElse
           lstObjNode.Type = 5 OrElse
           lstObjNode.Type = 6 Then

                Dim lstrDeltaBiasX =
                lstObjNode.BiasX - lstrThresholdBiasX

                Dim lstrDeltaBiasZ =
                lstObjNode.BiasZ - lstrThresholdBiasZ

                Dim lstrDistance =
                Math.Sqrt(
                    lstrDeltaBiasX * lstrDeltaBiasX +
                    lstrDeltaBiasZ * lstrDeltaBiasZ)

                If lstrDistance < lstBestDistance Then
                    lstBestDistance = lstrDistance
                    lobjBestCandidate = lstObjNode
                End If

            End If

        Next

        ' The chosen node and its distance to the threshold are logged; no distance limit is
        ' applied, so any candidate, however far, can be returned.
        If lobjBestCandidate IsNot Nothing Then
            TaxiLog.Info(
            "[FACILITY HOLD AUTO TEST] RWY=" & lstrRunwayInput &
            " | Node=" & lobjBestCandidate.Index &
            " | Distance=" & lstBestDistance.ToString("F1") & "m" &
            " | Type=" & lobjBestCandidate.Type
        )
        Else
            TaxiLog.Info(
            "[FACILITY HOLD AUTO TEST] RWY=" & lstrRunwayInput &
            " | No candidate found."
        )
        End If

        Return lobjBestCandidate

    End Function

    ''' <summary>
    ''' Repeats the threshold computation of FindDepartureRunwayHoldingCandidate, but instead of
    ''' returning a node it logs the side, the threshold X/Z and the 20 nearest candidates with
    ''' their coordinates.
    ''' </summary>
    Private Sub DiagnoseDepartureRunwayHoldingPoints(pstrRunway As String)

        If fobjMSFSFacilityTaxiGraph Is Nothing Then Return

        Dim lobjFacilityRunway = FindFacilityRunwayByNumber(pstrRunway)

        If Not lobjFacilityRunway.HasValue Then Return

        ' ===============================
        ' 1. Normalisation runway
        ' ===============================

        Dim lstrRunwayInput As String =
        pstrRunway.Trim().ToUpperInvariant()

        Dim lstrMatch As System.Text.RegularExpressions.Match =
        System.Text.RegularExpressions.Regex.Match(
            lstrRunwayInput,
            "^0?(\d{1,2})([LRC]?)$")

        If Not lstrMatch.Success Then Return

        Dim lintRunwayNumber As Integer =
        Integer.Parse(lstrMatch.Groups(1).Value)

        Dim lintRunwayDesignator As Integer = 0

        Select Case lstrMatch.Groups(2).Value
            Case "L" : lintRunwayDesignator = 1
            Case "R" : lintRunwayDesignator = 2
            Case "C" : lintRunwayDesignator = 3
        End Select

        '  Isole le côté de piste primaire ou secondaire de la piste demandée.
        Dim lbolIsPrimarySide As Boolean =
            lobjFacilityRunway.Value.PrimaryNumber = lintRunwayNumber AndAlso
            lobjFacilityRunway.Value.PrimaryDesignator = lintRunwayDesignator

        ' ===============================
        ' 2. Calcul threshold 
        ' ===============================

        Dim lstrHeadingRad As Double =
        lobjFacilityRunway.Value.Heading * Math.PI / 180.0

        Dim ldblAirportRefLatitude As Double
        Dim ldblAirportRefLongitude As Double

        ' The reference is copied into locals once, so the check and the projection below use the
        ' same pair of values.
        ldblAirportRefLatitude = fdblAirportRefLatitude
        ldblAirportRefLongitude = fdblAirportRefLongitude

        ' ------------------------------------------------------------
        ' Conversion Lat/Lon -> Bias X/Z local (m)
        ' ------------------------------------------------------------
        If ldblAirportRefLatitude = 0 OrElse ldblAirportRefLongitude = 0 Then
            ' A zero reference latitude or longitude is logged as missing and stops the diagnosis.
            TaxiLog.Info("[FACILITY HOLD DIAG] Airport reference missing.")
            Return
        End If

        Dim lstrDeltaLatitude As Double =
        (lobjFacilityRunway.Value.Latitude - ldblAirportRefLatitude) * Math.PI / 180.0 * 6371000

        Dim lstrDeltaLongitude As Double =
        (lobjFacilityRunway.Value.Longitude - ldblAirportRefLongitude) * Math.PI / 180.0 * 6371000 *
        Math.Cos(ldblAirportRefLatitude * Math.PI / 180.0)

        Dim lstrHalfLength As Double =
        lobjFacilityRunway.Value.Length / 2.0

        ' Right Handed heading : 
        '
        ' Bias X = Nord/Sud     
        ' Bias Z = Est/Ouest
        '
        '                   Hauteur
        '            RWY     /\
        '             |       |
        '             |       |
        ' Ouest <---- Y ------+------> Est
        '             |
        '             \
        '              \
        '               / <- Heading
        '               Sud

        Dim lstrDirectionFactor As Double =
        If(lbolIsPrimarySide, -1.0, 1.0)

        Dim lstrThresholdBiasX As Double =
        lstrDeltaLongitude + Math.Sin(lstrHeadingRad) * lstrHalfLength * lstrDirectionFactor

        Dim lstrThresholdBiasZ As Double =
        lstrDeltaLatitude + Math.Cos(lstrHeadingRad) * lstrHalfLength * lstrDirectionFactor

        TaxiLog.Info(
        "[FACILITY HOLD DIAG] RWY=" & lstrRunwayInput &
        " | Side=" & If(lbolIsPrimarySide, "Primary", "Secondary") &
        " | ThresholdX=" & lstrThresholdBiasX.ToString("F1") &
        " | ThresholdZ=" & lstrThresholdBiasZ.ToString("F1")
    )

        ' ===============================
        ' 3. Liste candidats X/Z
        ' ===============================

        Dim lstObjCandidates =
        New List(Of
            (Item As Node,
             Distance As Double))

        ' Every node of the candidate types is collected with its distance before sorting, so the
        ' top-20 list is exact.
        For Each lstObjNode In fobjMSFSFacilityTaxiGraph.Nodes.Values

            If lstObjNode.Type = 2 OrElse
           lstObjNode.Type = 4 OrElse
           lstObjNode.Type = 5 OrElse
           lstObjNode.Type = 6 Then

                Dim lstrDeltaX =
                lstObjNode.BiasX - lstrThresholdBiasX

                Dim lstrDeltaZ =
                lstObjNode.BiasZ - lstrThresholdBiasZ

                Dim lstDistance =
                Math.Sqrt(
                    lstrDeltaX * lstrDeltaX +
                    lstrDeltaZ * lstrDeltaZ)

                lstObjCandidates.Add((lstObjNode, lstDistance))
            End If
        Next

        ' ===============================
        ' 4. TOP 20
        ' ===============================
        For Each pair In
       lstObjCandidates _
       .OrderBy(Function(x) x.Distance) _
       .Take(20)

            TaxiLog.Info(
            "[FACILITY HOLD CANDIDATE] " &
            "| RWY=" & lstrRunwayInput &
            " | Node=" & pair.Item.Index &
            " | Type=" & pair.Item.Type &
            " | Orientation=" & pair.Item.Orientation &
            " | Distance=" & pair.Distance.ToString("F1") & "m" &
            " | X=" & pair.Item.BiasX.ToString("F1") &
            " | Z=" & pair.Item.BiasZ.ToString("F1")
        )
        Next

    End Sub

    ''' <summary>
    ''' Resolves a designator such as "18C" to the runway entry whose primary or secondary end has
    ''' that number and letter; it returns Nothing (HasValue False) on any failure.
    ''' </summary>
    Private Function FindFacilityRunwayByNumber(
        pstrRunway As String) As RunwayFacilityData?

        ' A blank or null designator is rejected before the regex runs.
        If String.IsNullOrWhiteSpace(pstrRunway) Then
            Return Nothing
        End If

        ' Objectif :
        ' extraire uniquement :
        '
        '   numéro = 18, 36, 9, 5, ...
        '   designator = L, R, C ou rien
        Dim lstrRunwayInput As String =
        pstrRunway.Trim().ToUpperInvariant()

        Dim lstrMatch As System.Text.RegularExpressions.Match =
        System.Text.RegularExpressions.Regex.Match(
        lstrRunwayInput,
        "^0?(\d{1,2})([LRC]?)$")

        If Not lstrMatch.Success Then
            Return Nothing
        End If

        Dim lintRunwayNumber As Integer =
            Integer.Parse(lstrMatch.Groups(1).Value)

        ' Only runway numbers 1 to 36 are accepted, so "00" and "37" are rejected.
        If lintRunwayNumber < 1 OrElse lintRunwayNumber > 36 Then
            Return Nothing
        End If

        Dim lintRunwayDesignator As Integer = 0

        Select Case lstrMatch.Groups(2).Value
            Case "L" : lintRunwayDesignator = 1
            Case "R" : lintRunwayDesignator = 2
            Case "C" : lintRunwayDesignator = 3
        End Select

        ' The first dictionary entry that matches on either end wins, and within an entry the
        ' primary end is checked first. The whole runway is returned either way; the side is only
        ' logged, so callers recompute it themselves.
        For Each lobjEntry In fobjFacilityRunways

            Dim lobjRunway = lobjEntry.Value

            ' The letter must match exactly, so "18" matches only an end with no letter and does
            ' not find "18L".
            Dim lbolPrimary =
            lobjRunway.PrimaryNumber = lintRunwayNumber AndAlso
            lobjRunway.PrimaryDesignator = lintRunwayDesignator

            Dim lbolSecondary =
            lobjRunway.SecondaryNumber = lintRunwayNumber AndAlso
            lobjRunway.SecondaryDesignator = lintRunwayDesignator

            If lbolPrimary Then
                TaxiLog.Info(
                "[FACILITY RUNWAY SELECTED] " &
                "| Requested=" & lstrRunwayInput &
                " | Index=" & lobjEntry.Key &
                " | Side=Primary"
            )

                Return lobjRunway
            End If

            If lbolSecondary Then
                TaxiLog.Info(
                "[FACILITY RUNWAY SELECTED] " &
                "| Requested=" & lstrRunwayInput &
                " | Index=" & lobjEntry.Key &
                " | Side=Secondary"
            )

                Return lobjRunway
            End If

        Next

        TaxiLog.Info("[FACILITY RUNWAY] Not found: " & lstrRunwayInput)

        Return Nothing

    End Function


    ''' <summary>
    ''' Projects a node into the runway's frame around its centre and logs it. Along is the distance
    ''' along the heading. Side is the offset to the right of the heading: for heading 90°, a node
    ''' at X=200, Z=-30 gives Along 200 and Side 30.
    ''' </summary>
    Private Sub DiagnoseHoldingRunwayGeometry(
    pstrRunway As String,
    pobjHoldingNode As Node)

        If pobjHoldingNode Is Nothing Then Return

        Dim lobjFacilityRunway =
        FindFacilityRunwayByNumber(pstrRunway)

        If Not lobjFacilityRunway.HasValue Then Return

        ' ------------------------------------------------------------
        ' Conversion Lat/Lon -> Bias X/Z local (m)
        ' ------------------------------------------------------------

        Dim r = fdblAirportRefLatitude * Math.PI / 180.0

        ' Same equirectangular projection as the arrival planner, but with no check for a missing
        ' airport reference.
        Dim lstrRunwayBiasX =
        (lobjFacilityRunway.Value.Longitude - fdblAirportRefLongitude) * Math.PI / 180.0 * 6371000 *
        Math.Cos(r)

        Dim lstrRunwayBiasZ =
        (lobjFacilityRunway.Value.Latitude - fdblAirportRefLatitude) * Math.PI / 180.0 * 6371000

        ' ------------------------------------------------------------
        ' Right Handed heading : 
        '
        ' X = Nord/Sud     Z = Est/Ouest
        '
        '                   Hauteur
        '            RWY     /\
        '             |       |
        '             |       |
        ' Ouest <---- Y ------+------> Est
        '             |
        '             \
        '              \
        '               / <- Heading
        '               Sud
        ' ------------------------------------------------------------

        Dim lstrHeadingRad =
        lobjFacilityRunway.Value.Heading *
        Math.PI / 180.0

        ' Node relatif piste
        Dim RelativeFacilityX =
        pobjHoldingNode.BiasX - lstrRunwayBiasX

        ' The node's offsets from the runway centre, in metres, in the airport frame.
        Dim RelativeFacilityZ =
        pobjHoldingNode.BiasZ - lstrRunwayBiasZ

        ' Axe longitudinal piste (along)
        Dim lstrFacilityRunwayAlong =
        RelativeFacilityX * Math.Sin(lstrHeadingRad) +
        RelativeFacilityZ * Math.Cos(lstrHeadingRad)

        ' Axe latéral (side)
        Dim lstrFacilityRunwaySide =
        RelativeFacilityX * Math.Cos(lstrHeadingRad) -
        RelativeFacilityZ * Math.Sin(lstrHeadingRad)

        ' The half length and half width are logged beside Along and Side, so the node can be
        ' compared with the runway rectangle (|Along| ≤ half length, |Side| ≤ half width).
        TaxiLog.Info(
        "[FACILITY HOLD GEOMETRY] " &
        "RWY=" & pstrRunway &
        " | Node=" & pobjHoldingNode.Index &
        " | Orientation=" & pobjHoldingNode.Orientation &
        " | Along=" & lstrFacilityRunwayAlong.ToString("F1") & "m" &
        " | Side=" & lstrFacilityRunwaySide.ToString("F1") & "m" &
        " | HalfLength=" & (lobjFacilityRunway.Value.Length / 2).ToString("F1") & "m" &
        " | HalfWidth=" & (lobjFacilityRunway.Value.Width / 2).ToString("F1") & "m"
    )

    End Sub

    ''' <summary>
    ''' Matches on the runway number only, ignoring the letter and the side, so "18L" and "18R" both
    ''' resolve to the first entry with an end numbered 18.
    ''' </summary>
    Private Function FindFacilityRunwayByNumber_V1(
        pstrRunway As String) As RunwayFacilityData?
        If String.IsNullOrWhiteSpace(pstrRunway) Then
            Return Nothing
        End If
        Dim lintRunwayNumber As Integer

        ' Takes the leading one or two digits of the trimmed input; if there are no leading
        ' digits, TryParse fails and Nothing is returned. No 1–36 range check is made.
        If Not Integer.TryParse(
        System.Text.RegularExpressions.Regex.Match(
            pstrRunway.Trim().ToUpperInvariant(),
            "^\d{1,2}"
        ).Value,
        lintRunwayNumber) Then

            Return Nothing

        End If
        For Each lobjEntry In fobjFacilityRunways

            Dim lobjRunway = lobjEntry.Value

            If lobjRunway.PrimaryNumber = lintRunwayNumber OrElse
            lobjRunway.SecondaryNumber = lintRunwayNumber Then

                Return lobjRunway

            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' For each consecutive pair of nodes, logs the first edge from the first node whose target
    ''' Index matches the second node. A pair with no such edge is logged as not found, and the loop
    ''' goes on.
    ''' </summary>
    Private Sub DebugFacilityArrivalEdges(pRoute As List(Of Node))
        If pRoute Is Nothing OrElse pRoute.Count < 2 Then Return
        TaxiLog.Info("[FACILITY ARRIVAL EDGES] ===== START =====")
        ' Seules les edges des noeuds ajoutés/fusionnés pendant la construction
        ' Route actuellement :                clearance -> runway exit -> holding
        ' Donc edges valides :
        '                                    taxiway clearance -> runway exit -> holding
        For lintFromNodeIndex = 0 To pRoute.Count - 2
            Dim lobjFromNode = pRoute(lintFromNodeIndex)
            Dim lobjToNode = pRoute(lintFromNodeIndex + 1)

            ' Edges are matched by node Index rather than by object, so equal indices count as the
            ' same node.
            Dim lobjEdge =
            lobjFromNode.Edges.FirstOrDefault(Function(e) e.ToNode.Index = lobjToNode.Index)
            If lobjEdge Is Nothing Then
                TaxiLog.Info("[FACILITY ARRIVAL EDGE] " & lobjFromNode.Index &
                         " -> " & lobjToNode.Index &
                         " | EDGE NOT FOUND")
                Continue For
            End If

            TaxiLog.Info("[FACILITY ARRIVAL EDGE] " & lobjFromNode.Index &
                     " -> " & lobjToNode.Index &
                     " | Taxiway=" & lobjEdge.Taxiway &
                     " | PathType=" & lobjEdge.PathType &
                     " | Length=" & lobjEdge.Length.ToString("F1") & "m"
            )

        Next
        TaxiLog.Info("[FACILITY ARRIVAL EDGES] ===== END =====")

    End Sub

#End Region

End Class
