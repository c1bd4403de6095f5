' Handles the main form's shutdown, the automatic and manual SimConnect connection, and saving
' settings followed by an application restart. FormClosing can run twice. If a trial session ID
' exists, the first pass cancels the close, awaits the end of the trial session, sets
' fbolTrialShutdownCompleted and calls Close again. The second pass tears down timers, the
' telemetry worker, the connection, the serial port, audio, the bridges and possibly the GalbeRia
' process. Saving settings sets fbolSettingsReload and ends the trial session before
' Application.Restart, so the resulting FormClosing skips the trial pass and leaves GalbeRia
' running.
Imports System.IO
Imports System.IO.Ports
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Text.Json
Imports TelreVex.SimConnectMEv2
Imports Newtonsoft.Json
Imports NVorbis.NAudioSupport
Imports SharpDX.DirectInput

Partial Public Class frmMain

    '== MSFS LEVELED ==

    Private Async Sub frmMain_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        'Close the trial session first, then close the form again
        If Not fbolTrialShutdownCompleted Then

            ' If the awaited session end is still in progress, a second close request is cancelled
            ' again, so the form stays open until that end completes.
            If fbolTrialShutdownRunning Then
                e.Cancel = True
                Exit Sub
            End If

            ' With no session ID the whole block is skipped and closing falls straight through to
            ' the teardown below.
            If Not String.IsNullOrWhiteSpace(TrialManager.GetTrialSessionID()) Then

                ' Cancel must be set before the first Await. The Async Sub returns to the caller
                ' at that point, and the caller reads e.Cancel then; setting it later would let
                ' the form close before the server call finishes.
                e.Cancel = True
                fbolTrialShutdownRunning = True
                tmrTrial.Stop()

                Try

                    WriteLog("[TRIAL 120H] Closing trial session...")

                    Dim strResult As String = Await TrialManager.EndTrialSessionAsync()

                    WriteLog("[TRIAL 120H] " & strResult)

                Catch ex As Exception

                    WriteLog("[TRIAL 120H] Shutdown error: " & ex.Message)

                Finally

                    ' This is in Finally so that an error also marks the step done; otherwise the
                    ' re-issued Close would enter this block again and loop.
                    fbolTrialShutdownCompleted = True
                    fbolTrialShutdownRunning = False

                End Try

                ' The second FormClosing finds fbolTrialShutdownCompleted True and goes directly
                ' to the teardown.
                Me.Close()
                Exit Sub

            End If

        End If

        WriteLog("[APP CLOSE] FormClosing triggered | CloseReason=" & e.CloseReason.ToString() & " | SettingsReload=" & fbolSettingsReload.ToString())

        ' The timer may already be stopped from the first pass; stopping it here also covers
        ' closes that had no trial session.
        tmrTrial.Stop()

        TrialManager.EndTrial()

        'Optimize Efis TImer
        If fobjEfisTimer IsNot Nothing Then
            fobjEfisTimer.Stop()
            ' The handler is detached before disposal and the field is cleared, so teardown also
            ' works when fobjEfisTimer was never created.
            RemoveHandler fobjEfisTimer.Tick, AddressOf EfisTimer_Tick
            fobjEfisTimer.Dispose()
            fobjEfisTimer = Nothing
        End If

        Try

            If watcher IsNot Nothing Then
                watcher.EnableRaisingEvents = False
                watcher.Dispose()
                Console.WriteLine("FileSystemWatcher gestoppt.")
            End If

            'Disable the Flight Logic
            tmrFlightLogic.Stop()

            ' Stop telemetry worker during shutdown so background loop and
            ' disconnect reset cannot race with form closing.
            If bgWorker_Telemetry IsNot Nothing AndAlso bgWorker_Telemetry.IsBusy Then
                WriteLog("[TELEMETRY] Stopping worker...")

                ' CancelAsync only raises CancellationPending; the worker loop has to notice it
                ' and return.
                bgWorker_Telemetry.CancelAsync()

                ' Warten bis Worker wirklich beendet ist
                Dim waitCount = 0
                ' Waits at most 50 × 50 ms, about 2.5 s. DoEvents keeps the message loop running
                ' so the worker's UI-thread callbacks can complete. After the limit, closing
                ' continues and the log records whether the worker is still busy.
                While bgWorker_Telemetry.IsBusy AndAlso waitCount < 50
                    Application.DoEvents()
                    Threading.Thread.Sleep(50)
                    waitCount += 1
                End While

                WriteLog($"[TELEMETRY] Worker stop completed. IsBusy={bgWorker_Telemetry.IsBusy}")
            End If

            'Close MSFS Connection
            CloseConnection()

            'Close MCP Serial Port
            If myGalbeRiaInstance IsNot Nothing AndAlso myGalbeRiaInstance.mcpPort IsNot Nothing AndAlso myGalbeRiaInstance.mcpPort.IsOpen Then
                ' The port is only released when it is open; a closed port is neither closed nor
                ' disposed here.
                myGalbeRiaInstance.mcpPort.Close()
                myGalbeRiaInstance.mcpPort.Dispose()
                Console.WriteLine("SerialPort (MCP EL) erfolgreich freigegeben.")
            End If

            'Stop GalbeRia Listener
            If gstrAircraftProvider = "GalbeRia" Then myCabinManager.StopGalbeRiaListener()

            ' The output device is stopped, disposed and cleared before StopManager is called.
            If vibManager IsNot Nothing Then

                If vibManager.outputDevice IsNot Nothing Then
                    vibManager.outputDevice.Stop()
                    vibManager.outputDevice.Dispose()
                    vibManager.outputDevice = Nothing
                End If

                vibManager.StopManager()

            End If

            'Stop GSXPro-Bridge
            GSXBridge.StopServer()

            If BeyondATC IsNot Nothing Then

                BeyondATC.Dispose()

            End If

            'Stop Diagnostic Heartbeat
            StopDiagnosticHeartbeat()

            '== GalbeRia Close beim Programm Close und Settings Restart NICHT!
            If fbolSettingsReload = False Then

                'Close GalbeRia only while normal Program Close
                If fbolGalbeRiaStart AndAlso gstrAircraftProvider.Equals("GalbeRia", StringComparison.OrdinalIgnoreCase) Then

                    ' An empty name means the configured GalbeRia version is not recognised. Nothing
                    ' is closed then, and only a log entry is written.
                    Dim processName As String = GetGalbeRiaProcessName()

                    ' An empty process name means nothing is killed, and only the version is
                    ' logged.
                    If Not String.IsNullOrWhiteSpace(processName) Then

                        ' Each process with that name is handled in turn. Using releases each
                        ' Process object, and a failure on one process does not stop the loop.
                        For Each proc As Process In Process.GetProcessesByName(processName)
                            Using p = proc
                                Try

                                    WriteLog($"[GALBERIA] Closing {processName}...")

                                    ' CloseMainWindow returns False when no close message could be
                                    ' sent, for example with no main window; then the process is
                                    ' killed at once. Otherwise it gets 5 s to exit, and a forced
                                    ' kill after that gets another 2 s.
                                    If p.CloseMainWindow() Then

                                        If Not p.WaitForExit(5000) Then

                                            WriteLog("[GALBERIA] Process did not exit - forcing close.")
                                            p.Kill()
                                            p.WaitForExit(2000)

                                        End If

                                    Else

                                        p.Kill()
                                        p.WaitForExit(2000)

                                    End If

                                    WriteLog($"[GALBERIA] Process ended: {processName}")

                                Catch ex As Exception

                                    ' Errors are logged per process, so the remaining processes
                                    ' are still handled.
                                    WriteLog($"[GALBERIA] Closing error: {ex.Message}")

                                End Try
                            End Using
                        Next

                    Else
                        WriteLog($"[GALBERIA] Unknown GalbeRia version: {fstrGalbeRiaVersion}")
                    End If

                End If

            Else
                WriteLog("[GALBERIA] Settings restart - GalbeRia remains running.")
            End If

        Catch ex As Exception
            ' Any exception from an earlier teardown step lands here, and all steps after the
            ' failing one are skipped.
            MessageBox.Show("Errors during clean closing: " & ex.Message,
                        "Shutdown Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub


    '== SIMCONNECT LEVELED ==

    ' Hilfsroutine: Auto-Connect (ohne ContinueWith)
    Private Async Sub StartAutoConnect()

        ' 1) Async-Connect starten und auf Ergebnis warten
        Dim success As Boolean = Await ConnectAsync(
                                            Me.Handle,
                                            AddressOf UpdateStatus,       ' wird intern per InvokeRequired auf den UI-Thread geschoben
                                            5000,
                                            Threading.CancellationToken.None
                                        )

        ' 2) Erfolgsmeldung (wenn MSFS schon läuft) oder Fehlermeldung
        If success Then

            ' ConnectAsync received the form handle and a 5000 ms timeout; on success facility
            ' data is requested only when a SimBrief departure ICAO is known.
            UpdateStatus("✅ SimConnect connected", Color.DarkGreen)

            ' -- Facility-Datenabruf --
            If Not String.IsNullOrWhiteSpace(gstrSimBriefDepartureICAO) Then
                WriteLog($"[FACILITY] Loading MSFS Facility data for {gstrSimBriefDepartureICAO}")

                ' A failed facility start is only logged; there is no retry here.
                If Not StartFacilityTaxiData(gstrSimBriefDepartureICAO) Then
                    TaxiLog.Info($"[FACILITY DEPARTURE] Failed to start Facility data for {gstrSimBriefDepartureICAO}")
                End If
            End If

        Else

            UpdateStatus("🔴 Auto-Connect failed", Color.Red)

        End If

    End Sub

    '== SETTINGS LEVELED ==

    Private Async Sub cmdSaveSettings_Settings_Click(sender As Object, e As EventArgs) Handles cmdSaveSettings_Settings.Click

        ' Holds only the server reply from ending the trial session.
        Dim strResult As String

        Try

            'Save Settings in appsettings.json
            UpdateAppSetting("RaasPro", chkRaasPro.Checked)
            ' Each setting is written immediately, so values saved before a failed validation
            ' below remain stored even when the method exits early.
            UpdateAppSetting("GSXPro", chkGSXPro.Checked)

            'Check Sinkraten-Werte
            If CSng(txtSetting_VSpeed_Descent.Text) < 0 Then
                ' Sink rates must be strictly negative: -800 is saved, while 0 or 500 shows a
                ' warning and stops the save. Non-numeric text makes CSng throw, which the Catch
                ' below reports as a save error.
                UpdateAppSetting("Settings_VSpeed_Descent", CSng(txtSetting_VSpeed_Descent.Text))
            Else
                MessageBox.Show("Please enter a negative Sinkrate for Descent!", "Settings", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtSetting_VSpeed_Descent.Select()
                Exit Sub
            End If

            ' The same rule applies to the final sink rate; the descent value has already been
            ' written if this check fails.
            If CSng(txtSetting_VSpeed_Final.Text) < 0 Then
                UpdateAppSetting("Settings_VSpeed_Final", CSng(txtSetting_VSpeed_Final.Text))
            Else
                MessageBox.Show("Please enter a negative Sinkrate for Final!", "Settings", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtSetting_VSpeed_Final.Focus()
                Exit Sub
            End If

            'Check SimBriefID
            If Not String.IsNullOrEmpty(txtSimBriefID.Text) Then
                ' Only emptiness is checked, so a blank-only SimBrief ID still passes.
                UpdateAppSetting("SimBriefID", txtSimBriefID.Text)
            Else
                MessageBox.Show("Please enter the SimBriefID!", "Settings", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtSimBriefID.Focus()
                Exit Sub
            End If

            'Check und Save the Aircraft Provider
            UpdateAppSetting("AircraftProvider", cmbAircraftProvider.Text)

            'Check and Save the Aircraft Version
            UpdateAppSetting("AircraftVersion", cmbGalbeRiaVersion.Text)

            'Check und Save the GalbeRia Verion
            If cmbAircraftProvider.Text = "GalbeRia" Then UpdateAppSetting("GalbeRiaVersion", cmbGalbeRiaVersion.Text)

            'Check and Save GalbeRia MCP Start and Port Reset
            UpdateAppSetting("GalbeRiaStart", chkGalbeRiaStart.Checked)
            ' The port reset flag is stored regardless of the selected provider, like the GalbeRia
            ' start flag above.
            UpdateAppSetting("GalbeRiaPortReset", chkMCPPortReset.Checked)

            'Check und Save the Beyond ATC Start
            UpdateAppSetting("BATCStart", chkBeyondATCStart.Checked)

            'Check und Save the BeyondATC Renderer
            UpdateAppSetting("BATCRenderer", cmbBATCRenderer.Text)

            ' Save current COM port
            If Not String.IsNullOrWhiteSpace(cmbComPort.Text) Then
                ' A blank COM port box keeps the previously stored port; a non-blank value updates
                ' both the field and the setting, trimmed.
                fstrMCPComPort = cmbComPort.Text.Trim()
                UpdateAppSetting("MCPComPort", fstrMCPComPort)
            End If

            'Cabin Announcement active
            UpdateAppSetting("CabinAnnouncement", chkCabinAnnouncement.Checked)
            ' Overhead announcement: true/false
            UpdateAppSetting("PlayCabinAnnouncementsCockpit", chkPlayCabinAnnouncementsCockpit.Checked.ToString())
            ' Volume: int (0-100)
            UpdateAppSetting("CabinCockpitVolume", trkCabinVolume.Value.ToString())

            'Simulate AI Traffic on EFBMap
            UpdateAppSetting("AITrafficMap", chkAITrafficMap.Checked)

            'Display Ground Traffic - 1sec Update
            UpdateAppSetting("GroundTrafficMap", chkGroundTraffic.Checked)

            'Window always on Top
            UpdateAppSetting("WindowOnTop", chkOnTop.Checked)

            'Reload Settings
            fbolSettingsReload = True

            ' fbolSettingsReload must be True before Application.Restart triggers FormClosing,
            ' otherwise GalbeRia would be shut down along with the app.
            Me.Reload_Settings()
            ' The message appears after Reload_Settings and before the trial session is ended, so
            ' a failing session end still follows a success message.
            MessageBox.Show(Me, "Settings saved successfully!" & ControlChars.CrLf & "The application is now restarting.", "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)

            'Before the restart: Close trial session properly
            tmrTrial.Stop()

            ' The session is ended before the restart so that the FormClosing raised by Restart
            ' does not need its own asynchronous pass.
            If Not String.IsNullOrWhiteSpace(TrialManager.GetTrialSessionID()) Then

                WriteLog("[TRIAL 120H] Stopping session before settings restart...")

                'Send trial session endstatus to API and wait for server response
                strResult = Await TrialManager.EndTrialSessionAsync()

                WriteLog("[TRIAL 120H] Settings restart | " & strResult)

                ' Only a reply starting with exactly this text, compared case-sensitively, counts
                ' as a closed session; any other reply cancels the restart and resumes the trial
                ' timer.
                If Not strResult.StartsWith("TRIAL SESSION STOPPED", StringComparison.Ordinal) Then
                    MessageBox.Show(
                        Me,
                        "Unable to close the trial session. Please try again.",
                        "TelreVex License",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning
                    )

                    'Restart the trial timer
                    tmrTrial.Start()

                    Exit Sub 'We do not restart if the server is unreachable
                End If

            End If

            ' Set for both paths, with or without a session, so the FormClosing raised by Restart
            ' skips the trial block.
            fbolTrialShutdownCompleted = True

            'Restart the App
            WriteLog("[SETTINGS] Restarting TelreVex...")
            ' Restart closes the form, so FormClosing runs with fbolSettingsReload True and leaves
            ' GalbeRia running.
            System.Windows.Forms.Application.Restart()

        Catch ex As Exception
            ' Conversion errors from CSng and failures from UpdateAppSetting or the trial call end
            ' here, and no restart happens.
            WriteLog("Error Settings saved: " & ex.Message)
            MessageBox.Show("Error Settings saved: " & ex.Message, "Attention", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    '== MSFS BTN LEVELED ==

    Private Async Sub cmdConnect_Click(sender As Object, e As EventArgs) Handles cmdConnect.Click

        ' A click only connects when there is no instance. With an existing instance the Else
        ' branch disposes it, so the next click starts a fresh connection.
        If my_SimConnect Is Nothing Then

            Try

                ' Statusaktualisierung
                ToolStripStatusLabel.Text = "Connecting..."

                ' Uses the same handle, 5000 ms timeout and no cancellation as the auto-connect
                ' path.
                Dim lobjStatus As Boolean = Await ConnectAsync(Me.Handle, AddressOf UpdateStatus, 5000, Threading.CancellationToken.None)

                ' On success the traffic update timer is started, which the auto-connect path does
                ' not do; the result of StartFacilityTaxiData is not checked here.
                If lobjStatus = True Then

                    'Call all needed functions and timers
                    tmrTrafficUpdate.Start()

                    'Load MSFS Facility Data for Taxi tracking
                    If Not String.IsNullOrWhiteSpace(gstrSimBriefDepartureICAO) Then
                        WriteLog($"[FACILITY] Loading MSFS Facility data for {gstrSimBriefDepartureICAO}")
                        StartFacilityTaxiData(gstrSimBriefDepartureICAO)
                    End If

                    ToolStripStatusLabel.Text = "Ready..."

                Else

                    ToolStripStatusLabel.Text = "Connection to SimConnect failed. New try..."

                End If

            Catch ex As COMException

                ' Only COMException is handled. gbolSimConnect is cleared so the rest of the code
                ' sees no connection.
                Console.Write(ex.Message)
                WriteLog("Error... " & ex.Message)
                ToolStripStatusLabel.Text = "Connection to SimConnect failed. New try..."
                gbolSimConnect = False

            End Try
        Else

            ' The same button acts as a reset when a stale instance exists.
            ToolStripStatusLabel.Text = "Error - try again"

            If my_SimConnect IsNot Nothing Then
                my_SimConnect.Dispose()
                my_SimConnect = Nothing
            End If

        End If

    End Sub

End Class
