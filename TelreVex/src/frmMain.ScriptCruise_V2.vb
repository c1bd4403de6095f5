' Two async cruise-phase scripts run from a BackgroundWorker, each returning True when it finishes
' and False on cancellation or error. V2 waits one second, reads the CabinSource setting, and only
' when it equals "0" plays the cruise announcement, waits thirty seconds, then plays the
' electronic-devices announcement, each mixed over the cabin ambient loop. IsWorkerCancelled is
' polled between steps and inside every wait, so a cancel is seen within about one second. V1
' keeps the same timing and cancellation skeleton but plays no audio.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.Json
Imports Microsoft.FlightSimulator.SimConnect
Imports NAudio

Partial Public Class frmMain


    ''' <summary>
    ''' Every awaited call uses ConfigureAwait(False), so the rest of the method may resume on a
    ''' thread-pool thread rather than the caller's context.
    ''' </summary>
    Private Async Function Set_Play_Script_Cruise_V2(worker As BackgroundWorker, e As System.ComponentModel.DoWorkEventArgs) As Task(Of Boolean)
        ' ------------------------------------------------------------
        ' Cruise Announcement Script
        ' ------------------------------------------------------------
        Dim fstrSoundFile As String
        Dim pstrCabinSource As String
        ' The ambient loop path is built from Application.StartupPath, while the announcements use
        ' fstrSoundFilePath, so the two files can come from different folders.
        Dim pstrLoopFile As String

        ' --- Pfade (absolut, kein Fallback auf Root!) -----------------
        pstrLoopFile = Path.Combine(Application.StartupPath,
                                "Sounds", "Cabin", "cabinambientloop.wav")


        Try
            ' --- Check for Cancellation/Pause at the START of the Script

            If IsWorkerCancelled(worker, e) Then Return False

            Await Task.Delay(1000).ConfigureAwait(False)

            ' --- Check for Cancellation/Pause ---
            If IsWorkerCancelled(worker, e) Then Return False

            ' ========================================================
            '  ”2) Background loop"
            ' ========================================================

            pstrCabinSource = Config("CabinSource")

            ' Only the exact string "0" selects the announcement branch; any other setting value
            ' goes to the skip branch.
            Await WriteLogAsync($"[CRUISE] Set_Play_Script_Cruise started | CabinSource={pstrCabinSource}").ConfigureAwait(False)

            ' ========================================================
            '  ”3) Cruise Announcement"
            ' ========================================================

            If pstrCabinSource = "0" Then

                fstrSoundFile = Path.Combine({fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "cruise.wav"})

                ' A missing announcement is only logged, so the script still runs the
                ' thirty-second wait and the next announcement instead of failing.
                If File.Exists(fstrSoundFile) Then

                    ' The announcement plays at full volume over the loop at
                    ' fsngCabinBackgroundVolume; because the call is awaited, the cancel check and
                    ' wait below start only after it completes.
                    Await AudioService.PlayWavWithMixerAsync(fstrSoundFile, pstrLoopFile, 1.0F, fsngCabinBackgroundVolume).ConfigureAwait(False)

                    Await WriteLogAsync($"TelreVex Cruise Announcement played.").ConfigureAwait(False)

                Else

                    Await WriteLogAsync($"TelreVex Cruise Announcement not found: {fstrSoundFile}").ConfigureAwait(False)

                End If

                ' --- Check for Cancellation/Pause ---
                If IsWorkerCancelled(worker, e) Then Return False

                ' ========================================================
                '  ”4) Electronic Devices"
                ' ========================================================

                For i = 1 To 30
                    ' --- Check for Cancellation/Pause ---
                    If IsWorkerCancelled(worker, e) Then Return False
                    ' Thirty one-second delays give about thirty seconds, with the cancel check
                    ' before each delay.
                    Await Task.Delay(1000).ConfigureAwait(False)
                Next

                ' --- Check for Cancellation/Pause ---
                If IsWorkerCancelled(worker, e) Then Return False

                fstrSoundFile = Path.Combine({fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "electronicdevices.wav"})

                If File.Exists(fstrSoundFile) Then

                    ' Mixed the same way as the cruise announcement, with the same ambient loop
                    ' and background volume.
                    Await AudioService.PlayWavWithMixerAsync(fstrSoundFile, pstrLoopFile, 1.0F, fsngCabinBackgroundVolume).ConfigureAwait(False)

                    Await WriteLogAsync($"TelreVex Electronic Devices Announcement played.").ConfigureAwait(False)

                Else

                    Await WriteLogAsync($"TelreVex Electronic Devices Announcement not found: {fstrSoundFile}").ConfigureAwait(False)

                End If

            Else

                ' The skip branch still reaches the final cancel check and returns True.
                Await WriteLogAsync("Cruise Announcement skipped - CabinSource=Fenix.").ConfigureAwait(False)

            End If

            ' --- Check for Cancellation/Pause ---
            If IsWorkerCancelled(worker, e) Then Return False

            ' Reached by either branch once the last cancel check passes.
            SetStatusText($"Cruise Script completed.")

            Return True

        Catch ex As OperationCanceledException
            ' Setting e.Cancel marks the worker's run as cancelled, not as failed.
            e.Cancel = True
            Return False
        Catch ex As Exception
            ' Any other exception is logged and shown in the status text, and the script reports
            ' False.
            WriteLog($"Cruise script error: {ex.Message}")
            SetStatusText($"Cruise error: {ex.Message}")
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Waits about 1 + 1 + 300 + 1 seconds in total with cancel checks in between and plays
    ''' nothing, then reports completion like V2.
    ''' </summary>
    Private Async Function Set_Play_Script_Cruise_V1(worker As BackgroundWorker, e As System.ComponentModel.DoWorkEventArgs) As Task(Of Boolean)
        ' ------------------------------------------------------------
        ' Cruise Announcement Script - REMOVED, Still here as a reference
        ' ------------------------------------------------------------

        Try

            ' --- Check for Cancellation/Pause at the START of the Script
            If IsWorkerCancelled(worker, e) Then Return False

            ' ========================================================
            '  ”1) Background loop"
            ' ========================================================

            Await Task.Delay(1000).ConfigureAwait(False)

            ' ========================================================
            '  ”2) Cruise Announcement"
            ' ========================================================

            ' --- Check for Cancellation/Pause at the START of the Script
            If IsWorkerCancelled(worker, e) Then Return False

            Await Task.Delay(1000).ConfigureAwait(False)

            ' --- Check for Cancellation/Pause ---
            If IsWorkerCancelled(worker, e) Then Return False

            ' 300 one-second delays give the five minutes, and each iteration checks for
            ' cancellation first.
            For j = 1 To 300 ' 5 Minutes
                ' --- Check for Cancellation/Pause ---
                If IsWorkerCancelled(worker, e) Then Return False
                Await Task.Delay(1000).ConfigureAwait(False)
            Next

            ' ========================================================
            '  ”3) Electronic Devices"
            ' ========================================================

            ' --- Check for Cancellation/Pause ---
            If IsWorkerCancelled(worker, e) Then Return False

            ' A final one-second delay in place of the electronic-devices step.
            Await Task.Delay(1000).ConfigureAwait(False)

            ' --- Check for Cancellation/Pause ---
            If IsWorkerCancelled(worker, e) Then Return False

            SetStatusText($"Cruise Script completed.")
            Return True

        Catch ex As OperationCanceledException
            ' Same cancellation handling as V2, so the caller sees both versions fail or cancel
            ' alike.
            e.Cancel = True
            Return False
        Catch ex As Exception
            WriteLog($"Cruise script error: {ex.Message}")
            SetStatusText($"Cruise error: {ex.Message}")
            Return False
        End Try

    End Function


End Class
