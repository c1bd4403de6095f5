''' <summary>
''' Holds an airport taxi network as an undirected graph: positioned nodes, directed edges added in
''' pairs, an index of which nodes lie on each taxiway name, and parking spots tied to taxi nodes by
''' connectors. Loading goes through AddNode first, then AddPath and AddParkingConnector (both drop
''' input whose nodes are not yet known) and AddParking; FinalizeMobileGraph then prunes edgeless
''' nodes and FinalizeParkings attaches each parking to its connector's node. All queries read the
''' shared Nodes and TaxiwayNodes dictionaries: name resolution widens a base name to its digit
''' variants, nearest-node lookups measure on the flat BiasX/BiasZ plane, and several Dijkstra and
''' breadth-first searches return node lists from start to goal, with costs scaled by preferred
''' taxiway, path type, allowed taxiway sets or taxiway changes. Runway methods rotate positions
''' into along-runway and sideways coordinates to find crossings, nearby hold lines and the
''' "min:max" edge keys that the searches skip as blocked.
''' </summary>
Public Class MSFSFacilityTaxiGraph

    ''' <summary>
    ''' Flat cost that FindRouteToTaxiwaySmart adds when an edge's taxiway name differs from the
    ''' name of the edge used to arrive; it is added after any ×20 factor, so a 40 m edge that
    ''' switches onto the preferred taxiway costs 40 + 36 = 76.
    ''' </summary>
    Private Const TAXIWAY_CHANGE_PENALTY As Double = 36.0
    ''' <summary>
    ''' Every loaded node keyed by its Index; AddNode keeps the first node given for an index, and
    ''' after FinalizeMobileGraph every remaining entry has at least one edge.
    ''' </summary>
    Private _Nodes As New Dictionary(Of Integer, Node)
    ''' <summary>
    ''' Maps each non-empty taxiway name, trimmed and upper-cased by AddPath, to the indexes of the
    ''' nodes at either end of its paths; the case-insensitive comparer lets lookups that only Trim
    ''' the name still match.
    ''' </summary>
    Private _TaxiwayNodes As New Dictionary(Of String, HashSet(Of Integer))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Connectors in the order they were added; several may share a start node or a parking index,
    ''' and FindTaxiPointForParking takes the first one for a parking.
    ''' </summary>
    Private _ParkingConnectors As New List(Of ParkingConnector)

    ''' <summary>
    ''' Looks for an edge of the named taxiway family that crosses the runway centerline inside the
    ''' runway's length, and returns the one whose crossing point lies nearest the runway center
    ''' measured along the runway. Names come from ResolveTaxiwayNames, so C also covers C2 or C-2
    ''' when no exact C key exists. Each candidate is logged; a blank or unresolved name, or no
    ''' crossing within the length, gives Nothing.
    ''' </summary>
    Public Function FindRunwayCrossingOnTaxiway(
    ByVal taxiway As String,
    ByVal runwayX As Double,
    ByVal runwayZ As Double,
    ByVal runwayHeading As Double,
    ByVal runwayLength As Double,
    ByVal runwayWidth As Double
) As Edge

        If String.IsNullOrWhiteSpace(taxiway) Then
            Return Nothing
        End If

        ' Resolved names are matched against edge Taxiway values, which AddPath stored trimmed and
        ' upper-cased.
        Dim lstrTaxiways = ResolveTaxiwayNames(taxiway.Trim.ToUpperInvariant)
        If lstrTaxiways.Count = 0 Then
            Return Nothing
        End If

        ' An edge whose Taxiway is Nothing is tested as an empty string, which ResolveTaxiwayNames
        ' never returns, so unnamed edges are never candidates.
        Dim larrAllowed As New HashSet(Of String)(lstrTaxiways, StringComparer.OrdinalIgnoreCase)

        ' Runway ackse
        Dim dblHeadingRad As Double = runwayHeading * Math.PI / 180.0
        ' The runway direction is the unit vector (sin h, cos h) in X/Z, so heading 0 points along
        ' +Z and heading 90 along +X.
        Dim sinA As Double = Math.Sin(dblHeadingRad)
        Dim cosA As Double = Math.Cos(dblHeadingRad)

        ' Inverse rotation
        Dim invCos As Double = Math.Cos(dblHeadingRad)
        ' With invCos = cos h and invSin = -sin h, dx*invCos + dz*invSin is the signed sideways
        ' offset from the centerline, the quantity BuildRunwayBlockedEdges calls lateral;
        ' alongStart and alongEnd below hold that offset for each end.
        Dim invSin As Double = -Math.Sin(dblHeadingRad)

        ' Half the length bounds the along-runway position of an accepted crossing, measured both
        ' ways from the center point.
        Dim dblHalfLength As Double = runwayLength / 2.0

        Dim lobjBestEdge As Edge = Nothing
        ' Double.MaxValue ensures the first accepted crossing always becomes the best so far.
        Dim ldblBestDist As Double = Double.MaxValue

        ' Every node's Edges are scanned, so each path is tested twice, once from each end.
        For Each laryNode In Nodes.Values

            For Each larrEdge In laryNode.Edges

                If larrEdge.FromNode Is Nothing OrElse larrEdge.ToNode Is Nothing Then Continue For

                If Not larrAllowed.Contains(If(larrEdge.Taxiway, "")) Then Continue For

                ' relativ position till runway center
                Dim dx1 As Double = larrEdge.FromNode.BiasX - runwayX
                Dim dz1 As Double = larrEdge.FromNode.BiasZ - runwayZ

                Dim dx2 As Double = larrEdge.ToNode.BiasX - runwayX
                Dim dz2 As Double = larrEdge.ToNode.BiasZ - runwayZ

                ' Rotate into runway local coordinates
                Dim alongStart As Double = dx1 * invCos + dz1 * invSin
                Dim alongEnd As Double = dx2 * invCos + dz2 * invSin

                ' must cross runway centerline
                If (alongStart < 0 AndAlso alongEnd > 0) OrElse
                   (alongStart > 0 AndAlso alongEnd < 0) Then

                    ' Only a strict sign change counts, so an end lying exactly on the centerline
                    ' does not qualify and the divisor cannot be zero. t is the fraction from
                    ' FromNode to ToNode where the offset reaches zero; offsets 20 and -30 give t
                    ' = 20 / 50 = 0.4.
                    Dim t As Double = alongStart / (alongStart - alongEnd)

                    ' px and pz are the along-runway positions (dx*sin + dz*cos) of the two ends,
                    ' and crossX interpolates them at t; along values -10 and 40 with t = 0.4 give
                    ' crossX = -10 + 0.4*50 = 10.
                    Dim px As Double = dx1 * sinA + dz1 * cosA
                    Dim pz As Double = dx2 * sinA + dz2 * cosA
                    Dim crossX As Double = px + t * (pz - px)

                    ' limit to runway length only
                    If Math.Abs(crossX) > dblHalfLength Then Continue For

                    ' Every candidate is on the centerline, so the distance that ranks them is the
                    ' position along the runway from its center, not a sideways offset.
                    Dim ldblLateral = Math.Abs(crossX)
                    ' chosen the closest crossing to centerline
                    TaxiLog.Info("[FACILITY CROSSING CANDIDATE] Taxiway=" & larrEdge.Taxiway & " | From=" & larrEdge.FromNode.Index & " | To=" & larrEdge.ToNode.Index & " | Along=" & crossX.ToString("F1") & " | Width=" & runwayWidth.ToString("F1"))

                    ' Strict < keeps the first of equal candidates; the reverse edge of the same
                    ' path gives t' = 1 - t and the same crossX, so whichever direction is
                    ' enumerated first is returned.
                    If ldblLateral < ldblBestDist Then
                        ldblBestDist = ldblLateral
                        lobjBestEdge = larrEdge
                    End If

                End If

            Next

        Next

        If lobjBestEdge IsNot Nothing Then
            TaxiLog.Info("[FACILITY CROSSING EDGE] Taxiway=" & lobjBestEdge.Taxiway & " | From=" & lobjBestEdge.FromNode.Index & " | To=" & lobjBestEdge.ToNode.Index)
        Else
            TaxiLog.Info("[FACILITY CROSSING EDGE] No crossing found for " & taxiway)
        End If

        Return lobjBestEdge

    End Function

    ''' <summary>
    ''' Performs the same crossing search as FindRunwayCrossingOnTaxiway: names resolved through
    ''' ResolveTaxiwayNames, the same rotation into runway coordinates, the same strict sign test on
    ''' the sideways offsets, and the same choice of the crossing nearest the runway center along
    ''' its length. A blank or unresolved name, or no crossing within half the runway length, gives
    ''' Nothing.
    ''' </summary>
    Public Function FindRunwayCrossingOnTaxiway_V2(
    ByVal taxiway As String,
    ByVal runwayX As Double,
    ByVal runwayZ As Double,
    ByVal runwayHeading As Double,
    ByVal runwayLength As Double,
    ByVal runwayWidth As Double
) As Edge

        If String.IsNullOrWhiteSpace(taxiway) Then
            Return Nothing
        End If

        Dim lstrTaxiways = ResolveTaxiwayNames(taxiway.Trim.ToUpperInvariant)
        If lstrTaxiways.Count = 0 Then
            Return Nothing
        End If

        Dim larrAllowed As New HashSet(Of String)(lstrTaxiways, StringComparer.OrdinalIgnoreCase)

        ' runway ackse vectors
        Dim dblHeadingRad As Double = runwayHeading * Math.PI / 180.0
        Dim sinA As Double = Math.Sin(dblHeadingRad)
        Dim cosA As Double = Math.Cos(dblHeadingRad)

        ' inverse rotation
        Dim invCos As Double = Math.Cos(dblHeadingRad)
        Dim invSin As Double = -Math.Sin(dblHeadingRad)

        Dim dblHalfLength As Double = runwayLength / 2.0

        Dim lobjBestEdge As Edge = Nothing
        Dim ldblBestLateral As Double = Double.MaxValue

        For Each laryNode In Nodes.Values

            For Each larrEdge In laryNode.Edges

                If larrEdge.FromNode Is Nothing OrElse larrEdge.ToNode Is Nothing Then Continue For

                ' only test tillhörande taxiway
                If Not larrAllowed.Contains(If(larrEdge.Taxiway, "")) Then Continue For

                ' relative to runway center
                Dim dx1 As Double = larrEdge.FromNode.BiasX - runwayX
                Dim dz1 As Double = larrEdge.FromNode.BiasZ - runwayZ

                Dim dx2 As Double = larrEdge.ToNode.BiasX - runwayX
                Dim dz2 As Double = larrEdge.ToNode.BiasZ - runwayZ

                ' rotate into runway coordinates
                Dim alongStart As Double = dx1 * invCos + dz1 * invSin
                Dim alongEnd As Double = dx2 * invCos + dz2 * invSin

                ' must cross runway centerline
                If (alongStart < 0 AndAlso alongEnd > 0) OrElse
                   (alongStart > 0 AndAlso alongEnd < 0) Then

                    ' Example: sideways offsets 12 and -4 give t = 12 / 16 = 0.75, three quarters
                    ' of the way from FromNode to ToNode.
                    Dim t As Double = alongStart / (alongStart - alongEnd)

                    Dim px As Double = dx1 * sinA + dz1 * cosA
                    Dim pz As Double = dx2 * sinA + dz2 * cosA
                    ' crossX is the along-runway position of the crossing; with runwayLength 2000
                    ' a crossing at crossX = -1050 lies beyond the far end and the half-length
                    ' test drops it.
                    Dim crossX As Double = px + t * (pz - px)

                    ' limit to runway length only
                    If Math.Abs(crossX) > dblHalfLength Then Continue For

                    ' chosen the closest crossing to centerline
                    Dim ldblLateral As Double = Math.Abs(crossX)


                    ' Debug Log
                    TaxiLog.Info("[FACILITY CROSSING CANDIDATE] Taxiway=" & larrEdge.Taxiway & " | From=" & larrEdge.FromNode.Index & " | To=" & larrEdge.ToNode.Index & " | Along=" & crossX.ToString("F1") & " | Width=" & runwayWidth.ToString("F1"))
                    ' Strict comparison keeps the earliest-enumerated candidate on ties, including
                    ' against the reverse edge of the same path, which yields an identical crossX.
                    If ldblLateral < ldblBestLateral Then

                        ldblBestLateral = ldblLateral
                        lobjBestEdge = larrEdge

                    End If

                End If

            Next

        Next

        If lobjBestEdge IsNot Nothing Then
            TaxiLog.Info("[FACILITY CROSSING EDGE] Taxiway=" & lobjBestEdge.Taxiway & " | From=" & lobjBestEdge.FromNode.Index & " | To=" & lobjBestEdge.ToNode.Index)
        Else
            TaxiLog.Info("[FACILITY CROSSING EDGE] No crossing found for " & taxiway)
        End If

        Return lobjBestEdge

    End Function

    ''' <summary>
    ''' Returns the first edge stored on fromNode that leads to a node with toNode's Index, or
    ''' Nothing. Matching is by Index, not by reference. Since AddPath adds one edge per direction,
    ''' swapping the arguments returns that path's reverse edge; when several paths join the same
    ''' pair, the one added first wins.
    ''' </summary>
    Public Function FindEdgeBetweenNodes(
    ByVal fromNode As Node,
    ByVal toNode As Node
) As Edge

        If fromNode Is Nothing OrElse toNode Is Nothing Then
            Return Nothing
        End If

        For Each larrEdge In fromNode.Edges

            If larrEdge.ToNode Is Nothing Then Continue For

            If larrEdge.ToNode.Index = toNode.Index Then
                Return larrEdge
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Dictionary med alla Noder i MSFS Facilitivet
    ''' </summary>
    Public ReadOnly Property Nodes As Dictionary(Of Integer, Node)
        Get
            ' Returns the live dictionary, so adding or removing entries through it changes what
            ' every search in this class sees.
            Return _Nodes
        End Get
    End Property
    ''' <summary>
    ''' Dictionary med alla Taxiway Noder
    ''' Key = Taxiway use Ordinanl
    ''' HashSet med alla Node-index för Key (Taxiway) 
    ''' </summary>
    Public ReadOnly Property TaxiwayNodes As Dictionary(Of String, HashSet(Of Integer))
        Get
            ' The live index; changing a set here changes what NodeTouchesTaxiway, the holding
            ' lookups and name resolution report.
            Return _TaxiwayNodes
        End Get
    End Property
    ''' <summary>
    ''' Lista med alla Parking Connectors i Facilitivet
    ''' Anslutningspunkter från Parking till Taxi Noder
    ''' </summary>
    Public ReadOnly Property ParkingConnectors As List(Of ParkingConnector)
        Get
            ' The live list, read directly by FindParkingStartNode and FindTaxiPointForParking.
            Return _ParkingConnectors
        End Get
    End Property

    ''' <summary>
    ''' Adderar en Nod till Nodes
    ''' Lagrar den i ett dictionary så att den kan läsas upp baserat på index
    ''' </summary>
    Public Sub AddNode(
        ByVal index As Integer,
        ByVal pointType As UInteger,
        ByVal orientation As UInteger,
        ByVal biasX As Double,
        ByVal biasZ As Double)

        ' A repeated index is ignored, so the first node given for an index keeps its type and
        ' position.
        If Not Nodes.ContainsKey(index) Then

            ' Edges starts empty and only AddPath fills it; a node still without edges when
            ' FinalizeMobileGraph runs is removed.
            Dim lobjNode As New Node With {
                                            .Index = index,
                                            .Type = pointType,
                                            .Orientation = orientation,
                                            .BiasX = biasX,
                                            .BiasZ = biasZ
                                          }

            Nodes.Add(index, lobjNode)

        End If

    End Sub
    ''' <summary>
    ''' Adderar en Path till Nodes (om inte typerna är anpassade för användning i taxi ignoreras de)
    ''' </summary>
    Public Sub AddPath(
        ByVal pathIndex As Integer,
        ByVal pathType As UInteger,
        ByVal width As Double,
        ByVal startIndex As Integer,
        ByVal endIndex As Integer,
        ByVal taxiway As String)

        ' Only path types 1, 2, 4 and 6 become edges; any other type is dropped before node
        ' lookup, so it adds no edges and its end nodes may later be pruned by
        ' FinalizeMobileGraph.
        If pathType <> 1 AndAlso pathType <> 2 AndAlso pathType <> 4 AndAlso pathType <> 6 Then Exit Sub

        Dim lobjStart As Node = Nothing
        Dim lobjEnd As Node = Nothing

        ' Both end nodes must already exist, so AddNode calls have to come first; a path naming an
        ' unknown node is dropped without notice.
        If Not Nodes.TryGetValue(startIndex, lobjStart) Then Exit Sub
        If Not Nodes.TryGetValue(endIndex, lobjEnd) Then Exit Sub

        ' Normalising here makes edge names and TaxiwayNodes keys trimmed upper case; a Nothing
        ' name becomes empty, leaving the path routable but not indexed under any taxiway.
        Dim lstrTaxiway As String = If(taxiway, String.Empty).Trim.ToUpperInvariant
        ' Straight-line distance between the ends in the BiasX/BiasZ plane, shared by both
        ' directions; it is 0 for two nodes at identical positions, which the searches then
        ' replace with 1, recompute or skip.
        Dim dblLength As Double = Distance(lobjStart, lobjEnd)

        Dim lobjForwardEdge As New Edge With {
                                            .PathIndex = pathIndex,
                                            .FromNode = lobjStart,
                                            .ToNode = lobjEnd,
                                            .Taxiway = lstrTaxiway,
                                            .PathType = pathType,
                                            .Width = width,
                                            .Length = dblLength
                                        }

        ' Each path becomes two directed edges, one on each end node, so a search can walk from
        ' any node using only its own Edges and the graph behaves as undirected. Calling AddPath
        ' twice for the same path adds a second pair instead of replacing the first.
        lobjStart.Edges.Add(lobjForwardEdge)

        Dim lobjBackEdge As New Edge With {
                                            .PathIndex = pathIndex,
                                            .FromNode = lobjEnd,
                                            .ToNode = lobjStart,
                                            .Taxiway = lstrTaxiway,
                                            .PathType = pathType,
                                            .Width = width,
                                            .Length = dblLength
                                        }

        ' Because the back edge always comes with the forward one, every node that some edge
        ' points to has an edge of its own, so pruning edgeless nodes in FinalizeMobileGraph never
        ' removes a node an edge still refers to.
        lobjEnd.Edges.Add(lobjBackEdge)

        ' Unnamed paths stay out of TaxiwayNodes; their end nodes appear there only if another
        ' named path touches them.
        If lstrTaxiway <> "" Then

            Dim larrNodes As HashSet(Of Integer) = Nothing

            If Not TaxiwayNodes.TryGetValue(lstrTaxiway, larrNodes) Then
                larrNodes = New HashSet(Of Integer)

                TaxiwayNodes.Add(lstrTaxiway, larrNodes)

            End If

            ' Both ends are recorded, so a node counts as touching a taxiway when it ends any path
            ' with that name, including a node where that taxiway meets another; the HashSet
            ' ignores repeats.
            larrNodes.Add(startIndex)
            larrNodes.Add(endIndex)

        End If

    End Sub

    ''' <summary>
    ''' Records that a parking links to taxi node startIndex; the connector is kept only if that
    ''' node exists at call time, so nodes must be added first. No edge is created, so parkings take
    ''' no part in the route searches; the link is read by FindParkingStartNode and
    ''' FindTaxiPointForParking. Repeated calls for the same parking add further connectors.
    ''' </summary>
    Public Sub AddParkingConnector(ByVal pathIndex As Integer, ByVal width As Double, ByVal startIndex As Integer, ByVal parkingIndex As Integer)

        If Not Nodes.ContainsKey(startIndex) Then Exit Sub

        Dim lobjConnector As New ParkingConnector With {
                                                            .PathIndex = pathIndex,
                                                            .StartNodeIndex = startIndex,
                                                            .ParkingIndex = parkingIndex,
                                                            .Width = width
                                                        }

        ParkingConnectors.Add(lobjConnector)

    End Sub

    ''' <summary>
    ''' Parkings keyed by their index; the name lookups scan the values in dictionary enumeration
    ''' order.
    ''' </summary>
    Private ReadOnly fobjParkings As New Dictionary(Of Integer, ParkingInfo)

    ''' <summary>
    ''' Stores a parking under its index with a display name from GetParkingDisplayName; its
    ''' TaxiPointIndex stays -1 until FinalizeParkings runs.
    ''' </summary>
    Public Sub AddParking(parkingIndex As Integer,
                          parkingName As UInteger,
                          parkingNumber As UInteger,
                          parkingSuffix As UInteger,
                          biasX As Double,
                          biasZ As Double)

        Dim lobjParking As New ParkingInfo With {
            .ParkingIndex = parkingIndex,
            .DisplayName = GetParkingDisplayName(parkingName, parkingNumber, parkingSuffix),
            .BiasX = biasX,
            .BiasZ = biasZ
        }

        ' Indexer assignment replaces any earlier parking with the same index, so the last call
        ' wins, unlike AddNode where the first call wins.
        fobjParkings(parkingIndex) = lobjParking
        ' debug
        If parkingNumber = 18 Then
            TaxiLog.Info("[PARKING RAW DEBUG] Index=" & parkingIndex & " | Name=" & parkingName & " | Number=" & parkingNumber & " | Suffix=" & parkingSuffix & " | DisplayName=" & lobjParking.DisplayName
            )
        End If

    End Sub

    ''' <summary>
    ''' Returns the first parking whose display name equals the trimmed input ignoring case, or
    ''' Nothing. With several parkings sharing a name, the one the dictionary enumerates first wins.
    ''' On a miss it logs each parking whose display name contains 18 before returning Nothing.
    ''' </summary>
    Public Function FindParkingByDisplayName(displayName As String) As ParkingInfo

        If String.IsNullOrWhiteSpace(displayName) Then Return Nothing

        ' först exakt match
        For Each lobjParking In fobjParkings.Values
            If String.Equals(
            lobjParking.DisplayName,
            displayName.Trim,
            StringComparison.OrdinalIgnoreCase) Then

                Return lobjParking
            End If
        Next

        ' debug
        For Each lobjParking In fobjParkings.Values
            If lobjParking.DisplayName.Contains("18") Then
                TaxiLog.Info("[GATE DEBUG] ParkingIndex=" & lobjParking.ParkingIndex & " | DisplayName=" & lobjParking.DisplayName)
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Copies, for each parking, the start node index of its first connector into TaxiPointIndex,
    ''' or -1 when it has none. The index is copied as is without a lookup in Nodes, so a connector
    ''' that FinalizeMobileGraph logged as invalid still supplies its pruned index here.
    ''' </summary>
    Public Sub FinalizeParkings()

        For Each lobjParking In fobjParkings.Values
            lobjParking.TaxiPointIndex = FindTaxiPointForParking(lobjParking.ParkingIndex)

        Next

    End Sub

    ''' <summary>
    ''' Finds the connector start node nearest the given position, counting only start nodes still
    ''' in Nodes with at least one edge, and returns it when within maxDistance (150 by default),
    ''' otherwise Nothing. Example: start nodes 90 and 160 away give the 90 one; if the nearest were
    ''' 160 away the result would be Nothing.
    ''' </summary>
    Public Function FindParkingStartNode(
    ByVal biasX As Double,
    ByVal biasZ As Double,
    Optional ByVal maxDistance As Double = 150.0
) As Node

        Dim lobjBestNode As Node = Nothing

        Dim ldblBestDist As Double = Double.MaxValue

        For Each larrConnector In ParkingConnectors

            Dim larrStartNode As Node = Nothing

            ' Connectors whose start node was pruned by FinalizeMobileGraph are skipped here; they
            ' remain in the list.
            If Not Nodes.TryGetValue(larrConnector.StartNodeIndex, larrStartNode) Then Continue For

            If larrStartNode.Edges.Count = 0 Then Continue For

            Dim dx As Double = larrStartNode.BiasX - biasX
            Dim dz As Double = larrStartNode.BiasZ - biasZ

            Dim ldblDist As Double = Math.Sqrt(dx * dx + dz * dz)

            ' Strict < keeps the earlier connector on ties; a start node shared by several
            ' connectors is simply measured again.
            If ldblDist < ldblBestDist Then
                ldblBestDist = ldblDist
                lobjBestNode = larrStartNode
            End If
        Next

        If lobjBestNode Is Nothing Then
            Return Nothing
        End If

        ' The limit is applied to the winner only; since it is the nearest, no other node could
        ' pass it.
        If ldblBestDist > maxDistance Then
            Return Nothing
        End If

        Return lobjBestNode

    End Function
    ''' <summary>
    ''' Lämnar bara Mobile Taxi noder så att Cirlces kan beräknas
    ''' </summary>
    Public Sub FinalizeMobileGraph()

        ' 1. Ta bort noder utan edges
        Dim larrDeadNodes = (From lobjNode In Nodes.Values
                             Where lobjNode.Edges.Count = 0
                             Select lobjNode.Index).ToList

        ' The indexes are collected into a list first so Nodes is not changed while its Values are
        ' enumerated. Run this after every AddPath: a node pruned here cannot get edges later,
        ' because AddPath drops paths whose nodes are missing.
        For Each larrNodeIndex In larrDeadNodes
            Nodes.Remove(larrNodeIndex)
        Next

        ' 2. Rensa TaxiwayNodes så att de inte refererar till borttagna noder
        For Each lkvp In TaxiwayNodes
            ' Every index in TaxiwayNodes came from a path that also gave the node edges, so this
            ' removes entries only if Nodes or some Edges were changed from outside after loading.
            ' A taxiway whose set ends up empty keeps its key, so ResolveTaxiwayNames can still
            ' return it.
            lkvp.Value.RemoveWhere(
            Function(i) Not Nodes.ContainsKey(i)
        )
        Next

        ' 3. Rensa bort parkeringar i connectors som inte har giltig taxipoint
        '    Lämna connector-objekten kvar så att projektionen kan göras senare
        For Each lobjConnector In ParkingConnectors

            ' Invalid connectors are only logged, not removed: FindParkingStartNode skips them,
            ' while FinalizeParkings still copies their start index.
            If Not Nodes.ContainsKey(lobjConnector.StartNodeIndex) Then

                TaxiLog.Info("[FACILITY PARKING] Invalid connector | Parking=" & lobjConnector.ParkingIndex & " | TaxiPoint=" & lobjConnector.StartNodeIndex & " | Path=" & lobjConnector.PathIndex
                )

            End If

        Next

    End Sub

    ''' <summary>
    ''' True when the node's index is in the set for exactly this taxiway name (trimmed, case
    ''' ignored), meaning the node ends some path with that name. No family widening happens: asking
    ''' for K does not match a node that only lies on K1. A missing node or blank name gives False.
    ''' </summary>
    Public Function NodeTouchesTaxiway(
        ByVal node As Node,
        ByVal taxiway As String
    ) As Boolean

        If node Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(taxiway) Then Return False

        Dim lstrTaxiway = taxiway.Trim.ToUpperInvariant
        Dim larrNodeIndexes As HashSet(Of Integer) = Nothing

        If Not TaxiwayNodes.TryGetValue(lstrTaxiway, larrNodeIndexes) Then Return False

        Return larrNodeIndexes.Contains(node.Index)

    End Function

    ''' <summary>
    ''' Denna metod används för att leta efter en Taxiway. Vid hållplatser och korsingar har 
    ''' MSFS ibland 2 namn. Ex. K och K3 och ex C2 som är samma som C.
    ''' You must call FinalizeMobileGraph()
    ''' </summary>
    Public Function ResolveTaxiwayNames(ByVal taxiway As String) As List(Of String)

        ' Two outcomes: if the exact name is a key, only that name is returned even when digit
        ' variants exist; otherwise every key made of the name, an optional single hyphen and one
        ' or more digits is returned. Example with keys C2, C-3, CA and C-: asking for C gives C-3
        ' and C2, CA fails the digit test, and C- leaves nothing after the hyphen. Asking for K
        ' when K, K1 and K3 exist gives only K.
        Dim lstrBase = (If(taxiway, String.Empty)).Trim.ToUpperInvariant
        Dim larrMatches As New List(Of String)

        ' A blank or Nothing input returns an empty list, which callers treat as no match.
        If lstrBase = "" Then Return larrMatches

        ' exact match first
        If TaxiwayNodes.ContainsKey(lstrBase) Then
            larrMatches.Add(lstrBase)
            Return larrMatches
        End If

        For Each lvarKey In TaxiwayNodes.Keys

            If lvarKey.StartsWith(lstrBase, StringComparison.OrdinalIgnoreCase) Then

                Dim larrSuffix = lvarKey.Substring(lstrBase.Length)

                ' tillåt t.ex. C-2 men inte CA
                If larrSuffix.StartsWith("-") Then larrSuffix = larrSuffix.Substring(1)
                ' A key that is the base plus only a hyphen leaves an empty suffix and is skipped;
                ' the exact base never reaches this loop because of the early return.
                If larrSuffix.Length = 0 Then Continue For
                If larrSuffix.All(Function(c) Char.IsDigit(c)) Then
                    larrMatches.Add(lvarKey)
                End If
            End If

        Next

        ' Sorted with the default string comparer so the order does not depend on dictionary
        ' enumeration.
        Return larrMatches.OrderBy(Function(n) n).ToList

    End Function


    ''' Denna metod används för att leta efter en Taxiway. Vid hållplatser och korsingar har 
    ''' MSFS ibland 2 namn. Ex. K och K3 och ex C2 som är samma som C.
    ''' You must call FinalizeMobileGraph()
    Public Function ResolvePreferredTaxiwayNames(ByVal taxiway As String) As List(Of String)

        ' Unlike ResolveTaxiwayNames, an exact match does not end the search: the result holds the
        ' exact name, if it is a key, together with all its hyphen-and-digit variants. Example:
        ' with keys K, K1, K3 and KL, asking for K returns K, K1 and K3. The HashSet removes
        ' duplicates before sorting.
        Dim lstrBase = (If(taxiway, String.Empty)).Trim.ToUpperInvariant
        Dim larrMatches As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' An empty name yields an empty list; the route searches test the preferred name for
        ' blankness themselves before consulting this list.
        If lstrBase = "" Then Return New List(Of String)

        ' exact match first
        If TaxiwayNodes.ContainsKey(lstrBase) Then
            larrMatches.Add(lstrBase)
        End If

        For Each lvarKey In TaxiwayNodes.Keys

            If lvarKey.StartsWith(lstrBase, StringComparison.OrdinalIgnoreCase) Then

                Dim larrSuffix = lvarKey.Substring(lstrBase.Length)

                ' tillåt t.ex. C-2 men inte CA
                If larrSuffix.StartsWith("-") Then larrSuffix = larrSuffix.Substring(1)
                ' In this loop the exact key has an empty suffix and is skipped here, having
                ' already been added above.
                If larrSuffix.Length = 0 Then Continue For

                If larrSuffix.All(Function(c) Char.IsDigit(c)) Then
                    larrMatches.Add(lvarKey)
                End If

            End If

        Next

        Return larrMatches.OrderBy(Function(n) n).ToList

    End Function

    ''' <summary>
    ''' Resolves a name like ResolveTaxiwayNames but without the hyphen allowance: the remainder
    ''' after the base must be all digits, so C2 matches C while C-2 does not. An exact key still
    ''' returns alone, and blank input gives an empty list.
    ''' </summary>
    Public Function ResolveTaxiwayNames_V1(ByVal taxiway As String) As List(Of String)

        Dim lstrBase = (If(taxiway, String.Empty)).Trim.ToUpperInvariant
        Dim larrMatches As New List(Of String)

        If lstrBase = "" Then Return larrMatches

        ' exact match first
        If TaxiwayNodes.ContainsKey(lstrBase) Then
            larrMatches.Add(lstrBase)
            Return larrMatches
        End If

        For Each lvarKey In TaxiwayNodes.Keys

            If lvarKey.StartsWith(lstrBase, StringComparison.OrdinalIgnoreCase) Then

                Dim larrSuffix = lvarKey.Substring(lstrBase.Length)

                ' tillåt endast numeriska suffix
                If larrSuffix.Length > 0 Then
                    If larrSuffix.All(Function(c) Char.IsDigit(c)) Then
                        larrMatches.Add(lvarKey)
                    End If

                End If

            End If

        Next

        Return larrMatches.OrderBy(Function(n) n).ToList

    End Function

    ''' <summary>
    ''' Hittar alla holdingpunkter som ligger på en Taxiway, primärt för att hitta A41
    ''' 
    ''' </summary>
    Public Function FindHoldingNodesForTaxiway(ByVal taxiway As String) As List(Of Node)

        Dim larrNodes As New List(Of Node)

        If String.IsNullOrWhiteSpace(taxiway) Then Return larrNodes

        Dim larrNodeIndexes As HashSet(Of Integer) = Nothing

        ' The lookup uses the exact trimmed name, matched case-insensitively through the
        ' dictionary, so no digit variants are included.
        If Not TaxiwayNodes.TryGetValue(taxiway.Trim, larrNodeIndexes) Then Return larrNodes

        For Each larrIndex In larrNodeIndexes

            Dim larrNode As Node = Nothing

            If Nodes.TryGetValue(larrIndex, larrNode) Then
                Select Case larrNode.Type
                    ' Types 2, 4, 5 and 6 count as holding here, a wider set than MobileKind,
                    ' which gives type 2 the value 0.
                    Case 2, 4, 5, 6
                        larrNodes.Add(larrNode)
                End Select
            End If

        Next

        ' Ordering by Index gives a stable result, since HashSet enumeration order is not defined.
        Return larrNodes.OrderBy(Function(n) n.Index).ToList

    End Function
    ''' <summary>
    ''' Hittar en holdingpunkt som ligger på en Taxiway, primärt för att hitta A41
    ''' 
    ''' </summary>
    Public Function FindHoldingNodeForTaxiway(ByVal taxiway As String) As Node

        ' Returns a holding-type node (2, 4, 5 or 6) recorded under exactly this taxiway name, or
        ' Nothing; a blank or unknown name gives Nothing.
        If String.IsNullOrWhiteSpace(taxiway) Then Return Nothing

        Dim larrNodeIndexes As HashSet(Of Integer) = Nothing

        If Not TaxiwayNodes.TryGetValue(taxiway.Trim, larrNodeIndexes) Then Return Nothing

        ' The first qualifying node in HashSet enumeration order is returned, not the lowest
        ' Index; FindHoldingNodesForTaxiway sorts by Index instead.
        For Each larrIndex In larrNodeIndexes

            Dim larrNode As Node = Nothing

            If Nodes.TryGetValue(larrIndex, larrNode) Then
                Select Case larrNode.Type
                    Case 2, 4, 5, 6     'We have a Holding Leg, Hold In or Hold Out
                        Return larrNode
                End Select
            End If

        Next

        Return Nothing

    End Function
    ''' <summary>
    ''' Returns true if node is a holding node for taxiway
    ''' </summary>
    Public Function IsHoldingNodeForTaxiway(ByVal node As Node, ByVal taxiway As String) As Boolean

        ' Combines the type test of FindHoldingNodesForTaxiway (2, 4, 5 or 6) with exact-name
        ' membership; FindFacilityRouteToNode and the departure route methods call it on each
        ' dequeued node to decide whether to retarget.
        If node Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(taxiway) Then Return False

        ' The empty Case arm lets the accepted types fall through to the taxiway check below.
        Select Case node.Type
            Case 2, 4, 5, 6
            Case Else
                Return False
        End Select

        Dim larrIndexes As HashSet(Of Integer) = Nothing

        If Not TaxiwayNodes.TryGetValue(taxiway.Trim, larrIndexes) Then Return False

        Return larrIndexes.Contains(node.Index)

    End Function
    ''' <summary>
    ''' Beräknar avståndet mellan 2 nod
    ''' </summary>
    Public Shared Function Distance(ByVal nodeA As Node, ByVal nodeB As Node) As Double

        ' A missing node gives Double.MaxValue, so a nearest-node comparison never picks it; the
        ' distance is planar in BiasX/BiasZ with no height term, e.g. (0, 0) to (30, 40) gives 50.
        If nodeA Is Nothing OrElse nodeB Is Nothing Then Return Double.MaxValue

        Dim dx As Double = nodeB.BiasX - nodeA.BiasX
        Dim dz As Double = nodeB.BiasZ - nodeA.BiasZ

        Return Math.Sqrt(dx * dx + dz * dz)

    End Function

    ''' <summary>
    ''' Denna metoden används för att leta efter den närmaste noden som tillhör den önskade taxiwayn.
    ''' Detta görs när start + målnoder av bugg inte kopplar till samma taxiway t.ex K1, kör back eller lämnar landingsbanan
    ''' </summary>
    Public Function FindNearestRoutableNodeForTaxiway(ByVal biasX As Double, ByVal biasZ As Double, ByVal wantedTaxiway As String, Optional ByVal maxDistance As Double = 200.0) As Node

        ' Scans every node with edges, keeps those with at least one edge in wantedTaxiway's
        ' family per TaxiwayMatchesFamily (exact name or name plus digits, no hyphen), and returns
        ' the nearest within maxDistance (200 by default). Unlike NodeTouchesTaxiway this inspects
        ' the node's own edges, so a node on K1 counts for K.
        Dim lobjBestNode As Node = Nothing

        Dim ldblBestDist As Double = Double.MaxValue

        For Each larrNode In Nodes.Values

            If larrNode.Edges.Count = 0 Then Continue For

            ' One edge in the family is enough; the node may also carry other taxiways, as at an
            ' intersection.
            If Not larrNode.Edges.Any(Function(lobjEdge) TaxiwayMatchesFamily(lobjEdge.Taxiway, wantedTaxiway)) Then Continue For

            Dim dx As Double = larrNode.BiasX - biasX
            Dim dz As Double = larrNode.BiasZ - biasZ

            Dim ldblDist As Double = Math.Sqrt(dx * dx + dz * dz)

            If ldblDist < ldblBestDist Then
                ldblBestDist = ldblDist
                lobjBestNode = larrNode
            End If

        Next

        If lobjBestNode Is Nothing Then Return Nothing
        ' A nearest node farther than maxDistance gives Nothing, since no other candidate can be
        ' closer.
        If ldblBestDist > maxDistance Then Return Nothing

        Return lobjBestNode

    End Function

    ''' <summary>
    ''' Denna metoden används för att leta efter noden närmaste XY koordinaten.
    ''' </summary>
    Public Function FindNearestRoutableNode(ByVal biasX As Double, ByVal biasZ As Double) As Node

        ' Compares squared distances, which pick the same node as true distances without a square
        ' root; there is no distance limit, so Nothing comes back only when no node has an edge.
        Dim lobjBestNode As Node = Nothing

        Dim ldblBestDistSq As Double = Double.MaxValue

        For Each larrNode In Nodes.Values

            If larrNode.Edges.Count = 0 Then Continue For

            Dim dx As Double = larrNode.BiasX - biasX
            Dim dz As Double = larrNode.BiasZ - biasZ
            Dim ldblDistSq As Double = dx * dx + dz * dz

            ' Strict < keeps the first of equally near nodes in Nodes enumeration order.
            If ldblDistSq < ldblBestDistSq Then
                ldblBestDistSq = ldblDistSq
                lobjBestNode = larrNode
            End If

        Next

        Return lobjBestNode

    End Function

    ''' <summary>
    ''' Jämför om en SimConnectKopplingsnamn motsvarar den efterfrågade taxiway familjen.
    ''' Används för att tolka t.ex. A ställd bland kopplingsnamn som A1 och A och i index för närmast tillgängliga nod har kopplingar
    ''' </summary>
    Private Shared Function TaxiwayMatchesFamily(ByVal edgeTaxiway As String, ByVal wantedTaxiway As String) As Boolean

        ' Family rule: equal names match, and a name matches when it is the wanted name followed
        ' only by digits. With wanted A, the names A, A1 and A12 match while AB, B1 and A-1 do
        ' not, because unlike ResolveTaxiwayNames no hyphen is skipped. Blank or Nothing on either
        ' side gives False.
        Dim lstrEdgeTaxiway As String = (If(edgeTaxiway, String.Empty)).Trim.ToUpperInvariant
        Dim lstrWantedTaxiway As String = (If(wantedTaxiway, String.Empty)).Trim.ToUpperInvariant

        If lstrEdgeTaxiway = "" OrElse lstrWantedTaxiway = "" Then Return False

        ' Exakt samma banmärkning
        If String.Equals(lstrEdgeTaxiway, lstrWantedTaxiway, StringComparison.OrdinalIgnoreCase) Then Return True

        ' Varianter av banamn med numeriskt suffix är tillåtna, t.ex. K1
        If lstrEdgeTaxiway.StartsWith(lstrWantedTaxiway, StringComparison.OrdinalIgnoreCase) = False Then Return False

        Dim larrSuffix As String = lstrEdgeTaxiway.Substring(lstrWantedTaxiway.Length)

        ' A -> A
        If larrSuffix = "" Then Return True

        ' Endast numeriska suffix, A1 eller A2 godkänns
        For Each lchrDigit As Char In larrSuffix
            If Char.IsDigit(lchrDigit) = False Then Return False
        Next

        Return True

    End Function
    ''' <summary>
    ''' Hittar den bästa rutten från startNode till en Taxiway
    ''' 
    ''' </summary>
    Public Function FindRouteToTaxiwayDeparture(ByVal startNode As Node, ByVal preferredTaxiway As String, ByVal destinationTaxiway As String, Optional ByVal blockedEdges As HashSet(Of String) = Nothing) As List(Of Node)

        ' Dijkstra from startNode over a sorted array copy of Nodes, ending at the first selected
        ' node other than the start that touches any resolved destination name; returns the nodes
        ' from start to that node, or Nothing. Edge cost is Length (1 if not positive) times the
        ' factors below, and an edge whose min:max index key is in blockedEdges is never used, in
        ' either direction.
        If startNode Is Nothing Then Return Nothing

        preferredTaxiway = (If(preferredTaxiway, String.Empty)).Trim.ToUpperInvariant
        destinationTaxiway = (If(destinationTaxiway, String.Empty)).Trim.ToUpperInvariant

        If destinationTaxiway = "" Then Return Nothing

        ' Destinations come from ResolveTaxiwayNames: an exact key wins alone, otherwise its digit
        ' variants are the targets; no resolved name means no route.
        Dim larrTargetTaxiways = ResolveTaxiwayNames(destinationTaxiway)
        If larrTargetTaxiways.Count = 0 Then
            TaxiLog.Info("[FACILITY TAXIWAY] No matching names for " & destinationTaxiway)

            Return Nothing
        End If
        TaxiLog.Info("[FACILITY TAXIWAY] " & destinationTaxiway & " -> " & String.Join(",", larrTargetTaxiways))
        ' Sorting by Index gives each node a dense position 0..n-1 for the arrays and makes
        ' selection ties fall to the lower Index.
        Dim larrNodes = Nodes.Values.OrderBy(Function(n) n.Index).ToList

        Dim nodeCount = larrNodes.Count

        If nodeCount = 0 Then Return Nothing

        ' Maps a node Index to its array position; edges are followed through this map, so an edge
        ' to a node no longer in Nodes is skipped.
        Dim larrIndexByNodeIndex As New Dictionary(Of Integer, Integer)

        For i = 0 To nodeCount - 1
            larrIndexByNodeIndex(larrNodes(i).Index) = i
        Next

        Dim lintStartIndex As Integer

        ' A start node that is not in Nodes, for example one pruned by FinalizeMobileGraph, gives
        ' Nothing.
        If larrIndexByNodeIndex.TryGetValue(startNode.Index, lintStartIndex) = False Then Return Nothing

        ' dist and previous arrays
        Dim larrDist(nodeCount - 1) As Double
        Dim larrPrev(nodeCount - 1) As Integer
        Dim larrVisited(nodeCount - 1) As Boolean

        For i = 0 To nodeCount - 1
            larrDist(i) = Double.PositiveInfinity
            larrPrev(i) = -1
        Next

        larrDist(lintStartIndex) = 0

        Dim larrNumTargetNodes = 0

        For Each n In larrNodes
            If larrTargetTaxiways.Any(Function(larrName) NodeTouchesTaxiway(n, larrName)) Then
                larrNumTargetNodes += 1
            End If
        Next

        TaxiLog.Info("[FACILITY DIJKSTRA] Start=" & startNode.Index & " | StartEdges=" & startNode.Edges.Count & " | Destination=" & destinationTaxiway & " | TargetNodes=" & larrNumTargetNodes)


        Dim lintBestTargetIndex As Integer = -1
        ' Preferred names come from ResolvePreferredTaxiwayNames, so K together with K1 and K3 all
        ' count as preferred.
        Dim larrPreferredTaxiways = ResolvePreferredTaxiwayNames(preferredTaxiway)
        TaxiLog.Info("[FACILITY PREFERRED TAXIWAYS] " & preferredTaxiway & " -> " & String.Join(",", larrPreferredTaxiways))

        ' Each pass finds the unvisited position with the smallest finite distance by a linear
        ' scan, O(n²) over the whole search; strict < selects the lowest position, hence the
        ' lowest Index, on ties.
        While True

            Dim liSelected As Integer = -1
            Dim ldblBestDist = Double.PositiveInfinity

            For i = 0 To nodeCount - 1
                If larrVisited(i) Then Continue For
                If larrDist(i) < ldblBestDist Then
                    ldblBestDist = larrDist(i)
                    liSelected = i
                End If
            Next

            ' No unvisited position has a finite distance, so everything left is unreachable.
            If liSelected = -1 Then Exit While


            Dim larrCurrent = larrNodes(liSelected)

            ' The goal is tested when a node is selected, so the target returned is the cheapest
            ' one to reach; the start is excluded, so a start already on the destination still
            ' moves on to another node of it.
            If liSelected <> lintStartIndex AndAlso larrTargetTaxiways.Any(Function(lstrName) NodeTouchesTaxiway(larrCurrent, lstrName)) Then

                lintBestTargetIndex = liSelected
                Exit While
            End If

            larrVisited(liSelected) = True

            For Each larrEdge In larrCurrent.Edges

                If larrEdge Is Nothing OrElse larrEdge.ToNode Is Nothing Then Continue For

                If blockedEdges IsNot Nothing Then
                    Dim from = larrCurrent.Index
                    Dim toNode = larrEdge.ToNode.Index
                    ' Order-independent key with the smaller index first: 12:40 blocks both the
                    ' edge from 12 to 40 and the one from 40 to 12, matching the keys
                    ' BuildRunwayBlockedEdges produces.
                    Dim lstrKey = Math.Min(from, toNode).ToString & ":" & Math.Max(from, toNode).ToString

                    If blockedEdges.Contains(lstrKey) Then
                        Continue For
                    End If
                End If

                Dim toIndex As Integer

                If larrIndexByNodeIndex.TryGetValue(larrEdge.ToNode.Index, toIndex) = False Then Continue For
                If larrVisited(toIndex) Then Continue For

                Dim ldblCost = larrEdge.Length

                ' A zero or negative length becomes 1 so each step still costs something.
                If ldblCost <= 0 Then ldblCost = 1.0

                ' Example for a 50 m edge: with no preferred taxiway a PathType 2 edge costs 1000
                ' and a PathType 6 edge 250; with a preferred taxiway an edge off the preferred
                ' names costs 1000, or 5000 if also PathType 6, while a preferred PathType 6 edge
                ' costs 250.
                If String.IsNullOrWhiteSpace(preferredTaxiway) Then
                    ' Ingen preferred-taxiway: undvik ren hold-bias,
                    ' men tillåt edge-specifik hold-bias om PathType är hold.
                    If larrEdge.PathType = 2 Then   ' HOLD_POINT path
                        ldblCost *= 20
                    ElseIf larrEdge.PathType = 6 Then ' STAGING_BULKHEAD
                        ldblCost *= 5

                    End If
                Else
                    ' An unnamed edge is never among the preferred names, so it pays the ×20 too;
                    ' if the preferred name resolved to nothing, every edge pays it.
                    If Not larrPreferredTaxiways.Contains(larrEdge.Taxiway, StringComparer.OrdinalIgnoreCase) Then
                        ldblCost *= 20
                    End If

                    If larrEdge.PathType = 6 Then ' STAGING_BULKHEAD
                        ldblCost *= 5

                    End If

                End If
                Dim ldblNewDist = larrDist(liSelected) + ldblCost

                ' Only unvisited neighbours get here; larrPrev records the array position the
                ' improvement came from.
                If ldblNewDist < larrDist(toIndex) Then
                    larrDist(toIndex) = ldblNewDist
                    larrPrev(toIndex) = liSelected
                End If

            Next

        End While

        ' On failure, reachable nodes and reachable target nodes are counted for the log line, and
        ' Nothing is returned.
        If lintBestTargetIndex = -1 Then

            Dim lintReachableNodes = 0
            Dim lintReachableTargetNodes = 0

            For i = 0 To nodeCount - 1

                If Double.IsPositiveInfinity(larrDist(i)) = False Then

                    lintReachableNodes += 1

                    If larrTargetTaxiways.Any(Function(n) NodeTouchesTaxiway(larrNodes(i), n)) Then
                        lintReachableTargetNodes += 1
                    End If

                End If

            Next

            TaxiLog.Info("[FACILITY DIJKSTRA FAILED] Start=" & startNode.Index & " | Destination=" & destinationTaxiway & " | TargetNodes=" & larrNumTargetNodes & " | ReachableNodes=" & lintReachableNodes & "/" & nodeCount & " | ReachableTargetNodes=" & lintReachableTargetNodes)

            Return Nothing

        End If

        Dim larrPath As New List(Of Node)

        Dim lintCurrent As Integer = lintBestTargetIndex

        ' Walks larrPrev back from the target; the start keeps -1, and the loop also stops
        ' explicitly on reaching the start position.
        While lintCurrent >= 0
            larrPath.Add(larrNodes(lintCurrent))

            If lintCurrent = lintStartIndex Then Exit While

            lintCurrent = larrPrev(lintCurrent)

        End While

        ' The last node collected must be the start, otherwise the chain broke; the list is then
        ' reversed into start-to-target order.
        If larrPath.Count = 0 OrElse larrPath(larrPath.Count - 1).Index <> startNode.Index Then Return Nothing

        larrPath.Reverse()

        Return larrPath

    End Function

    ''' <summary>
    ''' Hittar den bästa rutten från startNode till en Taxiway
    ''' 
    ''' </summary>
    Public Function FindRouteToTaxiwayArrival(ByVal startNode As Node, ByVal preferredTaxiway As String, ByVal destinationTaxiway As String, Optional ByVal blockedEdges As HashSet(Of String) = Nothing) As List(Of Node)

        ' Same search, blocking and failure logging as FindRouteToTaxiwayDeparture, except that
        ' preferred names come from ResolveTaxiwayNames: when the preferred name is itself a key,
        ' say K, only K counts as preferred and K1 or K3 edges pay the ×20 factor; only when K is
        ' not a key do its digit variants count.
        If startNode Is Nothing Then Return Nothing

        preferredTaxiway = (If(preferredTaxiway, String.Empty)).Trim.ToUpperInvariant
        destinationTaxiway = (If(destinationTaxiway, String.Empty)).Trim.ToUpperInvariant

        If destinationTaxiway = "" Then Return Nothing

        Dim larrTargetTaxiways = ResolveTaxiwayNames(destinationTaxiway)
        If larrTargetTaxiways.Count = 0 Then
            TaxiLog.Info("[FACILITY TAXIWAY] No matching names for " & destinationTaxiway)

            Return Nothing
        End If
        TaxiLog.Info("[FACILITY TAXIWAY] " & destinationTaxiway & " -> " & String.Join(",", larrTargetTaxiways))
        Dim larrNodes = Nodes.Values.OrderBy(Function(n) n.Index).ToList

        Dim nodeCount = larrNodes.Count

        If nodeCount = 0 Then Return Nothing

        Dim larrIndexByNodeIndex As New Dictionary(Of Integer, Integer)

        For i = 0 To nodeCount - 1
            larrIndexByNodeIndex(larrNodes(i).Index) = i
        Next

        Dim lintStartIndex As Integer

        If larrIndexByNodeIndex.TryGetValue(startNode.Index, lintStartIndex) = False Then Return Nothing

        ' dist and previous arrays
        Dim larrDist(nodeCount - 1) As Double
        Dim larrPrev(nodeCount - 1) As Integer
        Dim larrVisited(nodeCount - 1) As Boolean

        For i = 0 To nodeCount - 1
            larrDist(i) = Double.PositiveInfinity
            larrPrev(i) = -1
        Next

        larrDist(lintStartIndex) = 0

        Dim larrNumTargetNodes = 0

        For Each n In larrNodes
            If larrTargetTaxiways.Any(Function(larrName) NodeTouchesTaxiway(n, larrName)) Then
                larrNumTargetNodes += 1
            End If
        Next

        TaxiLog.Info("[FACILITY DIJKSTRA] Start=" & startNode.Index & " | StartEdges=" & startNode.Edges.Count & " | Destination=" & destinationTaxiway & " | TargetNodes=" & larrNumTargetNodes)


        Dim lintBestTargetIndex As Integer = -1

        Dim larrPreferredTaxiways = ResolveTaxiwayNames(preferredTaxiway)

        While True

            Dim liSelected As Integer = -1
            Dim ldblBestDist = Double.PositiveInfinity

            For i = 0 To nodeCount - 1
                If larrVisited(i) Then Continue For
                If larrDist(i) < ldblBestDist Then
                    ldblBestDist = larrDist(i)
                    liSelected = i
                End If
            Next

            If liSelected = -1 Then Exit While


            Dim larrCurrent = larrNodes(liSelected)

            ' As in the departure search, the goal is checked on selection and never for the start
            ' node.
            If liSelected <> lintStartIndex AndAlso larrTargetTaxiways.Any(Function(lstrName) NodeTouchesTaxiway(larrCurrent, lstrName)) Then

                lintBestTargetIndex = liSelected
                Exit While
            End If

            larrVisited(liSelected) = True

            For Each larrEdge In larrCurrent.Edges

                If larrEdge Is Nothing OrElse larrEdge.ToNode Is Nothing Then Continue For

                If blockedEdges IsNot Nothing Then
                    Dim from = larrCurrent.Index
                    Dim toNode = larrEdge.ToNode.Index
                    Dim lstrKey = Math.Min(from, toNode).ToString & ":" & Math.Max(from, toNode).ToString

                    If blockedEdges.Contains(lstrKey) Then
                        Continue For
                    End If
                End If


                Dim toIndex As Integer

                If larrIndexByNodeIndex.TryGetValue(larrEdge.ToNode.Index, toIndex) = False Then Continue For
                If larrVisited(toIndex) Then Continue For

                Dim ldblCost = larrEdge.Length

                If ldblCost <= 0 Then ldblCost = 1.0

                If String.IsNullOrWhiteSpace(preferredTaxiway) Then
                    ' Ingen preferred-taxiway: undvik ren hold-bias,
                    ' men tillåt edge-specifik hold-bias om PathType är hold.
                    If larrEdge.PathType = 2 Then   ' HOLD_POINT path
                        ldblCost *= 20
                    ElseIf larrEdge.PathType = 6 Then ' STAGING_BULKHEAD
                        ldblCost *= 5

                    End If
                Else
                    ' Example with preferred K and keys K and K1: a 30 m edge on K costs 30, a 30
                    ' m edge on K1 costs 600, and a 30 m PathType 6 edge on K1 costs 3000.
                    If Not larrPreferredTaxiways.Contains(larrEdge.Taxiway, StringComparer.OrdinalIgnoreCase) Then
                        ldblCost *= 20
                    End If

                    If larrEdge.PathType = 6 Then ' STAGING_BULKHEAD
                        ldblCost *= 5

                    End If

                End If
                Dim ldblNewDist = larrDist(liSelected) + ldblCost

                If ldblNewDist < larrDist(toIndex) Then
                    larrDist(toIndex) = ldblNewDist
                    larrPrev(toIndex) = liSelected
                End If

            Next

        End While

        If lintBestTargetIndex = -1 Then

            Dim lintReachableNodes = 0
            Dim lintReachableTargetNodes = 0

            For i = 0 To nodeCount - 1

                If Double.IsPositiveInfinity(larrDist(i)) = False Then

                    lintReachableNodes += 1

                    If larrTargetTaxiways.Any(Function(n) NodeTouchesTaxiway(larrNodes(i), n)) Then
                        lintReachableTargetNodes += 1
                    End If

                End If

            Next

            TaxiLog.Info("[FACILITY DIJKSTRA FAILED] Start=" & startNode.Index & " | Destination=" & destinationTaxiway & " | TargetNodes=" & larrNumTargetNodes & " | ReachableNodes=" & lintReachableNodes & "/" & nodeCount & " | ReachableTargetNodes=" & lintReachableTargetNodes)

            Return Nothing

        End If

        Dim larrPath As New List(Of Node)

        Dim lintCurrent As Integer = lintBestTargetIndex

        While lintCurrent >= 0
            larrPath.Add(larrNodes(lintCurrent))

            If lintCurrent = lintStartIndex Then Exit While

            lintCurrent = larrPrev(lintCurrent)

        End While

        If larrPath.Count = 0 OrElse larrPath(larrPath.Count - 1).Index <> startNode.Index Then Return Nothing

        larrPath.Reverse()

        Return larrPath

    End Function

    Public Function FindRouteToTaxiwayFamily(
    ByVal startNode As Node,
    ByVal preferredTaxiway As String,
    ByVal destinationTaxiway As String
) As List(Of Node)

        ' Dijkstra like FindRouteToTaxiwayDeparture but with no blocked edges, no PathType 6
        ' factor, and the destination taken literally: the goal is the first selected node, other
        ' than the start, recorded under exactly destinationTaxiway. Preference uses
        ' TaxiwayMatchesFamily, so with preferred A an edge on A or A2 keeps its length and others
        ' cost ×20; with no preferred name only PathType 2 edges cost ×20.
        If startNode Is Nothing Then Return Nothing

        preferredTaxiway = (If(preferredTaxiway, String.Empty)).Trim.ToUpperInvariant
        destinationTaxiway = (If(destinationTaxiway, String.Empty)).Trim.ToUpperInvariant

        If destinationTaxiway = "" Then Return Nothing

        Dim larrNodes = Nodes.Values.OrderBy(Function(n) n.Index).ToList

        Dim nodeCount = larrNodes.Count

        If nodeCount = 0 Then Return Nothing

        Dim larrIndexByNodeIndex As New Dictionary(Of Integer, Integer)

        For i = 0 To nodeCount - 1
            larrIndexByNodeIndex(larrNodes(i).Index) = i
        Next

        Dim lintStartIndex As Integer

        If larrIndexByNodeIndex.TryGetValue(startNode.Index, lintStartIndex) = False Then Return Nothing

        ' dist and previous arrays
        Dim larrDist(nodeCount - 1) As Double
        Dim larrPrev(nodeCount - 1) As Integer
        Dim larrVisited(nodeCount - 1) As Boolean

        For i = 0 To nodeCount - 1
            larrDist(i) = Double.PositiveInfinity
            larrPrev(i) = -1
        Next

        larrDist(lintStartIndex) = 0

        Dim lintBestTargetIndex As Integer = -1

        While True

            Dim liSelected As Integer = -1
            Dim ldblBestDist = Double.PositiveInfinity

            For i = 0 To nodeCount - 1
                If larrVisited(i) Then Continue For
                If larrDist(i) < ldblBestDist Then
                    ldblBestDist = larrDist(i)
                    liSelected = i
                End If
            Next

            If liSelected = -1 Then Exit While

            Dim larrCurrent = larrNodes(liSelected)

            ' NodeTouchesTaxiway does no widening, so asking for K does not stop at nodes that
            ' only lie on K1.
            If liSelected <> lintStartIndex AndAlso
           NodeTouchesTaxiway(larrCurrent, destinationTaxiway) Then

                lintBestTargetIndex = liSelected
                Exit While
            End If

            larrVisited(liSelected) = True

            For Each larrEdge In larrCurrent.Edges

                If larrEdge Is Nothing OrElse larrEdge.ToNode Is Nothing Then Continue For

                Dim toIndex As Integer

                If larrIndexByNodeIndex.TryGetValue(larrEdge.ToNode.Index, toIndex) = False Then Continue For
                If larrVisited(toIndex) Then Continue For

                Dim ldblCost = larrEdge.Length

                If ldblCost <= 0 Then ldblCost = 1.0

                If String.IsNullOrWhiteSpace(preferredTaxiway) Then
                    If larrEdge.PathType = 2 Then ldblCost *= 20
                Else
                    ' Unnamed edges fail TaxiwayMatchesFamily and pay the ×20 factor.
                    If Not TaxiwayMatchesFamily(larrEdge.Taxiway, preferredTaxiway) Then
                        ldblCost *= 20
                    End If
                End If

                Dim ldblNewDist = larrDist(liSelected) + ldblCost

                If ldblNewDist < larrDist(toIndex) Then
                    larrDist(toIndex) = ldblNewDist
                    larrPrev(toIndex) = liSelected
                End If

            Next

        End While

        ' Unlike the departure and arrival searches, failure here returns Nothing without logging.
        If lintBestTargetIndex = -1 Then Return Nothing

        Dim larrPath As New List(Of Node)

        Dim lintCurrent As Integer = lintBestTargetIndex

        While lintCurrent >= 0
            larrPath.Add(larrNodes(lintCurrent))

            If lintCurrent = lintStartIndex Then Exit While
            lintCurrent = larrPrev(lintCurrent)
        End While

        If larrPath.Count = 0 OrElse larrPath(larrPath.Count - 1).Index <> startNode.Index Then Return Nothing

        larrPath.Reverse()
        Return larrPath

    End Function

    Public Function FindRouteToTaxiwaySmart(
    ByVal startNode As Node,
    ByVal preferredTaxiway As String,
    ByVal destinationTaxiway As String
) As List(Of Node)

        ' Dijkstra over states made of a node plus the taxiway of the edge used to arrive, so
        ' reaching a node along A and along B are separate states with their own cost and back
        ' link. That lets TAXIWAY_CHANGE_PENALTY be charged per switch. The goal is the first
        ' dequeued state, not at startNode, whose node is recorded under exactly
        ' destinationTaxiway; the result runs start to goal, or Nothing.
        If startNode Is Nothing Then Return Nothing

        preferredTaxiway = (If(preferredTaxiway, String.Empty)).Trim.ToUpperInvariant
        destinationTaxiway = (If(destinationTaxiway, String.Empty)).Trim.ToUpperInvariant

        If destinationTaxiway = "" Then Return Nothing

        ' --- Prepare state tracking ---
        Dim states As New Dictionary(Of String, SmartRouteState)(StringComparer.OrdinalIgnoreCase)
        ' States are stored once per GetSmartStateKey key and updated in place; the open list is a
        ' plain List that is sorted on every pop, O(q log q) per step, in a fixed order.
        Dim queue As New List(Of SmartRouteState)
        ' --- Init start state ---
        Dim startState As New SmartRouteState With {
            .Node = startNode,
            .LastTaxiway = "",
            .Cost = 0.0,
            .Previous = Nothing
        }

        ' The start state has an empty last taxiway, so the first edge taken never pays the change
        ' penalty.
        Dim startKey = GetSmartStateKey(startNode.Index, "")

        states(startKey) = startState
        queue.Add(startState)

        Dim finalState As SmartRouteState = Nothing

        ' --- Dijkstra manual (begränsat) ---
        While queue.Count > 0

            ' Lowest cost first, ties to the lower node Index; states of one node with equal cost
            ' keep their list order under the stable OrderBy.
            Dim current = queue.OrderBy(Function(s) s.Cost).ThenBy(Function(s) s.Node.Index).First
            queue.Remove(current)

            Dim currentKey = GetSmartStateKey(current.Node.Index, current.LastTaxiway)
            Dim bestKnown As SmartRouteState = Nothing
            ' Every queued state is the object stored under its key, so this test passes for each
            ' dequeued state and it is expanded.
            If Not states.TryGetValue(currentKey, bestKnown) OrElse bestKnown Is current Then

                ' --- Kontrollera om vi nått rätt Taxiway ---
                If Not ReferenceEquals(current.Node, startNode) AndAlso NodeTouchesTaxiway(current.Node, destinationTaxiway) Then
                    ' Every state whose node is the startNode object is kept out of this goal
                    ' test, not only the first one.
                    finalState = current
                    Exit While
                End If

                ' --- Expandera edges ---
                For Each larrEdge In current.Node.Edges

                    If larrEdge Is Nothing OrElse larrEdge.ToNode Is Nothing Then Continue For

                    ' The edge name is normalised like the state keys, so a and A share a state.
                    Dim lstrTaxiway = (If(larrEdge.Taxiway, String.Empty)).Trim.ToUpperInvariant
                    Dim edgeCost = larrEdge.Length
                    If edgeCost <= 0.0 Then edgeCost = 1.0

                    ' Example for a 40 m edge: without a preferred name a PathType 2 edge costs
                    ' 800; with preferred A an edge on B costs 800 and one on A costs 40. The
                    ' preferred name is compared exactly, so A1 is not preferred for A.
                    If String.IsNullOrWhiteSpace(preferredTaxiway) Then
                        If larrEdge.PathType = 2 Then edgeCost *= 20.0 ' HOLD_POINT
                    Else
                        If Not String.Equals(lstrTaxiway, preferredTaxiway, StringComparison.OrdinalIgnoreCase) Then
                            edgeCost *= 20.0
                        End If
                    End If

                    ' === Taxiway-byte-straff ===
                    If current.LastTaxiway <> "" AndAlso lstrTaxiway <> "" AndAlso Not String.Equals(current.LastTaxiway, lstrTaxiway, StringComparison.OrdinalIgnoreCase) Then
                        ' Charged only when both the incoming and outgoing names are non-empty and
                        ' differ; an unnamed edge resets the last taxiway to empty, so A, then
                        ' unnamed, then B pays no penalty.
                        edgeCost += TAXIWAY_CHANGE_PENALTY
                    End If

                    Dim newCost = current.Cost + edgeCost
                    ' The next state is keyed by this edge's own taxiway, recording how the node
                    ' was entered.
                    Dim nextKey = GetSmartStateKey(larrEdge.ToNode.Index, lstrTaxiway)
                    Dim nextState As SmartRouteState = Nothing
                    ' A new state starts at infinite cost, so the comparison below always accepts
                    ' the first way found to it.
                    If Not states.TryGetValue(nextKey, nextState) Then
                        nextState = New SmartRouteState With {
                            .Node = larrEdge.ToNode,
                            .LastTaxiway = lstrTaxiway
                        }
                        states.Add(nextKey, nextState)
                    End If

                    ' On improvement the state is removed and re-added, keeping at most one copy
                    ' of each state in the open list.
                    If newCost < nextState.Cost Then
                        nextState.Cost = newCost
                        nextState.Previous = current
                        queue.Remove(nextState)
                        queue.Add(nextState)
                    End If

                Next

            End If

        End While

        ' --- Backtrack pathen om vi hittade slutnod ---

        If finalState Is Nothing Then Return Nothing

        Dim larrPath As New List(Of Node)

        Dim larrCurrent = finalState

        ' Follows Previous links to the start state, whose Previous is Nothing, then reverses into
        ' start-to-goal order.
        While larrCurrent IsNot Nothing
            larrPath.Add(larrCurrent.Node)
            larrCurrent = larrCurrent.Previous
        End While
        ' reverse path
        larrPath.Reverse()

        Return larrPath

    End Function
    ''' <summary>
    ''' One search state: the node, the normalised taxiway of the edge used to reach it (empty at
    ''' the start or after an unnamed edge), the best cost so far and the state it was reached from.
    ''' </summary>
    Private Class SmartRouteState

        Public Property Node As Node
        Public Property LastTaxiway As String
        ''' <summary>
        ''' Infinite until the first relaxation, so any real cost replaces it.
        ''' </summary>
        Public Property Cost As Double = Double.PositiveInfinity
        Public Property Previous As SmartRouteState

    End Class
    ''' <summary>
    ''' Builds keys such as 12|A from node 12 and taxiway " a"; trimming and upper-casing make case
    ''' and spacing variants share a state, and Nothing gives 12| like the empty string.
    ''' </summary>
    Private Shared Function GetSmartStateKey(
    ByVal nodeIndex As Integer,
    ByVal lastTaxiway As String
) As String

        Return nodeIndex.ToString & "|" & (If(lastTaxiway, String.Empty)).Trim.ToUpperInvariant

    End Function
    ''' <summary>
    ''' Hittar den billigaste rutten mellan två piunkter med Dijkstra
    ''' Rutten viktas med PreferredTaxiway och hold-bias på grund av risk för fel
    ''' </summary>
    Public Function FindRouteToNode(ByVal startNode As Node, ByVal targetNode As Node, Optional ByVal preferredTaxiway As String = Nothing, Optional ByVal blockedEdges As HashSet(Of String) = Nothing) As List(Of Node)

        ' Dijkstra from startNode to targetNode over a sorted array copy of Nodes, with the
        ' Length-based cost (1 if not positive) and min:max blocked keys of
        ' FindRouteToTaxiwayDeparture, weighted against one exact preferred name. Returns
        ' start-to-target nodes, a one-element list when both share an Index, or Nothing when
        ' either is missing or the target is unreachable.
        If startNode Is Nothing OrElse targetNode Is Nothing Then
            Return Nothing
        End If

        ' Compared by Index, so two Node objects with the same index count as the same place.
        If startNode.Index = targetNode.Index Then
            Return New List(Of Node) From {startNode}
        End If

        ' Sorting by Index makes the positions dense and sends selection ties to the lower Index.
        Dim larrNodes As List(Of Node) = Nodes.Values _
            .OrderBy(Function(n) n.Index) _
            .ToList

        Dim nodeCount = larrNodes.Count

        Dim larrIndexByNodeIndex As New Dictionary(Of Integer, Integer)

        For i = 0 To nodeCount - 1
            larrIndexByNodeIndex(larrNodes(i).Index) = i
        Next

        Dim larrDist(nodeCount - 1) As Double
        Dim larrPrev(nodeCount - 1) As Integer
        Dim larrVisited(nodeCount - 1) As Boolean

        For i = 0 To nodeCount - 1
            larrDist(i) = Double.PositiveInfinity
            larrPrev(i) = -1
            larrVisited(i) = False
        Next

        Dim startIndex As Integer
        ' A node not present in Nodes, such as one pruned by FinalizeMobileGraph, gives Nothing.
        If larrIndexByNodeIndex.TryGetValue(startNode.Index, startIndex) = False Then
            Return Nothing
        End If

        Dim targetIndex As Integer
        If larrIndexByNodeIndex.TryGetValue(targetNode.Index, targetIndex) = False Then
            Return Nothing
        End If

        larrDist(startIndex) = 0

        ' Normalised once; a blank result switches the weighting to the path-type rules below.
        Dim lstrPreferredTaxiway As String = If(preferredTaxiway, "").Trim.ToUpperInvariant

        While True

            Dim lintBestIndex As Integer = -1
            Dim ldblBestDist As Double = Double.PositiveInfinity

            For i = 0 To nodeCount - 1
                If larrVisited(i) Then Continue For
                If larrDist(i) < ldblBestDist Then
                    ldblBestDist = larrDist(i)
                    lintBestIndex = i
                End If
            Next

            If lintBestIndex < 0 Then Exit While
            ' An infinite best distance means every remaining node is unreachable, so the scan
            ' stops there.
            If Double.IsPositiveInfinity(ldblBestDist) Then Exit While
            ' Stopping when the target is selected is sound because its distance is final at that
            ' point.
            If lintBestIndex = targetIndex Then Exit While

            larrVisited(lintBestIndex) = True

            Dim larrFromNode = larrNodes(lintBestIndex)

            For Each larrEdge In larrFromNode.Edges

                If larrEdge Is Nothing OrElse larrEdge.ToNode Is Nothing Then Continue For

                If blockedEdges IsNot Nothing Then
                    Dim from = larrFromNode.Index
                    Dim toNode = larrEdge.ToNode.Index
                    Dim lstrKey = Math.Min(from, toNode).ToString & ":" & Math.Max(from, toNode).ToString

                    If blockedEdges.Contains(lstrKey) Then
                        ' Logged whenever met, at most once per direction, since each node is
                        ' expanded once and the check precedes the visited test.
                        TaxiLog.Info("[FACILITY BLOCKED EDGE] " & from & " -> " & toNode)
                        Continue For
                    End If

                End If

                Dim lintToIndex As Integer

                If larrIndexByNodeIndex.TryGetValue(larrEdge.ToNode.Index, lintToIndex) = False Then Continue For
                If larrVisited(lintToIndex) Then Continue For

                Dim ldblCost = larrEdge.Length

                If ldblCost <= 0 Then ldblCost = 1.0

                ' Om ingen preferred taxiway finns kvar:
                ' börja bara straffa hold-bias men låt edge-typen avgöra
                If String.IsNullOrWhiteSpace(lstrPreferredTaxiway) Then
                    ' Without a preferred name, PathType 2 costs ×20 and PathType 6 ×5. With one,
                    ' any edge whose name differs from it (case ignored) costs ×20 and PathType 6
                    ' a further ×5, so a 10 m PathType 6 edge off the preferred name costs 1000.
                    Select Case larrEdge.PathType
                        Case 2
                            ldblCost *= 20
                        Case 6
                            ldblCost *= 5
                    End Select
                Else
                    If Not String.Equals(larrEdge.Taxiway, lstrPreferredTaxiway, StringComparison.OrdinalIgnoreCase) Then
                        ldblCost *= 20
                    End If
                    If larrEdge.PathType = 6 Then ldblCost *= 5
                End If

                Dim ldblNewDist = larrDist(lintBestIndex) + ldblCost

                If ldblNewDist < larrDist(lintToIndex) Then
                    larrDist(lintToIndex) = ldblNewDist
                    larrPrev(lintToIndex) = lintBestIndex
                End If

            Next

        End While

        ' Only an infinite distance means unreachable; a finite one implies the larrPrev chain
        ' leads back to the start.
        If Double.IsPositiveInfinity(larrDist(targetIndex)) Then
            Return Nothing
        End If

        Dim larrPath As New List(Of Node)

        Dim liCurrent As Integer = targetIndex

        While liCurrent >= 0
            larrPath.Add(larrNodes(liCurrent))

            If liCurrent = startIndex Then
                Exit While
            End If

            liCurrent = larrPrev(liCurrent)
        End While

        If larrPath.Count = 0 OrElse larrPath(larrPath.Count - 1).Index <> startNode.Index Then
            Return Nothing
        End If

        larrPath.Reverse()
        Return larrPath

    End Function

    ''' <summary>
    ''' Denna metoden används för att leta efter den taxiway noden baserat på en taxiway. 
    ''' Ex. A -> A6RunwayDeparture. 
    ''' Om flera taxiway noder finns returneras den första.
    ''' </summary>
    Public Function GetTaxiwayNode(ByVal taxiway As String) As Node

        ' Returns the lowest-Index node still in Nodes among those recorded under exactly this
        ' taxiway name (trimmed, case ignored), or Nothing; no digit variants are considered.
        If String.IsNullOrWhiteSpace(taxiway) Then
            Return Nothing
        End If

        Dim larrNodeIndexes As HashSet(Of Integer) = Nothing

        If Not TaxiwayNodes.TryGetValue(taxiway.Trim, larrNodeIndexes) Then
            Return Nothing
        End If

        ' Sorting makes the choice independent of HashSet order; indexes missing from Nodes are
        ' passed over.
        For Each lintIndex In larrNodeIndexes.OrderBy(Function(i) i)

            Dim larrNode As Node = Nothing

            If Nodes.TryGetValue(lintIndex, larrNode) Then
                Return larrNode
            End If
        Next

        Return Nothing

    End Function

    Public Function FindClosestNodeOnTaxiway(
    ByVal taxiway As String,
    ByVal targetX As Double,
    ByVal targetZ As Double
) As Node

        ' Nearest node by straight-line distance among those recorded under exactly this name,
        ' with no edge, type or distance filter; Nothing comes back only for a blank or unknown
        ' name or when none of its nodes remain.
        If String.IsNullOrWhiteSpace(taxiway) Then Return Nothing

        Dim lstrTaxiway = taxiway.Trim.ToUpperInvariant
        Dim larrNodeIndexes As HashSet(Of Integer) = Nothing

        If Not TaxiwayNodes.TryGetValue(lstrTaxiway, larrNodeIndexes) Then Return Nothing

        Dim lobjBestNode As Node = Nothing
        Dim ldblBestDist As Double = Double.MaxValue

        For Each lintIndex As Integer In larrNodeIndexes

            Dim lobjNode As Node = Nothing

            If Not Nodes.TryGetValue(lintIndex, lobjNode) Then Continue For

            Dim ldblDx As Double = lobjNode.BiasX - targetX
            Dim ldblDz As Double = lobjNode.BiasZ - targetZ
            Dim ldblDist As Double = Math.Sqrt((ldblDx * ldblDx) + (ldblDz * ldblDz))

            ' Ties go to whichever node the HashSet enumerates first.
            If ldblDist < ldblBestDist Then
                ldblBestDist = ldblDist
                lobjBestNode = lobjNode
            End If

        Next

        Return lobjBestNode

    End Function
    ''' <summary>
    ''' Hittar närmaste hold-node på en angiven taxiwayfamilj.
    ''' Denna används för att simulera END_OF_QUEUE / transition-units
    ''' utan att blanda in Facility Routing 
    ''' </summary>
    Public Function FindClosestHoldingNodeOnTaxiway(
    ByVal taxiway As String,
    ByVal targetX As Double,
    ByVal targetZ As Double
) As Node

        ' Resolves the name with ResolveTaxiwayNames, pools the node indexes of all resulting
        ' names and returns the nearest pooled node with a non-zero MobileKind (types 4, 5 and 6),
        ' logging the choice. Type 2 nodes, which FindHoldingNodesForTaxiway counts as holding,
        ' are not candidates here.
        If String.IsNullOrWhiteSpace(taxiway) Then Return Nothing

        Dim lstrBaseTaxiway = taxiway.Trim.ToUpperInvariant
        Dim larrMatchingTaxiways = ResolveTaxiwayNames(lstrBaseTaxiway)

        If larrMatchingTaxiways.Count = 0 Then
            TaxiLog.Info("[FACILITY HOLD] No matching taxiway names for " & lstrBaseTaxiway)
            Return Nothing
        End If

        TaxiLog.Info("[FACILITY HOLD] " & lstrBaseTaxiway & " -> " & String.Join(",", larrMatchingTaxiways))


        ' A set, so a node shared by two resolved names, such as at a junction of C2 and C-3, is
        ' measured once.
        Dim larrMatchingNodeIndexes As New HashSet(Of Integer)

        For Each lstrTaxiway In larrMatchingTaxiways

            Dim larrNodeIndexes As HashSet(Of Integer) = Nothing

            If TaxiwayNodes.TryGetValue(lstrTaxiway, larrNodeIndexes) Then
                For Each lintNodeIndex In larrNodeIndexes
                    larrMatchingNodeIndexes.Add(lintNodeIndex)
                Next
            End If
        Next

        If larrMatchingNodeIndexes.Count = 0 Then Return Nothing

        Dim lobjBestNode As Node = Nothing
        Dim ldblBestDist As Double = Double.MaxValue

        ' Visiting in Index order sends ties to the lowest Index.
        For Each lintIndex As Integer In larrMatchingNodeIndexes.OrderBy(Function(i) i)

            Dim lobjNode As Node = Nothing

            If Not Nodes.TryGetValue(lintIndex, lobjNode) Then Continue For

            If lobjNode.MobileKind = 0 Then Continue For

            Dim ldblDx As Double = lobjNode.BiasX - targetX
            Dim ldblDz As Double = lobjNode.BiasZ - targetZ
            Dim ldblDist As Double = Math.Sqrt((ldblDx * ldblDx) + (ldblDz * ldblDz))

            If ldblDist < ldblBestDist Then
                ldblBestDist = ldblDist
                lobjBestNode = lobjNode
            End If

        Next

        If lobjBestNode IsNot Nothing Then
            TaxiLog.Info("[FACILITY HOLD] Selected node=" & lobjBestNode.Index & " | Distance=" & ldblBestDist.ToString("F1") & " m")

        End If

        Return lobjBestNode

    End Function

    Public Function FindClosestHoldingNodeOnTaxiway_V1(
    ByVal taxiway As String,
    ByVal targetX As Double,
    ByVal targetZ As Double
) As Node

        ' Nearest node with non-zero MobileKind recorded under exactly this name, without
        ' resolving digit variants and without logging; ties go to the lowest Index because the
        ' set is walked in Index order.
        If String.IsNullOrWhiteSpace(taxiway) Then Return Nothing

        Dim lstrTaxiway = taxiway.Trim.ToUpperInvariant
        Dim larrNodeIndexes As HashSet(Of Integer) = Nothing

        If Not TaxiwayNodes.TryGetValue(lstrTaxiway, larrNodeIndexes) Then Return Nothing

        Dim lobjBestNode As Node = Nothing
        Dim ldblBestDist As Double = Double.MaxValue

        For Each lintIndex As Integer In larrNodeIndexes.OrderBy(Function(i) i)

            Dim lobjNode As Node = Nothing

            If Not Nodes.TryGetValue(lintIndex, lobjNode) Then Continue For

            ' Endast riktiga hold-noder i Facility som Mobile kan använda
            If lobjNode.MobileKind = 0 Then Continue For

            Dim ldblDx As Double = lobjNode.BiasX - targetX
            Dim ldblDz As Double = lobjNode.BiasZ - targetZ
            Dim ldblDist As Double = Math.Sqrt((ldblDx * ldblDx) + (ldblDz * ldblDz))

            If ldblDist < ldblBestDist Then
                ldblBestDist = ldblDist
                lobjBestNode = lobjNode
            End If

        Next

        Return lobjBestNode

    End Function
    ''' <summary>
    ''' Hittar nästa hold-node framåt längs taxivägen.
    ''' previousNode används för att göra enkel riktning:
    ''' previousNode -> currentNode -> nextNode
    ''' </summary>
    Public Function FindForwardHoldingNode(
    ByVal previousNode As Node,
    ByVal currentNode As Node,
    ByVal taxiway As String
) As Node

        ' Looks one edge ahead: among edges from currentNode on any name ResolveTaxiwayNames gives
        ' for taxiway that lead to a node with non-zero MobileKind, returns the target whose
        ' direction best matches previousNode to currentNode (largest dot product of unit
        ' vectors). Only immediate neighbours are examined; Nothing when none qualifies.
        If previousNode Is Nothing OrElse currentNode Is Nothing Then Return Nothing

        Dim lstrTaxiway = If(taxiway, "").Trim.ToUpperInvariant
        ' Alla namn som hör till taxiwayn
        Dim larrAllowedTaxiways = ResolveTaxiwayNames(lstrTaxiway)

        If larrAllowedTaxiways.Count = 0 Then Return Nothing

        Dim dblDirX As Double = currentNode.BiasX - previousNode.BiasX
        Dim dblDirZ As Double = currentNode.BiasZ - previousNode.BiasZ
        Dim dblDirLen As Double = Math.Sqrt(dblDirX * dblDirX + dblDirZ * dblDirZ)

        ' previousNode and currentNode at the same position give no direction, so nothing can be
        ' called forward.
        If dblDirLen <= 0 Then Return Nothing

        dblDirX /= dblDirLen
        dblDirZ /= dblDirLen

        Dim lobjBestNode As Node = Nothing
        ' Starting at Double.MinValue accepts any qualifying neighbour, even one straight behind
        ' or previousNode itself; forward neighbours win only by comparison.
        Dim ldblBestDot As Double = Double.MinValue

        ' Leta endast framåt från currentNode längs önskad taxiway
        For Each larrEdge In currentNode.Edges
            If larrEdge.ToNode IsNot Nothing AndAlso larrAllowedTaxiways.Contains(larrEdge.Taxiway, StringComparer.OrdinalIgnoreCase) Then

                Dim larrToNode = larrEdge.ToNode

                ' Endast Mobile hold-noder
                If larrToNode.MobileKind = 0 Then Continue For

                Dim dblVecX As Double = larrToNode.BiasX - currentNode.BiasX
                Dim dblVecZ As Double = larrToNode.BiasZ - currentNode.BiasZ
                Dim dblVecLen As Double = Math.Sqrt(dblVecX * dblVecX + dblVecZ * dblVecZ)

                If dblVecLen <= 0 Then Continue For

                dblVecX /= dblVecLen
                dblVecZ /= dblVecLen

                ' Example: moving along +X gives direction (1, 0); a neighbour straight ahead
                ' scores 1, one at a right angle 0, one straight back -1.
                Dim dblDot = dblDirX * dblVecX + dblDirZ * dblVecZ

                If dblDot > ldblBestDot Then
                    ldblBestDot = dblDot
                    lobjBestNode = larrToNode

                End If

            End If
        Next

        Return lobjBestNode

    End Function
    ''' <summary>
    ''' Hittar närmaste hold-node till en given punkt, utan taxiway-filter.
    ''' </summary>
    Public Function FindClosestHoldingNodeToRunway(
    ByVal targetX As Double,
    ByVal targetZ As Double
) As Node

        ' Nearest node with non-zero MobileKind to the point over the whole graph, with no taxiway
        ' filter and no distance limit; walking Nodes in Index order sends ties to the lowest
        ' Index.
        Dim lobjBestNode As Node = Nothing
        Dim ldblBestDist As Double = Double.MaxValue

        For Each laryNode As Node In Nodes.Values.OrderBy(Function(n) n.Index)

            If laryNode.MobileKind = 0 Then Continue For

            Dim dx As Double = laryNode.BiasX - targetX
            Dim dz As Double = laryNode.BiasZ - targetZ

            Dim dist As Double = Math.Sqrt(dx * dx + dz * dz)

            If dist < ldblBestDist Then
                ldblBestDist = dist
                lobjBestNode = laryNode
            End If

        Next

        Return lobjBestNode

    End Function

    Public Function FindTaxiPointForParking(
    parkingIndex As Integer
) As Integer

        ' The first connector in insertion order decides; -1 means the parking has no connector,
        ' and the returned index is not checked against Nodes.
        Dim larrConnector = ParkingConnectors.FirstOrDefault(
        Function(c) c.ParkingIndex = parkingIndex)

        If larrConnector Is Nothing Then
            Return -1
        End If

        Return larrConnector.StartNodeIndex

    End Function

    Private Function GetParkingDisplayName(
    ByVal parkingName As UInteger,
    ByVal parkingNumber As UInteger,
    ByVal parkingSuffix As UInteger
) As String

        Dim lstrPrefix As String = ""
        Dim lstrSuffix As String = ""

        ' Prefix A-Z
        If parkingName >= 12 AndAlso parkingName <= 37 Then
            ' Codes 12 to 37 map in order to the letters A to Z (ChrW(65) is A), other codes add
            ' no letter; name 14, number 18, suffix 12 gives C18A, and name 0, number 7, suffix 0
            ' gives 7.
            lstrPrefix = ChrW(65 + (CInt(parkingName) - 12))
        End If

        ' Suffix A-Z
        If parkingSuffix >= 12 AndAlso parkingSuffix <= 37 Then
            lstrSuffix = ChrW(65 + (CInt(parkingSuffix) - 12))
        End If

        ' The number is always written, including 0, between the optional letters.
        Return lstrPrefix & parkingNumber.ToString & lstrSuffix

    End Function
    ''' <summary>
    ''' Builds the name from the prefix letter and the number only, so suffix codes never appear:
    ''' name 14, number 18, suffix 12 gives C18.
    ''' </summary>
    Private Function GetParkingDisplayName_V1(ByVal parkingName As UInteger, ByVal parkingNumber As UInteger, ByVal parkingSuffix As UInteger) As String

        Dim lstrPrefix As String = ""

        If parkingName >= 12 AndAlso parkingName <= 37 Then
            lstrPrefix = ChrW(65 + (CInt(parkingName) - 12))
        End If

        Return lstrPrefix & parkingNumber.ToString

    End Function

    Public Function GetParking(ByVal displayName As String) As ParkingInfo

        ' Exact match on the display name ignoring case; with duplicates the first parking in
        ' dictionary order is returned, and a miss logs nothing, unlike FindParkingByDisplayName.
        If String.IsNullOrWhiteSpace(displayName) Then Return Nothing

        Dim lstrName As String = displayName.Trim.ToUpperInvariant

        Return fobjParkings.Values.FirstOrDefault(
            Function(p) String.Equals(p.DisplayName, lstrName, StringComparison.OrdinalIgnoreCase)
            )

    End Function

    Public Function FindNearestParking(ByVal biasX As Double, ByVal biasZ As Double, Optional ByVal maxDistance As Double = 100.0) As ParkingInfo

        ' Nearest parking by straight-line distance to its stored position, accepted only within
        ' maxDistance (100 by default); an empty table or a nearest parking farther away both give
        ' Nothing.
        Dim lobjBestParking As ParkingInfo = Nothing
        Dim ldblBestDist As Double = Double.MaxValue

        For Each lobjParking In fobjParkings.Values

            Dim dx As Double = lobjParking.BiasX - biasX
            Dim dz As Double = lobjParking.BiasZ - biasZ
            Dim ldblDist As Double = Math.Sqrt(dx * dx + dz * dz)

            If ldblDist < ldblBestDist Then
                ldblBestDist = ldblDist
                lobjBestParking = lobjParking
            End If

        Next

        If lobjBestParking Is Nothing Then Return Nothing
        If ldblBestDist > maxDistance Then Return Nothing

        Return lobjBestParking

    End Function

    Public Sub DumpNodeConnections(
    ByVal nodeIndex As Integer,
    ByVal logAction As Action(Of String)
)

        ' Writes a node's fields and each of its edges through the caller's logAction, edges
        ' ordered by PathIndex; logAction is called directly, so it must not be Nothing. An
        ' unknown index produces a single not-found line.
        Dim lobjNode As Node = Nothing

        If Not Nodes.TryGetValue(nodeIndex, lobjNode) Then
            logAction("[FACILITY NODE] Node " & nodeIndex.ToString & " not found.")
            Exit Sub

        End If

        logAction("[FACILITY NODE] =================================")
        logAction("[FACILITY NODE] Node=" & lobjNode.Index.ToString & " | Type=" & lobjNode.Type.ToString & " | MobileKind=" & lobjNode.MobileKind.ToString & " | X=" & lobjNode.BiasX.ToString("F1") & " | Z=" & lobjNode.BiasZ.ToString("F1") & " | Edges=" & lobjNode.Edges.Count.ToString
        )

        For Each larrEdge In lobjNode.Edges.OrderBy(Function(e) e.PathIndex)

            ' FromNode and ToNode are used without checks; AddPath always sets both on the edges
            ' it creates.
            logAction("[FACILITY NODE EDGE] Path=" & larrEdge.PathIndex.ToString &
                    " | From=" & larrEdge.FromNode.Index.ToString &
                    " | To=" & larrEdge.ToNode.Index.ToString &
                    " | Taxiway=" & If(String.IsNullOrWhiteSpace(larrEdge.Taxiway), "(none)", larrEdge.Taxiway) &
                    " | PathType=" & larrEdge.PathType.ToString &
                    " | Width=" & larrEdge.Width.ToString("F1") &
                    " | Length=" & larrEdge.Length.ToString("F1")
            )

        Next

        logAction("[FACILITY NODE] =================================")

    End Sub

    Public Function FindForwardContinuation(ByVal previousNode As Node, ByVal currentNode As Node, Optional ByVal preferredTaxiway As String = "") As Node

        ' Picks the next node after currentNode when arriving from previousNode: never straight
        ' back to previousNode, and otherwise the neighbour whose direction from currentNode is
        ' closest to the arrival direction. With a preferred taxiway, only edges with exactly that
        ' name compete whenever at least one of them leads somewhere other than back; otherwise
        ' all edges compete.
        If previousNode Is Nothing OrElse currentNode Is Nothing Then Return Nothing

        Dim dblDirX As Double = currentNode.BiasX - previousNode.BiasX
        Dim dblDirZ As Double = currentNode.BiasZ - previousNode.BiasZ
        Dim dblDirLen As Double = Math.Sqrt(dblDirX * dblDirX + dblDirZ * dblDirZ)

        ' Coincident previous and current positions give no direction, so the result is Nothing.
        If dblDirLen <= 0 Then Return Nothing

        dblDirX /= dblDirLen
        dblDirZ /= dblDirLen

        Dim lobjBestNode As Node = Nothing
        Dim ldblBestDot As Double = Double.MinValue
        Dim lstrUseTaxiway As String = If(preferredTaxiway, "").Trim.ToUpperInvariant
        Dim lblnRestrictByTaxiway As Boolean = False

        If Not String.IsNullOrWhiteSpace(lstrUseTaxiway) Then
            ' Example: at a junction with onward edges on A and B, preferred A limits the choice
            ' to the A edge even if B points straighter ahead; at a node with no onward A edge the
            ' limit is dropped and B can be taken.
            lblnRestrictByTaxiway = currentNode.Edges.Any(Function(e) e.ToNode IsNot Nothing AndAlso e.ToNode.Index <> previousNode.Index AndAlso String.Equals(e.Taxiway, lstrUseTaxiway, StringComparison.OrdinalIgnoreCase))
        End If

        For Each larrEdge In currentNode.Edges

            Dim larrToNode = larrEdge.ToNode

            If larrToNode Is Nothing Then Continue For

            ' vi tillåter inte att gå tillbaka
            If larrToNode.Index = previousNode.Index Then Continue For

            If lblnRestrictByTaxiway Then
                If Not String.Equals(larrEdge.Taxiway, lstrUseTaxiway, StringComparison.OrdinalIgnoreCase) Then Continue For

            End If

            Dim dblVecX As Double = larrToNode.BiasX - currentNode.BiasX
            Dim dblVecZ As Double = larrToNode.BiasZ - currentNode.BiasZ
            Dim dblVecLen As Double = Math.Sqrt(dblVecX * dblVecX + dblVecZ * dblVecZ)

            ' A neighbour at the same position as currentNode has no direction and is skipped.
            If dblVecLen <= 0 Then Continue For

            dblVecX /= dblVecLen
            dblVecZ /= dblVecLen

            Dim dblDot = dblDirX * dblVecX + dblDirZ * dblVecZ

            ' Because the best starts at Double.MinValue, a neighbour pointing backwards at an
            ' angle is still returned when nothing better exists; only previousNode itself is
            ' excluded.
            If dblDot > ldblBestDot Then
                ldblBestDot = dblDot
                lobjBestNode = larrToNode
            End If

        Next

        Return lobjBestNode

    End Function

    ''' <summary>
    ''' Repeats FindForwardContinuation from startNode for at most maxSteps steps, each step's
    ''' current node becoming the next previous node. The list starts with startNode, never includes
    ''' previousNode, and ends at a dead end, after maxSteps, or just before a node already in the
    ''' list would be added again.
    ''' </summary>
    Public Function FollowForwardContinuation(ByVal previousNode As Node, ByVal startNode As Node, Optional ByVal maxSteps As Integer = 20, Optional ByVal preferredTaxiway As String = "") As List(Of Node)

        Dim larrPath As New List(Of Node)

        If previousNode Is Nothing OrElse startNode Is Nothing Then Return larrPath

        Dim lobjPrev As Node = previousNode
        Dim lobjCurrent As Node = startNode

        larrPath.Add(lobjCurrent)

        For i = 1 To maxSteps

            Dim lobjNext = FindForwardContinuation(lobjPrev, lobjCurrent, preferredTaxiway)
            If lobjNext Is Nothing Then Exit For
            ' The repeat check scans the whole list, so a walk that would close a circle stops at
            ' the node before it.
            If larrPath.Any(Function(n) n.Index = lobjNext.Index) Then Exit For

            larrPath.Add(lobjNext)
            lobjPrev = lobjCurrent
            lobjCurrent = lobjNext

        Next

        Return larrPath

    End Function

    ''' <summary>
    ''' Avgör om en Facility edge får användas av en Mobile clearance-route.
    ''' Denna används vid routingen
    ''' </summary>
    Private Function CanUseFacilityEdge(ByVal lobjEdge As Edge, ByVal allowedTaxiways As HashSet(Of String), ByVal allowForeignTaxiways As Boolean) As Boolean

        ' Unnamed edges are always usable, named ones when their trimmed upper-case name is in
        ' allowedTaxiways, and any other only when allowForeignTaxiways is True. Because the name
        ' is upper-cased before Contains, the caller's set must hold upper-case names or use a
        ' case-insensitive comparer. A missing edge or ToNode is never usable.
        If lobjEdge Is Nothing OrElse lobjEdge.ToNode Is Nothing Then Return False

        Dim lstrTaxiway = (If(lobjEdge.Taxiway, "")).Trim.ToUpperInvariant

        ' Edges utan taxiway-namn (t.ex. rampvägar) tillåts alltid
        If String.IsNullOrWhiteSpace(lstrTaxiway) Then Return True

        ' Taxiway som är tillåtet i en clearanceroute
        If allowedTaxiways IsNot Nothing AndAlso allowedTaxiways.Contains(lstrTaxiway) Then Return True

        ' Tillåt främmade Taxiways vid en emergencyRoute
        If allowForeignTaxiways Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Beräknar kostnaden att använda en Facility edge i en clearanceroute.
    ''' </summary>
    Private Function GetFacilityEdgeCost(ByVal lobjEdge As Edge, ByVal allowedTaxiways As HashSet(Of String), ByVal allowForeignTaxiways As Boolean) As Double
        ' Om Foreign Taxiway är tillåtet kan den var lämplig vid en critisk nödsituation, men straffas.

        If lobjEdge Is Nothing OrElse lobjEdge.ToNode Is Nothing Then Return Double.MaxValue

        ' Prices edges by the same rules as CanUseFacilityEdge: unnamed +10, allowed name as is,
        ' foreign +250 when allowed, Double.MaxValue otherwise. For a 40 m edge that is 50, 40 or
        ' 290, so an allowed named edge beats an unnamed one of equal length.
        Dim ldblCost = lobjEdge.Length

        ' A non-positive length is recomputed from the end positions, which still gives 0 for
        ' coincident nodes, so such an allowed edge costs nothing.
        If ldblCost <= 0 Then
            Dim dx As Double = lobjEdge.ToNode.BiasX - lobjEdge.FromNode.BiasX
            Dim dz As Double = lobjEdge.ToNode.BiasZ - lobjEdge.FromNode.BiasZ
            ldblCost = Math.Sqrt(dx * dx + dz * dz)
        End If

        Dim lstrTaxiway = (If(lobjEdge.Taxiway, "")).Trim.ToUpperInvariant

        ' Edge utan taxiway-namn får ett litet tillägg
        If String.IsNullOrWhiteSpace(lstrTaxiway) Then Return ldblCost + 10.0

        ' Passar mot simClientens godkända taxiways
        If allowedTaxiways IsNot Nothing AndAlso allowedTaxiways.Contains(lstrTaxiway) Then Return ldblCost

        ' Foreign taxiway är straffat men potentiellt användbart i en emergencyRoute
        If allowForeignTaxiways Then Return ldblCost + 250.0

        Return Double.MaxValue

    End Function

    ''' <summary>
    ''' Hittar den billigaste routen ut på till valfria taxiways.
    ''' </summary>
    Public Function FindFacilityClearanceRoute(ByVal startNode As Node, ByVal targetTaxiway As String, ByVal allowedTaxiways As HashSet(Of String), ByVal allowForeignTaxiways As Boolean, Optional ByVal maxSteps As Integer = 500) As List(Of Node)

        ' Dijkstra from startNode until the first dequeued node recorded under exactly
        ' targetTaxiway, with edges filtered by CanUseFacilityEdge and priced by
        ' GetFacilityEdgeCost. Returns the start-to-goal list, just startNode when it already
        ' touches the taxiway, and an empty list, never Nothing, on failure or when maxSteps
        ' dequeues run out.
        Dim larrPath As New List(Of Node)

        If startNode Is Nothing Then Return larrPath

        If String.IsNullOrWhiteSpace(targetTaxiway) Then Return larrPath

        Dim lstrTargetTaxiway = targetTaxiway.Trim.ToUpperInvariant

        ' Om vi redan står på Taxivayn så är clearance färdig
        If NodeTouchesTaxiway(startNode, lstrTargetTaxiway) Then
            larrPath.Add(startNode)
            Return larrPath
        End If

        ' The nested PriorityQueue returns the lowest priority first; entries are not removed when
        ' a node's cost improves, so one node can sit in the queue several times.
        Dim lobjQueue As New PriorityQueue(Of Node, Double)
        Dim larrDist As New Dictionary(Of Integer, Double)
        Dim larrPrev As New Dictionary(Of Integer, Integer)

        larrDist(startNode.Index) = 0
        lobjQueue.Enqueue(startNode, 0)

        Dim lintSteps As Integer = 0

        ' Each dequeue, stale duplicates included, uses one step, so maxSteps limits work rather
        ' than route length.
        While lobjQueue.Count > 0 AndAlso lintSteps < maxSteps

            lintSteps += 1

            ' No visited set: a stale copy is expanded again, but it relaxes from larrDist, which
            ' already holds the node's best cost.
            Dim lobjCurrent = lobjQueue.Dequeue

            If NodeTouchesTaxiway(lobjCurrent, lstrTargetTaxiway) Then
                Dim larrReversePath As New List(Of Node)
                Dim lobjNode As Node = lobjCurrent

                larrReversePath.Add(lobjNode)

                ' The start never gets a predecessor, since with non-negative costs nothing beats
                ' its 0, so the walk back ends there.
                While larrPrev.ContainsKey(lobjNode.Index)

                    Dim lintPrevIndex As Integer = larrPrev(lobjNode.Index)
                    Dim lobjPrevNode As Node = Nothing

                    ' A predecessor missing from Nodes ends the method with the empty list.
                    If Not Nodes.TryGetValue(lintPrevIndex, lobjPrevNode) Then Return larrPath

                    larrReversePath.Add(lobjPrevNode)
                    lobjNode = lobjPrevNode

                End While

                larrReversePath.Reverse()
                TaxiLog.Info("[FACILITY CLEARANCE TARGET] | Start=" & startNode.Index.ToString & " | TargetTaxiway=" & lstrTargetTaxiway & " | TargetNode=" & lobjCurrent.Index.ToString & " | Route=" & String.Join(" -> ", larrReversePath.Select(Function(n) n.Index.ToString)))
                Return larrReversePath

            End If

            For Each larrEdge In lobjCurrent.Edges

                If Not CanUseFacilityEdge(larrEdge, allowedTaxiways, allowForeignTaxiways) Then Continue For

                Dim lobjToNode = larrEdge.ToNode

                If lobjToNode Is Nothing Then Continue For

                Dim ldblEdgeCost = GetFacilityEdgeCost(larrEdge, allowedTaxiways, allowForeignTaxiways)

                If ldblEdgeCost = Double.MaxValue Then Continue For

                Dim ldblNewCost As Double = larrDist(lobjCurrent.Index) + ldblEdgeCost

                Dim ldblOldCost As Double

                ' A node is relaxed when it has no cost yet or the new cost is strictly lower; the
                ' queue entry keeps the cost it was inserted with.
                If Not larrDist.TryGetValue(lobjToNode.Index, ldblOldCost) OrElse ldblNewCost < ldblOldCost Then

                    larrDist(lobjToNode.Index) = ldblNewCost
                    larrPrev(lobjToNode.Index) = lobjCurrent.Index
                    lobjQueue.Enqueue(lobjToNode, ldblNewCost)

                End If

            Next

        End While

        Return larrPath

    End Function

    ''' <summary>
    ''' Hittar den billigaste routen ut på en taxiway.
    ''' </summary>
    Public Function FindFacilityClearanceRoute_V2(
    ByVal startNode As Node,
    ByVal targetTaxiway As String,
    ByVal allowedTaxiways As HashSet(Of String),
    ByVal allowForeignTaxiways As Boolean,
    Optional maxSteps As Integer = 5000
) As List(Of Node)
        ' Same clearance search as FindFacilityClearanceRoute, with a default budget of 5000
        ' dequeues and no log line on success.
        Dim larrPath As New List(Of Node)

        If startNode Is Nothing Then Return larrPath
        If String.IsNullOrWhiteSpace(targetTaxiway) Then Return larrPath

        Dim lstrTargetTaxiway = targetTaxiway.Trim.ToUpperInvariant

        ' om vi redan står på Taxivayn så är clearance färdig
        If NodeTouchesTaxiway(startNode, lstrTargetTaxiway) Then
            larrPath.Add(startNode)
            Return larrPath
        End If

        Dim lobjQueue As New PriorityQueue(Of Node, Double)
        Dim larrDist As New Dictionary(Of Integer, Double)
        Dim larrPrev As New Dictionary(Of Integer, Integer)

        larrDist(startNode.Index) = 0
        lobjQueue.Enqueue(startNode, 0)

        Dim lintSteps As Integer = 0

        ' Every dequeue counts, stale copies included; the empty list comes back when the queue
        ' empties or the budget runs out.
        While lobjQueue.Count > 0 AndAlso lintSteps < maxSteps

            lintSteps += 1

            Dim lobjCurrent = lobjQueue.Dequeue

            If NodeTouchesTaxiway(lobjCurrent, lstrTargetTaxiway) Then
                Dim larrReversePath As New List(Of Node)
                Dim lobjNode As Node = lobjCurrent

                larrReversePath.Add(lobjNode)

                While larrPrev.ContainsKey(lobjNode.Index)

                    Dim lintPrevIndex As Integer = larrPrev(lobjNode.Index)
                    Dim lobjPrevNode As Node = Nothing

                    If Not Nodes.TryGetValue(lintPrevIndex, lobjPrevNode) Then
                        Return larrPath
                    End If

                    larrReversePath.Add(lobjPrevNode)
                    lobjNode = lobjPrevNode

                End While

                larrReversePath.Reverse()
                Return larrReversePath
            End If

            For Each larrEdge In lobjCurrent.Edges

                If Not CanUseFacilityEdge(larrEdge, allowedTaxiways, allowForeignTaxiways) Then
                    Continue For
                End If

                Dim lobjToNode = larrEdge.ToNode

                If lobjToNode Is Nothing Then Continue For

                Dim ldblEdgeCost = GetFacilityEdgeCost(larrEdge, allowedTaxiways, allowForeignTaxiways)

                If ldblEdgeCost = Double.MaxValue Then Continue For

                Dim ldblNewCost As Double = larrDist(lobjCurrent.Index) + ldblEdgeCost
                Dim ldblOldCost As Double

                If Not larrDist.TryGetValue(lobjToNode.Index, ldblOldCost) OrElse ldblNewCost < ldblOldCost Then

                    larrDist(lobjToNode.Index) = ldblNewCost
                    larrPrev(lobjToNode.Index) = lobjCurrent.Index
                    lobjQueue.Enqueue(lobjToNode, ldblNewCost)

                End If

            Next

        End While

        Return larrPath

    End Function

    ''' <summary>
    ''' Hittar den billigaste routen till en facility node.
    ''' Om target är Hold eller Hold-To väljs en hold-node 
    ''' på lämplig taxiway automatiskt.
    ''' </summary>
    Public Function FindFacilityRouteToNode(
    ByVal startNode As Node,
    ByVal targetNode As Node,
    ByVal allowedTaxiways As HashSet(Of String),
    ByVal allowForeignTaxiways As Boolean,
    Optional maxSteps As Integer = 500,
    Optional holdingTaxiway As String = "",
    Optional useAutomaticHolding As Boolean = True
) As List(Of Node)

        ' Dijkstra toward targetNode using CanUseFacilityEdge and GetFacilityEdgeCost. With
        ' useAutomaticHolding and a non-blank holdingTaxiway, any dequeued node that
        ' IsHoldingNodeForTaxiway accepts becomes the goal, so the result leads to whichever of
        ' the target and those holding nodes is cheapest to reach. Returns start-to-goal nodes, or
        ' an empty list when nothing is reached within maxSteps.
        Dim lobjPath As New List(Of Node)

        If startNode Is Nothing OrElse targetNode Is Nothing Then Return lobjPath

        ' Same Index means no movement, even with automatic holding.
        If startNode.Index = targetNode.Index Then
            lobjPath.Add(startNode)
            Return lobjPath
        End If

        ' 1) Kör ren Dijkstra till faktisk targetNode
        Dim lobjQueue As New PriorityQueue(Of Node, Double)
        Dim larrDist As New Dictionary(Of Integer, Double)
        Dim larrPrev As New Dictionary(Of Integer, Integer)

        larrDist(startNode.Index) = 0
        lobjQueue.Enqueue(startNode, 0)

        Dim lintSteps As Integer = 0

        While lobjQueue.Count > 0 AndAlso lintSteps < maxSteps

            lintSteps += 1

            Dim lobjCurrent = lobjQueue.Dequeue

            ' On the first step the dequeued node is startNode, so this logs whether the start
            ' itself is a holding node.
            If lintSteps = 1 Then
                TaxiLog.Info("[FACILITY DIJKSTRA DEBUG] Start=" & startNode.Index.ToString &
                         " | Target=" & targetNode.Index.ToString &
                         " | StartType=" & startNode.Type.ToString &
                         " | HoldingTaxiway=" & holdingTaxiway &
                         " | IsHolding=" & IsHoldingNodeForTaxiway(lobjCurrent, holdingTaxiway).ToString
                        )
            End If

            ' 2) Visa upp rätt hold-node medan sökningen förflyttar sig
            If useAutomaticHolding AndAlso
               Not String.IsNullOrWhiteSpace(holdingTaxiway) AndAlso
               IsHoldingNodeForTaxiway(lobjCurrent, holdingTaxiway) Then

                ' Retargeting on dequeue makes the check just below end the search at this node; a
                ' start that is itself a holding node yields a one-element route.
                targetNode = lobjCurrent

            End If

            ' 3) Om vi nått targetNode, rekonstruera rutten
            If lobjCurrent.Index = targetNode.Index Then

                Dim larrReversePath As New List(Of Node)
                Dim lobjNode As Node = lobjCurrent

                larrReversePath.Add(lobjNode)

                ' Predecessors are followed back to the start, which never gets one because no
                ' cost beats its 0.
                While larrPrev.ContainsKey(lobjNode.Index)
                    Dim lintPrevIndex As Integer = larrPrev(lobjNode.Index)
                    Dim lobjPrevNode As Node = Nothing

                    If Not Nodes.TryGetValue(lintPrevIndex, lobjPrevNode) Then
                        Return lobjPath
                    End If

                    larrReversePath.Add(lobjPrevNode)
                    lobjNode = lobjPrevNode
                End While

                larrReversePath.Reverse()
                Return larrReversePath

            End If

            For Each larrEdge In lobjCurrent.Edges

                If Not CanUseFacilityEdge(larrEdge, allowedTaxiways, allowForeignTaxiways) Then Continue For

                Dim lobjToNode = larrEdge.ToNode

                If lobjToNode Is Nothing Then Continue For

                Dim ldblEdgeCost = GetFacilityEdgeCost(larrEdge, allowedTaxiways, allowForeignTaxiways)

                If ldblEdgeCost = Double.MaxValue Then Continue For

                Dim ldblNewCost As Double = larrDist(lobjCurrent.Index) + ldblEdgeCost
                Dim ldblOldCost As Double

                If Not larrDist.TryGetValue(lobjToNode.Index, ldblOldCost) OrElse ldblNewCost < ldblOldCost Then

                    larrDist(lobjToNode.Index) = ldblNewCost
                    larrPrev(lobjToNode.Index) = lobjCurrent.Index
                    lobjQueue.Enqueue(lobjToNode, ldblNewCost)

                End If

            Next

        End While

        ' Steps against MaxSteps and QueueRemaining show whether the budget ran out or the queue
        ' emptied.
        TaxiLog.Info("[FACILITY DIJKSTRA FAILED] Start=" & startNode.Index.ToString & " | Target=" & targetNode.Index.ToString & " | Steps=" & lintSteps.ToString & " | MaxSteps=" & maxSteps.ToString & " | QueueRemaining=" & lobjQueue.Count.ToString & " | VisitedNodes=" & larrDist.Count.ToString & " | AllowForeign=" & allowForeignTaxiways.ToString & " | AllowedTaxiways=" & If(allowedTaxiways Is Nothing, "(null)", String.Join(",", allowedTaxiways)))

        Return lobjPath

    End Function

    Public Function FindFacilityDepartureRouteToNode(
    ByVal startNode As Node,
    ByVal targetNode As Node,
    ByVal allowedTaxiways As HashSet(Of String),
    ByVal allowForeignTaxiways As Boolean,
    Optional maxSteps As Integer = 500,
    Optional holdingTaxiway As String = "",
    Optional useAutomaticHolding As Boolean = True,
    Optional blockedEdges As HashSet(Of String) = Nothing
) As List(Of Node)

        ' Same search and automatic holding as FindFacilityRouteToNode, plus blockedEdges: an edge
        ' whose min:max index key is in the set is skipped before the usual filters, in both
        ' directions, as with the runway keys from BuildRunwayBlockedEdges.
        Dim lobjPath As New List(Of Node)

        If startNode Is Nothing OrElse targetNode Is Nothing Then Return lobjPath

        If startNode.Index = targetNode.Index Then
            lobjPath.Add(startNode)
            Return lobjPath
        End If

        ' 1) Kör ren Dijkstra till faktisk targetNode
        Dim lobjQueue As New PriorityQueue(Of Node, Double)
        Dim larrDist As New Dictionary(Of Integer, Double)
        Dim larrPrev As New Dictionary(Of Integer, Integer)

        larrDist(startNode.Index) = 0
        lobjQueue.Enqueue(startNode, 0)

        Dim lintSteps As Integer = 0

        While lobjQueue.Count > 0 AndAlso lintSteps < maxSteps

            lintSteps += 1

            Dim lobjCurrent = lobjQueue.Dequeue

            If lintSteps = 1 Then
                TaxiLog.Info("[FACILITY DIJKSTRA DEBUG] Start=" & startNode.Index.ToString &
                         " | Target=" & targetNode.Index.ToString &
                         " | StartType=" & startNode.Type.ToString &
                         " | HoldingTaxiway=" & holdingTaxiway &
                         " | IsHolding=" & IsHoldingNodeForTaxiway(lobjCurrent, holdingTaxiway).ToString
                        )
            End If

            ' 2) Visa upp rätt hold-node medan sökningen förflyttar sig
            If useAutomaticHolding AndAlso
               Not String.IsNullOrWhiteSpace(holdingTaxiway) AndAlso
               IsHoldingNodeForTaxiway(lobjCurrent, holdingTaxiway) Then

                ' Retargeting only sees nodes the search actually dequeues, so the blocked edges
                ' also shape which holding node is reached first.
                targetNode = lobjCurrent

            End If

            ' 3) Om vi nått targetNode, rekonstruera rutten
            If lobjCurrent.Index = targetNode.Index Then

                Dim larrReversePath As New List(Of Node)
                Dim lobjNode As Node = lobjCurrent

                larrReversePath.Add(lobjNode)

                While larrPrev.ContainsKey(lobjNode.Index)
                    Dim lintPrevIndex As Integer = larrPrev(lobjNode.Index)
                    Dim lobjPrevNode As Node = Nothing

                    If Not Nodes.TryGetValue(lintPrevIndex, lobjPrevNode) Then
                        Return lobjPath
                    End If

                    larrReversePath.Add(lobjPrevNode)
                    lobjNode = lobjPrevNode
                End While

                larrReversePath.Reverse()
                Return larrReversePath

            End If

            For Each larrEdge In lobjCurrent.Edges

                ' DEP-EXP crossing blocker
                If blockedEdges IsNot Nothing AndAlso larrEdge IsNot Nothing AndAlso larrEdge.ToNode IsNot Nothing Then
                    Dim lintFrom = lobjCurrent.Index
                    Dim lintTo = larrEdge.ToNode.Index

                    ' Same key form as BuildRunwayBlockedEdges: the pair 40 and 12 gives 12:40
                    ' whichever end is current.
                    Dim lstrKey =
            Math.Min(lintFrom, lintTo).ToString & ":" &
            Math.Max(lintFrom, lintTo).ToString

                    If blockedEdges.Contains(lstrKey) Then
                        Continue For
                    End If
                End If

                If Not CanUseFacilityEdge(larrEdge, allowedTaxiways, allowForeignTaxiways) Then Continue For

                Dim lobjToNode = larrEdge.ToNode

                If lobjToNode Is Nothing Then Continue For

                Dim ldblEdgeCost = GetFacilityEdgeCost(larrEdge, allowedTaxiways, allowForeignTaxiways)

                If ldblEdgeCost = Double.MaxValue Then Continue For

                Dim ldblNewCost As Double = larrDist(lobjCurrent.Index) + ldblEdgeCost
                Dim ldblOldCost As Double

                If Not larrDist.TryGetValue(lobjToNode.Index, ldblOldCost) OrElse ldblNewCost < ldblOldCost Then

                    larrDist(lobjToNode.Index) = ldblNewCost
                    larrPrev(lobjToNode.Index) = lobjCurrent.Index
                    lobjQueue.Enqueue(lobjToNode, ldblNewCost)

                End If

            Next

        End While

        TaxiLog.Info("[FACILITY DIJKSTRA FAILED] Start=" & startNode.Index.ToString & " | Target=" & targetNode.Index.ToString & " | Steps=" & lintSteps.ToString & " | MaxSteps=" & maxSteps.ToString & " | QueueRemaining=" & lobjQueue.Count.ToString & " | VisitedNodes=" & larrDist.Count.ToString & " | AllowForeign=" & allowForeignTaxiways.ToString & " | AllowedTaxiways=" & If(allowedTaxiways Is Nothing, "(null)", String.Join(",", allowedTaxiways)))

        Return lobjPath

    End Function

    Public Function FindFacilityDepartureRouteToNode_V1(
    ByVal startNode As Node,
    ByVal targetNode As Node,
    ByVal allowedTaxiways As HashSet(Of String),
    ByVal allowForeignTaxiways As Boolean,
    Optional maxSteps As Integer = 500,
    Optional holdingTaxiway As String = "",
    Optional useAutomaticHolding As Boolean = True
) As List(Of Node)

        ' Runs the same Dijkstra with automatic holding as FindFacilityRouteToNode, with no
        ' blocked-edge set, returning an empty list on failure or when maxSteps runs out.
        Dim lobjPath As New List(Of Node)

        If startNode Is Nothing OrElse targetNode Is Nothing Then Return lobjPath

        If startNode.Index = targetNode.Index Then
            lobjPath.Add(startNode)
            Return lobjPath
        End If

        ' 1) Kör ren Dijkstra till faktisk targetNode
        Dim lobjQueue As New PriorityQueue(Of Node, Double)
        Dim larrDist As New Dictionary(Of Integer, Double)
        Dim larrPrev As New Dictionary(Of Integer, Integer)

        larrDist(startNode.Index) = 0
        lobjQueue.Enqueue(startNode, 0)

        Dim lintSteps As Integer = 0

        While lobjQueue.Count > 0 AndAlso lintSteps < maxSteps

            lintSteps += 1

            Dim lobjCurrent = lobjQueue.Dequeue

            If lintSteps = 1 Then
                TaxiLog.Info("[FACILITY DIJKSTRA DEBUG] Start=" & startNode.Index.ToString &
                         " | Target=" & targetNode.Index.ToString &
                         " | StartType=" & startNode.Type.ToString &
                         " | HoldingTaxiway=" & holdingTaxiway &
                         " | IsHolding=" & IsHoldingNodeForTaxiway(lobjCurrent, holdingTaxiway).ToString
                        )
            End If

            ' 2) Visa upp rätt hold-node medan sökningen förflyttar sig
            If useAutomaticHolding AndAlso
               Not String.IsNullOrWhiteSpace(holdingTaxiway) AndAlso
               IsHoldingNodeForTaxiway(lobjCurrent, holdingTaxiway) Then

                ' A holding node on holdingTaxiway dequeued before the target becomes the goal and
                ' ends the search just below.
                targetNode = lobjCurrent

            End If

            ' 3) Om vi nått targetNode, rekonstruera rutten
            If lobjCurrent.Index = targetNode.Index Then

                Dim larrReversePath As New List(Of Node)
                Dim lobjNode As Node = lobjCurrent

                larrReversePath.Add(lobjNode)

                While larrPrev.ContainsKey(lobjNode.Index)
                    Dim lintPrevIndex As Integer = larrPrev(lobjNode.Index)
                    Dim lobjPrevNode As Node = Nothing

                    If Not Nodes.TryGetValue(lintPrevIndex, lobjPrevNode) Then
                        Return lobjPath
                    End If

                    larrReversePath.Add(lobjPrevNode)
                    lobjNode = lobjPrevNode
                End While

                larrReversePath.Reverse()
                Return larrReversePath

            End If

            For Each larrEdge In lobjCurrent.Edges

                If Not CanUseFacilityEdge(larrEdge, allowedTaxiways, allowForeignTaxiways) Then Continue For

                Dim lobjToNode = larrEdge.ToNode

                If lobjToNode Is Nothing Then Continue For

                Dim ldblEdgeCost = GetFacilityEdgeCost(larrEdge, allowedTaxiways, allowForeignTaxiways)

                If ldblEdgeCost = Double.MaxValue Then Continue For

                Dim ldblNewCost As Double = larrDist(lobjCurrent.Index) + ldblEdgeCost
                Dim ldblOldCost As Double

                If Not larrDist.TryGetValue(lobjToNode.Index, ldblOldCost) OrElse ldblNewCost < ldblOldCost Then

                    larrDist(lobjToNode.Index) = ldblNewCost
                    larrPrev(lobjToNode.Index) = lobjCurrent.Index
                    lobjQueue.Enqueue(lobjToNode, ldblNewCost)

                End If

            Next

        End While

        TaxiLog.Info("[FACILITY DIJKSTRA FAILED] Start=" & startNode.Index.ToString &
                 " | Target=" & targetNode.Index.ToString &
                 " | Steps=" & lintSteps.ToString &
                 " | MaxSteps=" & maxSteps.ToString &
                 " | QueueRemaining=" & lobjQueue.Count.ToString &
                 " | VisitedNodes=" & larrDist.Count.ToString &
                 " | AllowForeign=" & allowForeignTaxiways.ToString &
                 " | AllowedTaxiways=" & If(allowedTaxiways Is Nothing, "(null)", String.Join(",", allowedTaxiways))
                )

        Return lobjPath

    End Function

    ''' <summary>
    ''' Hittar den billigaste routen framåt med följ framåt filter 
    ''' </summary>
    Public Function FollowForwardUntilTaxiway(
    ByVal previousNode As Node,
    ByVal startNode As Node,
    ByVal currentTaxiway As String,
    ByVal targetTaxiway As String,
    Optional ByVal maxSteps As Integer = 100
) As List(Of Node)

        ' Breadth-first search from startNode to a node recorded under exactly targetTaxiway,
        ' returning the path with the fewest edges rather than the fewest metres; the only
        ' direction rule is that the first step may not go back to previousNode. Returns
        ' [startNode] when it already touches the target and an empty list when nothing is
        ' reached.
        Dim larrPath As New List(Of Node)

        If previousNode Is Nothing OrElse startNode Is Nothing Then
            Return larrPath
        End If

        If String.IsNullOrWhiteSpace(targetTaxiway) Then
            Return larrPath
        End If

        Dim lstrTargetTaxiway = targetTaxiway.Trim.ToUpperInvariant

        If NodeTouchesTaxiway(startNode, lstrTargetTaxiway) Then
            larrPath.Add(startNode)
            Return larrPath
        End If

        ' The queue holds whole paths, each copied from its parent, so memory grows with path
        ' length times frontier size.
        Dim lqueue As New Queue(Of List(Of Node))
        Dim larrFirst As New List(Of Node) From {startNode}

        lqueue.Enqueue(larrFirst)

        ' Nodes are marked visited when first enqueued, so each is reached once, by the first path
        ' in breadth-first order.
        Dim larrVisited As New HashSet(Of Integer)
        larrVisited.Add(startNode.Index)

        While lqueue.Count > 0

            Dim larrCurrentPath = lqueue.Dequeue
            ' Paths with more than maxSteps nodes are dropped without expansion, so targets
            ' farther than that many hops are not found.
            If larrCurrentPath.Count > maxSteps Then Continue While

            Dim larrCurrentNode = larrCurrentPath(larrCurrentPath.Count - 1)

            If NodeTouchesTaxiway(larrCurrentNode, lstrTargetTaxiway) Then Return larrCurrentPath

            For Each larrEdge In larrCurrentNode.Edges
                Dim larrNextNode = larrEdge.ToNode

                If larrNextNode Is Nothing Then Continue For

                ' inte tillbaka bakifrån
                If larrCurrentPath.Count = 1 AndAlso larrNextNode.Index = previousNode.Index Then
                    Continue For
                End If

                If larrVisited.Contains(larrNextNode.Index) Then Continue For

                Dim larrNewPath As New List(Of Node)(larrCurrentPath)

                larrNewPath.Add(larrNextNode)
                larrVisited.Add(larrNextNode.Index)
                lqueue.Enqueue(larrNewPath)

            Next
        End While

        Return larrPath

    End Function
    ''' <summary>
    ''' Same breadth-first search as FollowForwardUntilTaxiway: fewest-hop path to a node on exactly
    ''' targetTaxiway, no first hop back to previousNode, each node reached once, empty list on
    ''' failure.
    ''' </summary>
    Public Function FollowForwardUntilTaxiway_V1(ByVal previousNode As Node, ByVal startNode As Node, ByVal currentTaxiway As String, ByVal targetTaxiway As String, Optional ByVal maxSteps As Integer = 100) As List(Of Node)

        Dim larrPath As New List(Of Node)

        If previousNode Is Nothing OrElse startNode Is Nothing Then Return larrPath
        If String.IsNullOrWhiteSpace(targetTaxiway) Then Return larrPath

        Dim lstrTargetTaxiway = targetTaxiway.Trim.ToUpperInvariant

        If NodeTouchesTaxiway(startNode, lstrTargetTaxiway) Then

            larrPath.Add(startNode)
            Return larrPath

        End If

        Dim lqueue As New Queue(Of List(Of Node))
        Dim larrFirst As New List(Of Node) From {startNode}

        lqueue.Enqueue(larrFirst)

        Dim larrVisited As New HashSet(Of Integer)
        larrVisited.Add(startNode.Index)

        While lqueue.Count > 0

            Dim larrCurrentPath = lqueue.Dequeue
            ' The size check happens on dequeue, so a path one node over the limit can be enqueued
            ' and only dropped here.
            If larrCurrentPath.Count > maxSteps Then Continue While

            Dim larrCurrentNode = larrCurrentPath(larrCurrentPath.Count - 1)

            ' Stanna först när vi redan når Taxiwayn
            If NodeTouchesTaxiway(larrCurrentNode, lstrTargetTaxiway) Then

                Return larrCurrentPath

            End If

            For Each larrEdge In larrCurrentNode.Edges

                Dim larrNextNode = larrEdge.ToNode

                If larrNextNode Is Nothing Then Continue For

                ' inte tillåt att gå tillbaka bakåt
                If larrCurrentPath.Count = 1 AndAlso larrNextNode.Index = previousNode.Index Then
                    Continue For
                End If

                If larrVisited.Contains(larrNextNode.Index) Then Continue For

                Dim larrNewPath As New List(Of Node)(larrCurrentPath)

                larrNewPath.Add(larrNextNode)
                larrVisited.Add(larrNextNode.Index)
                lqueue.Enqueue(larrNewPath)

            Next

        End While

        Return larrPath

    End Function

    Public Function FollowForwardToHoldingPoint(
    ByVal previousNode As Node,
    ByVal startNode As Node,
    Optional ByVal preferredTaxiway As String = "",
    Optional ByVal maxSteps As Integer = 100
) As List(Of Node)

        ' Walks forward with FindForwardContinuation one neighbour at a time until the current
        ' node has type 2, 4, 5 or 6, returning the nodes walked including startNode. The walk
        ' also stops at a dead end, before revisiting a node or after maxSteps, and then returns
        ' the partial list, so the last node's type tells whether a holding point was reached.
        Dim larrPath As New List(Of Node)

        If previousNode Is Nothing OrElse startNode Is Nothing Then Return larrPath

        Dim lobjPrev As Node = previousNode
        Dim lobjCurrent As Node = startNode

        larrPath.Add(lobjCurrent)

        ' The type check runs before each step, so startNode itself can be the holding point,
        ' while the node added in the last iteration is returned unchecked.
        For i = 1 To maxSteps

            ' Kontrollera först om aktuell node redan är hold-point
            If lobjCurrent.Type = 2 OrElse lobjCurrent.Type = 4 OrElse lobjCurrent.Type = 5 OrElse lobjCurrent.Type = 6 Then
                Return larrPath
            End If

            Dim lobjNext = FindForwardContinuation(lobjPrev, lobjCurrent, preferredTaxiway)

            If lobjNext Is Nothing Then Exit For
            If larrPath.Any(Function(n) n.Index = lobjNext.Index) Then Exit For

            larrPath.Add(lobjNext)
            lobjPrev = lobjCurrent
            lobjCurrent = lobjNext

        Next

        Return larrPath

    End Function

    ''' <summary>
    ''' Hittar den hold-line på en taxiway nära banan som nås med kortast rutt
    ''' från startnoden, utan att korsa banan.
    ''' </summary>
    Public Function FindDepartureCrossingHoldingNode(
        ByVal lobjStartNode As Node,
        ByVal lstrTaxiway As String,
        ByVal ldblRunwayX As Double,
        ByVal ldblRunwayZ As Double,
        ByVal ldblRunwayHeading As Double,
        ByVal ldblRunwayLength As Double,
        ByVal ldblRunwayWidth As Double
    ) As Node

        ' Chooses the type 5 node on exactly this taxiway, near the runway, with the shortest
        ' route from the start while every edge entering the runway rectangle (widened by 12 on
        ' each side) is blocked, so routes cannot run across the runway. Route length is the sum
        ' of straight-line hops, not the weighted search cost. Any exception is logged and gives
        ' Nothing.
        Try

            If lobjStartNode Is Nothing OrElse String.IsNullOrWhiteSpace(lstrTaxiway) Then Return Nothing

            TaxiLog.Info("[DEPARTURE CROSSING HOLD] START | StartNode=" & lobjStartNode.Index & " | Taxiway=" & lstrTaxiway)

            ' Blocking is computed over the whole graph once per call; FindRouteToNode checks the
            ' keys in both directions.
            Dim larrBlockedEdges As HashSet(Of String) = BuildRunwayBlockedEdges(ldblRunwayX, ldblRunwayZ, ldblRunwayHeading, ldblRunwayLength, ldblRunwayWidth, 12.0)

            Dim dblHeadingRad As Double = ldblRunwayHeading * Math.PI / 180.0
            Dim sinA As Double = Math.Sin(dblHeadingRad)
            Dim cosA As Double = Math.Cos(dblHeadingRad)

            Dim lobjBestNode As Node = Nothing
            Dim ldblBestRouteLength As Double = Double.MaxValue
            Dim lintCandidates As Integer = 0
            Dim lintReachable As Integer = 0

            ' Debug av utvalda noder
            Dim larrDebugNodes() As Integer = {122, 121, 1194, 140}

            ' Logs the listed node indexes and their edges with blocked flags; this does not
            ' affect the result.
            For Each lintDebugIndex In larrDebugNodes

                Dim lobjDebugNode As Node = Nothing

                If Not Nodes.TryGetValue(lintDebugIndex, lobjDebugNode) Then
                    TaxiLog.Info("[DEPARTURE DEBUG] Node=" & lintDebugIndex & " NOT FOUND")
                Else
                    TaxiLog.Info("[DEPARTURE DEBUG] NODE=" & lobjDebugNode.Index & " | Type=" & lobjDebugNode.Type & " | X=" & lobjDebugNode.BiasX.ToString("F1") & " | Z=" & lobjDebugNode.BiasZ.ToString("F1") & " | Edges=" & lobjDebugNode.Edges.Count)

                    For Each larrEdge In lobjDebugNode.Edges

                        If larrEdge Is Nothing OrElse larrEdge.ToNode Is Nothing Then Continue For

                        Dim lintFrom = lobjDebugNode.Index
                        Dim lintTo = larrEdge.ToNode.Index
                        Dim lstrKey = Math.Min(lintFrom, lintTo).ToString & ":" & Math.Max(lintFrom, lintTo).ToString
                        Dim lblnBlocked As Boolean = larrBlockedEdges IsNot Nothing AndAlso larrBlockedEdges.Contains(lstrKey)

                        TaxiLog.Info("[DEPARTURE DEBUG EDGE] From=" & lintFrom & " | To=" & lintTo & " | Taxiway=" & larrEdge.Taxiway & " | PathType=" & larrEdge.PathType & " | Length=" & larrEdge.Length.ToString("F1") & " | Blocked=" & lblnBlocked.ToString & " | ToX=" & larrEdge.ToNode.BiasX.ToString("F1") & " | ToZ=" & larrEdge.ToNode.BiasZ.ToString("F1"))

                    Next
                End If

            Next

            For Each lobjNode In Nodes.Values

                ' Endast HOLD_LINE på rätt taxiway
                If lobjNode.Type = 5 AndAlso NodeTouchesTaxiway(lobjNode, lstrTaxiway) Then

                    ' Along is the signed distance from the runway center along the heading and
                    ' Across the distance from the centerline; at heading 0, dx = 30 and dz = -500
                    ' give along -500 and across 30.
                    Dim dx As Double = lobjNode.BiasX - ldblRunwayX
                    Dim dz As Double = lobjNode.BiasZ - ldblRunwayZ

                    Dim ldblAlong As Double = dx * sinA + dz * cosA
                    Dim ldblAcross As Double = Math.Abs(dx * cosA - dz * sinA)

                    ' Candidates lie within 100 beyond either runway end and 150 of the
                    ' centerline; for a 3000 long runway that means |along| up to 1600.
                    If Math.Abs(ldblAlong) > ldblRunwayLength / 2.0 + 100.0 Then Continue For
                    If ldblAcross > 150.0 Then Continue For

                    lintCandidates += 1

                    ' FindRouteToNode makes edges off this taxiway cost ×20 and skips the blocked
                    ' keys; Nothing means the node cannot be reached without crossing.
                    Dim larrRoute As List(Of Node) = FindRouteToNode(lobjStartNode, lobjNode, lstrTaxiway, larrBlockedEdges)

                    If larrRoute Is Nothing OrElse larrRoute.Count = 0 Then Continue For
                    ' The route must start at the start node and end at this candidate to count.
                    If larrRoute.First.Index <> lobjStartNode.Index OrElse larrRoute.Last.Index <> lobjNode.Index Then Continue For

                    lintReachable += 1

                    Dim ldblRouteLength As Double = 0.0

                    ' Geometric length, e.g. hops of 30, 40 and 50 give 120, independent of the
                    ' ×20 weighting that shaped the route.
                    For nIndex = 1 To larrRoute.Count - 1
                        Dim lobjPrevNode = larrRoute(nIndex - 1)
                        Dim lobjCurrNode = larrRoute(nIndex)
                        Dim ldblDx As Double = lobjCurrNode.BiasX - lobjPrevNode.BiasX
                        Dim ldblDz As Double = lobjCurrNode.BiasZ - lobjPrevNode.BiasZ
                        ldblRouteLength += Math.Sqrt(ldblDx * ldblDx + ldblDz * ldblDz)
                    Next

                    TaxiLog.Info("[DEPARTURE CROSSING CANDIDATE] Node=" & lobjNode.Index & " | Taxiway=" & lstrTaxiway & " | X=" & lobjNode.BiasX.ToString("F1") & " | Z=" & lobjNode.BiasZ.ToString("F1") & " | Along=" & ldblAlong.ToString("F1") & " m | Across=" & ldblAcross.ToString("F1") & " m | Route=" & ldblRouteLength.ToString("F1") & " m")

                    ' Strict < keeps the first candidate on ties, in Nodes enumeration order.
                    If ldblRouteLength < ldblBestRouteLength Then
                        ldblBestRouteLength = ldblRouteLength
                        lobjBestNode = lobjNode
                    End If

                End If

            Next

            TaxiLog.Info("[DEPARTURE CROSSING HOLD] Candidates=" & lintCandidates & " | Reachable=" & lintReachable)

            If lobjBestNode Is Nothing Then
                TaxiLog.Info("[DEPARTURE CROSSING HOLD] No reachable holding found.")
                Return Nothing
            End If

            TaxiLog.Info("[DEPARTURE CROSSING HOLD] SELECTED | Node=" & lobjBestNode.Index & " | RouteMetres=" & ldblBestRouteLength.ToString("F1"))

            Return lobjBestNode

        Catch ex As Exception
            TaxiLog.Info("[DEPARTURE CROSSING HOLD] ERROR: " & ex.Message)
            Return Nothing
        End Try

    End Function

    Public Function FindArrivalCrossingHoldingNode(
        ByVal startNode As Node,
        ByVal taxiway As String,
        ByVal runwayCenterX As Double,
        ByVal runwayCenterZ As Double,
        ByVal runwayHeading As Double,
        ByVal runwayLength As Double,
        ByVal runwayWidth As Double
    ) As Node

        ' Picks, among holding-type nodes (2, 4, 5, 6) recorded under exactly this taxiway near
        ' the runway, the one with the shortest route from startNode by FindRouteToNode with this
        ' taxiway preferred. Nothing is blocked, so routes may cross the runway, and route length
        ' sums edge Length values. A non-positive runway length or width gives Nothing.
        If startNode Is Nothing OrElse String.IsNullOrWhiteSpace(taxiway) Then Return Nothing
        If runwayLength <= 0 OrElse runwayWidth <= 0 Then Return Nothing

        Dim lstrTaxiway = taxiway.Trim.ToUpperInvariant
        Dim larrNodeIndexes As HashSet(Of Integer) = Nothing

        If Not TaxiwayNodes.TryGetValue(lstrTaxiway, larrNodeIndexes) Then
            Return Nothing
        End If

        Dim dblHeadingRad As Double = runwayHeading * Math.PI / 180.0

        Dim sinA As Double = Math.Sin(dblHeadingRad)
        Dim cosA As Double = Math.Cos(dblHeadingRad)

        Dim lobjBestNode As Node = Nothing
        Dim ldblBestRouteLength As Double = Double.MaxValue

        For Each lintIdx In larrNodeIndexes

            Dim lobjNode As Node = Nothing

            If Not Nodes.TryGetValue(lintIdx, lobjNode) Then Continue For

            Select Case lobjNode.Type
                Case 2, 4, 5, 6
                Case Else
                    Continue For
            End Select

            Dim dx As Double = lobjNode.BiasX - runwayCenterX
            Dim dz As Double = lobjNode.BiasZ - runwayCenterZ

            Dim ldblAlong As Double = dx * sinA + dz * cosA
            ' Only the size of the lateral offset is tested; the window reaches 100 past either
            ' end and 120 beyond each runway edge, so for 2500 by 45 it is |along| up to 1350 and
            ' |lateral| up to 142.5.
            Dim ldblLateral As Double = dx * cosA - dz * sinA

            If Math.Abs(ldblAlong) > (runwayLength / 2.0 + 100) Then Continue For
            If Math.Abs(ldblLateral) > (runwayWidth / 2.0 + 120) Then Continue For

            Dim larrPath As List(Of Node) = FindRouteToNode(startNode, lobjNode, lstrTaxiway)

            If larrPath Is Nothing OrElse larrPath.Count = 0 Then Continue For

            Dim ldblRouteLength As Double = 0.0

            For nIndex = 1 To larrPath.Count - 1
                Dim lobjPrevNode = larrPath(nIndex - 1)
                Dim lobjCurrNode = larrPath(nIndex)
                ' For each hop the first stored edge between the two nodes supplies the length; a
                ' hop without such an edge adds nothing.
                Dim lobjEdge As Edge = lobjPrevNode.Edges.FirstOrDefault(
                Function(e) e.ToNode IsNot Nothing AndAlso e.ToNode.Index = lobjCurrNode.Index
            )

                If lobjEdge IsNot Nothing Then
                    ldblRouteLength += lobjEdge.Length
                End If

            Next

            ' Strict < keeps the earlier candidate on ties, in HashSet enumeration order.
            If ldblRouteLength < ldblBestRouteLength Then
                ldblBestRouteLength = ldblRouteLength
                lobjBestNode = lobjNode
            End If

        Next

        Return lobjBestNode

    End Function

    Public Function BuildRunwayBlockedEdges(
    ByVal runwayCenterX As Double,
    ByVal runwayCenterZ As Double,
    ByVal runwayHeading As Double,
    ByVal runwayLength As Double,
    ByVal runwayWidth As Double,
    Optional ByVal safetyMargin As Double = 12.0
) As HashSet(Of String)

        ' Returns the min:max keys of every edge whose segment enters the runway rectangle: the
        ' runway length by its width plus safetyMargin on each side, centred on the given point
        ' and turned to the heading. Each of the four sides narrows the range [t0, t1] of the
        ' segment inside it (Liang–Barsky clipping), and the edge is blocked if the range stays
        ' non-empty. Both directed edges of a path give the same key, held once.
        Dim larrBlocked As New HashSet(Of String)(StringComparer.Ordinal)

        ' A non-positive length or width yields an empty set, so nothing is blocked.
        If runwayLength <= 0 OrElse runwayWidth <= 0 Then Return larrBlocked

        Dim dblHdgRad As Double = runwayHeading * Math.PI / 180.0
        Dim dblSin As Double = Math.Sin(dblHdgRad)
        Dim dblCos As Double = Math.Cos(dblHdgRad)

        Dim dblHalfLen As Double = runwayLength / 2.0
        ' Width 45 with margin 12 gives a half-width of 34.5 on each side of the centerline.
        Dim dblHalfWid As Double = runwayWidth / 2.0 + safetyMargin

        For Each laryNode In Nodes.Values

            For Each laryEdge In laryNode.Edges

                If laryEdge Is Nothing OrElse laryEdge.ToNode Is Nothing Then
                    Continue For
                End If

                Dim larrOtherNode = laryEdge.ToNode

                Dim dx1 As Double = laryNode.BiasX - runwayCenterX
                Dim dz1 As Double = laryNode.BiasZ - runwayCenterZ

                Dim dx2 As Double = larrOtherNode.BiasX - runwayCenterX
                Dim dz2 As Double = larrOtherNode.BiasZ - runwayCenterZ

                ' The same local frame as the other runway methods: along = dx*sin + dz*cos,
                ' lateral = dx*cos - dz*sin.
                Dim ldblAlong1 As Double = dx1 * dblSin + dz1 * dblCos
                Dim ldblLateral1 As Double = dx1 * dblCos - dz1 * dblSin

                Dim ldblAlong2 As Double = dx2 * dblSin + dz2 * dblCos
                Dim ldblLateral2 As Double = dx2 * dblCos - dz2 * dblSin

                ' Segment vs rectangle
                Dim t0 As Double = 0.0
                Dim t1 As Double = 1.0

                Dim ldblDeltaA As Double = ldblAlong2 - ldblAlong1
                Dim ldblDeltaL As Double = ldblLateral2 - ldblLateral1

                ' Each (p, q) pair encodes one side as p*t <= q; the right side, for example,
                ' requires lateral1 + t*deltaL <= halfWid, that is deltaL*t <= halfWid - lateral1.
                Dim ldblP() As Double = {-ldblDeltaA, ldblDeltaA, -ldblDeltaL, ldblDeltaL}
                Dim ldblQ() As Double = {
                ldblAlong1 + dblHalfLen,
                dblHalfLen - ldblAlong1,
                ldblLateral1 + dblHalfWid,
                dblHalfWid - ldblLateral1
            }

                Dim lblnIntersects As Boolean = True

                For iIndex = 0 To 3
                    ' A segment parallel to a side is inside it for every t or for none; a
                    ' negative q means entirely outside.
                    If Math.Abs(ldblP(iIndex)) < 0.000001 Then
                        If ldblQ(iIndex) < 0 Then
                            lblnIntersects = False
                            Exit For
                        End If
                    Else
                        ' Where p < 0 the segment enters through that side, so r raises t0; where
                        ' p > 0 it leaves, so r lowers t1.
                        Dim r As Double = ldblQ(iIndex) / ldblP(iIndex)

                        If ldblP(iIndex) < 0 Then
                            t0 = Math.Max(t0, r)
                        Else
                            t1 = Math.Min(t1, r)
                        End If

                        ' Example with half-width 34.5: lateral 40 to 60 gives r = (34.5 - 40) /
                        ' 20 = -0.275 on the right side, so t1 falls below t0 = 0 and the edge
                        ' stays open; lateral -50 to 50 at along 0 keeps [0.155, 0.845] and is
                        ' blocked.
                        If t0 > t1 Then
                            lblnIntersects = False
                            Exit For
                        End If
                    End If
                Next

                If Not lblnIntersects Then
                    Continue For
                End If

                Dim lintFrom As Integer = laryNode.Index
                Dim lintTo As Integer = larrOtherNode.Index

                ' This key form is the one every route search taking blockedEdges builds for its
                ' lookups.
                Dim larrEdgeKey As String =
                Math.Min(lintFrom, lintTo).ToString & ":" &
                Math.Max(lintFrom, lintTo).ToString

                larrBlocked.Add(larrEdgeKey)

            Next

        Next
        TaxiLog.Info("[FACILITY RUNWAY BLOCK] BlockedEdges=" & larrBlocked.Count)

        Return larrBlocked

    End Function

    Public Function FindFacilityShortestRouteToNode(
    ByVal startNode As Node,
    ByVal targetNode As Node,
    Optional blockedEdges As HashSet(Of String) = Nothing
) As List(Of Node)
        ' Plain Dijkstra from startNode to targetNode on edge length, with no taxiway weighting,
        ' no path-type factors and no step limit; edges with min:max keys in blockedEdges are
        ' skipped. Returns start-to-target nodes, [startNode] for the same Index, or an empty list
        ' when the target cannot be reached.
        Dim lobjPath As New List(Of Node)

        If startNode Is Nothing OrElse targetNode Is Nothing Then Return lobjPath

        If startNode.Index = targetNode.Index Then Return New List(Of Node) From {startNode}

        Dim lobjQueue As New PriorityQueue(Of Node, Double)
        Dim larrCost As New Dictionary(Of Integer, Double)
        Dim larrPrev As New Dictionary(Of Integer, Integer)

        larrCost(startNode.Index) = 0
        lobjQueue.Enqueue(startNode, 0)

        While lobjQueue.Count > 0
            Dim lobjCurrent = lobjQueue.Dequeue

            If lobjCurrent.Index = targetNode.Index Then

                Dim larrReversePath As New List(Of Node)
                Dim lobjNode As Node = lobjCurrent

                larrReversePath.Add(lobjNode)

                While larrPrev.ContainsKey(lobjNode.Index)
                    Dim lintPrevIndex As Integer = larrPrev(lobjNode.Index)
                    Dim lobjPrevNode As Node = Nothing

                    If Not Nodes.TryGetValue(lintPrevIndex, lobjPrevNode) Then
                        Return lobjPath
                    End If

                    larrReversePath.Add(lobjPrevNode)
                    lobjNode = lobjPrevNode
                End While

                larrReversePath.Reverse()
                Return larrReversePath
            End If

            For Each larrEdge In lobjCurrent.Edges

                If larrEdge Is Nothing OrElse larrEdge.ToNode Is Nothing Then Continue For

                Dim larrNext = larrEdge.ToNode
                Dim dblLen = larrEdge.Length

                If blockedEdges IsNot Nothing Then
                    Dim lstrKey =
                     Math.Min(lobjCurrent.Index, larrNext.Index).ToString & ":" & Math.Max(lobjCurrent.Index, larrNext.Index).ToString
                    If blockedEdges.Contains(lstrKey) Then
                        Continue For
                    End If
                End If

                ' A non-positive length is recomputed from positions; an edge still of length 0
                ' (coincident nodes), NaN or infinite is skipped entirely.
                If dblLen <= 0 Then
                    Dim dx As Double = larrNext.BiasX - lobjCurrent.BiasX
                    Dim dz As Double = larrNext.BiasZ - lobjCurrent.BiasZ
                    dblLen = Math.Sqrt(dx * dx + dz * dz)
                End If

                If Double.IsNaN(dblLen) OrElse Double.IsInfinity(dblLen) OrElse dblLen <= 0 Then Continue For

                Dim alt = larrCost(lobjCurrent.Index) + dblLen

                ' Improved nodes are enqueued again without removing older entries; a stale entry,
                ' when dequeued, relaxes from the stored best cost.
                If Not larrCost.ContainsKey(larrNext.Index) OrElse alt < larrCost(larrNext.Index) Then
                    larrCost(larrNext.Index) = alt
                    larrPrev(larrNext.Index) = lobjCurrent.Index
                    lobjQueue.Enqueue(larrNext, alt)
                End If

            Next

        End While

        Return lobjPath

    End Function

    ''' <summary>
    ''' Node class, betyder Punkt. 
    ''' Detta är Taxi Path endpoints, den kan vara en hastighetsskyltning, Helicopter Path position, en Hold och många andra taxityper
    ''' </summary>
    Public Class Node

        ''' <summary>
        ''' Identifyer för denna noden, används för att kunna specifiera vid sökningar och routing
        ''' </summary>
        Public Property Index As Integer
        ''' <summary>
        ''' Enumeroring av olika node types enligt docken, det finns flera men de vi oftas anväder är
        ''' 0 = None,
        ''' 1 = Normal (vanlig Taxi länk)
        ''' </summary>
        Public Property Type As UInteger
        ''' <summary>
        ''' Optional Information om nodens orientering
        ''' </summary>
        Public Property Orientation As UInteger

        ''' <summary>
        ''' Standardiserad MobileType som jag kan använda
        ''' </summary>
        Public ReadOnly Property MobileKind As Integer
            Get
                ' Only types 5 (value 1) and 4 or 6 (value 2) are non-zero; type 2, which the
                ' holding checks elsewhere accept, maps to 0, so FindClosestHoldingNodeOnTaxiway
                ' and FindForwardHoldingNode skip it.
                Select Case Type
                    Case 5                ' HOLD_LINE
                        Return 1                ' HoldLine
                    Case 4, 6           ' HOLD_LEG, STAGING
                        Return 2                ' HoldingPoint
                    Case Else
                        Return 0
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Bias I en XY placering baserande på Latitude(Lon)/Longitude(Lat) och Altitude/MeterElevation
        ''' </summary>
        Public Property BiasX As Double
        ''' <summary>
        ''' Bias I en XY placering baserande på Latitude(Lon)/Longitude(Lat) och Altitude/MeterElevation
        ''' </summary>
        Public Property BiasZ As Double
        ''' <summary>
        ''' Nodens alla edges med indexering och viktning
        ''' </summary>
        Public ReadOnly Property Edges As New List(Of Edge)

        ''' <summary>
        ''' Planar distance through the shared Distance, so a Nothing argument gives
        ''' Double.MaxValue.
        ''' </summary>
        Public Function DistanceTo(other As Node) As Double
            Return MSFSFacilityTaxiGraph.Distance(Me, other)
        End Function
    End Class

    ''' <summary>
    ''' Edge class, betyder Utkant. 
    ''' En Edge kan vara en Taxi path, Runway Lane eller liknande.
    ''' </summary>
    Public Class Edge

        ''' <summary>
        ''' Path index
        ''' </summary>
        Public Property PathIndex As Integer
        ''' <summary>
        ''' Från NodeIndex(Source)
        ''' </summary>
        Public Property FromNode As Node

        ''' <summary>
        ''' Till NodeIndex(Dest)
        ''' </summary>
        Public Property ToNode As Node

        ''' <summary>
        ''' Vilken Taxiway den är avsedd för
        ''' </summary>
        Public Property Taxiway As String
        ''' <summary>
        ''' Typ av Edge
        ''' </summary>
        Public Property PathType As UInteger
        ''' <summary>
        ''' Dess Bredd
        ''' </summary>
        Public Property Width As Double
        ''' <summary>
        ''' Längden från Source till Dest
        ''' </summary>
        Public Property Length As Double

    End Class

    ''' <summary>
    ''' Links a parking to a taxi node by index: StartNodeIndex is the node checked by
    ''' AddParkingConnector, ParkingIndex the parking's key in the parking table. Holding indexes
    ''' rather than references, it stays in place when its node is pruned, with a start index that
    ''' no longer resolves.
    ''' </summary>
    Public Class ParkingConnector

        ''' <summary>
        ''' Path index
        ''' </summary>
        Public Property PathIndex As Integer
        Public Property StartNodeIndex As Integer
        Public Property ParkingIndex As Integer
        Public Property Width As Double

    End Class

    ''' <summary>
    ''' A parking with its display name and position; TaxiPointIndex is filled by FinalizeParkings
    ''' from the first connector and stays -1 when there is none or FinalizeParkings has not run.
    ''' </summary>
    Public Class ParkingInfo

        Public Property ParkingIndex As Integer
        Public Property DisplayName As String
        Public Property BiasX As Double
        Public Property BiasZ As Double

        Public Property TaxiPointIndex As Integer = -1

    End Class

    ''' <summary>
    ''' Min-priority queue (.NET Framework has none). The list is kept sorted from highest to lowest
    ''' priority, so Dequeue takes the last item; equal priorities leave in the order they came.
    ''' </summary>
    Private Class PriorityQueue(Of TElement, TPriority)

        ''' <summary>
        ''' Kept sorted by priority from high to low, so the item with the lowest priority is always
        ''' last.
        ''' </summary>
        Private ReadOnly _Items As New List(Of KeyValuePair(Of TPriority, TElement))

        Public ReadOnly Property Count As Integer
            Get
                Return _Items.Count
            End Get
        End Property

        Public Sub Enqueue(element As TElement, priority As TPriority)
            ' Binary search for the first position whose priority is not greater than the new one,
            ' so the new item lands in front of all equal priorities; enqueuing 3, 1, 3 gives [3b,
            ' 3a, 1], dequeued as 1, 3a, 3b. Insert shifts later items, making Enqueue O(n).
            Dim lintLow = 0, lintHigh = _Items.Count
            While lintLow < lintHigh
                Dim lintMid = (lintLow + lintHigh) \ 2
                If Comparer(Of TPriority).Default.Compare(_Items(lintMid).Key, priority) > 0 Then lintLow = lintMid + 1 Else lintHigh = lintMid
            End While
            _Items.Insert(lintLow, New KeyValuePair(Of TPriority, TElement)(priority, element))
        End Sub

        ''' <summary>
        ''' Removing from the end of the List is O(1); on an empty queue the index -1 makes List
        ''' throw ArgumentOutOfRangeException, so callers check Count first.
        ''' </summary>
        Public Function Dequeue() As TElement
            Dim lobjItem = _Items(_Items.Count - 1)
            _Items.RemoveAt(_Items.Count - 1)
            Return lobjItem.Value
        End Function

    End Class

End Class
