''' <summary>
''' Builds an in-memory taxi graph for one airport from its raw taxi points and answers location
''' questions against it. The constructor turns every raw point into a TaxiNode keyed by Guid,
''' deriving latitude and longitude from the point's bias offsets, then links connected points with
''' a pair of opposite TaxiEdges that carry the taxiway name and a straight-line cost. The Find
''' methods all read that shared Nodes dictionary. They select nodes by the taxiway names on their
''' outgoing edges, using exact or prefix comparison. Most then keep the node with the smallest
''' squared bias distance to a reference such as a gate, a runway start, an aircraft position or a
''' start node. The reachable-holding and approach-transition searches instead run a
''' BeyondATCAStarRouter search for each candidate and keep the shortest route, so they cost one
''' route search per matching node.
''' </summary>
Public Class BeyondATCTaxiGraph

    ''' <summary>
    ''' One taxi point. Guid is its dictionary key and its ToString text. BiasX and BiasZ are
    ''' offsets from the airport reference point, and BuildGraph derives Latitude and Longitude from
    ''' them.
    ''' </summary>
    Public Class TaxiNode
        Public Property Guid As String
        Public Property BiasX As Double
        Public Property BiasZ As Double
        Public Property Latitude As Double
        Public Property Longitude As Double

        Public Property PointType As Integer
        Public Property IsTerminus As Boolean

        ''' <summary>
        ''' Holds outgoing edges only. BuildGraph adds a mirror edge for every connection, so both
        ''' endpoints of a connection list it, and the taxiway-name searches below see both ends.
        ''' </summary>
        Public ReadOnly Property Edges As New List(Of TaxiEdge)

        Public Overrides Function ToString() As String
            Return Guid
        End Function
    End Class

    ''' <summary>
    ''' A directed link between two nodes. BuildGraph stores Taxiway trimmed and upper-cased, with a
    ''' missing name stored as empty text. Cost is the bias-plane distance returned by Distance.
    ''' </summary>
    Public Class TaxiEdge
        Public Property FromNode As TaxiNode
        Public Property ToNode As TaxiNode

        Public Property Taxiway As String
        Public Property WidthFeet As Double
        Public Property PathType As Integer
        Public Property Cost As Double

        Public Property IsGate As Boolean
    End Class

    Public ReadOnly Property Airport As BeyondATCAirport
    ''' <summary>
    ''' Every search in this class enumerates this dictionary. Its keys are raw point Guids compared
    ''' with the default, case-sensitive comparer.
    ''' </summary>
    Public ReadOnly Property Nodes As New Dictionary(Of String, TaxiNode)

    Public Sub New(airport As BeyondATCAirport)
        Me.Airport = airport
        ' BuildGraph is private and is only called here, so the graph reflects RawTaxiPoints as
        ' they were when this object was constructed.
        BuildGraph()
    End Sub

    Private Sub BuildGraph()

        Nodes.Clear()

        ' Node erstellen
        For Each tp In Airport.RawTaxiPoints

            ' All nodes are created in this first pass, so the second pass can resolve a
            ' connection target no matter where that point appears in the raw list.
            Dim pos = LatLonFromBias(
                        Airport.Latitude,
                        Airport.Longitude,
                        tp.BiasX,
                        tp.BiasZ)

            Dim node As New TaxiNode() With {
                .Guid = tp.Guid,
                .BiasX = tp.BiasX,
                .BiasZ = tp.BiasZ,
                .Latitude = pos.Item1,
                .Longitude = pos.Item2,
                .PointType = tp.PointType,
                .IsTerminus = tp.IsTerminus
            }

            ' Dictionary.Add throws on a duplicate or Nothing key, so each raw point needs a
            ' distinct, non-null Guid or construction fails.
            Nodes.Add(node.Guid, node)

        Next

        ' Edges erstellen
        For Each tp In Airport.RawTaxiPoints

            If Nodes.ContainsKey(tp.Guid) = True Then

                Dim fromNode = Nodes(tp.Guid)

                If tp.Connections IsNot Nothing Then

                    For Each conn In tp.Connections

                        ' A connection whose target Guid is not among the raw points is silently
                        ' dropped.
                        If Nodes.ContainsKey(conn.TaxiPointGuid) = True Then

                            Dim toNode = Nodes(conn.TaxiPointGuid)

                            ' A missing name becomes empty text. For example, " a1 " becomes "A1",
                            ' which is the form the lookups below compare against.
                            Dim taxiwayName As String = If(conn.Taxiway, "").Trim().ToUpper

                            ' Only the first connection between an ordered pair creates an edge. A
                            ' later duplicate with a different taxiway name or width is ignored,
                            ' so the stored name is whichever connection is met first.
                            Dim matching = fromNode.Edges.Any(Function(e) e.ToNode Is toNode)

                            If matching = False Then
                                ' Edge von A nach B
                                Dim edge As New TaxiEdge() With {
                                    .FromNode = fromNode,
                                    .ToNode = toNode,
                                    .Taxiway = taxiwayName,
                                    .WidthFeet = conn.WidthFeet,
                                    .PathType = conn.PathType,
                                    .Cost = Distance(fromNode, toNode),
                                    .IsGate = conn.IsGate
                                }

                                fromNode.Edges.Add(edge)
                            End If


                            ' Edge von B nach A
                            Dim matching2 = toNode.Edges.Any(Function(e) e.ToNode Is fromNode)

                            If matching2 = False Then
                                ' This mirror edge makes the link traversable back even when the
                                ' raw data lists it on one side only. If B already listed A, B's
                                ' own earlier edge is kept instead. Cost is the same in both
                                ' directions because Distance is symmetric.
                                Dim edge As New TaxiEdge() With {
                                    .FromNode = toNode,
                                    .ToNode = fromNode,
                                    .Taxiway = taxiwayName,
                                    .WidthFeet = conn.WidthFeet,
                                    .PathType = conn.PathType,
                                    .Cost = Distance(fromNode, toNode),
                                    .IsGate = conn.IsGate
                                }
                                toNode.Edges.Add(edge)
                            End If

                        End If

                    Next

                End If

            End If

        Next


    End Sub

    ''' <summary>
    ''' Builds the node dictionary without setting Latitude or Longitude, so both stay 0. It adds
    ''' one edge per listed connection in that direction only, and it does not set IsGate.
    ''' </summary>
    Private Sub BuildGraph_V1()

        Nodes.Clear()

        ' Node erstellen
        For Each tp In Airport.RawTaxiPoints

            Dim node As New TaxiNode() With {
                .Guid = tp.Guid,
                .BiasX = tp.BiasX,
                .BiasZ = tp.BiasZ,
                .PointType = tp.PointType,
                .IsTerminus = tp.IsTerminus
            }

            Nodes.Add(node.Guid, node)

        Next

        ' Edges erstellen
        For Each tp In Airport.RawTaxiPoints

            If Nodes.ContainsKey(tp.Guid) = True Then

                Dim fromNode = Nodes(tp.Guid)

                If tp.Connections IsNot Nothing Then

                    For Each conn In tp.Connections

                        If Nodes.ContainsKey(conn.TaxiPointGuid) = True Then

                            Dim toNode = Nodes(conn.TaxiPointGuid)

                            ' Each connection yields its own edge here, so two connections between
                            ' the same pair produce two parallel edges.
                            Dim edge As New TaxiEdge() With {
                                .FromNode = fromNode,
                                .ToNode = toNode,
                                .Taxiway = If(conn.Taxiway, "").Trim().ToUpper(),
                                .WidthFeet = conn.WidthFeet,
                                .PathType = conn.PathType,
                                .Cost = Distance(fromNode, toNode)
                            }

                            fromNode.Edges.Add(edge)

                        End If

                    Next

                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Flat-earth conversion at about 111,320 metres per degree: Z is the north offset and X the
    ''' east offset. Longitude is scaled by the cosine of the airport latitude. For example, at
    ''' latitude 60° the cosine is 0.5, so biasZ 1113.2 adds 0.01° of latitude and biasX 556.6 adds
    ''' 0.01° of longitude.
    ''' </summary>
    Private Shared Function LatLonFromBias(
        airportLatitude As Double,
        airportLongitude As Double,
        biasX As Double,
        biasZ As Double) As (Double, Double)

        Dim lat = airportLatitude + (biasZ / 111320.0)

        Dim latRad = airportLatitude * Math.PI / 180.0
        Dim lon = airportLongitude + (biasX / (111320.0 * Math.Cos(latRad)))

        Return (lat, lon)

    End Function

    ''' <summary>
    ''' Reverses the same approximation, turning degree differences back into metres. The longitude
    ''' scale uses a's latitude, so swapping the arguments can change the result slightly. A pure
    ''' 0.01° latitude difference gives 1113.2.
    ''' </summary>
    Public Shared Function GeoDistance(a As TaxiNode, b As TaxiNode) As Double

        Dim dLat = (b.Latitude - a.Latitude) * 111320.0
        Dim dLon = (b.Longitude - a.Longitude) * 111320.0 *
               Math.Cos(a.Latitude * Math.PI / 180.0)

        Return Math.Sqrt(dLon * dLon + dLat * dLat)

    End Function

    ''' <summary>
    ''' Euclidean distance in the bias plane, used for edge cost. For example, dx 3 and dz 4 give 5.
    ''' The searches below compare squared distances instead, since dropping the square root keeps
    ''' the same ordering.
    ''' </summary>
    Public Shared Function Distance(a As TaxiNode, b As TaxiNode) As Double

        Dim dx = a.BiasX - b.BiasX
        Dim dz = a.BiasZ - b.BiasZ

        Return Math.Sqrt(dx * dx + dz * dz)

    End Function

    ''' <summary>
    ''' Returns Nothing for a blank Guid or one not in the graph. The match is case-sensitive.
    ''' </summary>
    Public Function FindNode(guid As String) As TaxiNode

        If String.IsNullOrWhiteSpace(guid) = True Then Return Nothing

        If Nodes.ContainsKey(guid) = True Then
            Return Nodes(guid)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Tries four stages in order and returns the first gate that matches. The stages are the exact
    ''' FullName, then name+number+suffix with or without a space, then a bare number, then
    ''' number+suffix alone. Earlier stages win even if a later one would match a different gate.
    ''' </summary>
    Public Function FindGate(name As String) As BeyondATCGate

        If String.IsNullOrWhiteSpace(name) Then Return Nothing

        Dim input = name.Trim().ToUpper()

        ' 1. Exakter Match
        Dim gate = Airport.Gates.
        FirstOrDefault(Function(g) String.Equals(g.FullName, input, StringComparison.OrdinalIgnoreCase))

        If gate IsNot Nothing Then Return gate

        ' 2. Flexibler Match (wichtig für reale Callsigns)
        gate = Airport.Gates.FirstOrDefault(Function(g)

                                                ' Baue dynamischen Namen
                                                Dim gateName = If(g.GateName, "").Trim().ToUpper()
                                                Dim suffix = If(g.GateSuffix, "").Trim().ToUpper()

                                                ' For a gate with name "A", number 12 and suffix
                                                ' "B", full is "A12B" and full2 is "A 12B", so input
                                                ' "a12b" or "A 12b" matches. With an empty name,
                                                ' Trim strips full2's leading space, so both forms
                                                ' become "12B".
                                                Dim full = ($"{gateName}{g.GateNumber}{suffix}").Trim().ToUpper()
                                                Dim full2 = ($"{gateName} {g.GateNumber}{suffix}").Trim().ToUpper()

                                                Return full = input OrElse full2 = input

                                            End Function)

        If gate IsNot Nothing Then Return gate

        ' 3. Nur Nummer (falls nötig)
        Dim number As Integer

        ' Only pure integers reach this stage. For example, "12" returns the first gate numbered
        ' 12 regardless of its prefix or suffix, while "12B" fails TryParse and falls through.
        If Integer.TryParse(input, number) Then

            gate = Airport.Gates.FirstOrDefault(Function(g) g.GateNumber = number)

            If gate IsNot Nothing Then Return gate

        End If

        ' 4. fallback: nur Number + Suffix (ohne Prefix)
        gate = Airport.Gates.
            FirstOrDefault(Function(g)

                               Dim suffix = If(g.GateSuffix, "").Trim().ToUpper()
                               ' For example, input "12B" matches gate A12B here. If none of the
                               ' four stages matches, the method returns Nothing.
                               Dim test = ($"{g.GateNumber}{suffix}").Trim().ToUpper

                               Return test = input

                           End Function)

        Return gate

    End Function

    ''' <summary>
    ''' Three stages: exact FullName, then a bare number, then name+number+suffix with no spaced
    ''' form. The number stage therefore runs before any composed-name comparison.
    ''' </summary>
    Public Function FindGate_V2(name As String) As BeyondATCGate

        If String.IsNullOrWhiteSpace(name) Then Return Nothing

        Dim input = name.Trim().ToUpper()

        ' 1. Exakter Match
        Dim gate = Airport.Gates.
        FirstOrDefault(Function(g) String.Equals(g.FullName, input, StringComparison.OrdinalIgnoreCase))

        If gate IsNot Nothing Then Return gate

        ' 2. Nur Nummer (falls nötig)
        Dim number As Integer

        If Integer.TryParse(input, number) Then

            gate = Airport.Gates.FirstOrDefault(Function(g) g.GateNumber = number)

            If gate IsNot Nothing Then Return gate

        End If

        ' 3. fallback: Name + Number + Suffix 
        gate = Airport.Gates.
            FirstOrDefault(Function(g)

                               ' GateName and GateSuffix are interpolated as they are, with
                               ' Nothing giving empty text. Only the whole string is trimmed, so
                               ' inner spaces inside a part prevent a match.
                               Dim test = $"{g.GateName}{g.GateNumber}{g.GateSuffix}".Trim().ToUpper()

                               Return test = input

                           End Function)

        Return gate

    End Function

    ''' <summary>
    ''' Single case-insensitive comparison against FullName, with no trimming or fallback stages.
    ''' </summary>
    Public Function FindGate_V1(name As String) As BeyondATCGate

        Return Airport.Gates.FirstOrDefault(
            Function(g) String.Equals(g.FullName, name,
                                      StringComparison.OrdinalIgnoreCase))

    End Function

    ''' <summary>
    ''' Returns the edge-bearing node nearest the gate's bias position, or Nothing when the gate is
    ''' Nothing or no node has edges.
    ''' </summary>
    Public Function FindNearestTaxiPoint(gate As BeyondATCGate) As TaxiNode

        If gate Is Nothing Then Return Nothing

        Dim best As TaxiNode = Nothing
        Dim bestDist As Double = Double.MaxValue

        For Each node In Nodes.Values

            ' Isolated points are skipped so the gate attaches to a node that leads somewhere. In
            ' a graph built by BuildGraph, that means any point with at least one resolved
            ' connection.
            If node.Edges.Count = 0 Then Continue For

            Dim dx = node.BiasX - gate.BiasX
            Dim dz = node.BiasZ - gate.BiasZ

            Dim dist = dx * dx + dz * dz

            ' The strict comparison means that on equal distances the node enumerated first is
            ' kept.
            If dist < bestDist Then
                bestDist = dist
                best = node
            End If

        Next

        Return best

    End Function

    ''' <summary>
    ''' Same nearest-node search, but nodes without edges are also considered, so the result can be
    ''' a point with no way out.
    ''' </summary>
    Public Function FindNearestTaxiPoint_V1(gate As BeyondATCGate) As TaxiNode

        If gate Is Nothing Then Return Nothing

        Dim best As TaxiNode = Nothing
        Dim bestDist As Double = Double.MaxValue

        For Each node In Nodes.Values

            Dim dx = node.BiasX - gate.BiasX
            Dim dz = node.BiasZ - gate.BiasZ

            Dim dist = dx * dx + dz * dz

            If dist < bestDist Then
                bestDist = dist
                best = node
            End If

        Next

        Return best

    End Function

    ''' <summary>
    ''' Collects every node with an outgoing edge named exactly taxiway. The argument must not be
    ''' Nothing because Trim is called on it directly. An empty argument matches edges from unnamed
    ''' connections, since those are stored as empty text.
    ''' </summary>
    Public Function FindTaxiwayNodes(taxiway As String) As List(Of TaxiNode)

        taxiway = (taxiway).Trim().ToUpper()

        Dim result As New List(Of TaxiNode)()

        For Each node In Nodes.Values

            Dim matching = node.Edges.Any(
                Function(e) String.Equals(e.Taxiway, taxiway, StringComparison.OrdinalIgnoreCase))

            If matching = True Then
                result.Add(node)
            End If

        Next

        Return result

    End Function

    ''' <summary>
    ''' Returns the first node in enumeration order that has an edge named exactly name. It compares
    ''' taxiway names only and does no distance ranking, so which of several matching nodes comes
    ''' back depends on dictionary order.
    ''' </summary>
    Public Function FindHoldingPoint(name As String) As TaxiNode

        name = (name).Trim().ToUpper()

        For Each node In Nodes.Values

            Dim matching = node.Edges.Any(
                Function(e) String.Equals(e.Taxiway, name, StringComparison.OrdinalIgnoreCase))

            If matching = True Then
                Return node
            End If


        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the nodes touching both taxiways, i.e. their junction points. If both names are
    ''' equal, the result is the same as FindTaxiwayNodes for that name.
    ''' </summary>
    Public Function FindConnections(fromTaxiway As String, toTaxiway As String) As List(Of TaxiNode)

        fromTaxiway = (fromTaxiway).Trim().ToUpper()
        toTaxiway = (toTaxiway).Trim().ToUpper()

        Dim result As New List(Of TaxiNode)()

        For Each node In Nodes.Values

            Dim matching = node.Edges.Any(Function(e) String.Equals(e.Taxiway, fromTaxiway, StringComparison.OrdinalIgnoreCase))
            If matching = False Then Continue For

            Dim matching2 = node.Edges.Any(Function(e) String.Equals(e.Taxiway, toTaxiway, StringComparison.OrdinalIgnoreCase))
            If matching2 = False Then Continue For

            result.Add(node)

        Next

        Return result

    End Function

    Public Function FindRunwayEntry(runway As String) As TaxiNode

        If String.IsNullOrWhiteSpace(runway) = True Then Return Nothing

        ' Either end's identifier selects the runway, but the start coordinates are used in both
        ' cases.
        Dim rw As BeyondATCRunway = Airport.Runways.FirstOrDefault(Function(r) String.Equals(r.RunwayIdentifier, runway, StringComparison.OrdinalIgnoreCase) = True _
                                                                                OrElse String.Equals(r.ReverseRunwayIdentifier, runway, StringComparison.OrdinalIgnoreCase) = True)

        If rw Is Nothing Then Return Nothing

        ' Convert the runway start position into bias coordinates.
        Dim conv As New BeyondATCGeoConverter(Airport.Latitude, Airport.Longitude)
        ' Item1 is compared with BiasX and Item2 with BiasZ below.
        Dim point = conv.LatLonToBias(rw.LatitudeStart, rw.LongitudeStart)

        Dim bestNode As TaxiNode = Nothing
        Dim bestDistance As Double = Double.MaxValue

        ' Unlike the gate search, this considers nodes with no edges too. It returns the node
        ' nearest the runway start, or Nothing only if the graph is empty.
        For Each node In Nodes.Values

            Dim dx = node.BiasX - point.Item1
            Dim dz = node.BiasZ - point.Item2

            Dim dist = dx * dx + dz * dz

            If dist < bestDistance Then
                bestDistance = dist
                bestNode = node
            End If

        Next

        Return bestNode

    End Function

    ''' <summary>
    ''' Maps each non-blank taxiway name to the distinct nodes with an outgoing edge of that name.
    ''' Keys ignore case, so the first spelling seen becomes the key.
    ''' </summary>
    Public Function GetTaxiways() As Dictionary(Of String, List(Of TaxiNode))

        Dim result As New Dictionary(Of String, List(Of TaxiNode))(StringComparer.OrdinalIgnoreCase)

        For Each node In Nodes.Values

            For Each edge In node.Edges

                If String.IsNullOrWhiteSpace(edge.Taxiway) Then Continue For

                If result.ContainsKey(edge.Taxiway) = False Then
                    result(edge.Taxiway) = New List(Of TaxiNode)()
                End If

                ' The Contains check keeps a node once per taxiway even when it has several edges
                ' of that name.
                If result(edge.Taxiway).Contains(node) = False Then
                    result(edge.Taxiway).Add(node)
                End If

            Next

        Next

        Return result

    End Function

    ''' <summary>
    ''' Returns the first junction found in enumeration order, not the closest.
    ''' FindNearestIntersection ranks candidates by distance.
    ''' </summary>
    Public Function FindIntersection(taxiwayA As String, taxiwayB As String) As TaxiNode

        taxiwayA = (taxiwayA).Trim().ToUpper()
        taxiwayB = (taxiwayB).Trim().ToUpper()

        For Each node In Nodes.Values

            Dim matchingA = node.Edges.Any(Function(e) String.Equals(e.Taxiway, taxiwayA, StringComparison.OrdinalIgnoreCase))
            If matchingA = False Then Continue For

            Dim matchingB = node.Edges.Any(Function(e) String.Equals(e.Taxiway, taxiwayB, StringComparison.OrdinalIgnoreCase))
            If matchingB = False Then Continue For

            Return node

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Same junction filter as FindIntersection, ranked by squared distance from start. Start
    ''' itself qualifies at distance 0 if it touches both taxiways.
    ''' </summary>
    Public Function FindNearestIntersection(start As TaxiNode, taxiwayA As String, taxiwayB As String) As TaxiNode

        If start Is Nothing Then Return Nothing

        taxiwayA = (taxiwayA).Trim().ToUpper()
        taxiwayB = (taxiwayB).Trim().ToUpper()

        Dim bestNode As TaxiNode = Nothing
        Dim bestDistance As Double = Double.MaxValue

        For Each node In Nodes.Values

            Dim matchingA = node.Edges.Any(Function(e) String.Equals(e.Taxiway, taxiwayA, StringComparison.OrdinalIgnoreCase))
            If matchingA = False Then Continue For

            Dim matchingB = node.Edges.Any(Function(e) String.Equals(e.Taxiway, taxiwayB, StringComparison.OrdinalIgnoreCase))
            If matchingB = False Then Continue For

            Dim dx = node.BiasX - start.BiasX
            Dim dz = node.BiasZ - start.BiasZ

            Dim dist = dx * dx + dz * dz

            If dist < bestDistance Then
                bestDistance = dist
                bestNode = node
            End If

        Next

        Return bestNode

    End Function

    Public Sub DumpTaxiway(taxiway As String)

        For Each node In Nodes.Values

            For Each edge In node.Edges

                If edge.Taxiway IsNot Nothing Then
                    With edge.Taxiway

                        ' This is a case-insensitive substring test, so "A" matches edges named
                        ' "A1" or "TA". The taxiway argument must not be Nothing.
                        If .ToUpper.Contains(taxiway.ToUpper) = True Then
                            Dim test = 0
                        End If

                    End With

                End If

            Next

        Next

    End Sub

    ''' <summary>
    ''' Returns the node nearest start that has an edge with exactly this name. A blank argument is
    ''' trimmed to empty text and therefore matches unnamed edges.
    ''' </summary>
    Public Function FindNearestTaxiwayNode(start As TaxiNode, taxiway As String) As TaxiNode

        If start Is Nothing Then Return Nothing

        taxiway = (taxiway).Trim().ToUpper()

        Dim bestNode As TaxiNode = Nothing
        Dim bestDistance As Double = Double.MaxValue

        For Each node In Nodes.Values

            Dim matching = node.Edges.Any(Function(e) String.Equals(e.Taxiway, taxiway, StringComparison.OrdinalIgnoreCase))

            If matching = True Then

                Dim dx = node.BiasX - start.BiasX
                Dim dz = node.BiasZ - start.BiasZ

                Dim dist = dx * dx + dz * dz

                If dist < bestDistance Then
                    bestDistance = dist
                    bestNode = node
                End If

            End If

        Next

        Return bestNode

    End Function

    Public Sub DumpRoute(route As BeyondATCTaxiRoute)

        If route Is Nothing OrElse route.Nodes.Count < 2 Then Return

        For i = 0 To route.Nodes.Count - 2

            Dim fromNode = route.Nodes(i)
            Dim toNode = route.Nodes(i + 1)

            ' Looks up the directed edge between consecutive route nodes, taking the first if
            ' several are parallel. The result is Nothing when the two nodes are not linked.
            Dim edge = fromNode.Edges.FirstOrDefault(Function(e) e.ToNode Is toNode)

            If edge IsNot Nothing Then
                If String.IsNullOrWhiteSpace(edge.Taxiway) = False Then
                    Dim t = edge.Taxiway
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Same search as FindNearestTaxiwayNode, except that a blank name returns Nothing instead of
    ''' matching unnamed edges.
    ''' </summary>
    Public Function FindNearestHoldingPoint(start As TaxiNode, name As String) As TaxiNode

        If start Is Nothing Then Return Nothing

        If String.IsNullOrWhiteSpace(name) Then Return Nothing

        name = name.Trim().ToUpper()

        Dim bestNode As TaxiNode = Nothing
        Dim bestDistance As Double = Double.MaxValue

        For Each node In Nodes.Values

            ' .Edges verwenden → enthält Taxiway-Namen
            Dim matching = node.Edges.Any(
            Function(e) String.Equals(e.Taxiway, name, StringComparison.OrdinalIgnoreCase))

            If matching = True Then

                Dim dx = node.BiasX - start.BiasX
                Dim dz = node.BiasZ - start.BiasZ

                Dim dist = dx * dx + dz * dz

                If dist < bestDistance Then
                    bestDistance = dist
                    bestNode = node
                End If

            End If

        Next

        Return bestNode

    End Function

    ''' <summary>
    ''' Same checks and ranking as FindNearestHoldingPoint.
    ''' </summary>
    Public Function FindNearestHoldingPoint_V1(start As TaxiNode, name As String) As TaxiNode

        If start Is Nothing Then Return Nothing

        If String.IsNullOrWhiteSpace(name) Then Return Nothing

        name = name.Trim().ToUpper()

        Dim bestNode As TaxiNode = Nothing
        Dim bestDistance As Double = Double.MaxValue

        For Each node In Nodes.Values

            ' .Edges verwenden → enthält Taxiway-Namen
            Dim matching = node.Edges.Any(
            Function(e) String.Equals(e.Taxiway, name, StringComparison.OrdinalIgnoreCase))

            If matching = True Then

                Dim dx = node.BiasX - start.BiasX
                Dim dz = node.BiasZ - start.BiasZ

                Dim dist = dx * dx + dz * dz

                If dist < bestDistance Then
                    bestDistance = dist
                    bestNode = node
                End If

            End If

        Next

        Return bestNode

    End Function

    ''' <summary>
    ''' The reference point is the node FindRunwayEntry returns, not the runway coordinates. The
    ''' answer is the exact-named node closest to that entry node.
    ''' </summary>
    Public Function FindHoldingPointNearRunway(holdingPoint As String, runway As String) As TaxiNode

        If String.IsNullOrWhiteSpace(holdingPoint) = True Then Return Nothing
        If String.IsNullOrWhiteSpace(runway) = True Then Return Nothing

        holdingPoint = (holdingPoint).Trim().ToUpper()

        Dim start As TaxiNode = FindRunwayEntry(runway)
        If start Is Nothing Then Return Nothing

        Dim bestHold As TaxiNode = Nothing
        Dim bestDist As Double = Double.MaxValue

        For Each node In Nodes.Values

            ' Muss zum gesuchten Holding Point passen
            Dim matching = node.Edges.Any(
            Function(e) String.Equals(
                e.Taxiway,
                holdingPoint,
                StringComparison.OrdinalIgnoreCase))

            If matching = False Then Continue For

            ' Distanz zur Runway berechnen
            Dim dx = node.BiasX - start.BiasX
            Dim dz = node.BiasZ - start.BiasZ

            Dim dist = dx * dx + dz * dz

            If dist < bestDist Then
                bestDist = dist
                bestHold = node
            End If

        Next

        Return bestHold

    End Function

    ''' <summary>
    ''' The runway is resolved first, so an unknown or blank runway returns Nothing before taxiway
    ''' is read. Otherwise a Nothing taxiway throws on Trim.
    ''' </summary>
    Public Function FindTaxiwayNodeNearRunway(taxiway As String, runway As String) As TaxiNode

        Dim start As TaxiNode = FindRunwayEntry(runway)
        If start Is Nothing Then Return Nothing

        taxiway = (taxiway).Trim().ToUpper()

        Dim bestNode As TaxiNode = Nothing
        Dim bestDist As Double = Double.MaxValue

        For Each node In Nodes.Values

            ' Nur Nodes mit korrekt benanntem Taxiway berücksichtigen.
            Dim matching = node.Edges.Any(
            Function(e) _
                Not String.IsNullOrWhiteSpace(e.Taxiway) AndAlso
                e.Taxiway.Trim().ToUpper().StartsWith(taxiway))

            ' This is a prefix test, so "A" accepts edges named "A", "A1" or "AB" and may pick a
            ' node on a neighbouring taxiway.
            If matching = False Then Continue For

            Dim dx = node.BiasX - start.BiasX
            Dim dz = node.BiasZ - start.BiasZ

            Dim dist = dx * dx + dz * dz

            If dist < bestDist Then
                bestDist = dist
                bestNode = node
            End If

        Next

        Return bestNode

    End Function

    Public Function FindNearestTaxiwayNodeToPosition(taxiway As String, aircraftLat As Double, aircraftLon As Double) As TaxiNode

        If String.IsNullOrWhiteSpace(taxiway) = True Then Return Nothing

        taxiway = (taxiway).Trim().ToUpper()
        Dim conv As New BeyondATCGeoConverter(Airport.Latitude, Airport.Longitude)
        ' The aircraft position goes through the same converter as the runway start, giving a bias
        ' pair comparable with node BiasX and BiasZ.
        Dim start As (Double, Double) = conv.LatLonToBias(aircraftLat, aircraftLon)

        Dim bestNode As TaxiNode = Nothing
        Dim bestDist As Double = Double.MaxValue

        For Each node In Nodes.Values

            Dim matching = node.Edges.Any(
            Function(e)
                If String.IsNullOrWhiteSpace(e.Taxiway) = True Then Return False
                Dim current = e.Taxiway.Trim().ToUpper()
                Return current = taxiway OrElse
                       current.StartsWith(taxiway)
            End Function)

            If matching = False Then Continue For

            Dim dx = node.BiasX - start.Item1
            Dim dz = node.BiasZ - start.Item2

            Dim dist = dx * dx + dz * dz

            If dist < bestDist Then
                bestDist = dist
                bestNode = node
            End If

        Next

        Return bestNode

    End Function

    ''' <summary>
    ''' Returns the first node touching both prefixes, in enumeration order. With "A" and "A1", a
    ''' single edge named "A1" satisfies both tests.
    ''' </summary>
    Public Function FindTaxiwayStartTowards(taxiway As String, nextTaxiway As String) As TaxiNode

        taxiway = (taxiway).Trim().ToUpper()
        nextTaxiway = (nextTaxiway).Trim().ToUpper()

        For Each node In Nodes.Values

            Dim matchingCurrent = _
            node.Edges.Any(
            Function(e) _
                Not String.IsNullOrWhiteSpace(e.Taxiway) AndAlso _
                e.Taxiway.Trim().ToUpper().StartsWith(taxiway))

            If matchingCurrent = False Then Continue For

            Dim matchingNext = _
            node.Edges.Any(
            Function(e) _
                Not String.IsNullOrWhiteSpace(e.Taxiway) AndAlso _
                e.Taxiway.Trim().ToUpper().StartsWith(nextTaxiway))

            If matchingNext = True Then
                Return node
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Any named edge qualifies, so this returns the named-taxiway node nearest the runway entry.
    ''' If the entry node itself has a named edge, it returns that node at distance 0.
    ''' </summary>
    Public Function FindBestHoldingPointForRunway(runway As String) As TaxiNode

        If String.IsNullOrWhiteSpace(runway) = True Then Return Nothing

        Dim start = FindRunwayEntry(runway)
        If start Is Nothing Then Return Nothing

        Dim best As TaxiNode = Nothing
        Dim bestDist As Double = Double.MaxValue

        For Each node In Nodes.Values

            Dim matching = node.Edges.Any(
            Function(e)
                Return Not String.IsNullOrWhiteSpace(e.Taxiway)
            End Function)

            If matching = False Then Continue For

            Dim dx = node.BiasX - start.BiasX
            Dim dz = node.BiasZ - start.BiasZ

            Dim dist = dx * dx + dz * dz

            If dist < bestDist Then
                bestDist = dist
                best = node
            End If

        Next

        Return best

    End Function

    ''' <summary>
    ''' Each node with an exact holding-name edge gets a full router search from start, limited to
    ''' allowedTaxiway and holdingName. The node with the shortest route length wins. allowedTaxiway
    ''' must not be Nothing because it is trimmed directly.
    ''' </summary>
    Public Function FindReachableHoldingPoint(start As TaxiNode, holdingName As String, runway As String, allowedTaxiway As String, router As BeyondATCAStarRouter) As TaxiNode

        If start Is Nothing Then Return Nothing
        If router Is Nothing Then Return Nothing

        If String.IsNullOrWhiteSpace(holdingName) = True Then Return Nothing

        holdingName = (holdingName).Trim().ToUpper()

        allowedTaxiway = (allowedTaxiway).Trim().ToUpper()

        Dim bestNode As TaxiNode = Nothing
        Dim bestDistance As Double = Double.MaxValue

        For Each node In Nodes.Values

            ' Muss zum gesuchten Holding Point passen
            Dim matching = node.Edges.Any(
                Function(e)
                    If String.IsNullOrWhiteSpace(e.Taxiway) = True Then Return False
                    Return String.Equals(
                        e.Taxiway.Trim(),
                        holdingName,
                        StringComparison.OrdinalIgnoreCase)
                End Function)

            If matching = False Then Continue For

            Dim route = router.FindRoute(start, node, New List(Of String) From {allowedTaxiway, holdingName})

            ' Candidates with no route are skipped. If none is reachable, the result is Nothing.
            If route Is Nothing OrElse route.Nodes.Count = 0 Then Continue For

            If route.Length < bestDistance Then
                bestDistance = route.Length
                bestNode = node
            End If

        Next

        Return bestNode

    End Function

    ''' <summary>
    ''' Same ranking as the other overload, but the caller's list goes to the router as given: it is
    ''' not trimmed or upper-cased, and holdingKey is not added to it.
    ''' </summary>
    Public Function FindReachableHoldingPoint(start As TaxiNode, holdingName As String, allowedTaxiways As List(Of String), router As BeyondATCAStarRouter) As TaxiNode

        If start Is Nothing Then Return Nothing
        If router Is Nothing Then Return Nothing

        If String.IsNullOrWhiteSpace(holdingName) = True Then Return Nothing

        Dim holdingKey = holdingName.Trim().ToUpper()

        Dim bestNode As TaxiNode = Nothing
        Dim bestDistance As Double = Double.MaxValue

        For Each node In Nodes.Values

            Dim matching = node.Edges.Any(
                Function(edge)
                    If edge Is Nothing Then Return False
                    If String.IsNullOrWhiteSpace(edge.Taxiway) Then Return False
                    Return String.Equals(edge.Taxiway.Trim(), holdingKey, StringComparison.OrdinalIgnoreCase)
                End Function)

            If matching = False Then Continue For

            Dim route = router.FindRoute(start, node, allowedTaxiways)

            If route Is Nothing OrElse route.Nodes.Count = 0 Then Continue For

            If route.Length < bestDistance Then
                bestDistance = route.Length
                bestNode = node
            End If

        Next

        Return bestNode

    End Function

    ''' <summary>
    ''' True when any edge's trimmed name equals taxiway, ignoring case. Nothing and blank inputs
    ''' give False rather than matching unnamed edges.
    ''' </summary>
    Private Function NodeTouchesExactTaxiway(node As TaxiNode, taxiway As String) As Boolean

        If node Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(taxiway) Then Return False

        Dim exactTaxiway = taxiway.Trim().ToUpperInvariant()

        Return node.Edges.Any(Function(e) _
                                  e IsNot Nothing AndAlso
                                  Not String.IsNullOrWhiteSpace(e.Taxiway) AndAlso
                                  String.Equals(e.Taxiway.Trim(), exactTaxiway, StringComparison.OrdinalIgnoreCase))

    End Function

    ''' <summary>
    ''' Picks the node touching both the final and holding taxiways that has the shortest route from
    ''' start over the approach, final and holding taxiways. It returns Nothing if no such node is
    ''' reachable. All three names must be non-null because they are trimmed directly.
    ''' </summary>
    Public Function FindBestApproachTransitionNode(start As TaxiNode, approachTaxiway As String, finalTaxiway As String, holdingTaxiway As String, router As BeyondATCAStarRouter) As TaxiNode

        If start Is Nothing OrElse router Is Nothing Then Return Nothing

        Dim approachName = approachTaxiway.Trim().ToUpperInvariant()
        Dim finalName = finalTaxiway.Trim().ToUpperInvariant()
        Dim holdingName = holdingTaxiway.Trim().ToUpperInvariant()
        Dim allowedTaxiways As New List(Of String) From {approachName, finalName, holdingName}

        Dim bestNode As TaxiNode = Nothing
        Dim bestDistance As Double = Double.MaxValue

        For Each node In Nodes.Values

            ' The preferred approach node must also be physically connected to
            ' the final approach taxiway and to the holding taxiway. This lets
            ' an inbound aircraft rejoin the holding corridor without a huge
            ' detour around the airport.
            If NodeTouchesExactTaxiway(node, finalName) = False Then Continue For
            If NodeTouchesExactTaxiway(node, holdingName) = False Then Continue For

            ' One route search per junction candidate. Candidates that fail the two touch tests
            ' are skipped before this search runs.
            Dim route = router.FindRoute(start, node, allowedTaxiways)

            If route Is Nothing OrElse route.Nodes.Count = 0 Then Continue For

            ' Route length, not straight distance, decides. When lengths are equal, the node
            ' enumerated first is kept.
            If route.Length < bestDistance Then
                bestDistance = route.Length
                bestNode = node
            End If

        Next

        Return bestNode

    End Function

End Class
