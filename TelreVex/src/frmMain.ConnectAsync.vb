' Connects to the flight simulator through SimConnect with a retry loop, runs a periodic
' trial-license heartbeat that can close the application, and plays audio files with NAudio as
' awaitable tasks. ConnectAsync builds a fresh SimConnect object and a fresh TcsConnect on each
' attempt, then waits for that task to be completed with True; this method never completes it
' itself. The heartbeat shares fdtTrialNetworkErrorStart across ticks to measure how long the
' license server has been unreachable, and it restarts its own timer only while no shutdown or
' reload flag is set. PlayNAudioSoundAsync links a player and reader through a PlaybackStopped
' handler that disposes both and completes the returned task.
Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ProgressBar
Imports System.Xml.Serialization
Imports AutoUpdaterDotNET
Imports Microsoft.FlightSimulator.SimConnect
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports System.Text.Json


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns False at once if already connected, True once TcsConnect yields True, and False when
    ''' the token is cancelled. With the default timeoutMs of 5000, each failed attempt that gets as
    ''' far as constructing SimConnect takes about 10 seconds: 5 seconds waiting, then a 5-second
    ''' pause.
    ''' </summary>
    Public Async Function ConnectAsync(ownerHandle As IntPtr, statusUpdate As Action(Of String, Color), Optional timeoutMs As Integer = 5000, Optional cancellationToken As Threading.CancellationToken = Nothing) As Task(Of Boolean)
        ' The callback is stored before the early return, so a later call replaces the one used
        ' for status updates even when it connects nothing.
        StatusCallback = statusUpdate

        If gbolSimConnect Then
            Return False
        End If

        fbolConnectionOpen = False
        gbolSimConnect = False

        While Not cancellationToken.IsCancellationRequested
            StatusCallback?.Invoke("Waiting for Simulator...", Color.Orange)
            WriteLog("SimConnector: Waiting for Simulator...")

            ' A new source on each attempt keeps a completion left over from an earlier, disposed
            ' connection from satisfying this wait.
            TcsConnect = New TaskCompletionSource(Of Boolean)()

            Dim fbolCommError As Boolean = False
            Try
                ' The constructor throws when the simulator is not running; that path skips the
                ' wait and only pauses. Messages for this connection are posted to ownerHandle as
                ' WM_USER_SIMCONNECT.
                my_SimConnect = New SimConnect("VB.NET SimConnect Client", ownerHandle, WM_USER_SIMCONNECT, Nothing, 0)
                AddHandler my_SimConnect.OnRecvOpen, AddressOf SimConnect_OnRecvOpen
                AddHandler my_SimConnect.OnRecvQuit, AddressOf SimConnect_OnRecvQuit
            Catch ex As System.Exception
                WriteLog("Simulator not accessible... " & ex.Message)
                fbolCommError = True
            End Try

            If fbolCommError Then
                Await Task.Delay(5000) ' wait 5 seconds
            Else
                ' Only the delay observes the token, so cancellation ends this wait early, and the
                ' finished delay then leads to the cleanup branch.
                Dim completed = Await Task.WhenAny(
                    TcsConnect.Task,
                    Task.Delay(timeoutMs, cancellationToken)
                )

                ' Both conditions must hold: the source must finish before the delay, and with
                ' True. A False result is retried like a timeout.
                If completed Is TcsConnect.Task AndAlso TcsConnect.Task.Result Then
                    Return True ' SIM is Connected
                Else
                    WriteLog("Timeout, try again in 5 Seconds...")
                    ' The handlers are unhooked before disposing, so the discarded instance no
                    ' longer calls into the form.
                    RemoveHandler my_SimConnect.OnRecvOpen, AddressOf SimConnect_OnRecvOpen
                    RemoveHandler my_SimConnect.OnRecvQuit, AddressOf SimConnect_OnRecvQuit
                    my_SimConnect.Dispose()
                    my_SimConnect = Nothing
                    ' This pause ignores the token, so cancellation takes effect only when the
                    ' loop condition is checked again.
                    Await Task.Delay(5000) ' wait 5 seconds
                End If
            End If

        End While

        Return False ' Cancelled
    End Function

    ''' <summary>
    ''' The timer is stopped for the whole call so that a slow heartbeat cannot overlap the next
    ''' tick. The Finally block decides whether it starts again.
    ''' </summary>
    Private Async Sub tmrTrial_Tick(sender As Object, e As EventArgs) Handles tmrTrial.Tick

        tmrTrial.Stop()

        Try
            Dim trialResult = Await TrialManager.UpdateTrialSessionAsync()

            WriteLog(
            "[TRIAL 120H] Heartbeat | Allowed=" & trialResult.Allowed.ToString() &
            " | Remaining=" & trialResult.Remaining.ToString() &
            " | Message=" & trialResult.Message)

            ' --------------------------------------------------
            ' Session replaced by another device / login
            ' --------------------------------------------------
            If trialResult.Message.StartsWith("Trial heartbeat HTTP 409", StringComparison.OrdinalIgnoreCase) Then

                ' The flag keeps the Finally block from restarting the timer after the application
                ' begins closing.
                fbolTrialExpired = True
                tmrTrial.Stop()

                WriteLog("[TRIAL 120H] Session invalid - application closing.")

                MessageBox.Show(
                    Me,
                    "The trial session is no longer valid." & vbCrLf & vbCrLf &
                    "Another session may have been started." & vbCrLf &
                    "Please restart TelreVex to continue.",
                    "TelreVex License",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)

                Application.Exit()
                Exit Sub
            End If

            ' --------------------------------------------------
            ' Temporary network / server availability issue
            ' --------------------------------------------------
            If trialResult.Message.StartsWith("Trial heartbeat", StringComparison.OrdinalIgnoreCase) OrElse
                trialResult.Message.StartsWith("Invalid trial heartbeat", StringComparison.OrdinalIgnoreCase) Then

                WriteLog("[TRIAL 120H] Heartbeat failed - " & trialResult.Message)

                ' A DateTime compared with Nothing tests for the default value. The start time is
                ' set only on the first failure of an outage, so later failures extend the same
                ' outage.
                If fdtTrialNetworkErrorStart = Nothing Then
                    fdtTrialNetworkErrorStart = DateTime.UtcNow
                End If

                ' If the first failure was recorded 210 seconds ago, this gives 3.5, and the app
                ' stays open until the figure reaches TRIAL_NETWORK_GRACE_MINUTES.
                Dim lngMinutesOffline =
                (DateTime.UtcNow - fdtTrialNetworkErrorStart).TotalMinutes

                WriteLog("[TRIAL 120H] Network grace: " &
                        lngMinutesOffline.ToString("F1") & " / " &
                        TRIAL_NETWORK_GRACE_MINUTES.ToString() & " minutes")

                If lngMinutesOffline >= TRIAL_NETWORK_GRACE_MINUTES Then

                    fbolTrialExpired = True
                    tmrTrial.Stop()

                    WriteLog("[TRIAL 120H] Network grace exceeded - closing application.")

                    MessageBox.Show(
                        Me,
                        "Unable to verify the TelreVex trial license." & vbCrLf & vbCrLf &
                        "The license server has been unavailable for five minutes." & vbCrLf & vbCrLf &
                        "Please check your internet connection and restart TelreVex.",
                        "TelreVex License",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning)

                    Me.Close()
                    Exit Sub
                End If

                ' Do nothing further and keep heartbeat running.
                Exit Sub
            End If

            ' --------------------------------------------------
            ' Trial expired normally
            ' --------------------------------------------------
            If trialResult.Allowed Then
                ' A successful heartbeat clears the outage, so the next failure starts a new grace
                ' period.
                fdtTrialNetworkErrorStart = Nothing
                Exit Sub
            End If

            ' Reached only when the server answered normally but refused the trial.
            fbolTrialExpired = True

            MessageBox.Show(
                    Me,
                    "The TelreVex trial period has expired." & Environment.NewLine &
                    Environment.NewLine &
                    "Please activate TelreVex to continue.",
                    "TelreVex License",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)

            Application.Exit()

        Catch ex As Exception
            ' Exceptions use the same outage start as failure messages, so a mix of both counts as
            ' one continuous outage.
            WriteLog("[TRIAL 120H] Heartbeat exception: " & ex.Message)

            If fdtTrialNetworkErrorStart = Nothing Then
                fdtTrialNetworkErrorStart = DateTime.UtcNow
            End If

            Dim lngMinutesOffline =
                (DateTime.UtcNow - fdtTrialNetworkErrorStart).TotalMinutes

            WriteLog("[TRIAL 120H] Network grace (exception): " &
                    lngMinutesOffline.ToString("F1") & " / " &
                    TRIAL_NETWORK_GRACE_MINUTES.ToString() & " minutes")

            If lngMinutesOffline >= TRIAL_NETWORK_GRACE_MINUTES Then

                fbolTrialExpired = True
                tmrTrial.Stop()

                WriteLog("[TRIAL 120H] Network grace exceeded (exception) - closing application.")

                MessageBox.Show(
                    Me,
                    "Unable to verify the TelreVex trial license." & vbCrLf & vbCrLf &
                    "The license server has been unavailable for five minutes." & vbCrLf & vbCrLf &
                    "Please check your internet connection and restart TelreVex.",
                    "TelreVex License",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)

                Me.Close()
            End If

        Finally

            ' The heartbeat resumes only while the form is alive, no expiry, shutdown or settings
            ' reload is in progress, and a trial session ID exists.
            If Not fbolTrialExpired AndAlso
               Not fbolTrialShutdownRunning AndAlso
               Not fbolTrialShutdownCompleted AndAlso
               Not fbolSettingsReload AndAlso
               Not Me.IsDisposed AndAlso
               Not Me.Disposing AndAlso
               Not String.IsNullOrWhiteSpace(TrialManager.GetTrialSessionID()) Then

                tmrTrial.Start()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Only volumes exactly equal to 0.8, 0.9 or 1 add a pause, of about 1.02, 1.05 or 1.08
    ''' seconds. Any other value completes without sleeping and plays nothing.
    ''' </summary>
    Public Shared Async Function PlayNAudioSoundAsync_Test(lstrPath As String, Optional lsngVolume As Single = 1.0F) As Task

        Await Task.Run(
            Sub()
                Select Case lsngVolume
                    Case 0.8F
                        Threading.Thread.Sleep(1020)
                    Case 0.9F
                        Threading.Thread.Sleep(1050)
                    Case 1
                        Threading.Thread.Sleep(1080)
                End Select
            End Sub)
    End Function

    ''' <summary>
    ''' The returned task completes when playback stops, whether it reaches the end or fails.
    ''' </summary>
    Public Shared Async Function PlayNAudioSoundAsync(filePath As String, Optional volume As Single = 1.0F) As Task

        Dim tcs As TaskCompletionSource(Of Boolean)
        Dim player As WaveOutEvent
        Dim reader As NAudio.Wave.AudioFileReader

        tcs = New TaskCompletionSource(Of Boolean)()

        ' Create and configure audio reader and player
        reader = New NAudio.Wave.AudioFileReader(filePath) With {.Volume = volume}
        player = New WaveOutEvent()

        ' Errors from stopping or disposing are swallowed, so SetResult always runs and the
        ' awaiting caller is never left waiting.
        AddHandler player.PlaybackStopped, Sub(sender, args)
                                               Try
                                                   If player IsNot Nothing AndAlso player.PlaybackState <> PlaybackState.Stopped Then
                                                       player.Stop()
                                                   End If
                                                   If player IsNot Nothing Then player.Dispose()
                                                   If reader IsNot Nothing Then reader.Dispose()
                                               Catch
                                               End Try
                                               tcs.SetResult(True)
                                           End Sub

        ' Start playback
        Try
            ' If Init or Play throws, the objects are disposed here and the exception reaches the
            ' caller, since the stop handler cannot be relied on to run.
            player.Init(reader)
            player.Play()
        Catch
            player.Dispose()
            reader.Dispose()
            Throw
        End Try

        ' Small delay to ensure playback starts before awaiting the TCS
        Await Task.Delay(10)

        ' Await playback to complete naturally or return immediately
        Await tcs.Task

    End Function


End Class
