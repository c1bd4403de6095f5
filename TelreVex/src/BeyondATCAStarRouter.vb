' Finds taxi routes over a BeyondATCTaxiGraph by walking node edges in one of two searches.
' RunAStar serves FindRoute, which stops on a given goal node, and FindRouteUntilTaxiway, which
' stops on the first node after the start that has an edge on a named taxiway. CanUseEdge decides
' which edges the search may follow under an optional allowed-taxiway list, and EdgeCost adds
' penalties to each edge's base cost. FindGateConnectorToTaxiway is a breadth-first search that
' crosses only gate or unnamed edges. Both searches build their result with ReconstructPath from a
' child-to-parent map, and return Nothing when nothing is reachable.
Imports System
Imports System.Collections.Generic
Imports System.Linq

Public Class BeyondATCAStarRouter

    Private ReadOnly _graph As BeyondATCTaxiGraph

    Public Sub New(graph As BeyondATCTaxiGraph)
        _graph = graph
    End Sub

    Public Function FindRoute(start As BeyondATCTaxiGraph.TaxiNode, goal As BeyondATCTaxiGraph.TaxiNode, Optional allowedTaxiways As List(Of String) = Nothing) As BeyondATCTaxiRoute
        If start Is Nothing Then Throw New ArgumentNullException(NameOf(start))
        If goal Is Nothing Then Throw New ArgumentNullException(NameOf(goal))

        ' Passing Nothing as the goal is what switches RunAStar into stop-at-taxiway mode, so the
        ' goal must stay non-null here.
        Return RunAStar(start, goal, Nothing, allowedTaxiways)
    End Function

    Public Function FindRouteUntilTaxiway(start As BeyondATCTaxiGraph.TaxiNode, destinationTaxiway As String, allowedTaxiways As List(Of String)) As BeyondATCTaxiRoute
        If start Is Nothing Then Throw New ArgumentNullException(NameOf(start))
        ' The taxiway check is what ends this search, so it needs a real name; with no goal node
        ' the heuristic is zero and the search expands nodes in order of accumulated cost.
        If String.IsNullOrWhiteSpace(destinationTaxiway) Then Throw New ArgumentException(NameOf(destinationTaxiway))

        Return RunAStar(start, Nothing, destinationTaxiway, allowedTaxiways)
    End Function

    ''' <summary>
    ''' Exactly one of goalNode and stopAtTaxiway is expected to be set. Every node in openList has
    ''' a gScore and fScore entry, and closed nodes are never reopened.
    ''' </summary>
    Private Function RunAStar(startNode As BeyondATCTaxiGraph.TaxiNode, goalNode As BeyondATCTaxiGraph.TaxiNode, stopAtTaxiway As String, allowedTaxiways As List(Of String)) As BeyondATCTaxiRoute
        Dim openList As New List(Of BeyondATCTaxiGraph.TaxiNode)()
        Dim closedSet As New HashSet(Of BeyondATCTaxiGraph.TaxiNode)()

        Dim cameFrom As New Dictionary(Of BeyondATCTaxiGraph.TaxiNode, BeyondATCTaxiGraph.TaxiNode)()
        Dim gScore As New Dictionary(Of BeyondATCTaxiGraph.TaxiNode, Double)()
        Dim fScore As New Dictionary(Of BeyondATCTaxiGraph.TaxiNode, Double)()

        openList.Add(startNode)
        gScore(startNode) = 0.0
        fScore(startNode) = 0.0

        While openList.Count > 0
            ' Each step scans the whole open list for the lowest fScore. OrderBy is stable, so
            ' ties go to the node added earliest.
            Dim current = openList.OrderBy(Function(n) fScore(n)).First()

            ' The goal is tested when a node is taken from the open list, not when it is first
            ' reached, so a cheaper path found later can still replace the first one.
            If goalNode IsNot Nothing AndAlso current Is goalNode Then
                Return ReconstructPath(cameFrom, current)
            End If

            ' The start node is excluded, so a start that already touches the taxiway does not
            ' give a one-node route; the search moves on to the next matching node.
            If goalNode Is Nothing AndAlso Not String.IsNullOrWhiteSpace(stopAtTaxiway) AndAlso current IsNot startNode Then
                If NodeTouchesTaxiway(current, stopAtTaxiway) Then
                    Return ReconstructPath(cameFrom, current)
                End If
            End If

            openList.Remove(current)
            closedSet.Add(current)

            ' Edges are followed only from the current node to edge.ToNode, so an edge must exist
            ' in that direction.
            For Each edge In current.Edges
                If Not CanUseEdge(edge, allowedTaxiways) Then Continue For

                Dim neighbor = edge.ToNode
                If closedSet.Contains(neighbor) Then Continue For

                Dim tentativeG = gScore(current) + EdgeCost(edge)

                ' A neighbour's parent and score change when it is first reached or when a
                ' strictly cheaper path to it is found; an equal-cost path keeps the earlier
                ' parent.
                If Not gScore.ContainsKey(neighbor) OrElse tentativeG < gScore(neighbor) Then
                    cameFrom(neighbor) = current
                    gScore(neighbor) = tentativeG

                    Dim h As Double = 0.0
                    ' In stop-at-taxiway mode h stays 0, so fScore equals gScore and the first
                    ' matching node taken from the list is the cheapest one to reach.
                    If goalNode IsNot Nothing Then
                        h = BeyondATCTaxiGraph.Distance(neighbor, goalNode)
                    End If

                    fScore(neighbor) = tentativeG + h

                    If Not openList.Contains(neighbor) Then
                        openList.Add(neighbor)
                    End If
                End If
            Next
        End While

        ' The open list ran out without reaching the goal or the taxiway, so callers must handle
        ' Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' A node touches a taxiway when any of its outgoing edges matches it by prefix, so asking for
    ''' "A" also accepts a node with an edge on "A1".
    ''' </summary>
    Private Function NodeTouchesTaxiway(node As BeyondATCTaxiGraph.TaxiNode, taxiway As String) As Boolean
        If node Is Nothing Then Return False

        For Each edge In node.Edges
            If EdgeMatchesTaxiway(edge, taxiway) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' The checks run in order: an edge with no target is rejected. Gate edges, unnamed edges and
    ''' names starting with LINK are always allowed, whatever the list says. An empty or missing
    ''' list allows everything. Otherwise the trimmed name must equal an entry, ignoring case.
    ''' </summary>
    Private Function CanUseEdge(edge As BeyondATCTaxiGraph.TaxiEdge, allowedTaxiways As List(Of String)) As Boolean
        If edge Is Nothing OrElse edge.ToNode Is Nothing Then Return False

        ' Gates are interest points. Do not let taxiway names inside gate nodes
        ' accidentally restrict the route.
        If edge.IsGate Then Return True

        If String.IsNullOrWhiteSpace(edge.Taxiway) Then Return True

        ' LINK taxiways are taxiways too.
        Dim taxiway = edge.Taxiway.Trim().ToUpperInvariant()
        ' In the taxi network, LINK nodes belong to the surrounding taxi system.
        ' They must not act as arbitrary boundaries during ATC progression.
        If taxiway.StartsWith("LINK") Then Return True

        If allowedTaxiways Is Nothing OrElse allowedTaxiways.Count = 0 Then
            Return True
        End If

        For Each allowed In allowedTaxiways
            If String.IsNullOrWhiteSpace(allowed) Then Continue For
            If String.Equals(taxiway, allowed.Trim(), StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        Return False
    End Function

    Private Function CanUseEdge_V1(edge As BeyondATCTaxiGraph.TaxiEdge, allowedTaxiways As List(Of String)) As Boolean
        If edge Is Nothing Then
            Return False
        End If
        If allowedTaxiways Is Nothing OrElse allowedTaxiways.Count = 0 Then
            Return True
        End If
        If String.IsNullOrWhiteSpace(edge.Taxiway) Then
            Return True
        End If

        If edge.Taxiway.Trim.ToUpper.StartsWith("LINK") Then
            Return True
        End If

        For Each allowed In allowedTaxiways
            If EdgeMatchesTaxiway(edge, allowed) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Both names are trimmed and uppercased, then matched on equality or prefix. For example " a "
    ''' against edge "A2" gives "A" and "A2", and "A2" starts with "A", so it matches. A blank name
    ''' on either side never matches.
    ''' </summary>
    Private Function EdgeMatchesTaxiway(edge As BeyondATCTaxiGraph.TaxiEdge, taxiway As String) As Boolean
        If edge Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(edge.Taxiway) Then Return False
        If String.IsNullOrWhiteSpace(taxiway) Then Return False

        Dim edgeTaxiway = edge.Taxiway.Trim().ToUpper()
        Dim allowedTaxiway = taxiway.Trim().ToUpper()

        If edgeTaxiway = allowedTaxiway Then
            Return True
        End If
        If edgeTaxiway.StartsWith(allowedTaxiway) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The penalties add up on top of edge.Cost. For example, an unnamed gate edge 30 feet wide
    ''' with base cost 10 costs 10 + 3 + 5 + 5 = 23. The unnamed and LINK penalties cannot both
    ''' apply, since a LINK name is not blank.
    ''' </summary>
    Private Function EdgeCost(edge As BeyondATCTaxiGraph.TaxiEdge) As Double
        Dim cost As Double = edge.Cost
        ' Beyond ATC metadata is not perfectly consistent.
        ' In many cases a connector inside an airplane area can miss taxiway/roadfixed metadata.
        ' Do not make these edges appear as "free wormholes" to the other runway.
        If String.IsNullOrWhiteSpace(edge.Taxiway) Then
            cost += 3.0
        End If

        ' We do not exclude LINK taxiways from A* expansion.
        ' But we penalize them slightly so that they are not chosen unnecessarily.
        If edge.Taxiway IsNot Nothing AndAlso edge.Taxiway.Trim().ToUpper().StartsWith("LINK") Then
            cost += 2.0
        End If

        If edge.IsGate Then
            cost += 5.0
        End If

        ' Narrow connectors should be usable, but they are not preferred as normal
        ' runway-exit connectors. The A* cost keeps them available as fallback.
        If edge.WidthFeet > 0 AndAlso edge.WidthFeet < 50 Then
            cost += 5.0
        End If

        Return cost
    End Function

    ''' <summary>
    ''' Each step puts the parent in front of the list, so the route runs from the search start to
    ''' current. The start has no parent entry, which ends the loop.
    ''' </summary>
    Private Function ReconstructPath(
            cameFrom As Dictionary(Of BeyondATCTaxiGraph.TaxiNode, BeyondATCTaxiGraph.TaxiNode),
            current As BeyondATCTaxiGraph.TaxiNode
    ) As BeyondATCTaxiRoute
        Dim route As New BeyondATCTaxiRoute()

        route.Nodes.Insert(0, current)

        While cameFrom.ContainsKey(current)
            current = cameFrom(current)
            route.Nodes.Insert(0, current)
        End While

        Return route
    End Function


    Private Function IsUnnamedConnectorBetweenAllowedTaxiways(
    fromNode As BeyondATCTaxiGraph.TaxiNode,
    toNode As BeyondATCTaxiGraph.TaxiNode,
    allowedTaxiways As List(Of String)) As Boolean
        If fromNode Is Nothing OrElse toNode Is Nothing Then
            Return False
        End If

        If allowedTaxiways Is Nothing OrElse allowedTaxiways.Count = 0 Then
            Return False
        End If

        Dim sourceTaxiways = GetAllowedTaxiwaysAtNode(fromNode, allowedTaxiways)
        Dim targetTaxiways = GetAllowedTaxiwaysAtNode(toNode, allowedTaxiways)

        If sourceTaxiways.Count = 0 OrElse targetTaxiways.Count = 0 Then
            Return False
        End If

        If sourceTaxiways.Overlaps(targetTaxiways) Then
            Return True
        End If
        Return sourceTaxiways.Count > 0 AndAlso targetTaxiways.Count > 0
    End Function

    Private Function GetAllowedTaxiwaysAtNode(
    node As BeyondATCTaxiGraph.TaxiNode,
    allowedTaxiways As List(Of String)) As HashSet(Of String)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If node Is Nothing Then
            Return result
        End If

        For Each edge In node.Edges
            If edge Is Nothing OrElse String.IsNullOrWhiteSpace(edge.Taxiway) Then
                Continue For
            End If

            Dim taxiway = edge.Taxiway.Trim().ToUpperInvariant()

            For Each allowed In allowedTaxiways
                If String.IsNullOrWhiteSpace(allowed) Then
                    Continue For
                End If

                If String.Equals(taxiway, allowed.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    result.Add(taxiway)
                    Exit For
                End If
            Next
        Next

        Return result
    End Function


    ''' <summary>
    ''' Finds the shortest candidate path from a gate node to the first meaningful
    ''' node touching the requested taxiway. The first matching node is returned,
    ''' not the longest possible route.
    ''' </summary>
    Public Function FindGateConnectorToTaxiway(
    start As BeyondATCTaxiGraph.TaxiNode,
    taxiway As String) As BeyondATCTaxiRoute
        If start Is Nothing OrElse String.IsNullOrWhiteSpace(taxiway) Then
            Return Nothing
        End If

        Dim targetTaxiway = taxiway.Trim().ToUpperInvariant()

        Dim queue As New Queue(Of BeyondATCTaxiGraph.TaxiNode)()
        Dim visited As New HashSet(Of BeyondATCTaxiGraph.TaxiNode)()
        Dim parents As New Dictionary(Of BeyondATCTaxiGraph.TaxiNode, BeyondATCTaxiGraph.TaxiNode)()

        queue.Enqueue(start)
        visited.Add(start)

        While queue.Count > 0
            Dim current = queue.Dequeue()

            ' Unlike the A* stop test, this match is exact after trimming and ignores case, not a
            ' prefix match. The start node is also tested, so a start that already touches the
            ' taxiway returns a one-node route.
            If current.Edges.Any(Function(edge)
                                     Return edge IsNot Nothing _
                                        AndAlso Not String.IsNullOrWhiteSpace(edge.Taxiway) _
                                        AndAlso String.Equals(edge.Taxiway.Trim(), targetTaxiway, StringComparison.OrdinalIgnoreCase)
                                 End Function) Then
                Return ReconstructPath(parents, current)
            End If

            For Each edge In current.Edges
                If edge Is Nothing OrElse edge.ToNode Is Nothing Then
                    Continue For
                End If

                ' Only gate edges and unnamed edges are followed. Any named taxiway edge,
                ' including a LINK, ends the walk in that direction.
                If Not edge.IsGate AndAlso Not String.IsNullOrWhiteSpace(edge.Taxiway) Then
                    Continue For
                End If

                Dim nextNode = edge.ToNode
                ' HashSet.Add returns False for a node already seen, so each node is queued once
                ' and keeps its first parent.
                If visited.Add(nextNode) Then
                    parents(nextNode) = current
                    queue.Enqueue(nextNode)
                End If
            Next
        End While

        Return Nothing
    End Function

End Class
