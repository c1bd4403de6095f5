''' <summary>
''' Computes a taxi route for a departure or an arrival on a background task and returns Nothing
''' when any step fails. Each call first checks that a non-empty ATC text names the user's callsign.
''' It then loads the airport JSON into a fresh graph and parses the ATC text into an instruction.
''' Next it picks a start node, from the gate for departures or from the aircraft position for
''' arrivals, and hands that node and the instruction to the planner. The loaded airport and graph
''' stay in shared fields, exposed read-only, until the next call replaces them.
''' </summary>
Public Class BeyondATCTaxiRouteService

    ''' <summary>
    ''' Each calculation call that gets past its callsign check replaces these before any lookup, so
    ''' they hold the last loaded airport even when that call returns Nothing; overlapping calls
    ''' overwrite each other's values.
    ''' </summary>
    Private _airport As BeyondATCAirport
    Private _graph As BeyondATCTaxiGraph

    Public ReadOnly Property Airport As BeyondATCAirport
        Get
            Return _airport
        End Get
    End Property

    Public ReadOnly Property Graph As BeyondATCTaxiGraph
        Get
            Return _graph
        End Get
    End Property


    ''' <summary>
    ''' Departure routes start from the named gate, and the runway argument, when given, decides the
    ''' destination runway whatever the text said.
    ''' </summary>
    Public Async Function CalculateTaxiRoute_Departure(
        lstrAirportJsonFile As String,
        icao As String,
        gateName As String,
        runway As String,
        lstrAtcText As String
    ) As Task(Of BeyondATCTaxiRoute)

        ' A non-empty ATC text that does not contain the user's callsign, compared
        ' case-insensitively, ends the call before anything is loaded; a null or empty text skips
        ' this check and is still handed to the parser.
        If Not String.IsNullOrEmpty(lstrAtcText) Then
            If lstrAtcText.ToUpper.Contains(modFunction.gstrCallsign.ToUpper) = False Then
                Return Nothing
            End If
        End If


        ' Loading, parsing and planning run on a thread-pool thread so the caller is not blocked;
        ' every early Return Nothing inside the lambda becomes the awaited result.
        Dim route As BeyondATCTaxiRoute = Await Task.Run(
                Function()

                    Dim parser As New BeyondATCParser()
                    _airport = parser.Load(lstrAirportJsonFile)
                    _graph = New BeyondATCTaxiGraph(_airport)

                    ' --- Gate -> Startpunkt
                    Dim gate As BeyondATCGate = _graph.FindGate(gateName)
                    If gate Is Nothing Then
                        Return Nothing
                    End If

                    ' The start is the taxi point the graph finds nearest the gate, not the
                    ' aircraft's position.
                    Dim startNode As BeyondATCTaxiGraph.TaxiNode = _graph.FindNearestTaxiPoint(gate)
                    If startNode Is Nothing Then
                        Return Nothing
                    End If

                    ' --- ATC Text parsen
                    Dim atcParser As New BeyondATCTaxiInstructionParser()
                    ' The departure path passes False as the second Parse argument, where both
                    ' arrival paths pass True.
                    Dim instr As BeyondATCTaxiInstruction = atcParser.Parse(lstrAtcText, False)

                    ' A supplied runway overrides the parsed one after normalising, so " 27l "
                    ' becomes "27L"; a blank runway keeps whatever the text gave.
                    If Not String.IsNullOrWhiteSpace(runway) Then
                        instr.Runway = runway.Trim().ToUpperInvariant()
                    End If

                    ' --- Route bauen
                    Dim planner As New BeyondATCTaxiRoutePlanner(_graph)
                    Dim r As BeyondATCTaxiRoute = planner.BuildRoute(startNode, instr)

                    If r Is Nothing Then Return Nothing

                    ' DumpRoute runs only for a non-null route, and the same route object is then
                    ' returned.
                    _graph.DumpRoute(r)
                    Return r

                End Function)

        Return route

    End Function

    ''' <summary>
    ''' Arrival routes start at the aircraft's current position snapped to the first cleared
    ''' taxiway, so a clearance that names no taxiway yields Nothing.
    ''' </summary>
    Public Async Function CalculateTaxiRoute_Arrival(
                            lstrAirportJsonFile As String,
                            icao As String,
                            gateName As String,
                            runway As String,
                            lstrAtcText As String,
                            aircraftLat As Double,
                            aircraftLon As Double
                        ) As Task(Of BeyondATCTaxiRoute)

        If Not String.IsNullOrEmpty(lstrAtcText) Then
            If lstrAtcText.ToUpper.Contains(modFunction.gstrCallsign.ToUpper) = False Then
                Return Nothing
            End If
        End If

        Dim route As BeyondATCTaxiRoute = Await Task.Run(
                Function()

                    ' 1. Airport laden
                    Dim parser As New BeyondATCParser()
                    _airport = parser.Load(lstrAirportJsonFile)
                    _graph = New BeyondATCTaxiGraph(_airport)

                    ' 2. ATC-Text parsen
                    Dim atcParser As New BeyondATCTaxiInstructionParser()
                    Dim instr As BeyondATCTaxiInstruction = atcParser.Parse(lstrAtcText, True)

                    If Not String.IsNullOrWhiteSpace(runway) Then
                        instr.Runway = runway.Trim().ToUpperInvariant()
                    End If

                    ' The gate argument is only a fallback: a stand parsed from the text wins,
                    ' e.g. parsed "B12" with gateName "a5" stays "B12", while no parsed stand
                    ' gives "A5".
                    If String.IsNullOrWhiteSpace(instr.TargetStand) AndAlso Not String.IsNullOrWhiteSpace(gateName) Then
                        instr.TargetStand = gateName.Trim().ToUpperInvariant()
                    End If

                    ' 3. Position → nächster Taxiway-Knoten
                    If instr.Taxiways Is Nothing OrElse instr.Taxiways.Count = 0 Then
                        Return Nothing
                    End If
                    ' Only the first cleared taxiway anchors the start; with "A, B" the name "A"
                    ' goes with the aircraft latitude and longitude to find the start node.
                    Dim parsedTW As String = instr.Taxiways.First().Trim().ToUpperInvariant()

                    Dim startNode As BeyondATCTaxiGraph.TaxiNode =
        _graph.FindNearestTaxiwayNodeToPosition(parsedTW, aircraftLat, aircraftLon)

                    If startNode Is Nothing Then Return Nothing

                    ' 4. Route bauen
                    Dim planner As New BeyondATCTaxiRoutePlanner(_graph)
                    Dim r As BeyondATCTaxiRoute = planner.BuildRoute(startNode, instr)
                    If r Is Nothing Then Return Nothing

                    _graph.DumpRoute(r)
                    Return r

                End Function)

        Return route

    End Function
    ''' <summary>
    ''' Follows the same steps as CalculateTaxiRoute_Arrival, but without the callsign check, runway
    ''' override or stand fallback, and it passes the first taxiway name without trimming or
    ''' upper-casing.
    ''' </summary>
    Public Async Function CalculateTaxiRoute_Arrival_V1(
                        lstrAirportJsonFile As String,
                        icao As String,
                        gateName As String,
                        runway As String,
                        atcText As String,
                        aircraftLat As Double,
                        aircraftLon As Double
                    ) As Task(Of BeyondATCTaxiRoute)

        Dim route As BeyondATCTaxiRoute = Await Task.Run(
            Function()

                ' 1. Airport laden
                Dim parser As New BeyondATCParser()
                _airport = parser.Load(lstrAirportJsonFile)
                _graph = New BeyondATCTaxiGraph(_airport)

                ' 2. ATC-Text parsen
                Dim atcParser As New BeyondATCTaxiInstructionParser()
                Dim instr As BeyondATCTaxiInstruction = atcParser.Parse(atcText, True)

                ' 3. Aircraft → nächster Taxiway-Knoten (IMMER von aircraftLat/Lon)
                If instr.Taxiways.Count = 0 Then
                    Return Nothing
                End If

                Dim parsedTW As String = instr.Taxiways.First()

                Dim startNode As BeyondATCTaxiGraph.TaxiNode = _graph.FindNearestTaxiwayNodeToPosition(
                                    parsedTW,
                                    aircraftLat,
                                    aircraftLon)

                If startNode Is Nothing Then
                    Return Nothing
                End If

                ' 4. Pfad bauen
                Dim planner As New BeyondATCTaxiRoutePlanner(_graph)
                Dim r As BeyondATCTaxiRoute = planner.BuildRoute(startNode, instr)

                If r Is Nothing Then
                    Return Nothing
                End If

                ' Debug
                _graph.DumpRoute(r)

                Return r

            End Function)

        Return route

    End Function


End Class
