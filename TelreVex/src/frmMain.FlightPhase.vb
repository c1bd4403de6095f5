' Runs once per flight-logic pass: it refreshes the flight-data labels, works out which cabin
' announcement conditions hold, passes them to the cabin manager and checklist, and checks whether
' the prepare-for-takeoff announcement should start. UpdateCabinConditions writes the nine
' fbol*Condition fields, and EvaluatePhaseState, UpdateChecklist and the BackgroundWorker triggers
' read them, so the conditions must be computed before those consumers run. Each label updater
' keeps the last text it showed in an fstrLast* field and touches the control only when the
' formatted text changes. The takeoff announcement uses the Playing and Played flags so only one
' playback is started.
Imports System.Net.Sockets
Imports Fleck
Imports SharpDX.DirectInput
Imports System.Runtime.Intrinsics.X86
Imports Websocket.Client
Imports System.IO.Ports
Imports System.Media
Imports System.Linq.Expressions
Imports System.Security.AccessControl
Imports System.Security.Policy
Imports System.Text.Json.Serialization
Imports Microsoft.Extensions.Configuration
Imports System.Globalization.CultureInfo
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.StartPanel
Imports System.Reflection.Emit
Imports System.Security.Cryptography
Imports System.Transactions
Imports QRCoder

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Cabin"
    ''' <summary>
    ''' Order matters: display updates come first because UpdateGroundAndRadioAltitude sets
    ''' fsngRadioAltitude, which UpdateCabinConditions reads for the final-approach check; the cabin
    ''' conditions then feed the cabin manager and checklist in the same pass.
    ''' </summary>
    Private Sub EvaluateFlightPhaseAndChecklist()
        Try
            ' UpdateCabinConditions and the ground-status code read the provider without their own
            ' null check in places, so this guard ends the whole pass when no provider is
            ' attached.
            If fobjAircraftProvider Is Nothing Then Exit Sub

            ' A missing web server, aircraft or phase becomes an empty string, which
            ' UpdateCabinConditions handles in the same Case as DEPARTURE.
            Dim lstrAircraftPhase = If(myWebServer?.Aircraft?.Phase, "")

            ' This diagnostic line is written only while on the ground with the descent flag set,
            ' and then on every pass for as long as both hold.
            If fobjAircraftProvider.OnGround AndAlso fbolDescentFlag Then
                WriteLog("[CABIN PHASE CHECK] " &
                "AircraftPhase=" & lstrAircraftPhase & " | " &
                "OnGround=" & fobjAircraftProvider.OnGround & " | " &
                "DescentFlag=" & fbolDescentFlag & " | " &
                "Engine1=" & fobjAircraftProvider.Engine1Running & " | " &
                "Engine2=" & fobjAircraftProvider.Engine2Running)
            End If

            ' --- Flightdata ---
            fenuCurrentTurbulenceLevel = TurbulenceDetector.CurrentLevel

            ' --- Display Logic ---
            MeasureFlightLogicPart("VerticalSpeedAndTurbulence", Sub() UpdateVerticalSpeedAndTurbulence())
            MeasureFlightLogicPart("GroundAndRadioAltitude", Sub() UpdateGroundAndRadioAltitude())
            ' UpdateCruiseAltitudeDisplay and UpdateTargetAltitudeDisplay both write
            ' lblTargetAltitude, each only when its own cached text changes, so the label shows
            ' whichever of the two values changed most recently.
            MeasureFlightLogicPart("CruiseAltitudeDisplay", Sub() UpdateCruiseAltitudeDisplay())
            MeasureFlightLogicPart("NavLightsDisplay", Sub() UpdateNavLightsDisplay())
            MeasureFlightLogicPart("AltitudeDisplay", Sub() UpdateAltitudeDisplay())
            MeasureFlightLogicPart("TargetAltitudeDisplay", Sub() UpdateTargetAltitudeDisplay())
            MeasureFlightLogicPart("FlapsDisplay", Sub() UpdateFlapsDisplay())
            MeasureFlightLogicPart("AircraftDisplay", Sub() UpdateAircraftDisplay())
            MeasureFlightLogicPart("GroundStatusDisplay", Sub() UpdateGroundStatusDisplay())
            MeasureFlightLogicPart("LocalTimeAndArrival", Sub() UpdateLocalTimeAndArrival())

            ' --- Cabin Conditions ---
            MeasureFlightLogicPart("CabinConditions", Sub() UpdateCabinConditions(lstrAircraftPhase))

            ' Logs the conditions only near cruise level, from 1500 ft below to 500 ft above: with
            ' a cruise altitude of 35000 it logs between 33500 and 35500.
            If fsngAltitude >= CSng(Plan.CruiseAltitude) - 1500 AndAlso fsngAltitude <= CSng(Plan.CruiseAltitude) + 500 Then
                WriteLog("[CABIN CONDITIONS] " &
                     $"Welcome={fbolWelcomeCondition} | " &
                     $"Safety={fbolSafetyCondition} | " &
                     $"CrewClimb={fbolCrewClimbCondition} | " &
                     $"Climb={fbolClimbCondition} | " &
                     $"Cruise={fbolCruiseCondition} | " &
                     $"Descent={fbolDescentCondition} | " &
                     $"Final={fbolFinalCondition} | " &
                     $"Altitude={fsngAltitude:F0} | " &
                     $"CruiseAltitude={Plan.CruiseAltitude}")
            End If

            ' --- Cabin Phase Evaluation & Script Start ---
            MeasureFlightLogicPart("EvaluatePhaseState", Sub() myCabinManager.EvaluatePhaseState(fbolWelcomeCondition, fbolSafetyCondition, fbolCrewClimbCondition, fbolClimbCondition, fbolCruiseCondition, fbolDescentCondition, fbolFinalCondition, fbolTaxiLandingCondition, fbolDoorsOpenCondition))
            ' The checklist gets the same nine flags the cabin manager just received, plus the
            ' pushback data, all computed earlier in this pass.
            MeasureFlightLogicPart("UpdateChecklist", Sub() UpdateChecklist(pushBackDataStruct, fbolWelcomeCondition, fbolSafetyCondition, fbolCrewClimbCondition, fbolClimbCondition, fbolCruiseCondition, fbolDescentCondition, fbolFinalCondition, fbolTaxiLandingCondition, fbolDoorsOpenCondition))

            ' The takeoff check does not depend on the cabin flags; it reads the pushback data and
            ' runway distance directly.
            MeasureFlightLogicPart("PrepareTakeoff", Sub() CheckPrepareTakeoffAnnouncement())

        Catch ex As Exception
            ' An exception that reaches this point skips the remaining steps for this pass only;
            ' ex.ToString records the stack trace as well as the message.
            WriteLog("[FLIGHT LOGIC ERROR] " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Starts the prepare-for-takeoff announcement once, when the aircraft is on the ground within
    ''' 450 m of the departure runway. For example, 600 m exits and waits for a later pass, while
    ''' 420 m triggers playback.
    ''' </summary>
    Private Sub CheckPrepareTakeoffAnnouncement()
        Try
            ' Exits while a playback is queued or running and after one has finished, so repeated
            ' passes within range start at most one announcement.
            If fbolPrepareTakeoffPlayed OrElse fbolPrepareTakeoffPlaying Then Exit Sub
            ' OnGround in the pushback structure is numeric, so only the exact value 1 counts as
            ' on the ground.
            If pushBackDataStruct.OnGround <> 1 Then Exit Sub

            Dim lnmDistance = Flow.DepartureRunwayDistance
            ' Double.MaxValue marks that no departure runway distance is available, so nothing is
            ' triggered.
            If lnmDistance = Double.MaxValue Then Exit Sub

            Dim lnmThresholdMeters As Double = 450
            ' The distance is compared in metres, matching the unit in the log text below.
            If lnmDistance > lnmThresholdMeters Then Exit Sub

            WriteLog("[PREP TAKEOFF] " & $"Trigger | " & $"Distance={lnmDistance:F0} m | " & $"OnGround={pushBackDataStruct.OnGround}")
            ' Playing is set on this thread before the task is queued, so the next pass exits at
            ' the guard above even if the background task has not started yet.
            fbolPrepareTakeoffPlaying = True

            ' PlayPrepareTakeoffAsync sets Played after playback and clears Playing on every path.
            Task.Run(Function() (New PrepareTakeoffAnnouncement With {.RunwayDistance = lnmDistance, .Owner = Me}).PlayPrepareTakeoffAsync())

        Catch ex As Exception
            ' Only errors raised before the task is queued land here; the announcement runs on a
            ' thread-pool task that is not awaited, and only the message text is logged.
            WriteLog("Prepare for Takeoff trigger error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same trigger as CheckPrepareTakeoffAnnouncement, but it also needs the taxi lights off and
    ''' writes a state line on every call, before the Try. Here the lambda clears Playing itself
    ''' once the awaited playback returns.
    ''' </summary>
    Private Sub CheckPrepareTakeoffAnnouncement_V2()
        WriteLog("[PREP TAKEOFF CHECK] " &
             $"OnGround={pushBackDataStruct.OnGround} | " &
             $"TaxiLight={fbolTaxiLights} | " &
             $"Distance={Flow.DepartureRunwayDistance:F0} | " &
             $"Played={fbolPrepareTakeoffPlayed} | " &
             $"Playing={fbolPrepareTakeoffPlaying}")

        Try
            If fbolPrepareTakeoffPlayed OrElse fbolPrepareTakeoffPlaying Then Exit Sub
            If pushBackDataStruct.OnGround <> 1 Then Exit Sub
            ' With taxi lights on, the announcement is held back even inside the 450 m range.
            If fbolTaxiLights = True Then Exit Sub

            Dim lnmDistance = Flow.DepartureRunwayDistance
            ' This branch logs on every pass while no runway distance is available.
            If lnmDistance = Double.MaxValue Then
                WriteLog("[PREP TAKEOFF] Keine gültige Runway-Distanz.")
                Exit Sub
            End If

            ' Logged before the threshold test, so every pass on the ground with taxi lights off
            ' writes a distance line, in range or not.
            WriteLog($"[PREP TAKEOFF] Distance={lnmDistance:F0} m | " &
             $"OnGround={pushBackDataStruct.OnGround} | " &
             $"TaxiLight={fbolTaxiLights} | " &
             $"Played={fbolPrepareTakeoffPlayed} | " &
             $"Playing={fbolPrepareTakeoffPlaying}")

            Dim lnmThresholdMeters As Double = 450
            If lnmDistance > lnmThresholdMeters Then Exit Sub

            fbolPrepareTakeoffPlaying = True

            ' The async lambda awaits the playback and then resets Playing on the pool thread;
            ' this method does not set Played itself.
            Task.Run(Async Function()
                         Await (New PrepareTakeoffAnnouncement With {.RunwayDistance = lnmDistance, .Owner = Me}).PlayPrepareTakeoffAsync()
                         fbolPrepareTakeoffPlaying = False
                     End Function)

        Catch ex As Exception
            WriteLog("Prepare for Takeoff trigger error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same guards and threshold as CheckPrepareTakeoffAnnouncement_V2, without the unconditional
    ''' state log at entry.
    ''' </summary>
    Private Sub CheckPrepareTakeoffAnnouncement_V1()
        Try
            If fbolPrepareTakeoffPlayed OrElse fbolPrepareTakeoffPlaying Then Exit Sub
            If pushBackDataStruct.OnGround <> 1 Then Exit Sub
            If fbolTaxiLights = True Then Exit Sub

            Dim lnmDistance = Flow.DepartureRunwayDistance

            If lnmDistance = Double.MaxValue Then
                WriteLog("[PREP TAKEOFF] Keine gültige Runway-Distanz.")
                Exit Sub
            End If

            WriteLog($"[PREP TAKEOFF] Distance={lnmDistance:F0} m | " &
             $"OnGround={pushBackDataStruct.OnGround} | " &
             $"TaxiLight={fbolTaxiLights} | " &
             $"Played={fbolPrepareTakeoffPlayed} | " &
             $"Playing={fbolPrepareTakeoffPlaying}")

            Dim lnmThresholdMeters As Double = 450

            If lnmDistance > lnmThresholdMeters Then Exit Sub

            fbolPrepareTakeoffPlaying = True

            Task.Run(Async Function()
                         Await (New PrepareTakeoffAnnouncement With {.RunwayDistance = lnmDistance, .Owner = Me}).PlayPrepareTakeoffAsync()
                         fbolPrepareTakeoffPlaying = False
                     End Function)

        Catch ex As Exception
            WriteLog("Prepare for Takeoff trigger error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence as EvaluateFlightPhaseAndChecklist, without the timing wrappers, the extra
    ''' logging or the takeoff check, and with each announcement started directly on its own
    ''' BackgroundWorker.
    ''' </summary>
    Private Sub EvaluateFlightPhaseAndChecklist_V1()
        Try
            Dim lstrAircraftPhase = myWebServer?.Aircraft?.Phase
            If lstrAircraftPhase Is Nothing Then lstrAircraftPhase = ""


            '--- Flightdata ---
            fenuCurrentTurbulenceLevel = TurbulenceDetector.CurrentLevel

            ' --- Display Logic ---
            UpdateVerticalSpeedAndTurbulence()
            UpdateGroundAndRadioAltitude()
            UpdateCruiseAltitudeDisplay()
            UpdateNavLightsDisplay()
            UpdateAltitudeDisplay()
            UpdateTargetAltitudeDisplay()
            UpdateFlapsDisplay()
            UpdateAircraftDisplay()
            UpdateGroundStatusDisplay()
            UpdateLocalTimeAndArrival()

            ' --- Cabin Conditions ---
            UpdateCabinConditions(lstrAircraftPhase)

            ' --- Cabin Phase Evaluation ---
            myCabinManager.EvaluatePhaseState(fbolWelcomeCondition, fbolSafetyCondition, fbolCrewClimbCondition, fbolClimbCondition, fbolCruiseCondition, fbolDescentCondition, fbolFinalCondition, fbolTaxiLandingCondition, fbolDoorsOpenCondition)

            ' --- Script Trigger ---
            If fbolWelcomeCondition AndAlso Not fbolScript_Welcome AndAlso Not bgWorker_Welcome.IsBusy Then
                ' Each worker starts only when its condition holds, its fbolScript_ flag is not
                ' yet set and it is not busy. The IsBusy test matters because RunWorkerAsync
                ' throws InvalidOperationException on a worker that is still running.
                bgWorker_Welcome.RunWorkerAsync()
            End If

            If fbolSafetyCondition AndAlso Not fbolScript_SafetyBriefing AndAlso Not bgWorker_SafetyBriefing.IsBusy Then
                bgWorker_SafetyBriefing.RunWorkerAsync()
            End If

            If fbolCrewClimbCondition AndAlso Not fbolScript_CrewClimb AndAlso Not bgWorker_CrewClimb.IsBusy Then
                bgWorker_CrewClimb.RunWorkerAsync()
            End If

            If fbolClimbCondition AndAlso Not fbolScript_Climb AndAlso Not bgWorker_Climb.IsBusy Then
                bgWorker_Climb.RunWorkerAsync()
            End If

            If fbolCruiseCondition AndAlso Not fbolScript_Cruise AndAlso Not bgWorker_Cruise.IsBusy Then
                bgWorker_Cruise.RunWorkerAsync()
            End If

            If fbolDescentCondition AndAlso Not fbolScript_Descent AndAlso Not bgWorker_Descent.IsBusy Then
                ' The descent worker receives an anonymous object carrying the target vertical
                ' speed and tolerance from the settings as its argument.
                bgWorker_Descent.RunWorkerAsync(New With {.Target = fdblSettings_VSpeed_Descent, .Tol = fdblSettings_VSpeed_DescentTolerance})
            End If

            If fbolFinalCondition AndAlso Not fbolScript_Final AndAlso Not bgWorker_Final.IsBusy Then
                ' The final worker receives only the target vertical speed, with no tolerance.
                bgWorker_Final.RunWorkerAsync(New With {.Target = fdblSettings_VSpeed_Final})
            End If

            If fbolTaxiLandingCondition AndAlso Not fbolScript_TaxiLanding AndAlso Not bgWorker_TaxiLanding.IsBusy Then
                bgWorker_TaxiLanding.RunWorkerAsync()
            End If

            If fbolDoorsOpenCondition AndAlso Not fbolScript_DoorsOpen AndAlso Not bgWorker_DoorsOpen.IsBusy Then
                bgWorker_DoorsOpen.RunWorkerAsync()
            End If

            ' --- Proceed to Update Checklist ---
            UpdateChecklist(pushBackDataStruct, fbolWelcomeCondition, fbolSafetyCondition, fbolCrewClimbCondition, fbolClimbCondition, fbolCruiseCondition, fbolDescentCondition, fbolFinalCondition, fbolTaxiLandingCondition, fbolDoorsOpenCondition)

        Catch ex As Exception
            WriteLog("[FLIGHT LOGIC ERROR] " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the vertical-speed label and starts or stops the turbulence worker. It acts on
    ''' turbulence only when the level or the on-ground state changes, so an unchanged state costs
    ''' nothing on later passes.
    ''' </summary>
    Private Sub UpdateVerticalSpeedAndTurbulence()
        ' Use the raw value from the flight data
        Dim currentVS = fdblVerticalSpeed.ToString("F0")
        ' Rounded text is compared, so a change from -512.4 to -511.9 gives "-512" both times and
        ' leaves the label untouched.
        If currentVS <> fstrLastVerticalSpeedTxt Then
            fstrLastVerticalSpeedTxt = currentVS
            lblVerticalSpeed.Text = currentVS
        End If

        ' Turbulence logic for label and background worker
        If fobjAircraftProvider Is Nothing Then Exit Sub

        ' Check if the aircraft is on the ground
        Dim onGround As Boolean = fobjAircraftProvider.OnGround

        ' Turbulence state from the latest source
        Dim currentTurbulence = fenuCurrentTurbulenceLevel

        ' Only act on state transitions
        If currentTurbulence <> fenuLastTurbulenceLevel OrElse onGround <> fbolLastTurbulenceOnGround Then
            ' The new state is stored before acting, so a failed start or cancel is not retried
            ' until the state changes again.
            fenuLastTurbulenceLevel = currentTurbulence
            fbolLastTurbulenceOnGround = onGround

            ' Start or stop the worker
            If Not onGround AndAlso currentTurbulence >= modFunction.TurbulenceLevel.Light Then
                If Not bgWorker_Turbulence.IsBusy Then
                    bgWorker_Turbulence.RunWorkerAsync()
                End If
            Else
                ' CancelAsync throws InvalidOperationException when WorkerSupportsCancellation is
                ' False, so cancellation is only requested when the worker allows it. Touching
                ' down with Light turbulence changes onGround and reaches this branch.
                If bgWorker_Turbulence.IsBusy AndAlso bgWorker_Turbulence.WorkerSupportsCancellation Then
                    bgWorker_Turbulence.CancelAsync()
                End If
            End If

            ' Update the label text and color
            lblTurbulence.Text = currentTurbulence.ToString()

            ' Light is yellow, Moderate orange and Severe red; every other level, including none,
            ' falls to green.
            Select Case currentTurbulence
                Case modFunction.TurbulenceLevel.Light
                    lblTurbulence.ForeColor = Color.Yellow
                Case modFunction.TurbulenceLevel.Moderate
                    lblTurbulence.ForeColor = Color.Orange
                Case modFunction.TurbulenceLevel.Severe
                    lblTurbulence.ForeColor = Color.Red
                Case Else
                    lblTurbulence.ForeColor = Color.Green
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Clamps AGL at zero, so -3.2 becomes 0 and shows "0". UpdateCabinConditions reads the clamped
    ''' fsngRadioAltitude for the final-approach test.
    ''' </summary>
    Private Sub UpdateGroundAndRadioAltitude()
        fsngRadioAltitude = Math.Max(0, fsngAltitudeAGL)

        Dim str = fsngRadioAltitude.ToString("F0")

        If str <> fstrLastRadioAltitudeTxt Then
            fstrLastRadioAltitudeTxt = str
            lblRadioAltitude.Text = str

        End If

    End Sub

    ''' <summary>
    ''' Formats the cruise altitude with no decimals and writes lblTargetAltitude only when that
    ''' text differs from the last cruise value shown.
    ''' </summary>
    Private Sub UpdateCruiseAltitudeDisplay()
        Dim currentCruise = fdblCruiseAltitude.ToString("F0")
        If currentCruise <> fstrLastCruiseAltitudeTxt Then
                fstrLastCruiseAltitudeTxt = currentCruise
                lblTargetAltitude.Text = currentCruise
            End If
    End Sub

    Private Sub UpdateNavLightsDisplay()
        ' The cache is a nullable Boolean, so Nothing forces the first draw whatever the light
        ' state is.
        If fbolLastNavLights Is Nothing OrElse fbolLastNavLights.Value <> fbolNavLights Then
            fbolLastNavLights = fbolNavLights
            If fbolNavLights Then
                lblNAVLights.Text = "ON"
                lblNAVLights.ForeColor = Color.Green
            Else
                lblNAVLights.Text = "OFF"
                lblNAVLights.ForeColor = Color.Red
            End If
        End If
    End Sub

    Private Sub UpdateAltitudeDisplay()
        If myWebServer IsNot Nothing AndAlso myWebServer.Aircraft IsNot Nothing Then
            ' The web server's aircraft object gets the altitudes on every pass, even when the
            ' label does not change.
            myWebServer.Aircraft.Altitude = fsngAltitude
            myWebServer.Aircraft.AltitudeAGL = fsngAltitudeAGL
        End If
        Dim currentAlt = fsngAltitude.ToString("F0")
        If currentAlt <> fstrLastAltitudeText Then
            fstrLastAltitudeText = currentAlt
            lblAltitude.Text = currentAlt
        End If
    End Sub

    Private Sub UpdateTargetAltitudeDisplay()
        ' Convert to string only once and check before updating UI
        Dim strTargetAltitude = fsngTargetAltitude.ToString("F0")
        ' The comparison uses the last target text, kept apart from the cruise text that also
        ' writes this label.
        If strTargetAltitude <> fstrLastTargetAltitudeText Then
            fstrLastTargetAltitudeText = strTargetAltitude
            lblTargetAltitude.Text = strTargetAltitude
        End If
    End Sub

    Private Sub UpdateFlapsDisplay()
        ' Flap position is already a string, so it is compared and shown as is.
        If fstrFlapsPosition <> fstrLastFlapsText Then
            fstrLastFlapsText = fstrFlapsPosition
            lblFlapsPosition.Text = fstrFlapsPosition
        End If
    End Sub


    Private Sub UpdateAircraftDisplay()
        ' Labels are updated only while the connection is open and SimConnect is flagged;
        ' otherwise they keep their last text.
        If fbolConnectionOpen AndAlso gbolSimConnect Then
            ' A change in either the aircraft name or the simulator version rewrites both labels
            ' and the status colour.
            If gstrAircraftName <> fstrLastDisplayedAircraft OrElse fstrMsfsVersion <> fstrLastDisplayedSimVersion Then
                fstrLastDisplayedAircraft = gstrAircraftName
                fstrLastDisplayedSimVersion = fstrMsfsVersion

                lblStatus_FlightSim.Text = "Connected to Flight Simulator " & fstrMsfsVersion
                lblStatus_FlightSim.ForeColor = Color.DarkGreen
                lblAircraft_Flightsim.Text = gstrAircraftName
            End If
        End If
        End Sub

    ''' <summary>
    ''' Reads on-ground, parking brake and ground speed from the provider and updates each label
    ''' only when its formatted text changes.
    ''' </summary>
    Private Sub UpdateGroundStatusDisplay()
        If fobjAircraftProvider Is Nothing Then Exit Sub

        ' Check if the aircraft is on the ground
        Dim onGround As Boolean = fobjAircraftProvider.OnGround
        Dim parkingBrake As Boolean = fobjAircraftProvider.ParkingBrake
        Dim groundSpeed As Single = fobjAircraftProvider.GroundSpeed

        ' --- Ground Status ---
        Dim groundStatusText As String = If(onGround, "YES", "NO")
        If groundStatusText <> fstrLastOnGroundText Then
            fstrLastOnGroundText = groundStatusText
            lblOnGround.Text = groundStatusText
        End If

        ' --- Parking Brake ---
        Dim parkingBrakeText As String = If(parkingBrake, "ON", "OFF")
        If parkingBrakeText <> fstrLastParkingBrakeText Then
            fstrLastParkingBrakeText = parkingBrakeText
            lblParkingBrakes.Text = parkingBrakeText
            ' A set parking brake is shown in red and a released one in black, and the colour
            ' changes together with the text.
            lblParkingBrakes.ForeColor = If(parkingBrake, Color.Red, Color.Black)
        End If

        ' --- Ground Speed ---
        Dim groundSpeedText As String = groundSpeed.ToString("F0")
        If groundSpeedText <> fstrLastGroundSpeedText Then
            fstrLastGroundSpeedText = groundSpeedText
            lblGroundSpeed.Text = groundSpeedText
        End If

        ' --- Pushback Status ---
        Dim pushbackStatusText As String = If(fbolPushbackActive, "YES", "NO")
        If pushbackStatusText <> fstrLastPushbackText Then
            fstrLastPushbackText = pushbackStatusText
            lblPushbackStatus.Text = pushbackStatusText
        End If


    End Sub

    ''' <summary>
    ''' Same label logic as UpdateGroundStatusDisplay, but it reads the form's own fields instead of
    ''' the aircraft provider, so it needs no provider check.
    ''' </summary>
    Private Sub UpdateGroundStatusDisplay_V1()
        ' --- Ground Status ---
        Dim groundStatusText As String = If(fbolOnGround, "YES", "NO")
        If groundStatusText <> fstrLastOnGroundText Then
            fstrLastOnGroundText = groundStatusText
            lblOnGround.Text = groundStatusText
        End If

        ' --- Parking Brake ---
        Dim parkingBrakeText As String = If(fbolParkingBreaks, "ON", "OFF")
        If parkingBrakeText <> fstrLastParkingBrakeText Then
            fstrLastParkingBrakeText = parkingBrakeText
            lblParkingBrakes.Text = parkingBrakeText
            lblParkingBrakes.ForeColor = If(fbolParkingBreaks, Color.Red, Color.Black)
        End If

        ' --- Ground Speed ---
        Dim groundSpeedText As String = fsngGroundSpeed.ToString("F0")
        If groundSpeedText <> fstrLastGroundSpeedText Then
            fstrLastGroundSpeedText = groundSpeedText
            lblGroundSpeed.Text = groundSpeedText
        End If

        ' --- Pushback Status ---
        Dim pushbackStatusText As String = If(fbolPushbackActive, "YES", "NO")
        If pushbackStatusText <> fstrLastPushbackText Then
            fstrLastPushbackText = pushbackStatusText
            lblPushbackStatus.Text = pushbackStatusText
        End If
    End Sub


    ''' <summary>
    ''' The change flag is cleared as soon as it is seen, so the arrival time is pushed once per
    ''' change and not on every pass.
    ''' </summary>
    Private Sub UpdateLocalTimeAndArrival()
        If fbolLocalTimeChanged Then
            fbolLocalTimeChanged = False

            If gdatArrivalTime >= Date.MinValue AndAlso gdatArrivalTime <= Date.MaxValue Then
                ' HH:mm gives a 24-hour time such as 14:05, stored in the plan before
                ' Set_Simbrief_FlightPlan_ArrivalTime is called.
                Plan.ArrivalTime = gdatArrivalTime.ToString("HH:mm")
                Set_Simbrief_FlightPlan_ArrivalTime()
                Dim tsFlight = TimeSpan.FromSeconds(gdblFlightTime)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works out the nine cabin conditions for this pass: it reads the provider, derives altitude
    ''' bands from the planned cruise altitude, resets every flag, and sets only the flags of the
    ''' reported phase. The provider is used without a null check, so it relies on the caller's
    ''' guard.
    ''' </summary>
    Private Sub UpdateCabinConditions(lstrAircraftPhase As String)
        ' --- 1. Retrieve raw data from Provider ---
        Dim aircraftSeatbeltsign As Boolean = fobjAircraftProvider.SeatbeltSign
        Dim aircraftSmokingSign As Boolean = fobjAircraftProvider.SmokingSign

        Dim aircraftNavLights As Boolean = fobjAircraftProvider.NavLights
        Dim aircraftParkingBrake As Boolean = fobjAircraftProvider.ParkingBrake
        Dim aircraftOnGround As Boolean = fobjAircraftProvider.OnGround
        Dim aircraftGroundSpeed As Single = fobjAircraftProvider.GroundSpeed
        Dim aircraftEngine1Running As Boolean = fobjAircraftProvider.Engine1Running
        Dim aircraftEngine2Running As Boolean = fobjAircraftProvider.Engine2Running

        ' Door state is worked out from the provider values on every pass; the flaps argument is
        ' True only when the position string is exactly "UP".
        Dim doorState = myCabinManager.EvaluateDoorState(aircraftParkingBrake, aircraftNavLights, aircraftSmokingSign, fbolPushbackActive, fstrFlapsPosition = "UP", aircraftGroundSpeed, fbolDescentFlag)

        ' Falls back to 10000 when there is no plan or the cruise altitude is zero or negative.
        Dim lsngCruiseAltitude As Single = 10000.0F
        If Plan IsNot Nothing Then
            lsngCruiseAltitude = CSng(Plan.CruiseAltitude)
            If lsngCruiseAltitude <= 0 Then
                lsngCruiseAltitude = 10000
            End If
        End If

        ' With a cruise altitude of 35000, climb start is 34000 and pre-climb start is 31000. With
        ' 8000, both become 7000, so the crew-climb band (above 7000, below 7000) and the climb
        ' band (from 7000 to below 7000) are both empty.
        Dim lsngClimbStartAltitude As Single = Math.Max(5000, lsngCruiseAltitude - 1000)
        Dim lsngPreClimbStartAltitude As Single = Math.Max(7000, lsngCruiseAltitude - 4000)

        ' Counts as climbing only above +100 in the vertical-speed units the form stores; smaller
        ' positive values do not count.
        Dim VSPositive = fdblVerticalSpeed > 100


        ' --- 4. Split all phase logic for clarity and to prevent ghosting ---
        fbolWelcomeCondition = False
        ' Combined with the reset above, every flag not set by the matching Case stays False, so a
        ' phase change clears the previous phase's flags and an unknown phase string leaves all
        ' nine False.
        fbolSafetyCondition = False
        fbolCrewClimbCondition = False
        fbolClimbCondition = False
        fbolCruiseCondition = False
        fbolDescentCondition = False
        fbolFinalCondition = False
        fbolTaxiLandingCondition = False
        fbolDoorsOpenCondition = False

        ' Trimmed and upper-cased, so " departure" matches DEPARTURE; a Nothing phase is turned
        ' into "" here too.
        Select Case If(lstrAircraftPhase, "").Trim.ToUpperInvariant
            ' An empty phase is treated as DEPARTURE, so welcome and safety can fire before any
            ' phase has been reported.
            Case "DEPARTURE", ""
                ' Welcome needs the aircraft parked at the gate: brake set, nav lights or smoking
                ' sign on, no pushback, flaps up, fully stopped, doors closed and announcements
                ' enabled.
                fbolWelcomeCondition = aircraftParkingBrake AndAlso (aircraftNavLights OrElse aircraftSmokingSign) AndAlso
                                       Not fbolPushbackActive AndAlso
                                       fstrFlapsPosition = "UP" AndAlso
                                       aircraftGroundSpeed = 0 AndAlso
                                       Not fbolDescentFlag AndAlso
                                       doorState = CabinManager.DoorState.Closed AndAlso
                                       fbolCabinAnnouncementChecked

                ' Safety needs pushback under way on the ground with at least one engine running.
                fbolSafetyCondition = aircraftOnGround AndAlso
                                      fbolPushbackActive AndAlso
                                      (aircraftEngine1Running OrElse aircraftEngine2Running) AndAlso
                                      Not fbolDescentFlag AndAlso
                                      fbolCabinAnnouncementChecked
                ' --- Pushback start notification (robust, immediate log) ---
                If Not gbolPushbackStarted Then
                    ' One-shot log: gbolPushbackStarted stays True once set, and this test leaves
                    ' out the announcement setting, so pushback is logged even when cabin
                    ' announcements are off.
                    If aircraftOnGround AndAlso fbolPushbackActive AndAlso (aircraftEngine1Running OrElse aircraftEngine2Running) AndAlso Not fbolDescentFlag Then
                        gbolPushbackStarted = True
                        WriteLog("[GSX] Pushback started.")
                    End If
                End If
            Case "CLIMB"
                ' Crew climb covers the band above 7000 and below pre-climb start, with both
                ' engines running and more than 100 ground speed.
                fbolCrewClimbCondition = Not aircraftOnGround AndAlso
                                        VSPositive AndAlso
                                        fsngAltitude > 7000 AndAlso
                                        fsngAltitude < lsngPreClimbStartAltitude AndAlso
                                        aircraftEngine1Running AndAlso
                                        aircraftEngine2Running AndAlso
                                        aircraftGroundSpeed > 100 AndAlso
                                        Not fbolDescentFlag AndAlso
                                        fbolCabinAnnouncementChecked

                ' Climb covers pre-climb start up to, but not including, climb start; with cruise
                ' 35000, that is 31000 to below 34000.
                fbolClimbCondition = Not aircraftOnGround AndAlso
                                    VSPositive AndAlso
                                    fsngAltitude >= lsngPreClimbStartAltitude AndAlso
                                    fsngAltitude < lsngClimbStartAltitude AndAlso
                                    aircraftEngine1Running AndAlso
                                    aircraftEngine2Running AndAlso
                                    Not fbolDescentFlag AndAlso
                                    fbolCabinAnnouncementChecked

            Case "CRUISE"
                ' Cruise needs only altitude at or above climb start; in this method vertical
                ' speed is not checked.
                fbolCruiseCondition = Not aircraftOnGround AndAlso
                                      fsngAltitude >= lsngClimbStartAltitude AndAlso
                                      aircraftEngine1Running AndAlso
                                      aircraftEngine2Running AndAlso
                                      Not fbolDescentFlag AndAlso
                                      fbolCabinAnnouncementChecked

            Case "DESCENT"
                ' Descent needs only airborne, descent flag not yet set and announcements enabled,
                ' so while the phase stays DESCENT it holds until the descent flag is set.
                fbolDescentCondition = Not aircraftOnGround AndAlso
                                       Not fbolDescentFlag AndAlso
                                       fbolCabinAnnouncementChecked

            Case "ARRIVAL"
                ' ARRIVAL splits on OnGround: final approach while airborne, taxi-in and
                ' doors-open once on the ground.
                If Not aircraftOnGround Then
                    ' Flaps must read exactly "15" and radio altitude must be under 5000, which is
                    ' the clamped value from UpdateGroundAndRadioAltitude.
                    fbolFinalCondition = aircraftSeatbeltsign AndAlso
                                      fsngRadioAltitude < 5000 AndAlso
                                      fstrFlapsPosition = "15" AndAlso
                                      fbolDescentFlag AndAlso
                                      fbolCabinAnnouncementChecked
                Else
                    ' Taxi after landing needs the seatbelt sign on, flaps up and more than 5
                    ' ground speed.
                    fbolTaxiLandingCondition = aircraftSeatbeltsign AndAlso
                                               fstrFlapsPosition = "UP" AndAlso
                                               aircraftGroundSpeed > 5 AndAlso
                                               fbolDescentFlag AndAlso
                                               fbolCabinAnnouncementChecked

                    ' Doors open needs at least one engine off, the aircraft stopped with the
                    ' brake set, and the cabin manager reporting the doors open.
                    fbolDoorsOpenCondition = (Not aircraftEngine1Running OrElse Not aircraftEngine2Running) AndAlso
                                             fstrFlapsPosition = "UP" AndAlso
                                             aircraftGroundSpeed = 0 AndAlso
                                             aircraftParkingBrake AndAlso
                                             fbolDescentFlag AndAlso
                                             doorState = CabinManager.DoorState.Open AndAlso
                                             fbolCabinAnnouncementChecked
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Sets all nine conditions without any phase gating, using the form's own fields plus the
    ''' provider's seatbelt sign and the cabin manager's smoking state. Vertical-speed limits
    ''' separate cruise from descent, so several flags can be True on the same pass.
    ''' </summary>
    Private Sub UpdateCabinConditions_V2()
        ' --- 1. Retrieve raw data from Provider ---
        Dim aircraftSeatbeltsign As Boolean = fobjAircraftProvider.SeatbeltSign

        ' --- 2. Retrieve relevant data from selected Requester ---
        Dim requesterSmokingOn As Boolean = myCabinManager.cabinState.SmokingOn

        ' Door state here is fed from the form fields and the cabin manager's smoking flag, not
        ' from the provider.
        Dim doorState = myCabinManager.EvaluateDoorState(fbolParkingBreaks, fbolNavLights, requesterSmokingOn, fbolPushbackActive, fstrFlapsPosition = "UP", fsngGroundSpeed, fbolDescentFlag)

        Dim lsngCruiseAltitude As Single = CSng(Plan.CruiseAltitude)
        If lsngCruiseAltitude <= 0 Then
            lsngCruiseAltitude = 10000
        End If

        Dim lsngClimbStartAltitude As Single = Math.Max(5000, lsngCruiseAltitude - 1000)
        Dim lsngPreClimbStartAltitude As Single = Math.Max(7000, lsngCruiseAltitude - 4000)

        Dim VSPositive = fdblVerticalSpeed > 100
        ' Counts as descending only below -300; values from -300 to +100 count as neither climbing
        ' nor descending.
        Dim VSNegative = fdblVerticalSpeed < -300

        ' --- 4. Set Condition Conditions ---
        fbolWelcomeCondition = fbolParkingBreaks AndAlso
                               (fbolNavLights OrElse requesterSmokingOn) AndAlso
                               Not fbolPushbackActive AndAlso
                               fstrFlapsPosition = "UP" AndAlso
                               fsngGroundSpeed = 0 AndAlso
                               Not fbolDescentFlag AndAlso
                               doorState = CabinManager.DoorState.Closed AndAlso
                               fbolCabinAnnouncementChecked

        fbolSafetyCondition = fbolOnGround AndAlso
                              fbolPushbackActive AndAlso
                              (fbolEngine1On OrElse fbolEngine2On) AndAlso
                              Not fbolDescentFlag AndAlso
                              fbolCabinAnnouncementChecked

        fbolCrewClimbCondition = Not fbolOnGround AndAlso
                                 VSPositive AndAlso
                                 fsngAltitude > 7000 AndAlso
                                 fsngAltitude < lsngPreClimbStartAltitude AndAlso
                                 fbolEngine1On AndAlso
                                 fbolEngine2On AndAlso
                                 fsngGroundSpeed > 100 AndAlso
                                 Not fbolDescentFlag AndAlso
                                 fbolCabinAnnouncementChecked

        fbolClimbCondition = Not fbolOnGround AndAlso
                             VSPositive AndAlso
                             fsngAltitude >= lsngPreClimbStartAltitude AndAlso
                             fsngAltitude < lsngClimbStartAltitude AndAlso
                             fbolEngine1On AndAlso
                             fbolEngine2On AndAlso
                             Not fbolDescentFlag AndAlso
                             fbolCabinAnnouncementChecked

        ' Cruise is held off only while descending faster than 300, so level flight and climbs
        ' above climb start both count.
        fbolCruiseCondition = Not fbolOnGround AndAlso
                              Not VSNegative AndAlso
                              fsngAltitude >= lsngClimbStartAltitude AndAlso
                              fbolEngine1On AndAlso
                              fbolEngine2On AndAlso
                              Not fbolDescentFlag AndAlso
                              fbolCabinAnnouncementChecked

        ' Without phase gating, descent is identified by a vertical speed below -300 together with
        ' the seatbelt sign being on.
        fbolDescentCondition = Not fbolOnGround AndAlso
                               VSNegative AndAlso
                               aircraftSeatbeltsign AndAlso
                               Not fbolDescentFlag AndAlso
                               fbolCabinAnnouncementChecked

        fbolFinalCondition = Not fbolOnGround AndAlso
                             aircraftSeatbeltsign AndAlso
                             fsngRadioAltitude < 5000 AndAlso
                             fstrFlapsPosition = "15" AndAlso
                             fbolDescentFlag AndAlso
                             fbolCabinAnnouncementChecked

        fbolTaxiLandingCondition = fbolOnGround AndAlso
                                   aircraftSeatbeltsign AndAlso
                                   fstrFlapsPosition = "UP" AndAlso
                                   fsngGroundSpeed > 5 AndAlso
                                   fbolDescentFlag AndAlso
                                   fbolCabinAnnouncementChecked

        ' Same doors-open test as the ARRIVAL branch, plus an explicit on-ground check, since no
        ' phase gate is used here.
        fbolDoorsOpenCondition = fbolOnGround AndAlso
                                 (Not fbolEngine1On OrElse Not fbolEngine2On) AndAlso
                                 fstrFlapsPosition = "UP" AndAlso
                                 fsngGroundSpeed = 0 AndAlso
                                 fbolParkingBreaks AndAlso
                                 fbolDescentFlag AndAlso
                                 doorState = CabinManager.DoorState.Open AndAlso
                                 fbolCabinAnnouncementChecked
    End Sub
#End Region

End Class
