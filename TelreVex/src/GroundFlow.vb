''' <summary>
''' Picks the checklist row for the flight state and knows the distance from the aircraft to the
''' threshold of the departure runway (metres; Double.MaxValue when no runway is known). Rows follow
''' the checklist order: 0 Before Start, 1 Start, 2 After Start, 3 Taxi, 4 Before Takeoff,
''' 5 Takeoff, 6 After Takeoff, 7 Descent, 8 Landing, 9 After Landing, 10 Shutdown. Within one
''' flight (one session of the web server) the rows only go forward.
''' </summary>
Public Class GroundFlow

    Public Property DepartureRunwayDistance As Double = Double.MaxValue

    Private fstrFlightSessionId As String
    Private fintLastRow As Integer = -1

    ''' <summary>
    ''' Returns the row for the state, or -1 to keep the current selection.
    ''' </summary>
    Public Function Set_Checklist_ListIndex(pushBack As frmMain.PushbackData, web As WebServer, taxiLights As Boolean,
                                            welcome As Boolean, safety As Boolean, crewClimb As Boolean, climb As Boolean,
                                            cruise As Boolean, descent As Boolean, final As Boolean, taxiLanding As Boolean,
                                            doorsOpen As Boolean) As Integer
        DepartureRunwayDistance = GetDepartureRunwayDistance(web)
        If web?.FlightSessionId <> fstrFlightSessionId Then
            fstrFlightSessionId = web?.FlightSessionId
            fintLastRow = -1
        End If

        Dim lintRow = GetRow(pushBack, taxiLights, safety, crewClimb, climb, cruise, descent, final, taxiLanding, doorsOpen)
        If lintRow < fintLastRow Then Return -1
        fintLastRow = lintRow
        Return lintRow
    End Function

    Private Function GetRow(pushBack As frmMain.PushbackData, taxiLights As Boolean, safety As Boolean, crewClimb As Boolean,
                            climb As Boolean, cruise As Boolean, descent As Boolean, final As Boolean, taxiLanding As Boolean,
                            doorsOpen As Boolean) As Integer
        If doorsOpen Then Return 10
        If taxiLanding Then Return 9
        If final Then Return 8
        If descent Then Return 7
        If crewClimb OrElse climb OrElse cruise Then Return 6
        If pushBack.OnGround = 0 Then Return -1
        ' Faster than taxiing (taxi speeds end at 40 kt): the take-off roll.
        If pushBack.GroundSpeed > 40 Then Return 5
        If pushBack.GroundSpeed > 0 AndAlso taxiLights Then Return If(DepartureRunwayDistance <= 450, 4, 3)
        If safety Then Return 2
        Return -1
    End Function

    Private Function GetDepartureRunwayDistance(web As WebServer) As Double
        Dim lobjAirport = web?.CurrentAirport
        If lobjAirport?.Runways Is Nothing OrElse String.IsNullOrWhiteSpace(gstrDepartureRunway) Then Return Double.MaxValue

        For Each lobjRunway In lobjAirport.Runways
            Dim lstrIdents = lobjRunway.Name.Split("/"c)
            Dim lintEnd = Array.IndexOf(lstrIdents, gstrDepartureRunway.Trim().ToUpperInvariant())
            If lintEnd < 0 Then Continue For

            Dim lobjGeo As New BeyondATCGeoConverter(web.Aircraft.Latitude, web.Aircraft.Longitude)
            If lintEnd = 0 Then Return lobjGeo.Distance(web.Aircraft.Latitude, web.Aircraft.Longitude, lobjRunway.StartLat, lobjRunway.StartLon)
            Return lobjGeo.Distance(web.Aircraft.Latitude, web.Aircraft.Longitude, lobjRunway.EndLat, lobjRunway.EndLon)
        Next
        Return Double.MaxValue
    End Function

End Class
