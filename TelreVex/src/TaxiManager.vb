Imports System.IO
Imports Newtonsoft.Json.Linq
Imports System.Text.Json
Public Class TaxiManager
    ' Geladene Daten
    Public Nodes As New Dictionary(Of Integer, TaxiNode)()
    Public Edges As New List(Of TaxiEdge)()
    Public Gates As New List(Of GateInfo)()
    Public Runways As New List(Of RunwayInfo)()
    ' Mapping ID -> Name (z.B. A, B, C)
    Public TaxiNames As New Dictionary(Of Integer, String)()
#Region "Hauptfunktion"

    ''' <summary>
    ''' Nodes, Gates and TaxiNames are not cleared here, so a second call appends gates and
    ''' overwrites nodes and names with the same index. Gate linking runs after the file is closed,
    ''' since it only uses the lists in memory.
    ''' </summary>
    Public Sub LoadAirportData(filePath As String, targetIcao As String)
        Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read)
            Dim br As New BinaryReader(fs)

            ' 1. ICAO suchen und Offset holen
            Dim airportOffset As Long = FindAirportOffset(fs, targetIcao)
            ' 0 doubles as the not-found result, so a match at file offset 0 would also be
            ' reported as missing.
            If airportOffset = 0 Then Throw New Exception("ICAO nicht gefunden.")

            ' 2. Header lesen, um die Anzahl der Pagetables zu kennen
            fs.Seek(airportOffset + 16, SeekOrigin.Begin)
            ' The count is read before LoadNames moves the cursor; LoadNames seeks on its own and
            ' the loop below seeks back to +20.
            Dim pathTableCount As Integer = br.ReadInt32()

            ' 3. Namen laden (Pagetable 25) - BEVOR wir die Gates parsen
            LoadNames(fs, airportOffset, pathTableCount)

            ' 4. Pagetables durchlaufen (Startet direkt nach dem 20-Byte Airport-Header)
            fs.Seek(airportOffset + 20, SeekOrigin.Begin)
            For i As Integer = 0 To pathTableCount - 1
                Dim tableIdentifier As Integer = br.ReadInt32()
                Dim pathTableSize As Integer = br.ReadInt32()
                Dim pathTableOffset As Integer = br.ReadInt32()

                ' Cursor merken, um nach dem Parsing zurückzukehren
                Dim currentPosition As Long = fs.Position

                ' The table offset is absolute within the file, not relative to the airport
                ' record.
                fs.Seek(pathTableOffset, SeekOrigin.Begin)

                If tableIdentifier = 18 Then
                    ' Gate names are resolved right here from TaxiNames, which is why LoadNames
                    ' has to run before this loop.
                    ParseGates(br, pathTableSize)
                ElseIf tableIdentifier = 21 Then
                    ParseNodes(br, pathTableSize)
                End If

                ' Returning here puts the cursor on the next 12-byte entry (id, size, offset).
                fs.Seek(currentPosition, SeekOrigin.Begin)
            Next
        End Using

        ' 5. Verknüpfung durchführen
        LinkGatesToNodes()

    End Sub
#End Region


    ' Hilft, die Location eines Flughafens zu finden
#Region "Helper FindAirportOffset"
    Private Function FindAirportOffset(fs As FileStream, icao As String) As Long
        ' Not wrapped in Using: disposing the reader would also close the stream the caller still
        ' reads from.
        Dim br As New BinaryReader(fs)
        fs.Seek(0, SeekOrigin.Begin)
        br.ReadInt32() ' Magic

        ' 1. Pagetables (MSFS v4 Airports ID 60)
        ' Airport-Header-Bereich (ab Byte 20)
        fs.Seek(20, SeekOrigin.Begin)
        ' The upper bound is evaluated once when the loop starts, so this reads the table count a
        ' single time; each entry here is 16 bytes.
        For i As Integer = 0 To br.ReadInt32() - 1
            Dim tableIdentifier As Integer = br.ReadInt32()
            br.ReadInt32() ' size
            Dim tableOffset As Integer = br.ReadInt32()
            br.ReadInt32() ' count

            If tableIdentifier = 60 Then
                Dim currentPos As Long = fs.Position
                ' ICAO ist bei allen Erweiterungen v4 konsistent an Offset 12
                fs.Seek(tableOffset + 12, SeekOrigin.Begin)
                ' ReadChars decodes with the reader's default UTF-8 encoding; trailing NULs are
                ' stripped and the comparison is case-sensitive, unlike FastIcaoSearch.
                If New String(br.ReadChars(4)).TrimEnd(Chr(0)) = icao Then
                    Return tableOffset
                End If
                fs.Seek(currentPos, SeekOrigin.Begin)
            End If
        Next
        Return 0
    End Function
#End Region

    ' Lädt alle Namen aus der Pagetable 25
#Region "Helper LoadNames"
    Private Sub LoadNames(fs As FileStream, airportOffset As Long, count As Integer)
        Dim br As New BinaryReader(fs)
        ' Namen befinden sich in Pagetable 25.
        fs.Seek(airportOffset + 20, SeekOrigin.Begin)
        For i As Integer = 0 To count - 1
            Dim tableIdentifier As Integer = br.ReadInt32()
            br.ReadInt32() ' size
            Dim tableOffset As Integer = br.ReadInt32()

            If tableIdentifier = 25 Then
                fs.Seek(tableOffset, SeekOrigin.Begin)
                ' Anzahl der Einträge in der Namenstabelle lesen
                Dim totalStrings As Integer = br.ReadInt32()

                For j As Integer = 0 To totalStrings - 1
                    Dim sb As New Text.StringBuilder()
                    Dim b As Byte = br.ReadByte()
                    ' Lesen, bis Null-Terminator erreicht wird
                    While b <> 0
                        ' Each byte becomes one character, so names are read as single-byte text.
                        sb.Append(Chr(b))
                        b = br.ReadByte()
                    End While
                    ' Keyed by position in the table; this is the index gate records refer to. If
                    ' the stream ends before a terminator, EndOfStreamException propagates to the
                    ' caller.
                    TaxiNames(j) = sb.ToString()
                Next
                ' Only the first table 25 is used.
                Exit For ' Namen gefunden und geladen
            End If
        Next
    End Sub
#End Region

    ' Liest alle Knoten aus der Pagetable 21
#Region "Helper ParseNodes"
    Private Sub ParseNodes(reader As BinaryReader, size As Integer)
        ' Records are 20 bytes (4 + 4 + 1 + 11). A size of 100 gives nodes 0 to 4; bytes left over
        ' when size is not a multiple of 20 are ignored.
        For i As Integer = 0 To (size \ 20) - 1
            ' 4 Byte Lon, 4 Byte Lat, 1 Byte Type, 11 Bytes uninteressant
            Dim lon As Double = reader.ReadUInt32() * (360.0 / 4294967296.0) - 180.0
            ' Same packing over 180 degrees: raw 0 gives -90, raw 2147483648 gives 0.0 (equator).
            Dim lat As Double = reader.ReadUInt32() * (180.0 / 4294967296.0) - 90.0

            Dim b As Byte = reader.ReadByte()
            ' Holds the byte's decimal text, not a character: byte 3 becomes "3".
            Dim typeChar As String = CStr(b)

            ' Nodes are keyed by record index starting at 0, so a second node table would
            ' overwrite the first one's entries with the same index.
            Nodes(i) = New TaxiNode() With {
                .ID = CStr(i),
                .Lat = lat,
                .Lon = lon,
                .Type = typeChar
            }
            ' Skips the rest of the 20-byte record so the next read starts on the next node.
            reader.ReadBytes(11)
        Next
    End Sub
#End Region

    ' Liest alle Gates aus der Pagetable 18
#Region "Helper ParseGates"
    Private Sub ParseGates(reader As BinaryReader, size As Integer)
        ' The reads below must add up to exactly 52 bytes (1 + 1 + 4 + 22 + 4 + 4 + 16); any
        ' change shifts every following gate.
        Dim recordSize As Integer = 52
        Dim recordCount As Integer = size \ recordSize
        For i As Integer = 0 To recordCount - 1
            reader.ReadByte() ' Marker
            Dim nameIndex As Byte = reader.ReadByte()

            Dim gateNumber As Integer = reader.ReadInt32()
            reader.ReadBytes(22) ' Uninteressant

            ' BGL 4 Float cords LatLong
            Dim lon As Double = reader.ReadUInt32() * (360.0 / 4294967296.0) - 180.0
            Dim lat As Double = reader.ReadUInt32() * (180.0 / 4294967296.0) - 90.0

            ' The index is a single byte, so only names 0 to 255 are reachable; an index with no
            ' loaded name falls back to "Gate".
            Dim gateName As String = If(TaxiNames.ContainsKey(nameIndex), TaxiNames(nameIndex), "Gate")

            Gates.Add(New GateInfo() With {
                .Name = gateName,
                .Number = gateNumber,
                .Lat = lat,
                .Lon = lon
            })
            reader.ReadBytes(16) ' Restliche Bytes bis zum nächsten Record
        Next
    End Sub
#End Region

    ' Verknüpft jedes Gate mit dem nächstgelegenen Knoten
#Region "Helper LinkGatesToNodes"
    ''' <summary>
    ''' Nearest by raw degree distance; ties keep the first node in dictionary order. Node IDs must
    ''' be integer text.
    ''' </summary>
    Private Sub LinkGatesToNodes()
        For Each g In Gates
            Dim minDistance As Double = Double.MaxValue
            For Each node In Nodes.Values
                Dim dist As Double = Math.Sqrt((g.Lat - node.Lat) ^ 2 + (g.Lon - node.Lon) ^ 2)
                If dist < minDistance Then
                    minDistance = dist
                    g.NearestNodeID = CInt(node.ID)
                End If
            Next
        Next
    End Sub
#End Region

    ' Berechnet die Route von einem Gate zur einer Node
#Region "CalculateRoute"
    Public Function CalculateRoute(startGateName As String, startGateNum As Integer, targetNodeID As Integer) As List(Of TaxiNode)

        Dim startGate = Gates.FirstOrDefault(Function(g) g.Name.Contains(startGateName) AndAlso g.Number = startGateNum)
        If startGate Is Nothing Then Return New List(Of TaxiNode)()
        Dim startNodeID = startGate.NearestNodeID
        Return New List(Of TaxiNode)()
    End Function

    Private Sub LinkAllToNodes()
        ' Gates mit Nodes verlinken
        For Each g In Gates
            g.NearestNodeID = FindClosestNode(g.Lat, g.Lon)
        Next

        ' Runways mit Nodes verlinken
        For Each r In Runways
            r.NearestNodeID = FindClosestNode(r.Lat, r.Lon)
        Next
    End Sub
    ''' <summary>
    ''' Returns -1 when Nodes is empty, the same value GateInfo and RunwayInfo start with.
    ''' </summary>
    Private Function FindClosestNode(lat As Double, lon As Double) As Integer
        Dim minDistance As Double = Double.MaxValue
        Dim closestNodeID As Integer = -1
        For Each node In Nodes.Values
            Dim dist As Double = Math.Sqrt((lat - node.Lat) ^ 2 + (lon - node.Lon) ^ 2)
            If dist < minDistance Then
                minDistance = dist
                closestNodeID = CInt(node.ID)
            End If
        Next
        Return closestNodeID
    End Function
#End Region

    ' Berechnet die Route von einer Parkposition zur einer Runway
#Region "CalculateRoute_V1"

    ''' <summary>
    ''' Source match ignores spaces and case and must be equal; target match is a case-insensitive
    ''' substring, so "16" also matches "RWY 16L". The first hit in dictionary order wins; a Nothing
    ''' argument throws.
    ''' </summary>
    Public Function GetRoute(gateName As String, runwayName As String) As List(Of TaxiNode)
        ' Quellknoten finden
        Dim sourceNode = Nodes.Values.FirstOrDefault(Function(n) n.Name IsNot Nothing AndAlso n.Name.Replace(" ", "").ToUpper() = gateName.Replace(" ", "").ToUpper())

        ' Zielknoten finden (Enthält-Prüfung)
        Dim targetNode = Nodes.Values.FirstOrDefault(Function(n) n.Name IsNot Nothing AndAlso n.Name.ToUpper().Contains(runwayName.ToUpper()))

        ' The matched names are then looked up again exactly, so every node sharing that name
        ' becomes a candidate.
        If sourceNode Is Nothing OrElse targetNode Is Nothing Then
            Return New List(Of TaxiNode)()
        End If

        ' WICHTIG: Nutze hier die smarte Version mit grünem Taxiplan-Fallback!
        Return CalculateSmartRoute(sourceNode.Name, targetNode.Name)
    End Function

    ' Resettet alle geladenen Daten
    Private Sub ClearData()
        Nodes.Clear()
        Edges.Clear()
        Gates.Clear()
        Runways.Clear()
        TaxiNames.Clear()
    End Sub
#End Region

    ' Dient zur geo daten der OSM Daten zu suchen
#Region "RunPathfinderGeo"
    Private Function RunPathfinderGeo(startNode As TaxiNode, endNode As TaxiNode) As List(Of TaxiNode)
        Dim dist As New Dictionary(Of String, Double)
        Dim prev As New Dictionary(Of String, TaxiNode)
        Dim queue As New List(Of TaxiNode)

        ' Hilfsfunktion: Erzeugt einen geografischen Key (gerundet auf 6 Stellen)
        Dim getGeoId = Function(n As TaxiNode) As String
                           Return n.Lat.ToString("F6") & "|" & n.Lon.ToString("F6")
                       End Function

        ' Initialisierung
        For Each n In Nodes.Values
            Dim geoId = getGeoId(n)
            dist(geoId) = Double.MaxValue
            queue.Add(n)
        Next

        Dim startGeoId = getGeoId(startNode)
        Dim endGeoId = getGeoId(endNode)

        dist(startGeoId) = 0

        While queue.Count > 0
            ' Finde den Knoten mit der geringsten Distanz im Set
            Dim u = queue.OrderBy(Function(n) dist(getGeoId(n))).First()
            queue.Remove(u)

            Dim uGeoId = getGeoId(u)

            If uGeoId = endGeoId OrElse dist(uGeoId) = Double.MaxValue Then Exit While

            ' Durchsuche alle Kanten, die von hier wegführen
            For Each edge In Edges.Where(Function(e) IsClose(e.FromLat, e.FromLon, u.Lat, u.Lon))
                Dim vLat = edge.ToLat
                Dim vLon = edge.ToLon
                Dim vGeoId = vLat.ToString("F6") & "|" & vLon.ToString("F6")

                Dim alt = dist(uGeoId) + Math.Sqrt((u.Lat - vLat) ^ 2 + (u.Lon - vLon) ^ 2)

                ' Wenn kürzerer Weg gefunden oder Knoten neu besucht wird
                If Not dist.ContainsKey(vGeoId) OrElse alt < dist(vGeoId) Then
                    dist(vGeoId) = alt
                    prev(vGeoId) = u
                End If
            Next
        End While

        Return New List(Of TaxiNode)()
    End Function
#End Region

    ' Die App nach neuer Airport daten schauen lassen
#Region "FastIcaoSearch"
    Public Function FastIcaoSearch(filePath As String, targetIcao As String) As Boolean
        Try
            ' FileShare.Read lets other processes keep the file open for reading during the scan.
            Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                ' Crash-Schutz gegen zu kleine Dateien
                If fs.Length < 100 Then Return False

                Dim br As New BinaryReader(fs)
                ' Any file without this first Int32 is rejected before table parsing.
                If br.ReadInt32() <> &H8192008 Then Return False ' Magic Check

                ' Pagetables im MetaData-Block überspringen (20 Bytes)
                fs.Seek(20, SeekOrigin.Begin)
                Dim pageCount = br.ReadInt32()
                For i As Integer = 0 To pageCount - 1
                    Dim tableIdentifier = br.ReadInt32() ' TableID
                    br.ReadInt32() ' Size
                    Dim pageOffset = br.ReadInt32() ' Offset
                    br.ReadInt32()
                    ' Pagetable
                    If tableIdentifier = 60 Then
                        Dim savedPos As Long = fs.Position

                        ' Die ICAO-Position liegt in jedem Airport-Record bei Offset 12
                        fs.Seek(pageOffset + 12, SeekOrigin.Begin)
                        Dim icaoChars = br.ReadChars(4)
                        ' All NULs are removed and spaces trimmed, and the match below ignores
                        ' case.
                        Dim icao As String = New String(icaoChars).Replace(Chr(0), "").Trim()
                        If icao.Equals(targetIcao, StringComparison.OrdinalIgnoreCase) Then
                            Return True
                        End If

                        ' Zurückspulen für die nächste Pagetable

                        fs.Seek(savedPos, SeekOrigin.Begin)
                    End If
                Next
            End Using
        Catch
            ' Any read or seek failure, including a truncated file, is reported as "not found".
            Return False
        End Try

        Return False
    End Function
#End Region
#Region "Helper OSM Daten"

    ''' <summary>
    ''' Wandelt OSM-Taxiway-Daten in das Format OSM Sektora
    ''' </summary>
    Public Sub LoadFromOsmJson(jsonContent As String)
        ' Any exception is swallowed after Nodes and Edges were cleared, leaving whatever had been
        ' loaded up to that point.
        Try
            Dim root = JObject.Parse(jsonContent)

            If root("elements") Is Nothing Then
                Return
            End If

            ' Throws InvalidCastException when "elements" is not an array; the catch below absorbs
            ' it.
            Dim elements = DirectCast(root("elements"), JArray)

            Nodes.Clear()
            Edges.Clear()

            ' Holds every OSM node so ways can resolve references in the second pass, whatever
            ' their order in the file.
            Dim osmNodesMap As New Dictionary(Of Long, (Lat As Double, Lon As Double))()

            ' 1. Knoten verarbeiten
            For Each elem In elements
                Dim eType = elem("type")?.ToString()
                If eType = "node" Then
                    Dim nodeId = elem("id").ToObject(Of Long)()
                    Dim nodeLat = elem("lat").ToObject(Of Double)()
                    Dim nodeLon = elem("lon").ToObject(Of Double)()

                    osmNodesMap(nodeId) = (nodeLat, nodeLon)

                    Dim tags = elem("tags")
                    If tags IsNot Nothing Then
                        ' ref is preferred over name.
                        Dim refName = If(tags("ref")?.ToString(), tags("name")?.ToString())
                        Dim aerowayType = tags("aeroway")?.ToString()

                        If Not String.IsNullOrEmpty(refName) OrElse Not String.IsNullOrEmpty(aerowayType) Then
                            Dim newNode As New TaxiNode() With {
                            .ID = nodeId.ToString(),
                            .Lat = nodeLat,
                            .Lon = nodeLon,
                            .Name = If(refName, "Unnamed"),
                            .Type = If(aerowayType, "point")
                        }
                            ' Keys are 0, 1, 2 in insertion order because the dictionary was
                            ' cleared above.
                            Nodes.Add(Nodes.Count, newNode)
                        End If
                    End If
                End If
            Next

            ' 2. Wege verarbeiten
            For Each elem In elements
                Dim eType = elem("type")?.ToString()
                If eType = "way" Then
                    Dim tags = elem("tags")
                    If tags IsNot Nothing Then
                        Dim aerowayType = tags("aeroway")?.ToString()

                        ' WICHTIG: Wir erfassen jetzt "taxiway", "runway" UND "apron"!
                        If aerowayType = "taxiway" OrElse aerowayType = "runway" OrElse aerowayType = "apron" Then
                            ' Nothing when the way has no "nodes" array.
                            Dim nodeRefs = DirectCast(elem("nodes"), JArray)

                            If nodeRefs IsNot Nothing Then
                                Dim taxiName = tags("ref")?.ToString()
                                If taxiName Is Nothing Then taxiName = "unnamed"

                                ' Consecutive references make one edge each, in way order: 4
                                ' references give up to 3 edges.
                                For i As Integer = 0 To nodeRefs.Count - 2
                                    Dim id1 = nodeRefs(i).ToObject(Of Long)()
                                    Dim id2 = nodeRefs(i + 1).ToObject(Of Long)()

                                    ' Segments with an endpoint missing from the export are
                                    ' dropped instead of failing the way.
                                    If osmNodesMap.ContainsKey(id1) AndAlso osmNodesMap.ContainsKey(id2) Then
                                        ' WICHTIG: Punkt A und Punkt B des Segments korrekt aus der OSM-Map ziehen
                                        Dim coord1 = osmNodesMap(id1)
                                        Dim coord2 = osmNodesMap(id2)

                                        Dim edge = New TaxiEdge() With {
                                        .FromLat = coord1.Lat,
                                        .FromLon = coord1.Lon,
                                        .ToLat = coord2.Lat,
                                        .ToLon = coord2.Lon,
                                        .TaxiwayName = taxiName
                                    }
                                        Edges.Add(edge)
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            ' Ignorieren für stabilen Programmablauf
        End Try
    End Sub
    Public Sub LoadFromOsmJson_V1(jsonContent As String)
        Try
            Dim root = JObject.Parse(jsonContent)

            If root("elements") Is Nothing Then
                Return
            End If

            Dim elements = DirectCast(root("elements"), JArray)

            Nodes.Clear()
            Edges.Clear()

            ' Liest alle reinen Koordinaten für die Geometrie schnell in einen Dictionary ein
            Dim osmNodesMap As New Dictionary(Of Long, (Lat As Double, Lon As Double))()

            ' 1. Durchlauf: Knoten anlegen (nur mit Name oder Type)
            For Each elem In elements
                Dim eType = elem("type")?.ToString()
                If eType = "node" Then
                    Dim nodeId = elem("id").ToObject(Of Long)()
                    Dim nodeLat = elem("lat").ToObject(Of Double)()
                    Dim nodeLon = elem("lon").ToObject(Of Double)()

                    ' Koordinaten immer speichern
                    osmNodesMap(nodeId) = (nodeLat, nodeLon)

                    ' Verkehrsknoten/Landmarken in den NODES-Pool legen
                    Dim tags = elem("tags")
                    ' Only nodes with an aeroway tag and a non-empty ref or name enter Nodes; all
                    ' coordinates still go to the map.
                    If tags IsNot Nothing AndAlso tags("aeroway") IsNot Nothing Then
                        Dim refName = If(tags("ref")?.ToString(), tags("name")?.ToString())

                        ' WICHTIG: Noch immer Filter drauf, um den Node-Pool sauber zu halten
                        If Not String.IsNullOrEmpty(refName) Then
                            Dim newNode As New TaxiNode() With {
                            .ID = nodeId.ToString(),
                            .Lat = nodeLat,
                            .Lon = nodeLon,
                            .Name = refName,
                            .Type = tags("aeroway").ToString()
                        }
                            Nodes.Add(Nodes.Count, newNode)

                        End If
                    End If
                End If
            Next

            Dim totalExtractedEdges As Integer = 0

            ' 2. Durchlauf: Straßen zerlegen und Kanten speichern
            For Each elem In elements
                Dim eType = elem("type")?.ToString()
                If eType = "way" Then
                    ' Unlike LoadFromOsmJson, every way with node references becomes edges,
                    ' whatever its aeroway tag.
                    Dim nodeRefs = DirectCast(elem("nodes"), JArray)

                    If nodeRefs IsNot Nothing Then
                        Dim taxiName = If(elem("tags")?("ref")?.ToString(), "unnamed")

                        ' WICHTIG: Punkt A nach Punkt B serialisieren
                        For i As Integer = 0 To nodeRefs.Count - 2
                            Dim id1 = nodeRefs(i).ToObject(Of Long)()
                            Dim id2 = nodeRefs(i + 1).ToObject(Of Long)()

                            If osmNodesMap.ContainsKey(id1) AndAlso osmNodesMap.ContainsKey(id2) Then
                                Dim c1 = osmNodesMap(id1)
                                Dim c2 = osmNodesMap(id2)

                                Dim newEdge As New TaxiEdge() With {
                                .FromLat = c1.Lat,
                                .FromLon = c1.Lon,
                                .ToLat = c2.Lat,
                                .ToLon = c2.Lon,
                                .TaxiwayName = taxiName
                            }
                                Edges.Add(newEdge)
                                totalExtractedEdges += 1
                            End If
                        Next
                    End If
                End If
            Next

        Catch ex As Exception
            ' Ignorieren für stabilen Programmablauf
        End Try
    End Sub

#End Region

#Region "Helper GeoJson"
    ' Dient als helfer funktion
    Private Sub ParseAirportDataFormat(root As JObject)
        ' Taxiways und Pfade verarbeiten
        Dim taxiways As JToken = If(root("taxiways"), root("paths"))
        ' "taxiways" wins when both keys exist; "paths" is only read if "taxiways" is missing.
        If taxiways IsNot Nothing AndAlso TypeOf taxiways Is JArray Then
            For Each way In CType(taxiways, JArray)
                Dim coords As JToken = way("coordinates")
                If coords IsNot Nothing Then
                    ' Coordinates are [lon, lat] pairs; a line of n points gives n - 1 edges.
                    For i As Integer = 0 To coords.Count() - 2
                        Edges.Add(New TaxiEdge() With {
                            .FromLon = coords(i)(0).ToObject(Of Double)(),
                            .FromLat = coords(i)(1).ToObject(Of Double)(),
                            .ToLon = coords(i + 1)(0).ToObject(Of Double)(),
                            .ToLat = coords(i + 1)(1).ToObject(Of Double)(),
                            .TaxiwayName = If(way("ref")?.ToString(), "unnamed")
                        })
                    Next
                End If
            Next
        End If

        ' Parkplätze / Gates verarbeiten
        Dim gateTokens As JToken = If(root("gates"), root("parking"))
        If gateTokens IsNot Nothing AndAlso TypeOf gateTokens Is JArray Then
            For Each g In CType(gateTokens, JArray)
                ' Missing lon or lat throws, with no catch here; Name may stay Nothing.
                Nodes.Add(Nodes.Count, New TaxiNode() With {
                    .ID = If(g("id")?.ToString(), Guid.NewGuid().ToString()),
                    .Lon = g("lon").ToObject(Of Double)(),
                    .Lat = g("lat").ToObject(Of Double)(),
                    .Name = g("name")?.ToString()
                })
            Next
        End If
    End Sub

    Private Sub ParseGeoJsonFeature(feature As JToken)
        Dim geometry = feature("geometry")
        If geometry Is Nothing OrElse geometry("coordinates") Is Nothing Then Return

        Dim properties = feature("properties")
        ' properties must be present for Point and LineString features; other geometry types add
        ' nothing.
        Dim geometryType = geometry("type").ToString()

        If geometryType = "Point" Then
            Dim coords = geometry("coordinates")
            ' GeoJSON order is [lon, lat]; name is preferred over ref, the reverse of the OSM
            ' loaders.
            Nodes.Add(Nodes.Count, New TaxiNode() With {
                .ID = If(properties("id")?.ToString(), Guid.NewGuid().ToString()),
                .Lon = coords(0).ToObject(Of Double)(),
                .Lat = coords(1).ToObject(Of Double)(),
                .Name = If(properties("name")?.ToString(), properties("ref")?.ToString())
            })
        ElseIf geometryType = "LineString" Then
            Dim coords = geometry("coordinates")
            For i As Integer = 0 To coords.Count() - 2
                Edges.Add(New TaxiEdge() With {
                    .FromLon = coords(i)(0).ToObject(Of Double)(),
                    .FromLat = coords(i)(1).ToObject(Of Double)(),
                    .ToLon = coords(i + 1)(0).ToObject(Of Double)(),
                    .ToLat = coords(i + 1)(1).ToObject(Of Double)(),
                    .TaxiwayName = If(properties("ref")?.ToString(), "unnamed")
                })
            Next
        End If
    End Sub
#End Region

#Region "ExportRoute"
    ' Hilfsmethode zum Exportieren, falls benötigt
    Public Sub ExportRouteToJson(routeNodes As List(Of TaxiNode), filePath As String)
        Try
            ' Timestamp is local time without zone; the property names are written as declared
            ' here.
            Dim exportData = New With {
                .timestamp = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"),
                .count = routeNodes.Count,
                .waypoints = routeNodes.Select(Function(n) New With {.id = n.ID, .lat = n.Lat, .lon = n.Lon, .name = n.Name}).ToList()
            }
            Dim options = New JsonSerializerOptions() With {.WriteIndented = True}
            Dim json As String = JsonSerializer.Serialize(exportData, options)
            File.WriteAllText(filePath, json)
        Catch ex As Exception
            ' Only the message of the original error is carried into the new exception.
            Throw New Exception("Fehler beim Exportieren der Route: " & ex.Message)
        End Try
    End Sub
#End Region

#Region "CalculateSmartRoute"
    ''' <summary>
    ''' Every start node is paired with every target node and A* runs once per pair, so the cost
    ''' grows with the product of both counts.
    ''' </summary>
    Public Function CalculateSmartRoute(startName As String, targetName As String) As List(Of TaxiNode)
        ' Strategie: Wenn die Runway 0 Exits hat, suchen wir nach den Knoten
        ' aller Taxiways, die an dieser Runway beginnen/enden.

        Dim startNodes = Nodes.Values.Where(Function(n) n.Name = startName).ToList()
        Dim targetNodes = Nodes.Values.Where(Function(n) n.Name = targetName).ToList()

        ' FALLBACK: Wenn die Runway keine eigenen Knoten hat (z.B. GWL/M003 bei LOWS)
        If targetNodes.Count = 0 Then
            ' Wir suchen Kanten, die den Namen des Zielknotens 1:1 als TaxiwayName tragen
            For Each edge In Edges
                ' Exact, case-sensitive name match; each matching edge adds both ends as targets,
                ' without ID or name.
                If edge.TaxiwayName = targetName Then
                    targetNodes.Add(New TaxiNode() With {.Lat = edge.FromLat, .Lon = edge.FromLon})
                    targetNodes.Add(New TaxiNode() With {.Lat = edge.ToLat, .Lon = edge.ToLon})
                End If
            Next
        End If

        Dim bestRoute As New List(Of TaxiNode)()
        Dim minTotalDist As Double = Double.MaxValue

        ' Iteriere über alle Start- und Zielknoten
        For Each sNode In startNodes
            ' 1. Finde den absolut nächsten Netzknoten in den Edges
            Dim nearestS = FindNearestNetworkNode(sNode)

            For Each tNode In targetNodes
                Dim nearestT = FindNearestNetworkNode(tNode)

                ' 2. Suche mit A* in den Edges
                Dim route = PerformAStarSearch(nearestS, nearestT)

                If route.Count > 0 Then
                    ' Berechne die Gesamtlänge der Route, um die kürzeste zu finden
                    Dim dist = GetRouteDistance(route)
                    ' Strict comparison keeps the first shortest route found on ties.
                    If dist < minTotalDist Then
                        minTotalDist = dist
                        bestRoute = route
                    End If
                End If
            Next
        Next

        ' Empty when names match no nodes or no pair is connected.
        Return bestRoute

    End Function

    ''' <summary>
    ''' Sum of segment lengths in degrees: (0,0) to (0,0.0003) to (0.0004,0.0003) gives 0.0003 +
    ''' 0.0004 = 0.0007.
    ''' </summary>
    Private Function GetRouteDistance(route As List(Of TaxiNode)) As Double
        Dim totalDist As Double = 0
        For i As Integer = 0 To route.Count - 2
            totalDist += GetDistance(route(i), route(i + 1))
        Next
        Return totalDist
    End Function
#End Region

#Region "CalculateSmartRoute_V1"
    ''' <summary>
    ''' Greedy walk: from the current point it takes the first edge in list order that leaves in
    ''' From-to-To direction toward an unvisited point; it does not search for the shortest route.
    ''' </summary>
    Public Function CalculateSmartRoute_V1(startGateName As String, targetRunwayName As String) As List(Of TaxiNode)
        Dim calculatedPath As New List(Of TaxiNode)()

        Dim startNode = Nodes.Values.FirstOrDefault(Function(n) n.Name = startGateName)
        Dim targetNode = Nodes.Values.FirstOrDefault(Function(n) n.Name = targetRunwayName)

        If startNode Is Nothing OrElse targetNode Is Nothing Then Return New List(Of TaxiNode)()

        ' 1. Initialisierung des Pfades mit dem Gate
        Dim currentNode = startNode
        calculatedPath.Add(currentNode)

        ' Ein Set zur Verfolgung der bereits besuchten Koordinaten zur Vermeidung von Zyklen (Loops)
        Dim visitedCoords As New HashSet(Of String)()
        visitedCoords.Add(GetCoordKey(currentNode.Lat, currentNode.Lon))

        ' Max-Sicherheitsschutz gegen Endlosschleifen (z.B. 200 Segmente)
        Dim safetyCount As Integer = 0

        ' At most 201 steps run, so the path holds at most 202 nodes including the start.
        While safetyCount <= 200
            ' 2. Prüfung: Haben wir die gewünschte Piste bereits erreicht?
            If IsClose(currentNode.Lat, currentNode.Lon, targetNode.Lat, targetNode.Lon) Then Exit While

            ' 3. Proaktive Suche nach der nächsten grünen Taxiway-Kante
            ' Wir suchen eine Kante, die:
            '   a) an unserem aktuellen Standort (FromLat/FromLon) startet
            '   b) noch nicht besucht wurde (ZielKey nicht in visitedCoords)
            Dim nextEdge = Edges.FirstOrDefault(Function(e) _
            IsClose(e.FromLat, e.FromLon, currentNode.Lat, currentNode.Lon) AndAlso
            Not visitedCoords.Contains(GetCoordKey(e.ToLat, e.ToLon)))

            ' Also ends here when every outgoing edge leads to an already visited point.
            If nextEdge Is Nothing Then
                ' Sackgasse erreicht
                Exit While
            End If

            ' 4. Den nächsten Knoten auf der Kante wählen (sein Endpunkt)
            ' Wir erstellen einen neuen Pfadknoten aus dem Zielpunkt der Kante
            Dim nextNode As New TaxiNode() With {
            .ID = Guid.NewGuid().ToString(),
            .Lat = nextEdge.ToLat,  ' Wir bewegen uns vom FromLat weg zum ToLat
            .Lon = nextEdge.ToLon,
            .Name = nextEdge.TaxiwayName
        }

            ' 5. Fortschritt speichern und fortfahren
            currentNode = nextNode
            ' Path nodes after the start get a new GUID and the taxiway name as Name.
            calculatedPath.Add(currentNode)
            visitedCoords.Add(GetCoordKey(currentNode.Lat, currentNode.Lon))

            safetyCount += 1
        End While

        Return calculatedPath
    End Function

    ''' <summary>
    ''' Each axis is tested on its own, so the match area is a square; longitude degrees cover fewer
    ''' metres away from the equator.
    ''' </summary>
    Private Function IsClose(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Boolean
        ' Prüft mit einer Toleranz von ca. 1.1 Metern
        Return Math.Abs(lat1 - lat2) < 0.00001 AndAlso Math.Abs(lon1 - lon2) < 0.00001
    End Function

    ''' <summary>
    ''' Rounding can split close points: 47.123454 and 47.123456 give "47.12345" and "47.12346"
    ''' though only 0.000002 apart.
    ''' </summary>
    Private Function GetCoordKey(lat As Double, lon As Double) As String
        ' Runden auf 5 Stellen macht es für Distanzen von ~1.1 Meter eindeutig
        Return lat.ToString("F5") & "|" & lon.ToString("F5")
    End Function
#End Region

#Region "ExportRoute"
    ' Exportiert FSS Taxidaten als GeoJson
    Public Sub ExportRouteToActiveJson(route As List(Of TaxiNode), filePath As String)
        ' Failures are swallowed, so a file that could not be written gives the caller no signal.
        Try
            ' 1. Koordinaten für den LineString sammeln - GeoJson order ist [Lon, Lat] !
            Dim coordinatesArray As New JArray()
            For Each node In route
                coordinatesArray.Add(New JArray(node.Lon, node.Lat))
            Next

            ' 2. LineString Feature Objekt erstellen
            Dim featureObject As New JObject() From {
            {"type", "Feature"},
            {"properties", New JObject() From {
                {"name", "Taxi Route"}
            }},
            {"geometry", New JObject() From {
                {"type", "LineString"},
                {"coordinates", coordinatesArray}
            }}
        }

            ' 3. Wurzel-Objekt (FeatureCollection) für den GeoJson-Standard
            Dim rootObject As New JObject() From {
            {"type", "FeatureCollection"},
            {"features", New JArray() From {featureObject}}
        }

            ' 4. In die Datei schreiben
            File.WriteAllText(filePath, rootObject.ToString())

        Catch ex As Exception
            ' Einfache Fehlerbehandlung ohne MsgBox für Class Reusability
        End Try
    End Sub
#End Region

#Region "A* Algorithmus"
    ' Erweiterte A* Knoten Struktur für die Pfadrekonstruktion
    Private Class AStarNode
        Public Node As TaxiNode
        Public Parent As AStarNode
        Public G As Double ' Kosten vom Start
        Public H As Double ' Heuristik bis zum Ende
        ''' <summary>
        ''' G and H are both straight-line degree distances, so H never exceeds the remaining path
        ''' length along straight edges.
        ''' </summary>
        Public ReadOnly Property F As Double
            Get
                Return G + H
            End Get
        End Property
    End Class
    ''' <summary>
    ''' A* over edge endpoints matched by coordinates; returns start-to-target nodes, or an empty
    ''' list when the target is not reached.
    ''' </summary>
    Public Function PerformAStarSearch(startNode As TaxiNode, targetNode As TaxiNode) As List(Of TaxiNode)
        ' 1. Initialisierung der Datenstrukturen
        Dim openList As New List(Of AStarNode)()
        ' Positions are compared by 5-decimal rounded keys here, but by a 0.00005 box in the open
        ' list and a 0.00001 box for the target check.
        Dim closedList As New HashSet(Of String)()

        ' 2. Start-Knoten hinzufügen
        openList.Add(New AStarNode() With {
        .Node = startNode,
        .G = 0,
        .H = GetDistance(startNode, targetNode)
    })

        While openList.Count > 0
            ' 3. Knoten mit dem geringsten F-Wert aus der "offenen Liste" wählen
            Dim currentAStar = openList.OrderBy(Function(n) n.F).First()
            ' The same position can be queued more than once; the closed-list check below discards
            ' the later copies.
            openList.Remove(currentAStar)

            ' Sicherung: Koordinaten-Key für Duplikatsprüfung
            Dim currentKey As String = $"{Math.Round(currentAStar.Node.Lat, 5)};{Math.Round(currentAStar.Node.Lon, 5)}"
            If closedList.Contains(currentKey) Then Continue While
            closedList.Add(currentKey)

            ' 4. Ziel erreicht?
            If IsSameLocation(currentAStar.Node, targetNode) Then
                ' The target test uses a 0.00001 tolerance, tighter than the neighbour threshold,
                ' so the target must lie almost exactly on an edge endpoint.
                Return ReconstructPath(currentAStar)
            End If

            ' 5. Nachbarn finden und Kosten berechnen
            For Each neighbor In GetNeighbors(currentAStar.Node)
                Dim neighborKey As String = $"{Math.Round(neighbor.Lat, 5)};{Math.Round(neighbor.Lon, 5)}"
                If closedList.Contains(neighborKey) Then Continue For

                ' tentativeG adds the degree distance of this single segment to the cost so far.
                Dim tentativeG As Double = currentAStar.G + GetDistance(currentAStar.Node, neighbor)

                ' Nachbar in der Open-Liste suchen
                Dim existingNeighbor = openList.FirstOrDefault(Function(n) _
            Math.Abs(n.Node.Lat - neighbor.Lat) < 0.00005 AndAlso
            Math.Abs(n.Node.Lon - neighbor.Lon) < 0.00005)

                If existingNeighbor Is Nothing Then
                    ' Neuen Knoten hinzufügen
                    openList.Add(New AStarNode() With {
                    .Node = neighbor,
                    .Parent = currentAStar,
                    .G = tentativeG,
                    .H = GetDistance(neighbor, targetNode)
                })
                ElseIf tentativeG < existingNeighbor.G Then
                    ' Bessere Route gefunden: Knoten aktualisieren
                    existingNeighbor.G = tentativeG
                    ' Only cost and parent change; the stored node keeps the coordinates it was
                    ' first queued with.
                    existingNeighbor.Parent = currentAStar
                End If
            Next

            ' Schutz gegen Endlosschleifen
            If closedList.Count > 5000 Then Exit While
        End While

        ' Also reached when more than 5000 positions were closed, which ends the search with an
        ' empty result.
        Return New List(Of TaxiNode)()
    End Function


    ''' <summary>
    ''' Edges count in both directions. Each edge adds at most one neighbour; if both ends are
    ''' within the threshold, only the To end is returned. Several edges sharing an end yield
    ''' duplicate neighbours.
    ''' </summary>
    Private Function GetNeighbors(node As TaxiNode) As List(Of TaxiNode)
        Dim neighbors As New List(Of TaxiNode)
        ' Bei 0.00005 Grad Differenz sind wir bereits bei ~5-6 Metern.
        ' Das reicht für OSM Segmente und ist viel toleranter als 1cm.
        Dim threshold As Double = 0.00005
        For Each e In Edges
            ' Distanzen zu beiden Kantenenden berechnen
            Dim distFrom As Double = GetDistance(node.Lat, node.Lon, e.FromLat, e.FromLon)
            Dim distTo As Double = GetDistance(node.Lat, node.Lon, e.ToLat, e.ToLon)

            ' A circular distance test, unlike the per-axis box in GetNeighbors_V1.
            If distFrom < threshold Then
                ' Wir befinden uns am Punkt A, ziehen weiter zu Punkt B
                neighbors.Add(New TaxiNode() With {
                .Lat = e.ToLat,
                .Lon = e.ToLon
            })
            ElseIf distTo < threshold Then
                ' Wir befinden uns am Punkt B, springen zurück zu Punkt A (bidirektional)
                neighbors.Add(New TaxiNode() With {
                .Lat = e.FromLat,
                .Lon = e.FromLon
            })
            End If
        Next
        Return neighbors
    End Function

    Private Function GetNeighbors_V1(node As TaxiNode) As List(Of TaxiNode)
        Dim neighbors As New List(Of TaxiNode)()
        Dim threshold = 0.00005 ' Toleranzwert für Koordinatenübereinstimmung

        For Each e In Edges
            ' Suche nach Kanten, die an unserem aktuellen Knoten starten (bidirektional angenommen)
            If Math.Abs(node.Lat - e.FromLat) < threshold AndAlso
               Math.Abs(node.Lon - e.FromLon) < threshold Then

                ' Wir fügen den Zielort der Kante als neuen Nachbarn hinzu
                neighbors.Add(New TaxiNode() With {
                .ID = Guid.NewGuid().ToString(),
                .Lat = e.ToLat,
                .Lon = e.ToLon
            })
            ElseIf Math.Abs(node.Lat - e.ToLat) < threshold AndAlso
                   Math.Abs(node.Lon - e.ToLon) < threshold Then

                ' Falls die Kante rückwärts befahrbar ist, fügen wir den Start als Nachbarn hinzu
                neighbors.Add(New TaxiNode() With {
                .ID = Guid.NewGuid().ToString(),
                .Lat = e.FromLat,
                .Lon = e.FromLon
            })
            End If
        Next
        Return neighbors
    End Function

    Private Function GetDistance(n1 As TaxiNode, n2 As TaxiNode) As Double
        Return GetDistance(n1.Lat, n1.Lon, n2.Lat, n2.Lon)
    End Function

    ''' <summary>
    ''' Plain Euclidean distance in degrees; longitude is not scaled by latitude, so at 60 degrees
    ''' latitude one degree of longitude weighs as much as one of latitude though it covers half the
    ''' ground.
    ''' </summary>
    Private Function GetDistance(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Double
        Dim dLat = lat1 - lat2
        Dim dLon = lon1 - lon2
        Return Math.Sqrt(dLat * dLat + dLon * dLon)
    End Function

    ''' <summary>
    ''' Per-axis box of 0.00001 degrees, not a circle.
    ''' </summary>
    Private Function IsSameLocation(n1 As TaxiNode, n2 As TaxiNode) As Boolean
        Return Math.Abs(n1.Lat - n2.Lat) < 0.00001 AndAlso Math.Abs(n1.Lon - n2.Lon) < 0.00001
    End Function

    Private Function IsSameLocation(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Boolean
        Return Math.Abs(lat1 - lat2) < 0.00001 AndAlso
           Math.Abs(lon1 - lon2) < 0.00001
    End Function

    Private Function ReconstructPath(endNode As AStarNode) As List(Of TaxiNode)
        Dim path As New List(Of TaxiNode)()
        Dim currentAStar As AStarNode = endNode
        While currentAStar IsNot Nothing
            path.Add(currentAStar.Node)
            currentAStar = currentAStar.Parent
        End While
        ' Parent links run from the target back to the start node, whose Parent is Nothing;
        ' reversing puts the start first.
        path.Reverse()
        Return path
    End Function

    ''' <summary>
    ''' Snaps to the nearest edge endpoint and returns a new node with a "snap_" ID; with no edges
    ''' the source itself comes back.
    ''' </summary>
    Private Function FindNearestNetworkNode(source As TaxiNode) As TaxiNode
        Dim nearestPoint As TaxiNode = Nothing
        Dim minDistance As Double = Double.MaxValue

        ' Wir suchen nur nach Kanten-Endpunkten (Intersections/Junctions), NICHT nach der Mitte einer geraden Kante!
        ' Das verhindert das "Wegziehen" zur Kantenmitte in die Runway oder über die Runway drüber.
        For Each e In Edges
            ' Check Punkt A der Kante
            Dim d1 = GetDistance(source, New TaxiNode() With {.Lat = e.FromLat, .Lon = e.FromLon})
            ' Strict comparison keeps the first endpoint found on ties; From is checked before To.
            If d1 < minDistance Then
                minDistance = d1
                nearestPoint = New TaxiNode() With {
                .ID = "snap_" & Guid.NewGuid().ToString(),
                .Lat = e.FromLat,
                .Lon = e.FromLon
            }
            End If

            ' Check Punkt B der Kante
            Dim d2 = GetDistance(source, New TaxiNode() With {.Lat = e.ToLat, .Lon = e.ToLon})
            If d2 < minDistance Then
                minDistance = d2
                nearestPoint = New TaxiNode() With {
                .ID = "snap_" & Guid.NewGuid().ToString(),
                .Lat = e.ToLat,
                .Lon = e.ToLon
            }
            End If
        Next

        Return If(nearestPoint, source)
    End Function
#End Region

    Public Class TaxiNode
        ''' <summary>
        ''' Record index text for simulator nodes, the OSM id for OSM nodes, or a GUID or "snap_"
        ''' value for generated ones.
        ''' </summary>
        Public Property ID As String
        Public Property Lat As Double
        Public Property Lon As Double
        Public Property Name As String
        Public Property Type As String ' Typ des Knotens (z.B. "taxiway", "runway", "apron", "gate")
    End Class

    Public Class TaxiEdge
        Public Property FromLat As Double
        Public Property FromLon As Double
        Public Property ToLat As Double
        Public Property ToLon As Double
        Public Property TaxiwayName As String
    End Class

    Public Class GateInfo
        Public Name As String
        Public Number As Integer
        Public Lat As Double
        Public Lon As Double
        ''' <summary>
        ''' -1 means not linked to any node.
        ''' </summary>
        Public NearestNodeID As Integer = -1
    End Class

    Public Class RunwayInfo
        Public Designator As String
        Public Lat As Double
        Public Lon As Double
        ''' <summary>
        ''' -1 means not linked to any node.
        ''' </summary>
        Public NearestNodeID As Integer = -1
    End Class

End Class
