''' <summary>
''' Turns a parsed taxi instruction into a concrete node path on the taxi graph by chaining router
''' searches leg by leg. BuildRoute picks the departure or the arrival planner. Each planner walks
''' the instruction's taxiway names in order and routes from the current node until the next named
''' taxiway is reached. The last leg then ends at a holding point or at the taxi point nearest the
''' target stand. Each leg starts at the last node of the route built so far. The graph and the
''' single router built over it serve every call, and a failed lookup or an empty leg aborts the
''' whole route with Nothing.
''' </summary>
Public Class BeyondATCTaxiRoutePlanner

    Private ReadOnly _graph As BeyondATCTaxiGraph
    Private ReadOnly _router As BeyondATCAStarRouter

    Public Sub New(graph As BeyondATCTaxiGraph)

        _graph = graph
        ' The router is built over the same graph that the lookups use, so node searches and route
        ' searches share one node set.
        _router = New BeyondATCAStarRouter(graph)

    End Sub

    Public Function BuildRoute(start As BeyondATCTaxiGraph.TaxiNode,
                               instruction As BeyondATCTaxiInstruction) As BeyondATCTaxiRoute

        If instruction Is Nothing Then Return Nothing

        ' Departure is checked first, so a named holding point sends even an arrival instruction
        ' down the departure path.
        If instruction.IsDeparture OrElse
       Not String.IsNullOrWhiteSpace(instruction.HoldingPoint) Then

            Return BuildDepartureRoute(start, instruction)

        End If

        If instruction.IsArrival OrElse
       Not String.IsNullOrWhiteSpace(instruction.TargetStand) Then

            Return BuildArrivalRoute(start, instruction)

        End If

        ' The parser sets exactly one of IsArrival and IsDeparture, so this line is reached only
        ' for an instruction with both flags False and no holding point or stand, such as a
        ' freshly constructed one.
        Return Nothing

    End Function

    Private Function BuildDepartureRoute(start As BeyondATCTaxiGraph.TaxiNode, instruction As BeyondATCTaxiInstruction) As BeyondATCTaxiRoute

        If start Is Nothing Then Return Nothing
        If instruction Is Nothing Then Return Nothing

        ' With no taxiway names, the route goes straight to the runway's best holding point and
        ' the router gets no taxiway list.
        If instruction.Taxiways Is Nothing OrElse instruction.Taxiways.Count = 0 Then
            Dim lobjBestHoldingPoint = _graph.FindBestHoldingPointForRunway(instruction.Runway)
            If lobjBestHoldingPoint Is Nothing Then Return Nothing
            Return _router.FindRoute(start, lobjBestHoldingPoint, Nothing)
        End If

        ' ----------------------------------------------------------------
        ' 1. Vollständige Route planen
        ' ----------------------------------------------------------------
        Dim LresCompleteRoute As New BeyondATCTaxiRoute
        Dim lobjCurrentStart As BeyondATCTaxiGraph.TaxiNode = start

        For i = 0 To instruction.Taxiways.Count - 1

            Dim lstrCurrentTaxiway As String = instruction.Taxiways(i).Trim.ToUpperInvariant
            Dim LresRoutePart As BeyondATCTaxiRoute = Nothing

            ' These are the legs before the last one. For DELTA, HOTEL, LIMA they are the DELTA to
            ' HOTEL and HOTEL to LIMA legs; the LIMA leg goes to the Else branch.
            If i < instruction.Taxiways.Count - 1 Then

                Dim lstrTargetTaxiway As String = instruction.Taxiways(i + 1).Trim.ToUpperInvariant

                '---------------------------------------------------------------------------------
                ' Letzter echter Taxiway vor dem Holding Point:
                ' Einfahrt in den Hold-Short-Bereich fachlich korrekt wählen.
                '---------------------------------------------------------------------------------
                If i = instruction.Taxiways.Count - 2 AndAlso
               Not String.IsNullOrWhiteSpace(instruction.HoldingPoint) AndAlso
               Not String.Equals(lstrTargetTaxiway, instruction.HoldingPoint.Trim, StringComparison.OrdinalIgnoreCase) Then

                    ' Reached only for the leg into the final taxiway (i = Count - 2) when the
                    ' named holding point differs from that taxiway. With DELTA, HOTEL, LIMA and
                    ' holding point L2, this is the HOTEL to LIMA leg. If the last taxiway already
                    ' equals the holding point name, the plain until-taxiway search below is used
                    ' instead.
                    Dim lstrNextHoldingPoint = instruction.HoldingPoint.Trim.ToUpperInvariant

                    ' ATC-Pattern: Route zuerst in den Anflugbereich steuern,
                    ' nicht direkt auf den Holding Point selbst.
                    Dim lobjApproachTransitionNode = _graph.FindBestApproachTransitionNode(
                        lobjCurrentStart,
                        lstrCurrentTaxiway,
                        lstrTargetTaxiway,
                        lstrNextHoldingPoint,
                        _router)

                    ' A missing transition node aborts the whole route instead of falling back to
                    ' the plain until-taxiway search.
                    If lobjApproachTransitionNode Is Nothing Then Return Nothing

                    ' Zuerst echte Zieltaxiways, am Ende den Holding Point planen.
                    LresRoutePart = _router.FindRoute(
                        lobjCurrentStart,
                        lobjApproachTransitionNode,
                        New List(Of String) From {
                            lstrCurrentTaxiway,
                            lstrTargetTaxiway,
                            lstrNextHoldingPoint
                        })

                    ' This leg ends at the transition node, not at the holding point. The
                    ' following last-taxiway leg continues from there.
                    If LresRoutePart Is Nothing OrElse LresRoutePart.Nodes.Count = 0 Then
                        Return Nothing
                    End If

                Else

                    ' This is an ordinary leg: it routes from the current node until the next
                    ' taxiway is reached and hands the router the current and next taxiway names.
                    LresRoutePart = _router.FindRouteUntilTaxiway(
                    lobjCurrentStart,
                    lstrTargetTaxiway,
                    New List(Of String) From {
                        lstrCurrentTaxiway,
                        lstrTargetTaxiway
                    })

                End If

            Else

                ' ------------------------------------------------------------
                ' Letzter Taxiway: Ziel ist entweder ein HoldingPoint
                ' oder der Einfahrtspunkt zum bestresultierenden Anflug
                ' ------------------------------------------------------------
                Dim lobjTargetNode As BeyondATCTaxiGraph.TaxiNode = Nothing
                Dim lstrFollowUpTaxiways As List(Of String) = Nothing

                ' On the last leg with a named holding point, the target node is looked up by that
                ' name together with the runway. When only one taxiway is given, this is also the
                ' only leg and it starts at the start node.
                If Not String.IsNullOrWhiteSpace(instruction.HoldingPoint) Then

                    Dim lstrNextHoldingPoint = instruction.HoldingPoint.Trim.ToUpperInvariant

                    lobjTargetNode = _graph.FindHoldingPointNearRunway(
                    lstrNextHoldingPoint,
                    instruction.Runway)

                    If lobjTargetNode Is Nothing Then Return Nothing

                    lstrFollowUpTaxiways = New List(Of String) From {
                    lstrCurrentTaxiway,
                    lstrNextHoldingPoint
                }

                Else

                    ' Without a holding point, the target is the runway's best holding point and
                    ' no taxiway list is passed, so the last taxiway name does not reach the
                    ' router.
                    lobjTargetNode = _graph.FindBestHoldingPointForRunway(instruction.Runway)
                    lstrFollowUpTaxiways = Nothing

                    If lobjTargetNode Is Nothing Then Return Nothing

                End If

                LresRoutePart = _router.FindRoute(lobjCurrentStart, lobjTargetNode, lstrFollowUpTaxiways)

                If LresRoutePart Is Nothing OrElse LresRoutePart.Nodes.Count = 0 Then

                    Dim lstrTarget As String =
                    If(Not String.IsNullOrWhiteSpace(instruction.HoldingPoint),
                       instruction.HoldingPoint,
                       instruction.Runway)

                    Return Nothing

                End If

            End If

            ' Also catches a Nothing or empty result from the until-taxiway branch, which has no
            ' check of its own.
            If LresRoutePart Is Nothing OrElse LresRoutePart.Nodes.Count = 0 Then
                Return Nothing
            End If

            ' The part's first node is dropped so the junction node, already added as the previous
            ' leg's end, is not listed twice. For the first part nothing is dropped, and this
            ' edits the part's own Nodes list.
            If LresCompleteRoute.Nodes.Count > 0 AndAlso LresRoutePart.Nodes.Count > 0 Then
                LresRoutePart.Nodes.RemoveAt(0)
            End If

            LresCompleteRoute.Nodes.AddRange(LresRoutePart.Nodes)

            If LresCompleteRoute.Nodes.Count = 0 Then Return Nothing

            ' The next leg starts where the accumulated route ends, so every leg depends on the
            ' previous one having succeeded.
            lobjCurrentStart = LresCompleteRoute.Nodes.Last

        Next

        Return LresCompleteRoute

    End Function

    ''' <summary>
    ''' Uses the same leg-by-leg scheme but has no approach transition and no fallback for an empty
    ''' taxiway list, which returns Nothing here.
    ''' </summary>
    Private Function BuildDepartureRoute_V2(start As BeyondATCTaxiGraph.TaxiNode, instruction As BeyondATCTaxiInstruction) As BeyondATCTaxiRoute

        If start Is Nothing Then Return Nothing
        If instruction Is Nothing Then Return Nothing
        If instruction.Taxiways Is Nothing OrElse instruction.Taxiways.Count = 0 Then Return Nothing
        ' ----------------------------------------------------------------
        ' 1. Vollständige Route planen
        ' ----------------------------------------------------------------
        Dim LresCompleteRoute As New BeyondATCTaxiRoute
        Dim lobjCurrentStart As BeyondATCTaxiGraph.TaxiNode = start

        '----------------------------------------------------------------
        ' 2. Von Taxiway zu Taxiway planen
        '----------------------------------------------------------------         
        For i = 0 To instruction.Taxiways.Count - 1

            Dim lstrCurrentTaxiway As String = instruction.Taxiways(i).Trim.ToUpper
            Dim lstrTargetTaxiway As String = Nothing
            Dim LresRoutePart As BeyondATCTaxiRoute = Nothing

            If i < instruction.Taxiways.Count - 1 Then

                lstrTargetTaxiway = instruction.Taxiways(i + 1).Trim.ToUpper
                LresRoutePart = _router.FindRouteUntilTaxiway(lobjCurrentStart, lstrTargetTaxiway, New List(Of String) From {lstrCurrentTaxiway, lstrTargetTaxiway})

            Else

                '----------------------------------------------------------------
                ' 3. Letzter Taxiway: bis zum Holding Point planen
                '----------------------------------------------------------------                
                Dim lobjHold As BeyondATCTaxiGraph.TaxiNode = Nothing

                lobjHold = _graph.FindHoldingPointNearRunway(instruction.HoldingPoint, instruction.Runway)
                ' When no holding point matches the name and runway, this falls back to the
                ' nearest holding point from the current node on the last taxiway. The route
                ' aborts only when both lookups fail.
                If lobjHold Is Nothing Then lobjHold = _graph.FindNearestHoldingPoint(lobjCurrentStart, lstrCurrentTaxiway)
                If lobjHold Is Nothing Then Return Nothing
                LresRoutePart = _router.FindRoute(lobjCurrentStart, lobjHold, New List(Of String) From {lstrCurrentTaxiway})
            End If

            If LresRoutePart Is Nothing OrElse LresRoutePart.Nodes.Count = 0 Then
                Return Nothing
            End If

            ' 4. Doppelte Verbindungsknoten zwischen Teilrouten vermeiden
            If LresCompleteRoute.Nodes.Count > 0 AndAlso LresRoutePart.Nodes.Count > 0 Then
                LresRoutePart.Nodes.RemoveAt(0)
            End If

            LresCompleteRoute.Nodes.AddRange(LresRoutePart.Nodes)
            lobjCurrentStart = LresCompleteRoute.Nodes.Last

        Next

        Return LresCompleteRoute

    End Function

    ''' <summary>
    ''' The last leg always targets the nearest holding point on the last taxiway and ignores
    ''' HoldingPoint and Runway. Parts are joined through AddPart.
    ''' </summary>
    Private Function BuildDepartureRoute_V1(start As BeyondATCTaxiGraph.TaxiNode, instruction As BeyondATCTaxiInstruction) As BeyondATCTaxiRoute

        If start Is Nothing Then Return Nothing
        If instruction.Taxiways Is Nothing OrElse instruction.Taxiways.Count = 0 Then Return Nothing
        Dim LresCompleteRoute As New BeyondATCTaxiRoute
        Dim lobjCurrentStart As BeyondATCTaxiGraph.TaxiNode = start

        For i = 0 To instruction.Taxiways.Count - 1

            Dim lstrCurrentTaxiway As String = instruction.Taxiways(i).Trim.ToUpper
            Dim LresRoutePart As BeyondATCTaxiRoute = Nothing

            If i < instruction.Taxiways.Count - 1 Then

                Dim lstrTargetTaxiway As String = instruction.Taxiways(i + 1).Trim.ToUpper

                '----------------------------------------------------------------
                ' 3. Von Taxiway zu Taxiway planen
                '----------------------------------------------------------------                 
                LresRoutePart = _router.FindRouteUntilTaxiway(lobjCurrentStart, lstrTargetTaxiway, New List(Of String) From {lstrCurrentTaxiway, lstrTargetTaxiway})

            Else

                '----------------------------------------------------------------
                ' 4. Letzter Taxiway: bis zum nächsten Holding Point planen
                '----------------------------------------------------------------                
                Dim lobjHold = _graph.FindNearestHoldingPoint(lobjCurrentStart, lstrCurrentTaxiway)
                If lobjHold Is Nothing Then Return Nothing
                LresRoutePart = _router.FindRoute(lobjCurrentStart, lobjHold, New List(Of String) From {lstrCurrentTaxiway})

            End If

            If LresRoutePart Is Nothing OrElse LresRoutePart.Nodes.Count = 0 Then Return Nothing

            AddPart(LresCompleteRoute, LresRoutePart)
            lobjCurrentStart = LresCompleteRoute.Nodes.Last

        Next

        Return LresCompleteRoute

    End Function

    ''' <summary>
    ''' Arrival routes need both taxiway names and a target stand, otherwise they return Nothing.
    ''' The legs before the last work as in departure planning.
    ''' </summary>
    Private Function BuildArrivalRoute(start As BeyondATCTaxiGraph.TaxiNode, instruction As BeyondATCTaxiInstruction) As BeyondATCTaxiRoute

        If start Is Nothing Then Return Nothing
        If instruction.Taxiways Is Nothing OrElse instruction.Taxiways.Count = 0 Then Return Nothing
        If String.IsNullOrWhiteSpace(instruction.TargetStand) Then Return Nothing
        Dim LresCompleteRoute As New BeyondATCTaxiRoute
        Dim lobjCurrentStart As BeyondATCTaxiGraph.TaxiNode = start

        For i = 0 To instruction.Taxiways.Count - 1

            Dim lstrCurrentTaxiway As String = instruction.Taxiways(i).Trim.ToUpper
            Dim LresRoutePart As BeyondATCTaxiRoute = Nothing

            If i < instruction.Taxiways.Count - 1 Then

                Dim lstrTargetTaxiway As String = instruction.Taxiways(i + 1).Trim.ToUpper

                '----------------------------------------------------------------
                ' 3. Von Taxiway zu Taxiway planen
                '----------------------------------------------------------------                
                LresRoutePart = _router.FindRouteUntilTaxiway(lobjCurrentStart, lstrTargetTaxiway, New List(Of String) From {lstrCurrentTaxiway, lstrTargetTaxiway})

            Else

                '----------------------------------------------------------------
                ' 4. Letzter Taxiway: bis zum Taxipunkt am Gate planen
                '----------------------------------------------------------------
                Dim lobjCurrentGate = _graph.FindGate(instruction.TargetStand)

                If lobjCurrentGate Is Nothing Then
                    Return Nothing
                Else
                    ' The route ends at the taxi point nearest the gate node, not at the gate
                    ' itself, and is routed with only the last taxiway name.
                    Dim lobjGate = _graph.FindNearestTaxiPoint(lobjCurrentGate)
                    LresRoutePart = _router.FindRoute(lobjCurrentStart, lobjGate, New List(Of String) From {lstrCurrentTaxiway})
                End If

            End If

            If LresRoutePart Is Nothing OrElse LresRoutePart.Nodes.Count = 0 Then Return Nothing
            AddPart(LresCompleteRoute, LresRoutePart)
            lobjCurrentStart = LresCompleteRoute.Nodes.Last

        Next

        Return LresCompleteRoute

    End Function

    ''' <summary>
    ''' Removes the part's first node when the route already has nodes, because that node is the
    ''' junction the leg started from. The first part is kept whole, and the part's Nodes list is
    ''' changed before it is appended.
    ''' </summary>
    Private Sub AddPart(completeRoute As BeyondATCTaxiRoute,
                        routePart As BeyondATCTaxiRoute)

        If completeRoute.Nodes.Count > 0 AndAlso routePart.Nodes.Count > 0 Then

            routePart.Nodes.RemoveAt(0)

        End If

        completeRoute.Nodes.AddRange(routePart.Nodes)

    End Sub

End Class
