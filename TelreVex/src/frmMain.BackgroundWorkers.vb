' Runs the form's background work and UI glue: the script BackgroundWorkers, a telemetry polling
' loop, settings-save handlers, flight-plan label filling, a tower-frequency lookup and the cabin
' event handlers. OnPhaseChanged starts the worker for each new cabin phase if it is idle. Each
' script DoWork blocks on its async Set_Play_Script_* task, and the matching RunWorkerCompleted
' turns the outcome into an fbolScript_* flag plus a status and log message. The telemetry worker
' takes the newest snapshot under fobjTelemetryLock and hands it to ProcessTelemetry. Calls from
' worker or watcher threads reach controls through Invoke/BeginInvoke, and
' gbolIsProgrammaticChange marks selections that code makes.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports System.Text.Json
Imports System.Threading

Imports AutoUpdaterDotNET
Imports Microsoft.FlightSimulator.SimConnect
Imports Microsoft.VisualBasic.ApplicationServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Maps the Final worker's outcome to fbolScript_Final. Cancelled and Error are checked before
    ''' e.Result because reading Result on a cancelled or faulted RunWorkerCompletedEventArgs
    ''' throws. The altitude and vertical speed in the log are the values at the moment this handler
    ''' runs on the UI thread.
    ''' </summary>
    Private Sub bgWorker_Final_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bgWorker_Final.RunWorkerCompleted
        If e.Cancelled Then
            fbolScript_Final = False
            ToolStripStatusLabel.Text = "Final Script canceled."
            WriteLog("Final Script canceled.")
        ElseIf e.Error IsNot Nothing Then
            fbolScript_Final = False
            WriteLog("Final Script error: " & e.Error.Message)
            ToolStripStatusLabel.Text = "Final Error: " & e.Error.Message
        Else
            ' Only a boxed Boolean True counts as success; Nothing, False or any other type falls
            ' through to "not completed".
            If e.Result IsNot Nothing AndAlso TypeOf e.Result Is Boolean AndAlso CBool(e.Result) = True Then
                fbolScript_Final = True
                ToolStripStatusLabel.Text = "Final Script completed."
                WriteLog("Final Script completed at Altitude: " & fsngAltitude.ToString("F0") & " and VSpeed: " & fdblVerticalSpeed.ToString("F0"))
            Else
                fbolScript_Final = False
                ToolStripStatusLabel.Text = "Final Script was not completed."
                WriteLog("Final Script returned False.")
            End If
        End If
    End Sub



    ''' <summary>
    ''' Runs on a thread-pool thread and blocks it until the async TaxiLanding script finishes.
    ''' GetAwaiter().GetResult() rethrows the task's own exception instead of wrapping it in an
    ''' AggregateException, so e.Error holds the real exception.
    ''' </summary>
    Private Sub bgWorker_TaxiLanding_DoWork(sender As Object, e As DoWorkEventArgs) _
        Handles bgWorker_TaxiLanding.DoWork
        Dim worker As BackgroundWorker = CType(sender, BackgroundWorker)

        ' Cancellation is caught here and becomes e.Cancel. Any other exception is rethrown, so the
        ' completed handler reports it through e.Error.
        Try
            ' Hier rufen wir die Landung-Phase auf (deine eigentliche Logik)
            e.Result = Set_Play_Script_TaxiLanding(worker, e).GetAwaiter().GetResult()
        Catch ex As OperationCanceledException
            ' Wird geworfen, wenn NotifyCancel() aufgerufen wurde
            e.Cancel = True
            ' The completed handler never reads this value, because it checks e.Cancelled before
            ' touching e.Result.
            e.Result = False
        End Try
    End Sub


    ''' <summary>
    ''' Same three-way mapping as the Final handler. fbolScript_TaxiLanding becomes True only when
    ''' DoWork returned Boolean True without cancellation or error.
    ''' </summary>
    Private Sub bgWorker_TaxiLanding_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) _
        Handles bgWorker_TaxiLanding.RunWorkerCompleted
        If e.Cancelled Then
            fbolScript_TaxiLanding = False
            ToolStripStatusLabel.Text = "Taxi Landing Script canceled."
            WriteLog("Taxi Landing Script canceled.")
        ElseIf e.Error IsNot Nothing Then
            fbolScript_TaxiLanding = False
            WriteLog("Taxi Landing Script error: " & e.Error.Message)
            ToolStripStatusLabel.Text = "Taxi Landing Error: " & e.Error.Message
        Else
            If e.Result IsNot Nothing AndAlso TypeOf e.Result Is Boolean AndAlso CBool(e.Result) = True Then
                fbolScript_TaxiLanding = True
                ToolStripStatusLabel.Text = "Taxi Landing Script completed."
                WriteLog("Taxi Landing Script completed.")
            Else
                fbolScript_TaxiLanding = False
                ToolStripStatusLabel.Text = "Taxi Landing Script was not completed."
                WriteLog("Taxi Landing Script returned False.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Blocks the worker thread on the DoorsOpen script task. Any exception other than
    ''' OperationCanceledException leaves DoWork and is reported through e.Error.
    ''' </summary>
    Private Sub bgWorker_DoorsOpen_DoWork(sender As Object, e As DoWorkEventArgs) Handles bgWorker_DoorsOpen.DoWork
        Dim worker As BackgroundWorker = CType(sender, BackgroundWorker)

        ' Same pattern as the other script workers: cancellation becomes e.Cancel, and every other
        ' exception is rethrown to e.Error.
        Try
            ' Hier rufen wir die Open-Phase auf (deine eigentliche Logik)
            e.Result = Set_Play_Script_DoorsOpen(worker, e).GetAwaiter().GetResult()
        Catch ex As OperationCanceledException
            ' Wird geworfen, wenn NotifyCancel() aufgerufen wurde
            e.Cancel = True
            e.Result = False
        End Try
    End Sub

    ''' <summary>
    ''' Sets fbolScript_DoorsOpen from the worker outcome. The order Cancelled, then Error, then
    ''' Result must be kept, since Result throws in the first two cases.
    ''' </summary>
    Private Sub bgWorker_DoorsOpen_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bgWorker_DoorsOpen.RunWorkerCompleted
        If e.Cancelled Then
            fbolScript_DoorsOpen = False
            ToolStripStatusLabel.Text = "Doors Open Script canceled."
            WriteLog("Doors Open Script canceled.")
        ElseIf e.Error IsNot Nothing Then
            fbolScript_DoorsOpen = False
            WriteLog("Doors Open Script error: " & e.Error.Message)
            ToolStripStatusLabel.Text = "Doors Open Error: " & e.Error.Message
        Else
            If e.Result IsNot Nothing AndAlso TypeOf e.Result Is Boolean AndAlso CBool(e.Result) = True Then
                fbolScript_DoorsOpen = True
                ToolStripStatusLabel.Text = "Doors Open Script completed."
                WriteLog("Doors Open Script completed.")
            Else
                fbolScript_DoorsOpen = False
                ToolStripStatusLabel.Text = "Doors Open Script was not completed."
                WriteLog("Doors Open Script returned False.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Blocks the worker thread on the Turbulence script task, using the same cancel and error
    ''' mapping as the other script workers.
    ''' </summary>
    Private Sub bgWorker_Turbulence_DoWork(sender As Object, e As DoWorkEventArgs) _
        Handles bgWorker_Turbulence.DoWork
        Dim worker As BackgroundWorker = CType(sender, BackgroundWorker)

        ' Same pattern as the other script workers: cancellation becomes e.Cancel, and every other
        ' exception is rethrown to e.Error.
        Try
            ' Hier rufen wir die Turbulence-Phase auf (deine eigentliche Logik)
            e.Result = Set_Play_Script_Turbulence(worker, e).GetAwaiter().GetResult()
        Catch ex As OperationCanceledException
            ' Wird geworfen, wenn NotifyCancel() aufgerufen wurde
            e.Cancel = True
            e.Result = False
        End Try
    End Sub

    ''' <summary>
    ''' Sets fbolScript_Turbulence to True only for a Boolean True result. Cancellation, errors and
    ''' any other result leave it False.
    ''' </summary>
    Private Sub bgWorker_Turbulence_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) _
    Handles bgWorker_Turbulence.RunWorkerCompleted
        If e.Cancelled Then
            fbolScript_Turbulence = False
            ToolStripStatusLabel.Text = "Turbulence Script canceled."
            WriteLog("Turbulence Script canceled.")
        ElseIf e.Error IsNot Nothing Then
            fbolScript_Turbulence = False
            WriteLog("Turbulence Script error: " & e.Error.Message)
            ToolStripStatusLabel.Text = "Turbulence Error: " & e.Error.Message
        Else
            If e.Result IsNot Nothing AndAlso TypeOf e.Result Is Boolean AndAlso CBool(e.Result) = True Then
                fbolScript_Turbulence = True
                ToolStripStatusLabel.Text = "Turbulence Script completed."
                WriteLog("Turbulence Script completed.")
            Else
                fbolScript_Turbulence = False
                ToolStripStatusLabel.Text = "Turbulence Script was not completed."
                WriteLog("Turbulence Script returned False.")
            End If
        End If
    End Sub


    ' -------------------------------------------------------------------------------
    '   PERIODIC DATA-REQUEST (Worker)
    ' -------------------------------------------------------------------------------
    Private Sub bgWorker_Telemetry_DoWork(sender As Object, e As DoWorkEventArgs) _
    Handles bgWorker_Telemetry.DoWork
        ' Consumer side of the telemetry hand-off. It polls the shared flag instead of waiting for
        ' a signal, so processing can lag a new snapshot by up to one sleep interval.
        WriteLog("[TELEMETRY] DoWork started.")

        Try
            ' The cast sits inside the Try, so a wrong sender type ends up in e.Result like any
            ' other exception instead of in e.Error.
            Dim worker As BackgroundWorker = CType(sender, BackgroundWorker)

            ' The loop ends only after CancelAsync has set CancellationPending. Without
            ' cancellation the worker runs for the lifetime of the form.
            While Not worker.CancellationPending
                ' Wenn neue Telemetrie da ist, verarbeite sie
                Dim telemetryCopy As GroundTelemetry = Nothing
                Dim hasNewData As Boolean = False

                ' The code that writes fobjLatestTelemetry and fbolTelemetryAvailable must take
                ' the same lock, or this read-and-clear could lose or tear a snapshot.
                SyncLock fobjTelemetryLock
                    ' There is only one slot and one flag. If two snapshots arrive between polls,
                    ' only the later one is processed and the earlier one is dropped.
                    If fbolTelemetryAvailable Then
                        telemetryCopy = fobjLatestTelemetry
                        ' The flag is cleared in the same locked section that copies the
                        ' reference, so the same snapshot is never processed twice.
                        fbolTelemetryAvailable = False
                        hasNewData = True
                    End If
                End SyncLock

                If hasNewData Then
                    ' Runs outside the lock, so slow processing does not block the writer from
                    ' storing newer telemetry.
                    ProcessTelemetry(telemetryCopy)
                End If

                ' With this 100 ms poll, at most about ten snapshots per second are processed.
                Thread.Sleep(100)
            End While

            ' Marks the normal exit as a cancellation, so the completed handler takes its
            ' Cancelled branch.
            e.Cancel = True
        Catch ex As Exception
            ' Exceptions are stored as the result instead of being rethrown. The completed handler
            ' therefore sees them through e.Result, not e.Error.
            e.Result = ex
        End Try
    End Sub

    ''' <summary>
    ''' Reports how the telemetry worker ended. The Exception-in-Result branch is the path for
    ''' failures caught inside DoWork, and it is reached only when the worker was neither cancelled
    ''' nor faulted, since reading Result earlier would throw.
    ''' </summary>
    Private Sub bgWorker_Telemetry_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) _
    Handles bgWorker_Telemetry.RunWorkerCompleted
        If e.Cancelled Then
            WriteLog("Telemetry worker canceled.")
        ElseIf e.Error IsNot Nothing Then
            WriteLog("Telemetry worker error: " & e.Error.Message)
            ToolStripStatusLabel.Text = "Telemetry Error: " & e.Error.Message
        ElseIf e.Result IsNot Nothing AndAlso TypeOf e.Result Is Exception Then
            Dim lobjEx As Exception = CType(e.Result, Exception)
            WriteLog("Telemetry worker stopped: " & lobjEx.Message)
            ToolStripStatusLabel.Text = "Telemetry stopped: " & lobjEx.Message
        Else
            WriteLog("Telemetry worker completed.")
        End If
    End Sub

    ''' <summary>
    ''' Lets script code poll for cancellation. It returns True and sets e.Cancel only when the
    ''' worker supports cancellation and CancelAsync has been called. A Nothing worker always yields
    ''' False, and e must not be Nothing when cancellation is pending.
    ''' </summary>
    Private Function IsWorkerCancelled(worker As BackgroundWorker, e As DoWorkEventArgs) As Boolean
        If worker Is Nothing Then Return False

        If worker.WorkerSupportsCancellation AndAlso worker.CancellationPending Then
            e.Cancel = True
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Thread-safe status setter. Without a window handle (not yet created or already disposed)
    ''' neither BeginInvoke nor direct access is possible, so the call is dropped silently.
    ''' </summary>
    Private Sub SetStatusText(lstrText As String)
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Exit Sub

        If Me.InvokeRequired Then
            ' BeginInvoke only queues the update, so the text may change after the caller has
            ' already moved on.
            Me.BeginInvoke(Sub() ToolStripStatusLabel.Text = lstrText)
        Else
            ToolStripStatusLabel.Text = lstrText
        End If
        Exit Sub
    End Sub


    Private Sub cmdLogClear_Click(sender As Object, e As EventArgs) Handles cmdLogClear.Click
        txtLogEntrys.Text = ""
    End Sub

    ''' <summary>
    ''' Persists a phrase's checked state under a setting key equal to the item's text. Code-driven
    ''' check changes are skipped through gbolIsProgrammaticChange.
    ''' </summary>
    Private Sub lstCheckPhrase_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles lstCheckPhrase.ItemCheck
        If gbolIsProgrammaticChange Then Exit Sub

        ' ItemCheck fires before the list commits the new state, so the write is queued and uses
        ' e.NewValue rather than the list's current checked state.
        BeginInvoke(Sub()
                        Dim lstrPhase = lstCheckPhrase.Items(e.Index).ToString()
                        UpdateAppSetting(lstrPhase, (e.NewValue = CheckState.Checked))
                    End Sub)
    End Sub

    ''' <summary>
    ''' Pumps pending SimConnect messages on the calling thread, which dispatches them to the
    ''' registered SimConnect event handlers. Any exception from the pump is swallowed, and nothing
    ''' happens while fbolConnectionOpen is False.
    ''' </summary>
    Public Sub ReceiveSimEvents()
        If fbolConnectionOpen Then
            Try
                my_SimConnect.ReceiveMessage()
            Catch ex As Exception
                ' Keine Weiterverarbeitung nötig
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The optional color defaults to an empty Color. Comparing against Nothing means "no color
    ''' given", so the current ForeColor is kept.
    ''' </summary>
    Private Sub UpdateStatus(lstrMessage As String, Optional color As Color = Nothing)
        If lblStatus_FlightSim.InvokeRequired Then
            ' Invoke is synchronous: the calling thread waits until the UI thread has applied the
            ' text.
            lblStatus_FlightSim.Invoke(Sub()
                                           lblStatus_FlightSim.Text = lstrMessage
                                           If color <> Nothing Then
                                               lblStatus_FlightSim.ForeColor = color
                                           End If
                                       End Sub)
            Exit Sub
        End If

        lblStatus_FlightSim.Text = lstrMessage
        If color <> Nothing Then
            lblStatus_FlightSim.ForeColor = color
        End If
    End Sub

    ''' <summary>
    ''' Opens the checklist WAV tool as a modal dialog and disposes it afterwards. The tool gets the
    ''' aircraft identity and both speaker IDs.
    ''' </summary>
    Private Sub cmdChecklistWavGenerator_Click(sender As Object, e As EventArgs) _
        Handles cmdChecklistWavGenerator.Click
        Try
            Using tool As New frmChecklistWavGenerator()
                tool.AircraftProvider = gstrAircraftProvider
                tool.AircraftVersion = gstrAircraftVersion

                ' Combo index to speaker ID: index 0 gives 5 and index 4 gives 9. No selection
                ' (-1) gives 4, which falls back to 5.
                Dim captainId As Integer = cmbCaptainKIVoice.SelectedIndex + 5
                If captainId < 5 OrElse captainId > 9 Then
                    captainId = 5
                End If
                ' Index 1 would give 6, and that value is replaced by 9. Co-pilot IDs follow the
                ' same exclusion.
                If captainId = 6 Then
                    captainId = 9 ' 6 gibt es bei DE nicht -> Dave
                End If
                tool.CaptainSpeakerID = captainId

                Dim coPilotId As Integer = 9 ' Falls nichts Gültiges gesetzt ist: als sicheren Default Dave
                Dim lintParsedId As Integer
                ' The configured co-pilot ID is used only if it parses and lies in 0 to 9
                ' excluding 6. For example "3" gives 3, while "6", "12" or text gives 9.
                If Integer.TryParse(Config("ChecklistCoPilotVoice"), lintParsedId) AndAlso lintParsedId >= 0 AndAlso lintParsedId <= 9 AndAlso lintParsedId <> 6 Then
                    coPilotId = lintParsedId
                End If
                tool.CoPilotSpeakerID = coPilotId
                tool.ShowDialog(Me)
            End Using
        Catch ex As Exception
            WriteLog("[CHECKLIST GENERATOR ERROR] " & ex.Message)
            MessageBox.Show(Me, ex.Message, "Checklist WAV Generator", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Validates and saves the crew and voice settings, then reloads settings. Each check that
    ''' fails shows a warning, focuses the empty field and stops.
    ''' </summary>
    Private Sub cmdSaveSettings_FlightPlan_Click(sender As Object, e As EventArgs) _
        Handles cmdSaveSettings_FlightPlan.Click
        Try
            If Not String.IsNullOrEmpty(txtPilotName.Text) Then
                UpdateAppSetting("PilotName", txtPilotName.Text) 'Cpt. Name
            Else
                MessageBox.Show("Please enter a Name for the Pilot!", "Settings", MessageBoxButtons.OK,
                                MessageBoxIcon.Warning)
                txtPilotName.Select()
                Exit Sub
            End If

            ' The pilot name has already been saved before this check runs. A missing co-pilot
            ' name therefore aborts after a partial save.
            If Not String.IsNullOrEmpty(txtCoPilotName.Text) Then
                UpdateAppSetting("CoPilotName", txtCoPilotName.Text) 'Co-Pilot Name
            Else
                MessageBox.Show("Please enter a Name for the CoPilot!", "Settings", MessageBoxButtons.OK,
                                MessageBoxIcon.Warning)
                txtCoPilotName.Select()
                Exit Sub
            End If

            UpdateAppSetting("PlayCaptainWelcome", chkPlayCaptainWelcome.Checked.ToString)
            UpdateAppSetting("CabinSource", cmbCabinSource.SelectedIndex)

            ' Cabin voice IDs are kept in 0 to 4. No selection or an out-of-range index is stored
            ' as 0.
            Dim cabinSid As Integer = cmbCabinKIVoice.SelectedIndex
            If cabinSid < 0 OrElse cabinSid > 4 Then
                cabinSid = 0 ' Fallback
            End If
            UpdateAppSetting("CabinVoice", cabinSid.ToString())
            WriteLog("[CABIN VOICE] Saving SID = " & cabinSid.ToString())

            '--------------------------------------------
            Dim captainSid As Integer = cmbCaptainKIVoice.SelectedIndex + 5 ' 0->5, 1->6, ...
            If captainSid < 5 OrElse captainSid > 9 Then
                captainSid = 5 ' Fallback
            End If

            UpdateAppSetting("CaptainVoice", captainSid.ToString())
            ' The in-memory captain ID is updated directly as well as through the saved setting.
            fintCaptainSpeakerID = captainSid
            WriteLog("[CAPTAIN VOICE] Saving SID = " & captainSid.ToString())
            Reload_Settings()

            MessageBox.Show(Me, "Settings saved successfully!", "Information", MessageBoxButtons.OK,
                            MessageBoxIcon.Information)

        Catch ex As Exception
            WriteLog("Error Settings saved: " & ex.Message.ToString)
            MessageBox.Show("Error Settings saved: " & ex.Message.ToString, "Attention", MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the vibration options and then starts or stops the bass-shaker audio to match them.
    ''' Volume and camera sliders at 10 or below reject the whole save before anything is written.
    ''' </summary>
    Private Sub cmdSaveSettings_Vibration_Click(sender As Object, e As EventArgs) Handles cmdSaveSettings_Vibration.Click
        Try
            If trkVibrationVolume.Value <= 10 OrElse trkVibrationCamera.Value <= 10 Then
                MessageBox.Show(Me, "Please select Volume and Camera values > 10!", "Settings", MessageBoxButtons.OK,
                                MessageBoxIcon.Warning)
                Exit Sub
            End If

            UpdateAppSetting("Vibration", chkVibration.Checked)
            UpdateAppSetting("VibrationBassShaker", chkVibrationBassShaker.Checked)
            UpdateAppSetting("VibrationFlaps", chkVibrationFlaps.Checked)
            UpdateAppSetting("VibrationTaxiBumps", chkVibrationTaxiBumps.Checked)
            Dim scItem As SoundCardItem = TryCast(cmbSoundCard_Vibration.SelectedItem, SoundCardItem)
            If scItem IsNot Nothing Then
                UpdateAppSetting("VibrationSoundCard", scItem.fintDeviceNumber)
            End If

            ' VB's "/" always divides in floating point, so a slider value of 55 is stored as 0.55
            ' (Double). The shaker intensity is stored as a Single, and the hertz value is stored
            ' unscaled.
            UpdateAppSetting("VibrationVolume", trkVibrationVolume.Value / 100)
            UpdateAppSetting("VibrationCamera", trkVibrationCamera.Value / 100)
            UpdateAppSetting("VibrationShakerIntensity", trkVibrationShaker.Value / 100.0F)
            UpdateAppSetting("VibrationShakerHertz", CSng(trkVibrationHertz.Value))

            'Optional: Reload_Settings() erneut, damit Hauptvariablen updated werden
            Reload_Settings()

            ' Audio vibration
            If fbolVibration AndAlso fbolVibrationBassShaker Then
                ' The VibrationManager is created once, on first enable, and kept. Later saves
                ' only re-run the audio initialisation.
                If vibManager Is Nothing Then
                    vibManager = New VibrationManager(Me)
                    WriteLog("[VIBRATION SAVE] VibrationManager created.")
                End If
                InitializeVibrationAudio()
            Else
                StopVibrationAudio()
                WriteLog("[VIBRATION SAVE] Bass Shaker disabled.")
            End If

            MessageBox.Show(Me, "Settings saved successfully!", "Information", MessageBoxButtons.OK,
                            MessageBoxIcon.Information)

        Catch ex As Exception
            WriteLog("Error Settings saved: " & ex.Message.ToString)
            MessageBox.Show("Error Settings saved: " & ex.Message.ToString, "Attention", MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Adjusts cabin text before speech synthesis. Blank text is returned as is; otherwise
    ''' lstrLanguage must not be Nothing, since it is lower-cased without a check.
    ''' </summary>
    Private Function PrepareCabinTextForTts(lstrText As String, lstrLanguage As String) As String
        If String.IsNullOrWhiteSpace(lstrText) Then Return lstrText

        ' Sprache normalisieren
        Dim lstrLang As String = lstrLanguage.ToLowerInvariant()

        ' The language match ignores case, but the phrase replacement is case-sensitive and exact.
        If lstrLang = "de" Then
            ' Problemwort bei Video "Mätre de Kabin" funktioniert
            lstrText = lstrText.Replace("Maître de Cabine", "Mätre de Kabin")
        End If

        Return lstrText
    End Function

    ''' <summary>
    ''' Fills the SimBrief panel from Plan and passes the route to _flightLogic. With no plan loaded
    ''' it does nothing.
    ''' </summary>
    Private Sub Set_Simbrief_FlightPlan_ArrivalTime()
        If Plan Is Nothing Then Exit Sub

        ' Captain-Name aktualisieren
        If Not String.IsNullOrWhiteSpace(fstrCabinPilotName) Then
            Plan.CaptainName = fstrCabinPilotName
        End If

        ' Sprache merken
        Dim lstrLanguage = If(Plan.AirlineLanguage, "en").Trim().ToLowerInvariant()

        ' Captain PA text generieren
        Dim lstrRole As PilotRole = PilotRole.Captain
        Dim lstrWelcome = PilotPAEngine.BuildTextByLanguage(Plan, lstrLanguage, lstrRole, Plan.CaptainName)

        ' A blank generated PA text leaves the previous welcome text in place.
        If Not String.IsNullOrWhiteSpace(lstrWelcome) Then
            txtCaptainWelcome.Text = lstrWelcome
        End If

        ' GUI updaten
        lblSimBriefFlight.Text = Plan.Airline.ToUpperInvariant() & " " & Plan.FlightNumber
        lblSimBriefAirline.Text = AirlineDatabase.GetAirlineNameByICAO(Plan.Airline)
        lblSimBriefOrigin.Text = Plan.DepartureICAO
        lblSimBriefDestination.Text = Plan.ArrivalICAO
        lblSimBriefCruiseAltitude.Text = Plan.CruiseAltitude

        ' Übersetzter Stadtname
        lblSimBriefDepartureName.Text = CityNameDatabase.GetName(Plan.DepartureNameEN, lstrLanguage)
        lblSimBriefDestinationName.Text = CityNameDatabase.GetName(Plan.DestinationNameEN, lstrLanguage)

        lblSimBriefFlightTime.Text = Plan.FlightTime
        lblSimBriefArrivalTime.Text = Plan.ArrivalTime

        ' The flight logic receives the ICAO pair as the last step, after the labels are filled.
        _flightLogic.SetFlightPlan(Plan.DepartureICAO, Plan.ArrivalICAO)
    End Sub

    ''' <summary>
    ''' German-only variant: it builds the PA text with BuildText_DE and takes the route from
    ''' Plan.Origin and Plan.Destination instead of the ICAO fields.
    ''' </summary>
    Private Sub Set_Simbrief_FlightPlan_ArrivalTime_V1()

        ' Change the Captain name that is reproduced by KI
        If Not String.IsNullOrEmpty(fstrCabinPilotName) Then
            Plan.CaptainName = fstrCabinPilotName
        End If

        Dim lRole As PilotRole
        Dim lstrWelcomeMessage = PilotPAEngine.BuildText_DE(Plan, lRole, fstrCabinPilotName)

        If Not String.IsNullOrEmpty(lstrWelcomeMessage) Then
            txtCaptainWelcome.Text = lstrWelcomeMessage
        End If

        lblSimBriefFlight.Text = Plan.Airline.ToUpper() & " " & Plan.FlightNumber
        lblSimBriefAirline.Text = AirlineDatabase.GetAirlineNameByICAO(Plan.Airline.ToString())
        lblSimBriefOrigin.Text = Plan.Origin
        lblSimBriefDestination.Text = Plan.Destination
        lblSimBriefCruiseAltitude.Text = Plan.CruiseAltitude
        lblSimBriefFlightTime.Text = Plan.FlightTime

        lblSimBriefArrivalTime.Text = Plan.ArrivalTime

        _flightLogic.SetFlightPlan(Plan.Origin, Plan.Destination)
    End Sub


    '############################################################################################
    '''''''''''''''''' Invoke ''''''''''''''''''
    '############################################################################################
    Public Function UI(Of T)(func As Func(Of T)) As T
        ' Runs func on the UI thread and waits for its value. Any exception, including one thrown
        ' inside func, yields Nothing, which is the default of T (0 for numbers), so callers
        ' cannot tell a failure from a real default.
        Try
            If Me.InvokeRequired Then
                Return Me.Invoke(func)
            Else
                Return func()
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Finds a tower frequency for an airport in whazzupData's "controllers" list. It returns ""
    ''' when there is no data or no runway, and the German "no tower" text when nothing matches.
    ''' </summary>
    Private Function UpdateTowerFrequency(lstrICAO As String, lstrRunway As String) As String
        If whazzupData Is Nothing OrElse String.IsNullOrEmpty(lstrRunway) Then Return ""

        ' Strips the "Runway: " label, so "Runway: 25C" becomes "25C". An input of just "Runway: "
        ' becomes empty, and every tower of the airport then matches.
        lstrRunway = lstrRunway.Replace("Runway: ", "").Trim()

        Dim controllers As JToken = whazzupData("controllers")
        Dim lstrTowerFrequency As String = "Keine Tower online"

        For Each controller As JToken In controllers
            Dim lstrCallsign As String = controller("callsign").ToString()
            Dim lstrFrequency As String = controller("frequency")?.ToString()

            ' A match needs the ICAO somewhere in the callsign, a callsign ending in "_TWR" and a
            ' non-empty frequency.
            If lstrCallsign.Contains(lstrICAO) AndAlso lstrCallsign.EndsWith("_TWR") AndAlso Not String.IsNullOrEmpty(lstrFrequency) Then
                ' The runway text must also appear in the callsign. Matches do not stop the loop,
                ' so the last matching controller wins.
                If String.IsNullOrEmpty(lstrRunway) OrElse lstrCallsign.Contains(lstrRunway) Then
                    lstrTowerFrequency = lstrFrequency
                End If
            End If
        Next

        Return lstrTowerFrequency
    End Function


    '#######################################################################################################
    Private Sub OnCfgChanged(sender As Object, e As FileSystemEventArgs)
        ' Handles a change to the watched config file on the watcher's thread by delaying the read
        ' by 100 ms. FileSystemWatcher can raise several events for one save, and each one
        ' re-reads the file.
        Threading.Thread.Sleep(100)
        ' Invoke blocks the watcher thread until the UI thread has read the file and updated the
        ' label.
        Me.Invoke(New Action(Sub()
                                 fstrFrameGeneration = modFunction.GetFrameGenerationText(fstrCFGPath)
                                 ToolStripFrameGenLabel.Text = fstrFrameGeneration
                                 modFunction.WriteLog(fstrFrameGeneration)
                             End Sub))
    End Sub

    '#######################################################################################################
    Private Sub OnPhaseChanged(ByVal oldPhase As CabinManager.FlightPhase, ByVal newPhase As CabinManager.FlightPhase)
        ' Beispielhafte Reaktionen:
        Select Case newPhase

            ' Each phase starts only its own worker and only when that worker is idle, because
            ' RunWorkerAsync on a busy BackgroundWorker throws InvalidOperationException. Phases
            ' not listed here are ignored.
            Case CabinManager.FlightPhase.Welcome
                If Not bgWorker_Welcome.IsBusy Then
                    bgWorker_Welcome.RunWorkerAsync() 'We have done this already on the first start!
                End If
            Case CabinManager.FlightPhase.SafetyBriefing
                If Not bgWorker_SafetyBriefing.IsBusy Then
                    bgWorker_SafetyBriefing.RunWorkerAsync()
                End If
            Case CabinManager.FlightPhase.CrewClimb
                If Not bgWorker_CrewClimb.IsBusy Then
                    ' Arguments are anonymous objects passed as e.Argument. Their Target and Tol
                    ' members are read by name, so renaming them here breaks the receiving worker.
                    bgWorker_CrewClimb.RunWorkerAsync(New With {.Target = 600})
                End If

            Case CabinManager.FlightPhase.Climb
                ' Falls noch nicht gelaufen und Worker frei ist
                If Not bgWorker_Climb.IsBusy Then
                    ' Climb target 1200 with a tolerance of 100.
                    bgWorker_Climb.RunWorkerAsync(New With {.Target = 1200, .Tol = 100})
                End If

            Case CabinManager.FlightPhase.Cruise
                WriteLog("[CRUISE] PhaseChanged received | " & $"WorkerBusy={bgWorker_Cruise.IsBusy}")

                ' Falls noch nicht gelaufen und Worker frei ist
                If Not bgWorker_Cruise.IsBusy Then
                    WriteLog("[CRUISE] Starting BackgroundWorker.")
                    bgWorker_Cruise.RunWorkerAsync()
                Else
                    WriteLog("[CRUISE] Worker already busy - not started.")
                End If

            Case CabinManager.FlightPhase.Descent
                If Not bgWorker_Descent.IsBusy Then
                    ' Descent and Final take their targets from the settings fields at the moment
                    ' the phase changes. Final passes no tolerance.
                    bgWorker_Descent.RunWorkerAsync(New With {.Target = fdblSettings_VSpeed_Descent, .Tol = 100})
                End If

            Case CabinManager.FlightPhase.Final
                If Not bgWorker_Final.IsBusy Then
                    bgWorker_Final.RunWorkerAsync(New With {.Target = fdblSettings_VSpeed_Final})
                End If
            Case CabinManager.FlightPhase.TaxiLanding
                If Not bgWorker_TaxiLanding.IsBusy Then
                    bgWorker_TaxiLanding.RunWorkerAsync()
                End If
            Case CabinManager.FlightPhase.DoorsOpen
                If Not bgWorker_DoorsOpen.IsBusy Then
                    bgWorker_DoorsOpen.RunWorkerAsync()
                End If
        End Select
    End Sub

    '#######################################################################################################
    Private Sub OnSeatbeltChanged(lbolSeatOn As Boolean)
        ' Wird aufgerufen, wenn sich der Seat-Belt-Sign-Status ändert
        ' -> UI updaten
        If Me.InvokeRequired Then
            ' Queued to the UI thread. ON is shown in green and OFF in black.
            Me.BeginInvoke(Sub()
                               lblSeatbeltSign.Text = If(lbolSeatOn, "ON", "OFF")
                               lblSeatbeltSign.ForeColor = If(lbolSeatOn, Color.Green, Color.Black)
                           End Sub)
            Exit Sub
        End If

        lblSeatbeltSign.Text = If(lbolSeatOn, "ON", "OFF")
        lblSeatbeltSign.ForeColor = If(lbolSeatOn, Color.Green, Color.Black)
    End Sub

    '#######################################################################################################
    Private Sub OnSmokingChanged(lbolSmokeOn As Boolean)
        ' Same display rule as the seatbelt sign, applied to the smoking sign label.
        If Me.InvokeRequired Then
            Me.BeginInvoke(Sub()
                               lblSmokingSign.Text = If(lbolSmokeOn, "ON", "OFF")
                               lblSmokingSign.ForeColor = If(lbolSmokeOn, Color.Green, Color.Black)
                           End Sub)
            Exit Sub
        End If

        lblSmokingSign.Text = If(lbolSmokeOn, "ON", "OFF")
        lblSmokingSign.ForeColor = If(lbolSmokeOn, Color.Green, Color.Black)
    End Sub

    ''' <summary>
    ''' Only logs. States other than Open and Closed are ignored.
    ''' </summary>
    Private Sub OnDoorStateChanged(ByVal state As CabinManager.DoorState)
        Select Case state
            Case CabinManager.DoorState.Open
                WriteLog("Doors are OPENING")

            Case CabinManager.DoorState.Closed
                WriteLog("Doors are CLOSING")
        End Select
    End Sub


    ''' <summary>
    ''' Works out the checklist position from pushback data and phase flags through
    ''' Flow.Set_Checklist_ListIndex, then selects that row. It runs at most once per 500 ms.
    ''' </summary>
    Private Sub UpdateChecklist(ByVal pushBack As PushbackData,
                                ByVal lbolWelcome As Boolean,
                                ByVal lbolSafety As Boolean,
                                ByVal lbolCrewClimb As Boolean,
                                ByVal lbolClimb As Boolean,
                                ByVal lbolCruise As Boolean,
                                ByVal lbolDescent As Boolean,
                                ByVal lbolFinal As Boolean,
                                ByVal lbolTaxiLanding As Boolean,
                                ByVal lbolDoorsOpen As Boolean)

        ' Calls inside the window are dropped, not deferred, so a phase change may appear only on
        ' the next call. fdatLastUpdate is shared with UpdateChecklist_V1, so the two throttle
        ' each other.
        If (DateTime.Now - fdatLastUpdate).TotalMilliseconds < 500 Then Exit Sub
        fdatLastUpdate = DateTime.Now

        Dim swChecklist = Stopwatch.StartNew()

        Dim lintIndex = Flow.Set_Checklist_ListIndex(pushBack, myWebServer, fbolTaxiLights, lbolWelcome, lbolSafety, lbolCrewClimb, lbolClimb, lbolCruise, lbolDescent, lbolFinal, lbolTaxiLanding, lbolDoorsOpen)

        swChecklist.Stop()
        ' Logs only index computations that took 10 ms or longer.
        If swChecklist.ElapsedMilliseconds >= 10 Then
            WriteLog("[CHECKLIST INDEX SLOW] " & $"{swChecklist.ElapsedMilliseconds} ms | " & $"Index={lintIndex}")
        End If

        ' Rückkehr in UI-Thread zur Anzeige (nur wenn gültiger Index!)
        If lintIndex >= 0 AndAlso Not Me.IsDisposed AndAlso Me.IsHandleCreated Then
            ' The flag is raised and cleared inside the same UI-thread delegate, so handlers that
            ' test gbolIsProgrammaticChange see the selection as made by code.
            BeginInvoke(Sub()
                            gbolIsProgrammaticChange = True

                            ' Validierung: keine Selektion vor Index 2
                            If lintIndex < 2 Then lintIndex = 2

                            ' Setze Selektion (nicht SelectedValue!)
                            lstCheckList.SelectedIndex = lintIndex

                            gbolIsProgrammaticChange = False
                        End Sub)
        End If
    End Sub


    ''' <summary>
    ''' One-time gate setup: the first call at zero ground speed selects row 0, records index 0 and
    ''' sets fbolGateInitDone, so it does not run again.
    ''' </summary>
    Private Sub UpdateChecklist_V1(ByVal pushBack As PushbackData)
        'Visual update could take for
        'Synchronous lock on object system.threading.timer was detected for 303 consecutive windows messages
        If (DateTime.Now - fdatLastUpdate).TotalMilliseconds < 500 Then Exit Sub
        fdatLastUpdate = DateTime.Now

        ' fbolGateInitDone is set right away, even though the queued selection runs later on the
        ' UI thread.
        If fbolGateInitDone = False AndAlso pushBack.GroundSpeed = 0 Then
            Me.BeginInvoke(Sub()
                               lstCheckList.SelectedIndex = 0
                           End Sub)

            fintLastChecklistIndex = 0
            fbolGateInitDone = True
        End If
    End Sub

End Class
