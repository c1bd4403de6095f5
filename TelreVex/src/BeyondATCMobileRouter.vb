' Turns an ATC taxi clearance into a node route across the airport taxi graph, from the aircraft's
' nearest routable node to the runway holding point. ParseTaxiInstruction extracts the holding
' point, the runway and an ordered list of taxiway legs. CalculateDepartureRoute then chains
' shortest-path searches: FindRouteToTaxiway for each leg change, and FindRouteToNode for the
' final approach to the holding node. AppendRoute joins the segments, and each segment starts at
' the node where the previous one ended. All searches read the shared _graph, filter edges through
' IsMobileRoutingEdge, and multiply the cost of edges that stray from the preferred taxiway by
' OFF_NAME_FACTOR.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text.RegularExpressions


Public Class BeyondATCMobileRouter

    ''' <summary>
    ''' The taxi graph that every search and lookup reads. It is set once in the constructor and is
    ''' never replaced.
    ''' </summary>
    Private ReadOnly _graph As BeyondATCTaxiGraph
    ''' <summary>
    ''' Cost multiplier for an edge that leaves the preferred taxiway, or for a PathType 2 edge when
    ''' no taxiway is preferred. For example, a 40 m edge on B costs 800 while the router prefers A,
    ''' so a 300 m stretch on A still wins.
    ''' </summary>
    Private Const OFF_NAME_FACTOR As Double = 20.0


    ''' <summary>
    ''' Parsed form of one clearance. It holds the normalized holding point and runway, the taxiway
    ''' legs in clearance order, and any runways named in "cross" parts.
    ''' </summary>
    Private Class TaxiInstruction
        Public Property HoldingPoint As String = ""
        Public Property Runway As String = ""
        ''' <summary>
        ''' Taxiways in the order they are flown. Only names that exist in the graph are kept, and
        ''' consecutive repeats are collapsed.
        ''' </summary>
        Public ReadOnly Property Legs As New List(Of String)
        ''' <summary>
        ''' Runway identifiers from "cross ..." or "crossing runway ..." parts. These parts are kept
        ''' out of Legs.
        ''' </summary>
        Public ReadOnly Property Crossings As New List(Of String)
    End Class

    ''' <summary>
    ''' Gate-keeper for every search and for NodeTouchesTaxiway. An edge counts only if it is
    ''' non-null, leads somewhere, is not a gate and has PathType 1, 2 or 4.
    ''' </summary>
    Private Function IsMobileRoutingEdge(edge As BeyondATCTaxiGraph.TaxiEdge) As Boolean
        If edge Is Nothing Then Return False
        If edge.ToNode Is Nothing Then Return False

        ' Gate komplett nie als normale Fahrstrecke benutzen
        If edge.IsGate Then Return False

        ' 1 = Taxiway
        ' 2 = Off/Name ohne brauchbaren Taxiway, z.B. CENTERLN
        ' 4 = Over ohne brauchbaren Taxiway
        Return edge.PathType = 1 OrElse edge.PathType = 2 OrElse edge.PathType = 4
    End Function
    ''' <summary>
    ''' The router cannot run without a graph, so a null graph fails at construction instead of
    ''' inside a later search.
    ''' </summary>
    Public Sub New(graph As BeyondATCTaxiGraph)
        If graph Is Nothing Then Throw New ArgumentNullException(NameOf(graph))
        _graph = graph
    End Sub

    ' ---------------------------------------------------------
    ' NÄCHSTER ROUTBARER NODE ZUR POSITION
    ' ---------------------------------------------------------
    Public Function FindNearestRoutableNode(positionX As Double, positionZ As Double) As BeyondATCTaxiGraph.TaxiNode
        ' Linear scan over all nodes using planar BiasX/BiasZ coordinates. It returns Nothing when
        ' no node has a routable edge.
        Dim bestNode As BeyondATCTaxiGraph.TaxiNode = Nothing
        Dim bestDistSq As Double = Double.MaxValue

        For Each node As BeyondATCTaxiGraph.TaxiNode In _graph.Nodes.Values

            ' Nodes reachable only through gate edges or other PathTypes are skipped, so a search
            ' started from the returned node can leave it.
            If node IsNot Nothing AndAlso node.Edges.Any(Function(edge) IsMobileRoutingEdge(edge)) Then

                Dim dx As Double = node.BiasX - positionX
                Dim dz As Double = node.BiasZ - positionZ
                ' The squared distance is enough for comparison, so no square root is taken per
                ' node. The root is taken once, only for the log line.
                Dim distSq As Double = dx * dx + dz * dz

                ' Strict less-than keeps the first node found when two nodes are equally near.
                If distSq < bestDistSq Then
                    bestDistSq = distSq
                    bestNode = node
                End If

            End If

        Next

        If bestNode IsNot Nothing Then
            TaxiLog.Info(
                "MobileRouter START: " &
                $"{bestNode.Guid} | " &
                $"Dist={Math.Sqrt(bestDistSq):0.0}"
            )
        Else
            TaxiLog.Info("MobileRouter START: Kein routbarer Node gefunden.")
        End If

        ' Callers must handle Nothing, which CalculateDepartureRoute reports as a missing start
        ' node.
        Return bestNode
    End Function

    ' ---------------------------------------------------------
    ' START NACH DEPARTURE: neuer Taxiway -> Hold Short Runway
    ' ---------------------------------------------------------
    Public Function CalculateDepartureRoute(startNode As BeyondATCTaxiGraph.TaxiNode, atcText As String) As BeyondATCTaxiRoute
        ' The route is built in four stages: reach the first leg, walk leg to leg, follow the
        ' final leg to its node nearest the holding point, then step to the holding node itself. A
        ' failure at any stage returns Nothing, not a partial route.
        If startNode Is Nothing Then
            TaxiLog.Info("MobileRouter: StartNode fehlt.")
            Return Nothing
        End If

        ' ParseTaxiInstruction can return an instruction with zero legs, for example when no
        ' via-token names a graph taxiway. The next check catches that case.
        Dim clearance As TaxiInstruction = ParseTaxiInstruction(atcText)

        If clearance Is Nothing Then
            TaxiLog.Info("MobileRouter: ATC Taxi-Clearance konnte nicht gelesen werden.")
            Return Nothing
        End If

        If clearance.Legs.Count = 0 Then
            TaxiLog.Info("MobileRouter: Keine Taxiways in der Clearance gefunden.")
            Return Nothing
        End If

        TaxiLog.Info(
        $"MobileRouter: Holding={clearance.HoldingPoint}, " &
        $"Runway={clearance.Runway}, " &
        $"Taxiways={String.Join(" -> ", clearance.Legs)}"
    )

        ' The holding node is resolved before any routing, so an unknown holding point or runway
        ' fails fast.
        Dim targetNode = ResolveHoldingDestination(clearance.HoldingPoint, clearance.Runway)

        If targetNode Is Nothing Then
            TaxiLog.Info(
            $"MobileRouter: Holding Point " &
            $"{clearance.HoldingPoint} / RWY " &
            $"{clearance.Runway} nicht gefunden."
        )
            Return Nothing
        End If

        TaxiLog.Info(
        $"MobileRouter: Zielnode = {targetNode.Guid}"
    )

        ' The route accumulates segments in order. currentNode always holds the last node
        ' appended.
        Dim route As New BeyondATCTaxiRoute()
        Dim currentNode = startNode

        ' ------------------------------------------------------------
        ' Startleg bestimmen
        ' ------------------------------------------------------------
        Dim firstLeg = clearance.Legs(0)

        ' If the start node already has a routable edge named like the first leg, no approach
        ' segment is needed.
        If Not NodeTouchesTaxiway(currentNode, firstLeg) Then

            ' An empty preferred taxiway means only PathType 2 edges are penalized while the
            ' search looks for any node on the first leg.
            Dim routeToFirstLeg = FindRouteToTaxiway(currentNode, "", firstLeg)

            If routeToFirstLeg Is Nothing OrElse routeToFirstLeg.Nodes.Count = 0 Then
                TaxiLog.Info(
                $"MobileRouter: Erster Taxiway " &
                $"{firstLeg} nicht erreichbar."
            )
                Return Nothing
            End If

            ' The segment begins at currentNode. When the route is empty nothing is skipped, so
            ' the start node becomes the route's first node.
            AppendRoute(route, routeToFirstLeg)

            TaxiLog.Info(
                $"MobileRouter START -> {firstLeg}: " &
                $"{routeToFirstLeg.Nodes.Count} Nodes | " &
                $"{routeToFirstLeg.Nodes(0).Guid} -> " &
                $"{routeToFirstLeg.Nodes(routeToFirstLeg.Nodes.Count - 1).Guid}"
            )

            ' The next leg search starts from the node where the aircraft entered the first leg.
            currentNode = routeToFirstLeg.Nodes(routeToFirstLeg.Nodes.Count - 1)
        Else
            ' This seeds the route with the start node so the next segment, which also begins with
            ' this node, is joined without a duplicate.
            route.Nodes.Add(currentNode)

            TaxiLog.Info(
            $"MobileRouter START bereits auf {firstLeg}: " &
            $"{currentNode.Guid}"
        )
        End If


        ' ------------------------------------------------------------
        ' Taxiways segmentweise abarbeiten
        ' ------------------------------------------------------------
        For i As Integer = 0 To clearance.Legs.Count - 2

            ' Each pair of consecutive legs, for example A then B, is routed by preferring edges
            ' named A until the first settled node that touches B. With a single leg this loop
            ' does not run.
            Dim legFrom = clearance.Legs(i)
            Dim legTo = clearance.Legs(i + 1)

            ' FindRouteToTaxiway never accepts its own start node as the goal. Even when
            ' currentNode already touches legTo, the segment advances at least one edge.
            Dim legRoute = FindRouteToTaxiway(
            currentNode,
            legFrom,
            legTo
        )

            If legRoute Is Nothing OrElse legRoute.Nodes.Count = 0 Then
                TaxiLog.Info(
                $"MobileRouter: Segment " &
                $"{legFrom} -> " &
                $"{legTo} nicht gefunden."
            )
                Return Nothing
            End If

            AppendRoute(route, legRoute)

            TaxiLog.Info(
            $"MobileRouter {legFrom} -> " &
            $"{legTo}: " &
            $"{legRoute.Nodes.Count} Nodes | " &
            $"{legRoute.Nodes(0).Guid} -> " &
            $"{legRoute.Nodes(legRoute.Nodes.Count - 1).Guid}"
        )

            ' The junction node with legTo becomes the start of the next pair, or of the final
            ' leg.
            currentNode = legRoute.Nodes(legRoute.Nodes.Count - 1)

        Next

        ' ------------------------------------------------------------
        ' Finales Leg zum Holding Point
        ' ------------------------------------------------------------
        Dim finalLeg = clearance.Legs(clearance.Legs.Count - 1)
        ' This picks the node on the final taxiway nearest the holding node. If the holding node
        ' itself lies on that taxiway it is returned directly, and the hold step below is then
        ' skipped.
        Dim targetNodeOnFinalLeg = FindClosestNodeOnTaxiway(finalLeg, targetNode)

        If targetNodeOnFinalLeg Is Nothing Then
            TaxiLog.Info(
            $"MobileRouter: Kein Zielnode auf Taxiway " &
            $"{finalLeg} gefunden."
        )
            Return Nothing
        End If

        TaxiLog.Info(
        $"MobileRouter: Final Taxiway {finalLeg}, " &
        $"Zielnode auf Taxiway = {targetNodeOnFinalLeg.Guid}"
    )

        ' The reference comparison skips the final search when the last leg change already ended
        ' on the chosen node.
        If Not Object.ReferenceEquals(currentNode, targetNodeOnFinalLeg) Then

            ' Passing finalLeg as the preferred taxiway makes the search stay on it, with off-name
            ' edges costing twenty times their length.
            Dim finalSegment = FindRouteToNode(
            currentNode,
            targetNodeOnFinalLeg,
            finalLeg
        )

            If finalSegment Is Nothing OrElse finalSegment.Nodes.Count = 0 Then
                TaxiLog.Info(
                $"MobileRouter: Finales Leg " &
                $"{finalLeg} nicht erreichbar."
            )
                Return Nothing
            End If

            AppendRoute(route, finalSegment)

            TaxiLog.Info(
                $"MobileRouter FINAL {finalLeg}: " &
                $"{finalSegment.Nodes.Count} Nodes | " &
                $"{finalSegment.Nodes(0).Guid} -> " &
                $"{finalSegment.Nodes(finalSegment.Nodes.Count - 1).Guid}"
            )

            currentNode = finalSegment.Nodes(finalSegment.Nodes.Count - 1)
        End If

        ' ------------------------------------------------------------
        ' Endstück vom letzten Taxiway zum Holding Point
        ' ------------------------------------------------------------
        If Not Object.ReferenceEquals(currentNode, targetNode) Then

            ' An empty preferred taxiway here lets the short remaining stretch use any routable
            ' edge; only PathType 2 edges are penalized.
            Dim holdRoute = FindRouteToNode(
            currentNode,
            targetNode,
            ""
        )

            If holdRoute Is Nothing OrElse holdRoute.Nodes.Count = 0 Then
                TaxiLog.Info(
                $"MobileRouter: Endstück zum Holding Point " &
                $"{clearance.HoldingPoint} nicht erreichbar."
            )
                Return Nothing
            End If

            AppendRoute(route, holdRoute)

            TaxiLog.Info(
                $"MobileRouter END -> HOLDING " &
                $"{clearance.HoldingPoint}/RWY{clearance.Runway}: " &
                $"{holdRoute.Nodes.Count} Nodes | " &
                $"{holdRoute.Nodes(0).Guid} -> " &
                $"{holdRoute.Nodes(holdRoute.Nodes.Count - 1).Guid}"
            )
        End If

        TaxiLog.Info(
        $"MobileRouter: Route fertig, " &
        $"{route.Nodes.Count} Nodes."
    )

        ' The route holds nodes only, in driving order, with no repeated junction nodes between
        ' segments.
        Return route

    End Function

    ''' <summary>
    ''' This method parses, resolves and walks the legs the same way. After the last leg change,
    ''' though, it routes straight to the holding node while preferring the final leg, with no
    ''' intermediate nearest-node step, and it logs when the aircraft is already at the holding
    ''' node.
    ''' </summary>
    Public Function CalculateDepartureRoute_V1(startNode As BeyondATCTaxiGraph.TaxiNode, atcText As String) As BeyondATCTaxiRoute
        If startNode Is Nothing Then
            TaxiLog.Info("MobileRouter: StartNode fehlt.")
            Return Nothing
        End If

        Dim clearance As TaxiInstruction = ParseTaxiInstruction(atcText)

        If clearance Is Nothing Then
            TaxiLog.Info("MobileRouter: ATC Taxi-Clearance konnte nicht gelesen werden.")
            Return Nothing
        End If

        If clearance.Legs.Count = 0 Then
            TaxiLog.Info("MobileRouter: Keine Taxiways in der Clearance gefunden.")
            Return Nothing
        End If

        TaxiLog.Info(
        $"MobileRouter: Holding={clearance.HoldingPoint}, " &
        $"Runway={clearance.Runway}, " &
        $"Taxiways={String.Join(" -> ", clearance.Legs)}"
    )

        Dim targetNode = ResolveHoldingDestination(clearance.HoldingPoint, clearance.Runway)

        If targetNode Is Nothing Then
            TaxiLog.Info(
                $"MobileRouter: Holding Point " &
                $"{clearance.HoldingPoint} / RWY " &
                $"{clearance.Runway} nicht gefunden."
            )
            Return Nothing
        End If

        TaxiLog.Info(
            $"MobileRouter: Zielnode = {targetNode.Guid}"
        )

        Dim route As New BeyondATCTaxiRoute()
        Dim currentNode = startNode

        ' ------------------------------------------------------------
        ' Startleg bestimmen
        '
        ' Wenn der Cub auf einem Node sitzt, der bereits am ersten Leg liegt,
        ' wird kein neuer Weg zum ersten Leg gesucht.
        ' Sonst wird vom Startnode zum ersten Leg geroutet.
        ' ------------------------------------------------------------
        Dim firstLeg = clearance.Legs(0)

        ' NodeTouchesTaxiway checks only routable edges, so a gate edge named like the first leg
        ' does not count.
        If Not NodeTouchesTaxiway(currentNode, firstLeg) Then

            Dim routeToFirstLeg = FindRouteToTaxiway(currentNode, "", firstLeg)

            If routeToFirstLeg Is Nothing OrElse routeToFirstLeg.Nodes.Count = 0 Then
                TaxiLog.Info(
                    $"MobileRouter: Erster Taxiway " &
                    $"{firstLeg} nicht erreichbar."
                )
                Return Nothing
            End If

            AppendRoute(route, routeToFirstLeg)

            TaxiLog.Info(
                $"MobileRouter START -> {firstLeg}: " &
                $"{routeToFirstLeg.Nodes.Count} Nodes | " &
                $"{routeToFirstLeg.Nodes(0).Guid} -> " &
                $"{routeToFirstLeg.Nodes(routeToFirstLeg.Nodes.Count - 1).Guid}"
            )

            currentNode = routeToFirstLeg.Nodes(routeToFirstLeg.Nodes.Count - 1)
        Else
            route.Nodes.Add(currentNode)

            TaxiLog.Info(
                $"MobileRouter START bereits auf {firstLeg}: " &
                $"{currentNode.Guid}"
            )
        End If

        ' ------------------------------------------------------------
        ' Jetzt jedes Leg einmal abarbeiten.
        '
        ' Bei A, B, A1, D, F
        ' geht der Router also:
        '
        ' current -> A -> B -> A1 -> D -> F
        '
        ' Das letzte Leg (F) wird hier NICHT als fertiges Ziel behandelt,
        ' weil F normalerweise bis zum Holding Point weiterführt.
        ' ------------------------------------------------------------
        For i As Integer = 0 To clearance.Legs.Count - 2

            Dim legFrom = clearance.Legs(i)
            Dim legTo = clearance.Legs(i + 1)

            Dim legRoute = FindRouteToTaxiway(
                currentNode,
                legFrom,
                legTo
            )

            If legRoute Is Nothing OrElse legRoute.Nodes.Count = 0 Then
                TaxiLog.Info(
                    $"MobileRouter: Segment " &
                    $"{legFrom} -> " &
                    $"{legTo} nicht gefunden."
                )
                Return Nothing
            End If

            AppendRoute(route, legRoute)

            TaxiLog.Info(
                $"MobileRouter {legFrom} -> " &
                $"{legTo}: " &
                $"{legRoute.Nodes.Count} Nodes | " &
                $"{legRoute.Nodes(0).Guid} -> " &
                $"{legRoute.Nodes(legRoute.Nodes.Count - 1).Guid}"
            )

            currentNode = legRoute.Nodes(legRoute.Nodes.Count - 1)

        Next

        ' ------------------------------------------------------------
        ' Finales Ziel ist der Holding Point.
        '
        ' Beispiel:
        ' F -> ... -> RWY18 B hold short
        ' ------------------------------------------------------------
        Dim finalLeg = clearance.Legs(clearance.Legs.Count - 1)

        ' If the last leg change happened to end exactly on the holding node, no hold segment is
        ' appended.
        If Not Object.ReferenceEquals(currentNode, targetNode) Then

            ' One search covers both the rest of the final taxiway and any off-name stretch to the
            ' holding node. Off-name edges are priced at OFF_NAME_FACTOR times their length.
            Dim holdRoute = FindRouteToNode(
                currentNode,
                targetNode,
                finalLeg
            )

            If holdRoute Is Nothing OrElse holdRoute.Nodes.Count = 0 Then
                TaxiLog.Info(
                    $"MobileRouter: Holding Point " &
                    $"{clearance.HoldingPoint} nicht erreichbar."
                )
                Return Nothing
            End If

            AppendRoute(route, holdRoute)

            TaxiLog.Info(
                $"MobileRouter {finalLeg} -> HOLDING " &
                $"{clearance.HoldingPoint}/RWY{clearance.Runway}: " &
                $"{holdRoute.Nodes.Count} Nodes | " &
                $"{holdRoute.Nodes(0).Guid} -> " &
                $"{holdRoute.Nodes(holdRoute.Nodes.Count - 1).Guid}"
            )
        Else
            TaxiLog.Info(
                $"MobileRouter: Bereits am Holding Point " &
                $"{clearance.HoldingPoint}/RWY{clearance.Runway}."
            )
        End If

        TaxiLog.Info(
        $"MobileRouter: Route fertig, " &
        $"{route.Nodes.Count} Nodes."
    )

        Return route
    End Function

    ' ---------------------------------------------------------
    ' COST-BASIERTE ROUTE ZUM NÄCHSTEN TAXIWAY-SEGMENT
    ' ---------------------------------------------------------
    Public Function FindRouteToTaxiway(startNode As BeyondATCTaxiGraph.TaxiNode,
                                       preferredTaxiway As String,
                                       destinationTaxiway As String) As BeyondATCTaxiRoute

        ' Dijkstra over array slots indexed by position in the graph's node list. It stops at the
        ' first settled node, other than the start, that has a routable edge named
        ' destinationTaxiway.
        If startNode Is Nothing Then Return Nothing

        ' A blank destination can never match, because TaxiwayMatches rejects empty names, so the
        ' search is refused up front.
        If String.IsNullOrWhiteSpace(destinationTaxiway) Then Return Nothing

        Dim wantedFrom As String = NormalizeTaxiway(preferredTaxiway)
        Dim wantedTo As String = NormalizeTaxiway(destinationTaxiway)

        ' This snapshot of the nodes fixes the index of each node for the arrays below.
        Dim allNodes = _graph.Nodes.Values.ToList()

        Dim nodeIndex As New Dictionary(Of BeyondATCTaxiGraph.TaxiNode, Integer)()

        For n As Integer = 0 To allNodes.Count - 1
            nodeIndex(allNodes(n)) = n
        Next

        ' A start node that is not part of the graph has no slot, so no search is possible.
        If Not nodeIndex.ContainsKey(startNode) Then Return Nothing

        Dim nodeCount As Integer = allNodes.Count

        ' dist holds the best known cost, prevIndex and prevEdgeArr hold the predecessor on that
        ' best path, and visited marks settled nodes. All arrays are sized to the node count.
        Dim dist(nodeCount - 1) As Double
        Dim prevIndex(nodeCount - 1) As Integer
        Dim prevEdgeArr(nodeCount - 1) As BeyondATCTaxiGraph.TaxiEdge
        Dim visited(nodeCount - 1) As Boolean

        ' A predecessor of -1 marks an unreached node, or the start. Reconstruction relies on this
        ' to stop at the start.
        For i As Integer = 0 To nodeCount - 1
            dist(i) = Double.PositiveInfinity
            prevIndex(i) = -1
        Next

        Dim startIdx = nodeIndex(startNode)
        dist(startIdx) = 0.0

        ' Each pass settles the unvisited node with the lowest finite cost. This is an O(n) scan
        ' per pass, so the whole search is quadratic in the node count.
        Do
            Dim currentIndex As Integer = -1
            Dim currentDist As Double = Double.PositiveInfinity

            For i As Integer = 0 To nodeCount - 1
                If Not visited(i) AndAlso dist(i) < currentDist Then
                    currentDist = dist(i)
                    currentIndex = i
                End If
            Next

            ' When no finite candidate is left, every reachable node is settled and no node on the
            ' destination taxiway was reached.
            If currentIndex < 0 OrElse Double.IsPositiveInfinity(currentDist) Then Exit Do

            Dim currentNode As BeyondATCTaxiGraph.TaxiNode = allNodes(currentIndex)

            ' The goal is tested when a node is settled, not when it is first relaxed, so the
            ' returned node is the cheapest one to reach on the destination taxiway. The start is
            ' excluded so that the aircraft always moves.
            If Not Object.ReferenceEquals(currentNode, startNode) AndAlso
           NodeTouchesTaxiway(currentNode, wantedTo) Then

                ' The arrays are converted into the dictionary shape that LogPathTypes and
                ' ReconstructRoute expect. Unreached nodes and the start are left out, which ends
                ' the predecessor chain at the start.
                Dim pathPrev As New Dictionary(Of BeyondATCTaxiGraph.TaxiNode, BeyondATCTaxiGraph.TaxiNode)()
                Dim pathPrevEdge As New Dictionary(Of BeyondATCTaxiGraph.TaxiNode, BeyondATCTaxiGraph.TaxiEdge)()

                For i As Integer = 0 To nodeCount - 1
                    If prevIndex(i) >= 0 Then
                        pathPrev(allNodes(i)) = allNodes(prevIndex(i))
                        If prevEdgeArr(i) IsNot Nothing Then pathPrevEdge(allNodes(i)) = prevEdgeArr(i)
                    End If
                Next

                LogPathTypes(startNode, currentNode, pathPrev, pathPrevEdge,
                         $"{wantedFrom} -> {wantedTo}")

                LogNodeEdges(currentNode, $"ZIEL {wantedFrom} -> {wantedTo}")

                ' The route runs from startNode to the goal node inclusive.
                Return ReconstructRoute(startNode, currentNode, pathPrev)

            End If

            ' A settled node's cost is final. Later relaxations skip it.
            visited(currentIndex) = True

            For Each edge As BeyondATCTaxiGraph.TaxiEdge In currentNode.Edges

                ' Gates and unlisted PathTypes are never traversed. Neighbours outside the node
                ' snapshot are ignored as well.
                If Not IsMobileRoutingEdge(edge) Then Continue For

                Dim neighbor As BeyondATCTaxiGraph.TaxiNode = edge.ToNode
                If neighbor Is Nothing Then Continue For
                If Not nodeIndex.ContainsKey(neighbor) Then Continue For

                Dim ni = nodeIndex(neighbor)
                If visited(ni) Then Continue For

                ' Costs are positive or Double.MaxValue, and the penalty only multiplies them by
                ' 20, so no cost turns negative and the settle order stays correct.
                Dim edgeCost = GetEdgeCost(edge)
                Dim taxiway = NormalizeTaxiway(edge.Taxiway)

                ' With no preferred taxiway, only PathType 2 edges are made expensive. With one,
                ' every edge whose normalized name differs, including blank names, costs twenty
                ' times its length.
                If wantedFrom = "" Then
                    If edge.PathType = 2 Then edgeCost *= OFF_NAME_FACTOR
                Else
                    If Not TaxiwayMatches(taxiway, wantedFrom) Then edgeCost *= OFF_NAME_FACTOR
                End If

                ' Example: reaching the current node cost 120, and a 50 m edge off the preferred
                ' taxiway adds 1000, giving 1120.
                Dim candidate As Double = dist(currentIndex) + edgeCost

                ' Strict less-than keeps the earlier predecessor when costs tie.
                If candidate < dist(ni) Then
                    dist(ni) = candidate
                    prevIndex(ni) = currentIndex
                    prevEdgeArr(ni) = edge
                End If

            Next

        Loop

        ' Reached only when the queue is exhausted without touching the destination taxiway.
        TaxiLog.Info(
            "MobileRouter: Kein Weg von " &
            $"{wantedFrom} nach {wantedTo} gefunden."
        )

        Return Nothing

    End Function

    ''' <summary>
    ''' This search has the same goal test and cost rules as FindRouteToTaxiway. It keeps its state
    ''' in dictionaries and a list queue, and it is not limited to nodes in _graph.Nodes.
    ''' </summary>
    Public Function FindRouteToTaxiway_V1(startNode As BeyondATCTaxiGraph.TaxiNode,
                                          preferredTaxiway As String,
                                          destinationTaxiway As String) As BeyondATCTaxiRoute

        If startNode Is Nothing Then Return Nothing

        If String.IsNullOrWhiteSpace(destinationTaxiway) Then Return Nothing

        Dim wantedFrom As String = NormalizeTaxiway(preferredTaxiway)
        Dim wantedTo As String = NormalizeTaxiway(destinationTaxiway)

        ' Every node in queue also has a dist entry, which the OrderBy selector relies on.
        Dim queue As New List(Of BeyondATCTaxiGraph.TaxiNode)()
        Dim visited As New HashSet(Of BeyondATCTaxiGraph.TaxiNode)()
        Dim dist As New Dictionary(Of BeyondATCTaxiGraph.TaxiNode, Double)()
        Dim prev As New Dictionary(Of BeyondATCTaxiGraph.TaxiNode, BeyondATCTaxiGraph.TaxiNode)()
        Dim prevEdge As New Dictionary(Of BeyondATCTaxiGraph.TaxiNode, BeyondATCTaxiGraph.TaxiEdge)()

        dist(startNode) = 0.0
        queue.Add(startNode)

        While queue.Count > 0

            ' The whole queue is sorted on each pop just to take the cheapest node. First() is
            ' safe because the loop runs only while the queue is non-empty.
            Dim currentNode As BeyondATCTaxiGraph.TaxiNode =
            queue.OrderBy(Function(node) dist(node)).First()

            queue.Remove(currentNode)

            ' A node can be settled only once. A second pop would otherwise relax its edges again
            ' with an outdated cost.
            If visited.Contains(currentNode) Then Continue While

            ' Ziel erreicht, wenn der Node den Ziel-Taxiway berührt.
            ' Beispiel: Ziel = A. Der erste Node mit PathType=1 TaxiwayName=A
            ' ist der Startpunkt zum Holding Point.
            If Not Object.ReferenceEquals(currentNode, startNode) AndAlso
           NodeTouchesTaxiway(currentNode, wantedTo) Then

                LogPathTypes(startNode, currentNode, prev, prevEdge,
                         $"{wantedFrom} -> {wantedTo}")

                LogNodeEdges(currentNode, $"ZIEL {wantedFrom} -> {wantedTo}")

                Return ReconstructRoute(startNode, currentNode, prev)

            End If


            visited.Add(currentNode)

            For Each edge As BeyondATCTaxiGraph.TaxiEdge In currentNode.Edges

                If Not IsMobileRoutingEdge(edge) Then Continue For

                Dim neighbor As BeyondATCTaxiGraph.TaxiNode = edge.ToNode
                If neighbor Is Nothing Then Continue For
                If visited.Contains(neighbor) Then Continue For

                Dim edgeCost As Double = GetEdgeCost(edge)
                Dim taxiway As String = NormalizeTaxiway(edge.Taxiway)

                ' Wenn wir NICHT auf wantedFrom fahren, damit wir sofort Richtig Fahrren
                ' wird der Weg teuer.
                If wantedFrom = "" Then
                    If edge.PathType = 2 Then edgeCost *= OFF_NAME_FACTOR   ' Name ohne TWY

                Else
                    If Not TaxiwayMatches(taxiway, wantedFrom) Then edgeCost *= OFF_NAME_FACTOR
                End If

                Dim candidate As Double = dist(currentNode) + edgeCost

                ' A missing dist entry means the neighbour has never been reached, so any
                ' candidate cost is an improvement.
                If Not dist.ContainsKey(neighbor) OrElse candidate < dist(neighbor) Then
                    dist(neighbor) = candidate
                    prev(neighbor) = currentNode
                    prevEdge(neighbor) = edge

                    ' queue.Contains keeps each node queued at most once. A lowered cost is picked
                    ' up through dist at the next sort.
                    If Not queue.Contains(neighbor) Then
                        queue.Add(neighbor)
                    End If

                End If

            Next

        End While

        TaxiLog.Info(
        "MobileRouter: Kein Weg von " &
        $"{wantedFrom} nach {wantedTo} gefunden."
    )

        Return Nothing

    End Function

    ' ---------------------------------------------------------
    ' COST-BASIERTE ROUTE ZU EINEM ZIELNODE
    ' ---------------------------------------------------------
    Private Function FindRouteToNode(startNode As BeyondATCTaxiGraph.TaxiNode,
                                goalNode As BeyondATCTaxiGraph.TaxiNode,
                                preferredTaxiway As String) As BeyondATCTaxiRoute
        ' Search to one specific node, using the same edge filter and penalty rules as the taxiway
        ' searches, with a list queue sorted by cost.
        If startNode Is Nothing OrElse goalNode Is Nothing Then Return Nothing
        ' Start and goal are the same node, so the route holds only that node and needs no search.
        If Object.ReferenceEquals(startNode, goalNode) Then
            Dim singleRoute As New BeyondATCTaxiRoute()
            singleRoute.Nodes.Add(startNode)
            Return singleRoute
        End If

        ' With no preferred taxiway, only PathType 2 edges get the factor, which is how the hold
        ' step in CalculateDepartureRoute calls this.
        Dim wantedFrom As String = NormalizeTaxiway(preferredTaxiway)

        Dim queue As New List(Of BeyondATCTaxiGraph.TaxiNode)()
        Dim visited As New HashSet(Of BeyondATCTaxiGraph.TaxiNode)()
        Dim dist As New Dictionary(Of BeyondATCTaxiGraph.TaxiNode, Double)()
        Dim prev As New Dictionary(Of BeyondATCTaxiGraph.TaxiNode, BeyondATCTaxiGraph.TaxiNode)()

        dist(startNode) = 0.0
        queue.Add(startNode)

        While queue.Count > 0

            Dim currentNode As BeyondATCTaxiGraph.TaxiNode =
            queue.OrderBy(Function(node) dist(node)).First()

            queue.Remove(currentNode)

            If visited.Contains(currentNode) Then Continue While

            ' Stopping when the goal is settled makes the cost through prev the lowest possible
            ' under the penalized costs.
            If Object.ReferenceEquals(currentNode, goalNode) Then
                Return ReconstructRoute(startNode, currentNode, prev)
            End If

            visited.Add(currentNode)

            For Each edge As BeyondATCTaxiGraph.TaxiEdge In currentNode.Edges

                If Not IsMobileRoutingEdge(edge) Then Continue For

                Dim neighbor As BeyondATCTaxiGraph.TaxiNode = edge.ToNode
                ' The neighbour is non-null here because IsMobileRoutingEdge already rejected
                ' edges without a ToNode.
                If visited.Contains(neighbor) Then Continue For

                Dim edgeCost As Double = GetEdgeCost(edge)
                Dim taxiway As String = NormalizeTaxiway(edge.Taxiway)

                If wantedFrom = "" Then
                    If edge.PathType = 2 Then edgeCost *= OFF_NAME_FACTOR
                Else
                    If Not TaxiwayMatches(taxiway, wantedFrom) Then edgeCost *= OFF_NAME_FACTOR
                End If

                Dim candidate As Double = dist(currentNode) + edgeCost

                If Not dist.ContainsKey(neighbor) OrElse candidate < dist(neighbor) Then

                    dist(neighbor) = candidate
                    prev(neighbor) = currentNode

                    If Not queue.Contains(neighbor) Then
                        queue.Add(neighbor)
                    End If

                End If

            Next

        End While

        ' goalNode is known to be non-null here, so its Guid can be logged.
        TaxiLog.Info($"MobileRouter: Zielnode {goalNode.Guid} nicht erreichbar.")
        Return Nothing

    End Function

    ''' <summary>
    ''' Prüft, ob eine bestimmte Taxiway-Bezeichnung über einen Node geht.
    ''' </summary>
    Private Function NodeTouchesTaxiway(node As BeyondATCTaxiGraph.TaxiNode, taxiway As String) As Boolean
        ' True if at least one routable edge leaving the node carries the name. Gate edges and
        ' other PathTypes do not count.
        If node Is Nothing Then Return False
        For Each edge As BeyondATCTaxiGraph.TaxiEdge In node.Edges
            If IsMobileRoutingEdge(edge) Then
                Dim edgeTaxiway As String = NormalizeTaxiway(edge.Taxiway)

                If TaxiwayMatches(edgeTaxiway, taxiway) Then
                    Return True
                End If
            End If

        Next
        Return False
    End Function
    ''' <summary>
    ''' Both sides are normalized, and a blank name on either side never matches. Example: " a "
    ''' matches "A", but "" does not match "".
    ''' </summary>
    Private Function TaxiwayMatches(edgeTaxiway As String, wantedTaxiway As String) As Boolean
        Dim edge As String = NormalizeTaxiway(edgeTaxiway)
        Dim wanted As String = NormalizeTaxiway(wantedTaxiway)

        If edge = "" OrElse wanted = "" Then Return False

        Return edge = wanted

    End Function

    ''' <summary>
    ''' Routing cost is the geographic length between the edge's end nodes; edge.Cost is only
    ''' logged, not used.
    ''' </summary>
    Private Function GetEdgeCost(edge As BeyondATCTaxiGraph.TaxiEdge) As Double

        If edge Is Nothing Then Return Double.MaxValue
        If edge.FromNode Is Nothing OrElse edge.ToNode Is Nothing Then Return Double.MaxValue

        ' GeoDistance is applied to the edge's two end nodes.
        Dim geoLength As Double = BeyondATCTaxiGraph.GeoDistance(edge.FromNode, edge.ToNode)

        If geoLength > 0 Then
            Return geoLength
        End If

        ' Coincident or zero-length edges still cost 1, so a route through them cannot be free.
        Return 1.0
    End Function
    ''' <summary>
    ''' Walks predecessor links from the goal back to the first node without a predecessor, then
    ''' reverses. Example: prev D→C, C→A with goal D gives A, C, D.
    ''' </summary>
    Private Function ReconstructRoute(startNode As BeyondATCTaxiGraph.TaxiNode,
                                      goalNode As BeyondATCTaxiGraph.TaxiNode,
                                      previous As Dictionary(Of BeyondATCTaxiGraph.TaxiNode, BeyondATCTaxiGraph.TaxiNode)) As BeyondATCTaxiRoute

        Dim points As New List(Of BeyondATCTaxiGraph.TaxiNode)

        Dim current As BeyondATCTaxiGraph.TaxiNode = goalNode

        points.Add(current)

        ' The loop ends at the start because the start never receives a predecessor entry.
        While previous.ContainsKey(current)
            current = previous(current)
            points.Add(current)
        End While

        ' The list was built from goal to start and is reversed into driving order.
        points.Reverse()

        Dim route As New BeyondATCTaxiRoute()
        route.Nodes.AddRange(points)

        Return route

    End Function

    ' ---------------------------------------------------------
    ' PATHTYPE-DIAGNOSE
    ' ---------------------------------------------------------
    Private Sub LogPathTypes(startNode As BeyondATCTaxiGraph.TaxiNode,
                             endNode As BeyondATCTaxiGraph.TaxiNode,
                             previous As Dictionary(Of BeyondATCTaxiGraph.TaxiNode, BeyondATCTaxiGraph.TaxiNode),
                             previousEdge As Dictionary(Of BeyondATCTaxiGraph.TaxiNode, BeyondATCTaxiGraph.TaxiEdge),
                             description As String)

        ' Diagnostics only. Any exception is caught and logged so that a logging problem never
        ' discards a route that was found.
        Try

            Dim route As New List(Of BeyondATCTaxiGraph.TaxiNode)()
            Dim edges As New List(Of BeyondATCTaxiGraph.TaxiEdge)()

            Dim current = endNode
            route.Add(current)

            ' The walk also stops if the chain breaks before the start, so a partial path is still
            ' logged.
            While Not Object.ReferenceEquals(current, startNode)

                If Not previous.ContainsKey(current) Then
                    Exit While
                End If

                ' An edge slot is added even when no edge is recorded, which keeps edges(i)
                ' aligned with the step from route(i) to route(i+1).
                If previousEdge.ContainsKey(current) Then
                    edges.Add(previousEdge(current))
                Else
                    edges.Add(Nothing)
                End If

                current = previous(current)
                route.Add(current)

            End While

            ' After both lists are reversed, edges(i) connects route(i) to route(i+1).
            route.Reverse()
            edges.Reverse()

            Dim types As New List(Of String)()
            Dim taxiways As New List(Of String)()

            For Each edge As BeyondATCTaxiGraph.TaxiEdge In edges

                If edge Is Nothing Then Continue For

                types.Add(edge.PathType.ToString())
                taxiways.Add(If(edge.Taxiway, ""))

            Next

            TaxiLog.Info(
            $"MobileRouter PATH {description}: " &
            $"Types=[{String.Join(",", types)}] " &
            $"Taxiways=[{String.Join(",", taxiways)}]"
        )

            ' ---------------------------------------------------------
            ' Detaillierte Pfad-Ausgabe
            ' ---------------------------------------------------------
            TaxiLog.Info($"MobileRouter PATH DETAIL {description}:")

            ' Each edge prints its end nodes, name, PathType, gate flag, raw Cost and the cost the
            ' router actually used.
            For i As Integer = 0 To edges.Count - 1

                Dim edge As BeyondATCTaxiGraph.TaxiEdge = edges(i)

                If edge Is Nothing Then
                    TaxiLog.Info($"  [{i:00}] EDGE = Nothing")
                    Continue For
                End If

                Dim fromNode As BeyondATCTaxiGraph.TaxiNode = Nothing
                Dim toNode As BeyondATCTaxiGraph.TaxiNode = Nothing

                ' The bounds checks protect against edge and node lists of different lengths after
                ' a broken chain, printing NULL instead of failing.
                If i < route.Count Then
                    fromNode = route(i)
                End If

                If (i + 1) < route.Count Then
                    toNode = route(i + 1)
                End If

                Dim fromGuid As String = "NULL"
                Dim toGuid As String = "NULL"

                If fromNode IsNot Nothing Then
                    fromGuid = fromNode.Guid
                End If

                If toNode IsNot Nothing Then
                    toGuid = toNode.Guid
                End If

                Dim tw As String = If(edge.Taxiway, "")

                ' GeoLength shows GetEdgeCost, so a zero-length edge appears as 1.000 here.
                Dim geoLength As Double = GetEdgeCost(edge)

                TaxiLog.Info(
                $"  [{i:00}] " &
                $"{fromGuid} -> {toGuid} | " &
                $"Taxiway='{tw}' | " &
                $"PathType={edge.PathType} | " &
                $"IsGate={edge.IsGate} | " &
                $"RawCost={edge.Cost:F3} | " &
                $"GeoLength={geoLength:F3}"
            )

            Next

            TaxiLog.Info($"MobileRouter PATH DETAIL END {description}")

        Catch ex As Exception
            ' Only the message is logged. The route search continues normally.
            TaxiLog.Info("MobileRouter LogPathTypes Error: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Canonical form for taxiway and holding-point names: trimmed and upper-case. Null and
    ''' whitespace both become "", which every comparison treats as no name.
    ''' </summary>
    Private Function NormalizeTaxiway(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        Return value.Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Parses text shaped like "Taxi to holding point B, runway 18 via A, B, cross runway 09, F.".
    ''' It returns Nothing when either pattern fails and returns a possibly empty leg list
    ''' otherwise.
    ''' </summary>
    Private Function ParseTaxiInstruction(atcText As String) As TaxiInstruction

        If String.IsNullOrWhiteSpace(atcText) Then Return Nothing

        ' Group 1 is the lazy part before "via" and group 2 is everything after it. For the
        ' example text these are "holding point B, runway 18" and "A, B, cross runway 09, F.".
        Dim m As Match =
        Regex.Match(
            atcText.Trim(),
            "taxi\s+to\s+(.+?)\s*,?\s+via\s+(.+)$",
            RegexOptions.IgnoreCase
        )

        If Not m.Success Then Return Nothing

        Dim beforeVia As String = m.Groups(1).Value.Trim()
        Dim afterVia As String = m.Groups(2).Value.Trim()

        ' The holding point and runway must appear in this order. Case is ignored, so "b" and
        ' "18l" are also accepted and upper-cased below.
        Dim mHP As Match =
        Regex.Match(
            beforeVia,
            "holding\s+point\s+([A-Z0-9]+)\s*,?\s*runway\s+([A-Z0-9]+)",
            RegexOptions.IgnoreCase
        )

        ' Without a holding point and runway there is no destination, so the clearance counts as
        ' unreadable.
        If Not mHP.Success Then Return Nothing

        Dim info As New TaxiInstruction()

        info.HoldingPoint = NormalizeTaxiway(mHP.Groups(1).Value)
        ' The runway is upper-cased directly because the pattern guarantees it is non-blank.
        info.Runway = mHP.Groups(2).Value.Trim().ToUpperInvariant()

        ' Built once per parse from every graph edge, gates included, to filter the via tokens.
        Dim availableTaxiways As HashSet(Of String) = GetAvailableTaxiways()

        For Each raw As String In afterVia.Split(","c)

            ' TrimEnd removes the trailing sentence period, so "F." becomes "F".
            Dim part As String = raw.Trim().TrimEnd("."c)

            If String.IsNullOrWhiteSpace(part) Then Continue For

            ' The whole part must be a crossing phrase, for example "cross runway 09" or "crossing
            ' 27", and the single token after it is captured.
            Dim mCrossing As Match =
            Regex.Match(
                part,
                "^cross(?:ing)?\s+(?:runway\s+)?(\S+)$",
                RegexOptions.IgnoreCase
            )

            ' Crossings are stored apart and never become legs.
            If mCrossing.Success Then
                info.Crossings.Add(
                mCrossing.Groups(1).Value.Trim().ToUpperInvariant()
            )
                Continue For
            End If

            Dim taxiway As String = NormalizeTaxiway(part)

            ' Tokens that name no taxiway in the graph, such as stray words, are silently dropped
            ' instead of failing the parse.
            If availableTaxiways.Contains(taxiway) Then

                ' A repeated consecutive name, as in "A, A, B", is stored once so that no empty
                ' A→A segment is routed.
                If info.Legs.Count = 0 OrElse info.Legs(info.Legs.Count - 1) <> taxiway Then
                    info.Legs.Add(taxiway)
                End If

            End If

        Next

        ' The instruction may have no legs. CalculateDepartureRoute rejects that case.
        Return info

    End Function
    ''' <summary>
    ''' Every non-blank taxiway name on any edge, including gate edges and PathTypes the router
    ''' never drives.
    ''' </summary>
    Private Function GetAvailableTaxiways() As HashSet(Of String)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each node As BeyondATCTaxiGraph.TaxiNode In _graph.Nodes.Values

            For Each edge As BeyondATCTaxiGraph.TaxiEdge In node.Edges

                ' Null edges are skipped, but node entries are read without a check.
                If edge Is Nothing Then Continue For

                Dim taxiway As String = NormalizeTaxiway(edge.Taxiway)

                If taxiway = "" Then Continue For

                result.Add(taxiway)

            Next

        Next

        Return result

    End Function

    ''' <summary>
    ''' Blank inputs are rejected here, so the graph lookup only ever receives both a holding point
    ''' and a runway.
    ''' </summary>
    Private Function ResolveHoldingDestination(holdingPoint As String,
                                               runway As String) As BeyondATCTaxiGraph.TaxiNode

        If String.IsNullOrWhiteSpace(holdingPoint) Then Return Nothing
        If String.IsNullOrWhiteSpace(runway) Then Return Nothing

        ' The node choice for a holding point and runway is made inside BeyondATCTaxiGraph.
        Return _graph.FindHoldingPointNearRunway(holdingPoint, runway)

    End Function

    ''' <summary>
    ''' Appends source to destination, dropping the source's first node when it is the same object
    ''' as destination's last node. Example: [S, X] plus [X, Y, Z] gives [S, X, Y, Z].
    ''' </summary>
    Private Sub AppendRoute(destination As BeyondATCTaxiRoute,
                            source As BeyondATCTaxiRoute)

        If destination Is Nothing Then Return
        If source Is Nothing Then Return
        If source.Nodes.Count = 0 Then Return

        Dim startIndex As Integer = 0

        ' Identity is compared, not equality, because segments share the actual node objects at
        ' their junctions.
        If destination.Nodes.Count > 0 AndAlso
       Object.ReferenceEquals(
           destination.Nodes(destination.Nodes.Count - 1),
           source.Nodes(0)
       ) Then

            startIndex = 1

        End If

        For i As Integer = startIndex To source.Nodes.Count - 1
            destination.Nodes.Add(source.Nodes(i))
        Next

    End Sub

    ''' <summary>
    ''' Returns targetNode itself when it has a routable edge on the taxiway. Otherwise it returns
    ''' the graph node on that taxiway nearest to targetNode, or Nothing if no node touches it.
    ''' </summary>
    Private Function FindClosestNodeOnTaxiway(taxiway As String,
                                               targetNode As BeyondATCTaxiGraph.TaxiNode) As BeyondATCTaxiGraph.TaxiNode

        If targetNode Is Nothing Then Return Nothing

        Dim wanted As String = NormalizeTaxiway(taxiway)

        If wanted = "" Then Return Nothing

        ' Wenn Ziel-Node selbst noch auf dem Taxiway liegt,
        ' die Holding Point Node behalten.
        If NodeTouchesTaxiway(targetNode, wanted) Then
            Return targetNode
        End If

        Dim bestNode As BeyondATCTaxiGraph.TaxiNode = Nothing
        Dim bestDistance As Double = Double.MaxValue

        For Each candidate As BeyondATCTaxiGraph.TaxiNode In _graph.Nodes.Values

            ' Only nodes with a routable edge of the wanted name are candidates, so the result can
            ' be reached along that taxiway.
            If Not NodeTouchesTaxiway(candidate, wanted) Then Continue For

            ' BeyondATCTaxiGraph.Distance is used here, not the GeoDistance that prices edges.
            ' Strict less-than keeps the first nearest node on ties.
            Dim d As Double = BeyondATCTaxiGraph.Distance(candidate, targetNode)

            If d < bestDistance Then
                bestDistance = d
                bestNode = candidate
            End If

        Next

        Return bestNode
    End Function

    ''' <summary>
    ''' Dumps every edge of one node, gates and non-routable PathTypes included, with a blank name
    ''' shown as &lt;blank&gt;. This shows why the node matched or failed a taxiway test.
    ''' </summary>
    Private Sub LogNodeEdges(node As BeyondATCTaxiGraph.TaxiNode,
                             label As String)

        If node Is Nothing Then Return

        TaxiLog.Info(
        $"MobileRouter NODE {label}: {node.Guid}"
    )

        ' All edges are printed, not just the ones IsMobileRoutingEdge accepts, so this listing
        ' can show more names than the search used.
        For Each edge As BeyondATCTaxiGraph.TaxiEdge In node.Edges

            If edge Is Nothing Then Continue For

            Dim toGuid As String = "<null>"

            If edge.ToNode IsNot Nothing Then
                toGuid = edge.ToNode.Guid
            End If

            Dim twName As String = NormalizeTaxiway(edge.Taxiway)

            If twName = "" Then twName = "<blank>"

            TaxiLog.Info(
            $"  EDGE -> {toGuid} | " &
            $"Taxiway={twName} | " &
            $"PathType={edge.PathType} | " &
            $"Cost={edge.Cost}"
        )

        Next

    End Sub

End Class
