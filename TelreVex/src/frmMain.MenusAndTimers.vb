' Runs the main form's menu commands, two timers that ask SimConnect for nearby AI aircraft and
' ground vehicles, helpers that turn flap indices into labels, and the BackgroundWorker handlers
' for the flight-phase scripts. Each timer tick claims a pending flag with Interlocked before
' sending a request, and releases it only after its own timeout or on an error, so a slow reply
' cannot stack up further requests. Each DoWork handler runs its script task synchronously on the
' worker thread, sends vertical speed to lblVerticalSpeed through ProgressChanged, and leaves the
' outcome to RunWorkerCompleted. The completed handlers set the matching fbolScript_* flag, the
' status label and the log. The Descent and Final workers first poll fdblVerticalSpeed every 500
' ms and start their script only once a speed condition is met.
Imports Microsoft.FlightSimulator.SimConnect

Partial Public Class frmMain
    Inherits Form

    'SimConnect Success

    'Flags zur Ausführungssteuerung

    'Altitude und Vertical Speed

    Public Sub SetGsxLvar_V1(ByVal definitionID As DEFINITIONS, value As Double)
        ' Without a SimConnect object the write is skipped, and nothing is logged.
        If my_SimConnect Is Nothing Then Exit Sub

        ' SimConnect sends the struct as the data for definitionID, so the definition registered
        ' under that ID has to match GSX_STRUCT's layout for the value to land correctly.
        Dim param As New GSX_STRUCT
        param.Value = value

        Try
            ' The write targets the user's own aircraft. Exceptions are logged and swallowed, so
            ' callers never see a failure, and the success line only means the call returned
            ' without throwing.
            my_SimConnect.SetDataOnSimObject(definitionID, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_DATA_SET_FLAG.DEFAULT, param)
            Call WriteLog($"[SimConnect-LVar] {definitionID} successfully set to: {value}")
        Catch ex As Exception
            Call WriteLog($"[SimConnect-LVar] Error writing {definitionID}: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a flap lever index to its label. For example, 3 gives "5" and 8 gives "40". Any index
    ''' outside 0 to 8, including negatives, returns Nothing, so callers must handle a Nothing
    ''' label.
    ''' </summary>
    Private Function Get_Boeing_Flaps_Position(ByVal lintValue As Integer) As String

        Dim GsxFlaps As String = Nothing

        If lintValue = 0 Then
            GsxFlaps = "UP"
        ElseIf lintValue = 1 Then
            GsxFlaps = "1"
        ElseIf lintValue = 2 Then
            GsxFlaps = "2"
        ElseIf lintValue = 3 Then
            GsxFlaps = "5"
        ElseIf lintValue = 4 Then
            GsxFlaps = "10"
        ElseIf lintValue = 5 Then
            GsxFlaps = "15"
        ElseIf lintValue = 6 Then
            GsxFlaps = "25"
        ElseIf lintValue = 7 Then
            GsxFlaps = "30"
        ElseIf lintValue = 8 Then
            GsxFlaps = "40"
        End If

        Return GsxFlaps

    End Function

    ''' <summary>
    ''' Same idea as the Boeing mapping but with five detents: 3 gives "3" and 4 gives "FULL".
    ''' Unlike the Boeing version, any other index returns the placeholder "---" instead of Nothing.
    ''' </summary>
    Private Function Get_Airbus_Flaps_Position(ByVal lintValue As Integer) As String

        Dim GsxFlaps As String

        Select Case lintValue
            Case 0
                GsxFlaps = "UP"
            Case 1
                GsxFlaps = "1"
            Case 2
                GsxFlaps = "2"
            Case 3
                GsxFlaps = "3"
            Case 4
                GsxFlaps = "FULL"
            Case Else
                GsxFlaps = "---"
        End Select

        Return GsxFlaps

    End Function

    ''' <summary>
    ''' Sends at most one AI traffic request at a time. The tick exits early when there is no
    ''' connection, when the traffic map is off, or when a request is still pending and has not
    ''' timed out.
    ''' </summary>
    Private Sub tmrTrafficUpdate_Tick(sender As Object, e As EventArgs) Handles tmrTrafficUpdate.Tick

        Try
            If my_SimConnect Is Nothing OrElse Not gbolSimConnect OrElse Not fbolConnectionOpen Then
                Exit Sub
            End If

            If Not gbolAITrafficMap Then Exit Sub

            ' A pending flag of 1 means an earlier request owns the slot. Within this handler the
            ' flag is cleared only when the timeout has passed or when an error occurs.
            If Threading.Volatile.Read(fintAiTrafficRequestPending) = 1 Then
                ' Integer division turns ticks into milliseconds. If Frequency were 10,000,000,
                ' the divisor would be 10,000, and a timestamp of 25,000,000 would read as 2,500
                ' ms. A request started at 2,500 ms and checked at 12,600 ms has aged 10,100 ms
                ' and is released once that reaches AI_TRAFFIC_REQUEST_TIMEOUT_MS.
                If (Stopwatch.GetTimestamp() \ (Stopwatch.Frequency \ 1000)) - flngAiTrafficRequestStarted >= AI_TRAFFIC_REQUEST_TIMEOUT_MS Then
                    Threading.Interlocked.Exchange(fintAiTrafficRequestPending, 0)
                Else
                    Exit Sub
                End If
            End If

            ' CompareExchange sets the flag to 1 only if it is still 0, so a single caller wins
            ' the slot even if the flag was changed between the read above and this line.
            If Threading.Interlocked.CompareExchange(fintAiTrafficRequestPending, 1, 0) <> 0 Then
                Exit Sub
            End If

            ' The start time is stored only after the claim succeeds, so the timeout is measured
            ' from the request that owns the flag.
            flngAiTrafficRequestStarted = Stopwatch.GetTimestamp() \ (Stopwatch.Frequency \ 1000)

            ' The 10000 is the search radius in metres around the user aircraft. Results come back
            ' asynchronously under REQUEST_AITRAFFIC, not from this call.
            Try
                'Always request AI Traffic
                my_SimConnect.RequestDataOnSimObjectType(DATA_REQUESTS.REQUEST_AITRAFFIC, DEFINITIONS.AITRAFFIC, 10000, SIMCONNECT_SIMOBJECT_TYPE.AIRCRAFT)
            Catch ex As System.Runtime.InteropServices.COMException
                ' A COM failure releases the slot and stops the timer, so polling stays off until
                ' something restarts tmrTrafficUpdate.
                Threading.Interlocked.Exchange(fintAiTrafficRequestPending, 0)
                tmrTrafficUpdate.Stop()
                Call WriteLog("[AI TRAFFIC] Request failed. Traffic polling stopped until SimConnect reconnects.")
                Exit Sub
            End Try

        Catch ex As Exception
            ' Other exceptions release the slot but leave the timer running, so the next tick
            ' tries again.
            Threading.Interlocked.Exchange(fintAiTrafficRequestPending, 0)
            Call WriteLog("[AI TRAFFIC] Error in tmrTrafficUpdate_Tick: " & ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Polls for ground vehicles with the same single-request guard as the AI traffic tick. Here
    ''' the map flag is checked before the connection, and any exception stops the timer.
    ''' </summary>
    Private Sub tmrGroundVehicleUpdate_Tick(sender As Object, e As EventArgs) Handles tmrGroundVehicleUpdate.Tick

        Try
            If Not gbolGroundTrafficMap Then Exit Sub
            If my_SimConnect Is Nothing OrElse Not gbolSimConnect OrElse Not fbolConnectionOpen Then
                Exit Sub
            End If

            ' This follows the same pending, timeout and claim pattern as the AI traffic tick, with
            ' its own 5000 ms limit.
            If Threading.Volatile.Read(fintGroundVehicleRequestPending) = 1 Then
                If (Stopwatch.GetTimestamp() \ (Stopwatch.Frequency \ 1000)) - flngGroundVehicleRequestStarted >= GROUND_VEHICLE_REQUEST_TIMEOUT_MS Then
                    ' On timeout, both vehicle lists are emptied under groundVehicleLock before
                    ' the slot is released, so the next request starts from empty lists and does
                    ' not mix with a stale partial batch.
                    SyncLock groundVehicleLock
                        tempGroundVehicleList.Clear()
                        finalGroundVehicleList.Clear()
                    End SyncLock

                    Threading.Interlocked.Exchange(fintGroundVehicleRequestPending, 0)
                Else
                    Exit Sub
                End If
            End If

            If Threading.Interlocked.CompareExchange(fintGroundVehicleRequestPending, 1, 0) <> 0 Then
                Exit Sub
            End If

            flngGroundVehicleRequestStarted = Stopwatch.GetTimestamp() \ (Stopwatch.Frequency \ 1000)
            ' The 5000 is the search radius in metres, limited to ground-type objects.
            my_SimConnect.RequestDataOnSimObjectType(DATA_REQUESTS.REQUEST_GROUNDVEHICLES, DEFINITIONS.GROUNDVEHICLES, 5000, SIMCONNECT_SIMOBJECT_TYPE.GROUND)
        Catch ex As Exception
            ' Unlike the AI tick, every exception here stops tmrGroundVehicleUpdate, not just COM
            ' failures.
            Threading.Interlocked.Exchange(fintGroundVehicleRequestPending, 0)
            tmrGroundVehicleUpdate.Stop()
            Call WriteLog("[GROUND VEHICLE] Request failed: " & ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' TopMost is turned off while the modal terms dialog is open. The Finally block restores it
    ''' from Config even if the dialog throws, so the result follows the saved setting, not the
    ''' state before the click.
    ''' </summary>
    Private Sub TermsOfUseToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TermsOfUseToolStripMenuItem.Click
        Try
            Me.TopMost = False
            Using frmTerms As New frmTerms
                ' The view-only flag is set before ShowDialog so the form can use it while it
                ' loads.
                frmTerms.fbolViewOnly = True
                frmTerms.ShowDialog(Me)
            End Using
        Finally
            Me.TopMost = CBool(Config("WindowOnTop"))
        End Try
    End Sub

    Private Sub ProgramUpdatesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ProgramUpdatesToolStripMenuItem.Click
        Dim lbolSaveOnTop As Boolean = Me.TopMost

        Try
            Me.TopMost = False
            Using lfrmUpdate As New frmUpdate
                lfrmUpdate.ShowDialog(Me)
            End Using
        Finally
            ' The Config value is converted implicitly to Boolean. A value that cannot be
            ' converted throws from inside Finally.
            Me.TopMost = Config("WindowOnTop")
        End Try
    End Sub

    Private Sub LicensesToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LicensesToolStripMenuItem.Click

        Try

            ' The folder is looked up next to the running executable. Explorer later receives it
            ' wrapped in double quotes, so a path containing spaces stays one argument.
            Dim lstrLicensesPath As String = IO.Path.Combine(AppContext.BaseDirectory, "Licenses")

            If Not IO.Directory.Exists(lstrLicensesPath) Then
                MessageBox.Show(
                    "The license folder could not be found.",
                    "TelreVex",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning
                )
                Exit Sub
            End If

            ' Explorer opens the folder.
            Process.Start(New ProcessStartInfo("explorer.exe", """" & lstrLicensesPath & """") With {
                .UseShellExecute = True
            })

        Catch ex As Exception

            ' Failures from starting Explorer are shown to the user rather than logged.
            MessageBox.Show(
                "The license folder could not be opened." & vbCrLf & vbCrLf &
                ex.Message,
                "TelreVex",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error
            )

        End Try

    End Sub

    ''' <summary>
    ''' Shows a fixed requirements list in a message box owned by this form.
    ''' </summary>
    Private Sub RequirementsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RequirementsToolStripMenuItem.Click

        Dim lstrRequirements As String = "TelreVex V1.0 Requirements" & vbCrLf & vbCrLf &
                                         "• Microsoft Flight Simulator 2020 or 2024" & vbCrLf &
                                         "• BeyondATC" & vbCrLf &
                                         "• GSX Pro" & vbCrLf &
                                         "• GalbeRia737 (supported aircraft provider in V1.0)" & vbCrLf &
                                         "• SimBrief account" & vbCrLf &
                                         "• Windows 11 recommended" & vbCrLf &
                                         "• Local network connection for the EFB/tablet"

        MessageBox.Show(Me, lstrRequirements, "TelreVex V1.0 Requirements",
                        MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

    ''' <summary>
    ''' Opens a prefilled support email through the default mail handler. When no mail client is
    ''' detected, or opening fails, the same manual instructions are shown instead.
    ''' </summary>
    Private Sub ContactSupportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ContactSupportToolStripMenuItem.Click

        Dim lstrVersion As String = My.Application.Info.Version.ToString()

        Try
            'Check if Email Client is installed
            If Not IsEmailClientConfigured() Then
                ' The early exit avoids starting a mailto link that no application would handle.
                MessageBox.Show(Me, "Unable to open your default email application." & vbCrLf & vbCrLf &
                                "Please send your support request manually using your preferred email service." & vbCrLf & vbCrLf &
                                "To: support@flightdesk.example" & vbCrLf &
                                "Subject: TelreVex Support Request - V" & lstrVersion & vbCrLf & vbCrLf &
                                "Please include the following information:" & vbCrLf &
                                "- Your name" & vbCrLf &
                                "- A description of the problem" & vbCrLf &
                                "- Any error messages you received" & vbCrLf &
                                "- Your TelreVex version" & vbCrLf & vbCrLf &
                                "We will respond to your request as soon as possible.",
                                "TelreVex - Contact Support",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            'Create email
            Dim lstrSubject As String = Uri.EscapeDataString("TelreVex Support Request - V" & lstrVersion)
            ' EscapeDataString percent-encodes spaces and line breaks (CRLF becomes %0D%0A), so
            ' the subject and body survive as mailto query values.
            Dim lstrBody As String = Uri.EscapeDataString(
                    "Hello TelreVex Support," & vbCrLf & vbCrLf &
                    "Please describe your issue below:" & vbCrLf & vbCrLf & vbCrLf & vbCrLf &
                    "------------------------------" & vbCrLf &
                    "TelreVex Version: " & lstrVersion & vbCrLf &
                    "------------------------------"
                )

            'Open Email Client
            Dim lstrMailtoUrl As String = "mailto:support@flightdesk.example?subject=" & lstrSubject & "&body=" & lstrBody

            ' UseShellExecute hands the mailto URI to the shell, which starts whichever program is
            ' registered for that scheme.
            Process.Start(New ProcessStartInfo With {
                .FileName = lstrMailtoUrl,
                .UseShellExecute = True
            })

            Call WriteLog("[SUPPORT] Support email opened.")

        Catch ex As Exception
            ' The error is logged, then the user gets the same manual-send text as the early-exit
            ' branch.
            Call WriteLog("[SUPPORT] Error: " & ex.Message)
            MessageBox.Show(Me, "Unable to open your default email application." & vbCrLf & vbCrLf &
                            "Please send your support request manually using your preferred email service." & vbCrLf & vbCrLf &
                            "To: support@flightdesk.example" & vbCrLf &
                            "Subject: TelreVex Support Request - V" & lstrVersion & vbCrLf & vbCrLf &
                            "Please include the following information:" & vbCrLf &
                            "- Your name" & vbCrLf &
                            "- A description of the problem" & vbCrLf &
                            "- Any error messages you received" & vbCrLf &
                            "- Your TelreVex version" & vbCrLf & vbCrLf &
                            "We will respond to your request as soon as possible.",
                            "TelreVex - Contact Support",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try

    End Sub

    ''' <summary>
    ''' Shows the project's default frmAbout instance modally, then closes it after the dialog
    ''' returns.
    ''' </summary>
    Private Sub AboutTelreVexToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutTelreVexToolStripMenuItem.Click
        frmAbout.ShowDialog()
        frmAbout.Close()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Using disposes the connection dialog once it closes.
    ''' </summary>
    Private Sub cmdMap_Click(sender As Object, e As EventArgs) Handles cmdMap.Click
        Using lfrmMapConnection As New frmMapConnection
            lfrmMapConnection.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Plays a sound on a thread-pool thread so the caller is not blocked. Each call creates its
    ''' own SoundPlayerTask, and an exception from PlaySound surfaces through the returned task.
    ''' </summary>
    Public Function PlayWavAsync(ByVal lstrFilePath As String) As Task
        Return Task.Run(
            Sub()
                Dim lobjPlayer As New SoundPlayerTask With {.FilePath = lstrFilePath}
                lobjPlayer.PlaySound()
            End Sub
        )
    End Function

    Private Sub bgWorker_Welcome_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgWorker_Welcome.DoWork
        Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        ' GetAwaiter().GetResult() waits on the worker thread and rethrows the script's own
        ' exception rather than an AggregateException, which lets the OperationCanceledException
        ' catch below match. All other exceptions are rethrown, so the completed handler reports
        ' them through e.Error.
        Try
            'Welcome ausführen
            e.Result = Set_Play_Script_Welcome(worker, e).GetAwaiter().GetResult()
        Catch ex As OperationCanceledException
            ' Setting e.Cancel makes RunWorkerCompleted report Cancelled instead of a result.
            e.Cancel = True
            e.Result = False
        End Try
    End Sub

    ''' <summary>
    ''' Cancelled and Error are checked before e.Result because BackgroundWorker throws when Result
    ''' is read after a cancellation or error.
    ''' </summary>
    Private Sub bgWorker_Welcome_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgWorker_Welcome.RunWorkerCompleted

        If e.Cancelled Then
            fbolScript_Welcome = False
            ToolStripStatusLabel.Text = "Welcome Script canceled."
            Call WriteLog("Welcome Script canceled.")
        ElseIf e.Error IsNot Nothing Then
            fbolScript_Welcome = False
            Call WriteLog("Welcome Script error: " & e.Error.Message)
            ToolStripStatusLabel.Text = "Welcome Error: " & e.Error.Message
        Else
            ' Only a Boolean True counts as completed. Nothing, False or a non-Boolean result all
            ' leave fbolScript_Welcome False.
            If e.Result IsNot Nothing AndAlso TypeOf e.Result Is Boolean AndAlso DirectCast(e.Result, Boolean) Then
                fbolScript_Welcome = True
                ToolStripStatusLabel.Text = "Welcome Script completed."
                Call WriteLog("Welcome Script completed.")
            Else
                fbolScript_Welcome = False
                ToolStripStatusLabel.Text = "Welcome Script was not completed."
                Call WriteLog("Welcome Script returned False.")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same pattern as the welcome worker: the script runs synchronously here, and a cancellation
    ''' exception becomes a cancelled run.
    ''' </summary>
    Private Sub bgWorker_SafetyBriefing_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgWorker_SafetyBriefing.DoWork
        Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        Try
            'SafetyBriefing ausführen
            e.Result = Set_Play_Script_SafetyBriefing(worker, e).GetAwaiter().GetResult()
        Catch ex As OperationCanceledException
            e.Cancel = True
            e.Result = False
        End Try

    End Sub

    ''' <summary>
    ''' Same order of checks as the welcome completion handler, feeding fbolScript_SafetyBriefing.
    ''' </summary>
    Private Sub bgWorker_SafetyBriefing_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgWorker_SafetyBriefing.RunWorkerCompleted

        If e.Cancelled Then
            fbolScript_SafetyBriefing = False
            ToolStripStatusLabel.Text = "SafetyBriefing Script canceled."
            Call WriteLog("SafetyBriefing Script canceled.")
        ElseIf e.Error IsNot Nothing Then
            fbolScript_SafetyBriefing = False
            Call WriteLog("SafetyBriefing Script error: " & e.Error.Message)
            ToolStripStatusLabel.Text = "SafetyBriefing Error: " & e.Error.Message
        Else
            If e.Result IsNot Nothing AndAlso TypeOf e.Result Is Boolean AndAlso DirectCast(e.Result, Boolean) Then
                fbolScript_SafetyBriefing = True
                ToolStripStatusLabel.Text = "SafetyBriefing Script completed."
                Call WriteLog("SafetyBriefing Script completed.")
            Else
                fbolScript_SafetyBriefing = False
                ToolStripStatusLabel.Text = "SafetyBriefing Script was not completed."
                Call WriteLog("SafetyBriefing Script returned False.")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs the crew climb script synchronously. The script receives the worker, so it can report
    ''' vertical speed through ProgressChanged.
    ''' </summary>
    Private Sub bgWorker_CrewClimb_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgWorker_CrewClimb.DoWork
        Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)

        Try
            e.Result = Set_Play_Script_CrewClimb(worker, e).GetAwaiter().GetResult()
        Catch ex As OperationCanceledException
            e.Cancel = True
            e.Result = False
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the UI thread, so the label can be updated directly. Format "F0" rounds to a whole
    ''' number, for example -1234.6 shows as "-1235". A UserState that cannot be converted to Double
    ''' is ignored.
    ''' </summary>
    Private Sub bgWorker_CrewClimb_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles bgWorker_CrewClimb.ProgressChanged

        Try
            Dim currentSpeed As Double = CDbl(e.UserState)
            lblVerticalSpeed.Text = currentSpeed.ToString("F0")
        Catch ex As Exception
            'Errorhandling
        End Try
    End Sub

    ''' <summary>
    ''' A True result sets fbolScript_CrewClimb. Cancellation, an error or any other result clears
    ''' it.
    ''' </summary>
    Private Sub bgWorker_CrewClimb_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgWorker_CrewClimb.RunWorkerCompleted

        If e.Cancelled Then
            fbolScript_CrewClimb = False
            ToolStripStatusLabel.Text = "Crew Climb Script canceled."
            Call WriteLog("Crew Climb Script canceled.")

        ElseIf e.Error IsNot Nothing Then
            fbolScript_CrewClimb = False
            Call WriteLog("Crew Climb Script error: " & e.Error.Message)
            ToolStripStatusLabel.Text = "Crew Climb Error: " & e.Error.Message

        Else
            If e.Result IsNot Nothing AndAlso TypeOf e.Result Is Boolean AndAlso DirectCast(e.Result, Boolean) Then
                fbolScript_CrewClimb = True
                ToolStripStatusLabel.Text = "Crew Climb Script completed."
                ' The logged altitude and vertical speed are the field values when the completion
                ' handler runs, not when the script finished.
                Call WriteLog("Crew Climb Script completed at Altitude: " & fsngAltitude.ToString("F0") & " and VSpeed: " & fdblVerticalSpeed.ToString("F0"))
            Else
                fbolScript_CrewClimb = False
                ToolStripStatusLabel.Text = "Crew Climb Script was not completed."
                Call WriteLog("Crew Climb Script returned False.")
            End If

        End If

    End Sub

    ''' <summary>
    ''' Same synchronous-run and cancellation handling as the crew climb worker.
    ''' </summary>
    Private Sub bgWorker_Climb_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgWorker_Climb.DoWork
        Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        Try
            e.Result = Set_Play_Script_Climb(worker, e).GetAwaiter().GetResult()
        Catch ex As OperationCanceledException
            e.Cancel = True
            e.Result = False
        End Try

    End Sub

    ''' <summary>
    ''' Shows the reported vertical speed rounded to a whole number, and ignores values that cannot
    ''' be converted.
    ''' </summary>
    Private Sub bgWorker_Climb_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles bgWorker_Climb.ProgressChanged
        Try
            Dim currentSpeed As Double = CDbl(e.UserState)
            lblVerticalSpeed.Text = currentSpeed.ToString("F0")
        Catch ex As Exception
            'Errorhandling
        End Try

    End Sub

    ''' <summary>
    ''' Sets fbolScript_Climb only for a Boolean True result. It logs altitude and vertical speed on
    ''' success.
    ''' </summary>
    Private Sub bgWorker_Climb_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgWorker_Climb.RunWorkerCompleted

        If e.Cancelled Then
            fbolScript_Climb = False
            ToolStripStatusLabel.Text = "Climb Script canceled."
            Call WriteLog("Climb Script canceled.")
        ElseIf e.Error IsNot Nothing Then
            fbolScript_Climb = False
            Call WriteLog("Climb Script error: " & e.Error.Message)
            ToolStripStatusLabel.Text = "Climb Error: " & e.Error.Message
        Else
            If e.Result IsNot Nothing AndAlso TypeOf e.Result Is Boolean AndAlso DirectCast(e.Result, Boolean) Then
                fbolScript_Climb = True
                ToolStripStatusLabel.Text = "Climb Script completed."
                Call WriteLog("Climb Script completed at Altitude: " & fsngAltitude.ToString("F0") & " and VSpeed: " & fdblVerticalSpeed.ToString("F0"))
            Else
                fbolScript_Climb = False
                ToolStripStatusLabel.Text = "Climb Script was not completed."
                Call WriteLog("Climb Script returned False.")
            End If
        End If

    End Sub

    Private Sub bgWorker_Cruise_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgWorker_Cruise.DoWork
        ' This log line is written on the worker thread before the script starts.
        Call WriteLog("[CRUISE] BackgroundWorker DoWork started.")
        Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
        Try
            e.Result = Set_Play_Script_Cruise(worker, e).GetAwaiter().GetResult()
        Catch ex As OperationCanceledException
            e.Cancel = True
            e.Result = False
        End Try

    End Sub

    ''' <summary>
    ''' Rounds the reported vertical speed to a whole number for lblVerticalSpeed, and ignores
    ''' values that cannot be converted.
    ''' </summary>
    Private Sub bgWorker_Cruise_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles bgWorker_Cruise.ProgressChanged
        Try
            Dim currentSpeed As Double = CDbl(e.UserState)
            lblVerticalSpeed.Text = currentSpeed.ToString("F0")
        Catch ex As Exception
            'Errorhandling
        End Try

    End Sub

    ''' <summary>
    ''' Same outcome mapping as the other phase workers, feeding fbolScript_Cruise.
    ''' </summary>
    Private Sub bgWorker_Cruise_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgWorker_Cruise.RunWorkerCompleted

        If e.Cancelled Then
            fbolScript_Cruise = False
            ToolStripStatusLabel.Text = "Cruise Script canceled."
            Call WriteLog("Cruise Script canceled.")
        ElseIf e.Error IsNot Nothing Then
            fbolScript_Cruise = False
            Call WriteLog("Cruise Script error: " & e.Error.Message)
            ToolStripStatusLabel.Text = "Cruise Error: " & e.Error.Message
        Else
            If e.Result IsNot Nothing AndAlso TypeOf e.Result Is Boolean AndAlso DirectCast(e.Result, Boolean) Then
                fbolScript_Cruise = True
                ToolStripStatusLabel.Text = "Cruise Script completed."
                Call WriteLog("Cruise Script completed at Altitude: " & fsngAltitude.ToString("F0") & " and VSpeed: " & fdblVerticalSpeed.ToString("F0"))
            Else
                fbolScript_Cruise = False
                ToolStripStatusLabel.Text = "Cruise Script was not completed."
                Call WriteLog("Cruise Script returned False.")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Waits until vertical speed is within a tolerance of the target, then runs the descent
    ''' script. The loop ends only on cancellation, on a match, or on an exception.
    ''' </summary>
    Private Sub bgWorker_Descent_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgWorker_Descent.DoWork
        Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)

        Try
            ' A missing argument throws ArgumentException, which the completed handler reports
            ' through e.Error.
            If e.Argument Is Nothing Then
                Throw New ArgumentException("Descent worker argument is missing.")
            End If

            ' The argument is read late-bound, so it must expose Target and Tol members. If either
            ' is missing or not numeric, the completed handler reports the error.
            Dim arg = e.Argument
            Dim lDblTarget As Double = CDbl(arg.Target)
            ' Abs makes a negative tolerance act like a positive one. With Target -1500 and Tol
            ' 200, a vertical speed of -1350 differs by 150 and starts the script, while -1750
            ' differs by 250 and keeps waiting.
            Dim lDblTol As Double = Math.Abs(CDbl(arg.Tol))

            'SimConnect Vertical Speed auf Target prüfen und ins Log schreiben
            Do
                'Vorher Callback True
                If IsWorkerCancelled(worker, e) Then
                    ' A cancellation seen between polls returns False without running the script.
                    e.Result = False
                    Exit Sub
                End If

                'Asynchrone Callback VerticalSpeed
                If worker.WorkerReportsProgress Then
                    ' The current vertical speed is sent every cycle, so the label keeps updating
                    ' while the loop waits.
                    worker.ReportProgress(0, fdblVerticalSpeed)
                End If

                'Vertical Speed abgleichen --> Run-Levels prüfen
                If Math.Abs(fdblVerticalSpeed - lDblTarget) <= lDblTol Then
                    'Run-Levels ausführen
                    e.Result = Set_Play_Script_Descent(worker, e).GetAwaiter().GetResult()
                    ' The script result becomes the worker result, and the loop stops after one
                    ' run.
                    Exit Do
                End If

                ' Polls twice per second and blocks only this worker thread.
                Threading.Thread.Sleep(500)
            Loop

        Catch ex As OperationCanceledException
            e.Cancel = True
            e.Result = False
        End Try
    End Sub

    ''' <summary>
    ''' Shows the reported vertical speed as a whole number, and ignores values that cannot be
    ''' converted.
    ''' </summary>
    Private Sub bgWorker_Descent_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles bgWorker_Descent.ProgressChanged
        Try
            Dim currentSpeed As Double = CDbl(e.UserState)
            lblVerticalSpeed.Text = currentSpeed.ToString("F0")
        Catch ex As Exception
            'Errorhandling
        End Try
    End Sub

    ''' <summary>
    ''' Sets fbolScript_Descent only for a Boolean True result. Cancellation, errors and other
    ''' results clear it.
    ''' </summary>
    Private Sub bgWorker_Descent_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgWorker_Descent.RunWorkerCompleted

        If e.Cancelled Then
            fbolScript_Descent = False
            ToolStripStatusLabel.Text = "Descent Script canceled."
            Call WriteLog("Descent Script canceled.")
        ElseIf e.Error IsNot Nothing Then
            fbolScript_Descent = False
            Call WriteLog("Descent Script error: " & e.Error.Message)
            ToolStripStatusLabel.Text = "Descent Error: " & e.Error.Message
        Else
            If e.Result IsNot Nothing AndAlso TypeOf e.Result Is Boolean AndAlso DirectCast(e.Result, Boolean) Then
                fbolScript_Descent = True
                ToolStripStatusLabel.Text = "Descent Script completed."
                Call WriteLog("Descent Script completed at Altitude: " & fsngAltitude.ToString("F0") & " and VSpeed: " & fdblVerticalSpeed.ToString("F0"))
            Else
                fbolScript_Descent = False
                ToolStripStatusLabel.Text = "Descent Script was not completed."
                Call WriteLog("Descent Script returned False.")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Waits until the magnitude of vertical speed exceeds the target's magnitude, then runs the
    ''' final script once.
    ''' </summary>
    Private Sub bgWorker_Final_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgWorker_Final.DoWork
        Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)

        Try
            If e.Argument Is Nothing Then
                Throw New ArgumentException("Final worker argument is missing.")
            End If

            ' Only a late-bound Target member is read here. A missing or non-numeric value throws,
            ' and BackgroundWorker passes that to the completed event as e.Error.
            Dim lDblTarget As Double = CDbl(e.Argument.Target)

            'SimConnect Vertical Speed auf Target prüfen und ins Log schreiben
            Do
                'Vorher Callback True
                If IsWorkerCancelled(worker, e) Then
                    ' Cancellation between polls ends the worker with False and never starts the
                    ' final script.
                    e.Result = False
                    Exit Sub
                End If

                'Asynchrone Callback VerticalSpeed
                If worker.WorkerReportsProgress Then
                    worker.ReportProgress(0, fdblVerticalSpeed)
                End If

                'Vertical Speed abgleichen --> Run-Levels prüfen
                If Math.Abs(fdblVerticalSpeed) > Math.Abs(lDblTarget) Then
                    'Run-Levels ausführen
                    e.Result = Set_Play_Script_Final(worker, e).GetAwaiter().GetResult()
                    ' The comparison ignores sign. With Target 500, a vertical speed of -650 has
                    ' magnitude 650 and starts the script, while -400 keeps polling.
                    Exit Do
                End If

                ' Waits 500 ms between checks of the shared vertical-speed field.
                System.Threading.Thread.Sleep(500)
            Loop

        Catch ex As OperationCanceledException
            e.Cancel = True
            e.Result = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread and rounds the reported vertical speed for display. Values that cannot
    ''' be converted are ignored.
    ''' </summary>
    Private Sub bgWorker_Final_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles bgWorker_Final.ProgressChanged
        Try
            Dim currentSpeed As Double = CDbl(e.UserState)
            lblVerticalSpeed.Text = currentSpeed.ToString("F0")
        Catch ex As Exception
            'Errorhandling
        End Try
    End Sub


End Class
