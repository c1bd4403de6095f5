' Keeps cabin sign, door and flight phase state, and raises events only when a value really
' changes. StartGalbeRiaListener runs a background loop that polls an XML endpoint and works out
' the aircraft layout from which seatbelt element is present. The loop writes the sign states into
' cabinState and passes them through UpdateSeatbelt and UpdateSmoking. The loop and
' StopGalbeRiaListener share one CancellationTokenSource. Callers drive EvaluateDoorState and the
' phase methods with boolean inputs, and the phase methods all go through SetPhase. Events raised
' by the listener fire on thread-pool threads, not on the caller's thread.
Imports System.Net.Http
Imports System.Timers
Imports System.Xml
Imports TelreVex.modFunction

Public Class CabinManager

    Public Event SeatbeltChanged(value As Boolean)
    Public Event SmokingChanged(value As Boolean)
    Public Event PhaseChanged(oldPhase As FlightPhase, newPhase As FlightPhase)
    Public Event DoorStateChanged(newState As DoorState)

    Public Property SeatbeltOn As Boolean
    Public Property SmokingOn As Boolean
    Public Property CurrentDoorState As DoorState = DoorState.Unknown

    ' Internes Flugphasen-Statem
    Private _currentPhase As FlightPhase = FlightPhase.None

    ''' <summary>
    ''' PhaseChanged carries the previous phase. Setting the phase it already holds raises nothing.
    ''' </summary>
    Public Sub SetPhase(newPhase As FlightPhase)
        If newPhase <> _currentPhase Then
            Dim oldPhase = _currentPhase
            _currentPhase = newPhase
            RaiseEvent PhaseChanged(oldPhase, newPhase)
        End If
    End Sub

    ''' <summary>
    ''' No PhaseChanged is raised here. The next SetPhase with any phase other than None then fires
    ''' with oldPhase None.
    ''' </summary>
    Public Sub ResetForNewFlight()
        _currentPhase = FlightPhase.None
        modFunction.WriteLog("[CABIN] Phase reset for new flight.")
    End Sub

    ''' <summary>
    ''' SeatbeltOn starts as False, so a first call with False after construction raises no event.
    ''' </summary>
    Public Sub UpdateSeatbelt(value As Boolean)
        If SeatbeltOn <> value Then
            SeatbeltOn = value
            RaiseEvent SeatbeltChanged(value)
        End If
    End Sub

    Public Sub UpdateSmoking(value As Boolean)
        If SmokingOn <> value Then
            SmokingOn = value
            RaiseEvent SmokingChanged(value)
        End If
    End Sub

    ''' <summary>
    ''' StartGalbeRiaListener replaces this only when it is absent or already cancelled.
    ''' StopGalbeRiaListener cancels it but leaves it in place, so a later Start creates a fresh
    ''' source.
    ''' </summary>
    Private _cts As System.Threading.CancellationTokenSource

    ''' <summary>
    ''' Set to True after each reply that parses, and to False after a failed request or any other
    ''' error. An empty reply leaves it unchanged.
    ''' </summary>
    Private _galberiaAvailable As Boolean = False
    Public ReadOnly Property GalbeRiaAvailable As Boolean
        Get
            Return _galberiaAvailable
        End Get
    End Property

    ''' <summary>
    ''' This field only decides whether a change gets logged. CurrentDoorState is written on every
    ''' call.
    ''' </summary>
    Private _lastDoorState As DoorState = DoorState.Unknown

    ' Schnittstelle nach aussen (z.B. zum Simulator)
    Public cabinState As New CabinSignsState()

    ''' <summary>
    ''' The smokingOn parameter shadows the SmokingOn property, because VB names are
    ''' case-insensitive, so the caller's value is what counts here. Input combinations that match
    ''' neither branch give Unknown.
    ''' </summary>
    Public Function EvaluateDoorState(parkingBrake As Boolean, navLights As Boolean, smokingOn As Boolean, pushback As Boolean, flapsUp As Boolean, groundSpeed As Single, desentFlag As Boolean) As DoorState
        Dim result As DoorState = DoorState.Unknown

        ' Both branches need the parking brake, nav lights or smoking, flaps up and a ground speed
        ' of exactly 0. Closed needs pushback and desentFlag both False, and Open needs both True.
        ' For example, a ground speed of 0.1, or pushback True with desentFlag False, gives
        ' Unknown.
        If parkingBrake AndAlso (navLights OrElse smokingOn) AndAlso Not pushback AndAlso flapsUp AndAlso groundSpeed = 0 AndAlso Not desentFlag Then
            result = DoorState.Closed
        ElseIf parkingBrake AndAlso (navLights OrElse smokingOn) AndAlso pushback AndAlso flapsUp AndAlso groundSpeed = 0 AndAlso desentFlag Then
            result = DoorState.Open
        End If

        If result <> _lastDoorState Then
            modFunction.WriteLog(String.Format("DoorState changed → {0}", result))
            _lastDoorState = result
        End If

        CurrentDoorState = result
        Return result
    End Function

    ''' <summary>
    ''' The first True flag wins, in the order checked. Cruise is tested before Climb, so when both
    ''' are True the result is Cruise. If every flag is False, the phase stays as it is.
    ''' </summary>
    Public Sub EvaluatePhaseState(lbolWelcome As Boolean, lbolSafetyBriefing As Boolean, lbolCrewClimb As Boolean, lbolClimb As Boolean, lbolCruise As Boolean, lbolDescent As Boolean, lbolFinal As Boolean, lbolTaxiLanding As Boolean, lbolDoorsOpen As Boolean)
        If lbolWelcome Then
            SetPhase(FlightPhase.Welcome)
        ElseIf lbolSafetyBriefing Then
            SetPhase(FlightPhase.SafetyBriefing)
        ElseIf lbolCrewClimb Then
            SetPhase(FlightPhase.CrewClimb)
        ElseIf lbolCruise Then
            SetPhase(FlightPhase.Cruise)
        ElseIf lbolClimb Then
            SetPhase(FlightPhase.Climb)
        ElseIf lbolDescent Then
            SetPhase(FlightPhase.Descent)
        ElseIf lbolFinal Then
            SetPhase(FlightPhase.Final)
        ElseIf lbolTaxiLanding Then
            SetPhase(FlightPhase.TaxiLanding)
        ElseIf lbolDoorsOpen Then
            SetPhase(FlightPhase.DoorsOpen)
        End If
    End Sub

    ''' <summary>
    ''' This matches EvaluatePhaseState except that Climb is tested before Cruise, so when both are
    ''' True the result is Climb.
    ''' </summary>
    Public Sub EvaluatePhaseState_V1(lbolWelcome As Boolean, lbolSafetyBriefing As Boolean, lbolCrewClimb As Boolean, lbolClimb As Boolean, lbolCruise As Boolean, lbolDescent As Boolean, lbolFinal As Boolean, lbolTaxiLanding As Boolean, lbolDoorsOpen As Boolean)
        If lbolWelcome Then
            SetPhase(FlightPhase.Welcome)
        ElseIf lbolSafetyBriefing Then
            SetPhase(FlightPhase.SafetyBriefing)
        ElseIf lbolCrewClimb Then
            SetPhase(FlightPhase.CrewClimb)
        ElseIf lbolClimb Then
            SetPhase(FlightPhase.Climb)
        ElseIf lbolCruise Then
            SetPhase(FlightPhase.Cruise)
        ElseIf lbolDescent Then
            SetPhase(FlightPhase.Descent)
        ElseIf lbolFinal Then
            SetPhase(FlightPhase.Final)
        ElseIf lbolTaxiLanding Then
            SetPhase(FlightPhase.TaxiLanding)
        ElseIf lbolDoorsOpen Then
            SetPhase(FlightPhase.DoorsOpen)
        End If
    End Sub

    Public Enum DoorState
        Unknown = 0
        Open
        Closed
    End Enum

    Public Enum FlightPhase
        None = 0
        Welcome
        SafetyBriefing
        CrewClimb
        Climb
        Cruise
        Descent
        Final
        TaxiLanding
        DoorsOpen
    End Enum

    Public Enum GalbeRiaAircraftType
        Unknown = 0
        B737
        A320
    End Enum

    ' Interne GalbeRia-Client
    Private Shared ReadOnly _aircraftClient As New HttpClient With {.Timeout = TimeSpan.FromSeconds(10)}

    ''' <summary>
    ''' Cancel only signals the token. The loop ends at its next check or delay, or once the request
    ''' in flight returns.
    ''' </summary>
    Public Sub StopGalbeRiaListener()
        _cts?.Cancel()
    End Sub

    Private Async Function GalbeRiaListenerAsync(ct As Threading.CancellationToken) As Task
        ' The configured URL is used when present, and the local default otherwise. Either way the
        ' aircraft query string is appended.
        Dim AircraftURL As String = If(frmMain.Config?("GalbeRiaXmlUrl"), "http://127.0.0.1:8080/xml") & "?query=aircraft"
        ' This is local to one listener run, so a detected type persists across passes until the
        ' next Start. While it stays Unknown, detection is retried on every pass and both signs
        ' read as off.
        Dim activeAircraft As GalbeRiaAircraftType = GalbeRiaAircraftType.Unknown

        Do While Not ct.IsCancellationRequested
            ' Reset to 1000 ms at the start of each pass. The catch blocks raise it to 2000 or
            ' 5000 ms for that pass only.
            Dim interval As Integer = 1000
            Try
                ' The token is not passed here, so a running request is not cut short by
                ' StopGalbeRiaListener.
                Dim xmlStr As String = Await _aircraftClient.GetStringAsync(AircraftURL).ConfigureAwait(False)

                ' An empty reply leaves GalbeRiaAvailable as it was and skips the rest of this pass.
                If String.IsNullOrEmpty(xmlStr) Then
                    ' If cancellation happens during this delay, the exception is thrown inside
                    ' the Try and caught by the filtered handler below, which ends the loop.
                    Await Task.Delay(interval, ct).ConfigureAwait(False)
                    Continue Do
                End If

                Dim xmlDoc As New XmlDocument()
                ' Malformed XML throws here and lands in the general handler, which waits 5 s
                ' before the next pass.
                xmlDoc.LoadXml(xmlStr)

                ' 1) Flugzeugtyp automatisch erkennen
                If activeAircraft = GalbeRiaAircraftType.Unknown Then
                    ' seatbeltSign is checked first, so a document that contains both elements is
                    ' treated as B737.
                    If xmlDoc.SelectSingleNode("//seatbeltSign") IsNot Nothing Then
                        activeAircraft = GalbeRiaAircraftType.B737
                    ElseIf xmlDoc.SelectSingleNode("//seatbelts") IsNot Nothing Then
                        activeAircraft = GalbeRiaAircraftType.A320
                    End If
                End If

                ' 2) Seatbelt-Status abhängig vom Flugzeugmodell lesen
                Dim seatbeltNode As XmlNode = Nothing
                Select Case activeAircraft
                    Case GalbeRiaAircraftType.B737
                        seatbeltNode = xmlDoc.SelectSingleNode("//seatbeltSign")
                    Case GalbeRiaAircraftType.A320
                        seatbeltNode = xmlDoc.SelectSingleNode("//seatbelts")
                End Select
                ' Only an InnerText of "1" or "true" in any letter case counts as on. So "0",
                ' "on", empty text or a missing node all give off.
                Dim seatbeltActive As Boolean = seatbeltNode IsNot Nothing AndAlso
                                     (seatbeltNode.InnerText = "1" OrElse seatbeltNode.InnerText.ToLower() = "true")

                ' 3) Smoking/No Smoking Sign abhängig vom Flugzeugmodell lesen
                Dim smokingNode As XmlNode = Nothing
                Select Case activeAircraft
                    Case GalbeRiaAircraftType.B737
                        smokingNode = xmlDoc.SelectSingleNode("//noSmokingSign")
                    Case GalbeRiaAircraftType.A320
                        smokingNode = xmlDoc.SelectSingleNode("//nosmoking")
                End Select

                Dim smokingActive As Boolean = smokingNode IsNot Nothing AndAlso
                                      (smokingNode.InnerText = "1" OrElse smokingNode.InnerText.ToLower() = "true")

                ' 4) Status und cabinState aktualisieren
                _galberiaAvailable = True

                ' cabinState is overwritten on every successful pass, before any event is raised.
                cabinState.SeatbeltOn = seatbeltActive
                cabinState.SmokingOn = smokingActive

                ' Update der Signals mit Events feuern
                UpdateSeatbelt(seatbeltActive)
                UpdateSmoking(smokingActive)

            Catch httpEx As HttpRequestException
                ' GalbeRia offline etc.
                _galberiaAvailable = False
                ' GetStringAsync also throws this for a non-success HTTP status, so such replies
                ' take the 2 s interval.
                interval = 2000
            Catch ex As OperationCanceledException When ct.IsCancellationRequested
                Exit Do
            Catch ex As Exception
                Console.WriteLine("Fehler im Aircraft-Polling: " & ex.Message)
                _galberiaAvailable = False
                interval = 5000
            End Try

            ' This delay sits outside the Try. A cancellation here throws out of the loop, and the
            ' wrapper in StartGalbeRiaListener swallows it.
            Await Task.Delay(interval, ct).ConfigureAwait(False)
        Loop
    End Function

    Public Sub StartGalbeRiaListener()
        ' While a listener is running, a second call does nothing, so two loops never share one
        ' token source.
        If _cts Is Nothing OrElse _cts.IsCancellationRequested Then
            _cts = New System.Threading.CancellationTokenSource()
            System.Threading.Tasks.Task.Run(New System.Func(Of System.Threading.Tasks.Task)(Async Function()
                                                                                                Try
                                                                                                    ' OperationCanceledException is swallowed and other
                                                                                                    ' exceptions are logged, so the discarded Task.Run
                                                                                                    ' task never ends with an unhandled fault.
                                                                                                    Await Me.GalbeRiaListenerAsync(Me._cts.Token).ConfigureAwait(False)
                                                                                                Catch generatedExceptionName As System.OperationCanceledException
                                                                                                Catch ex As System.Exception
                                                                                                    TelreVex.modFunction.WriteLog("GalbeRiaListenerAsync Fehler: " & ex.Message)
                                                                                                End Try

                                                                                            End Function
            ))
        End If

    End Sub
End Class

''' <summary>
''' This is a plain holder of the last polled sign values. It raises no events, and the listener
''' overwrites it on every successful pass.
''' </summary>
Public Class CabinSignsState
    Public Property SeatbeltOn As Boolean
    Public Property SmokingOn As Boolean
End Class
