' Plays a timed cabin safety-briefing announcement sequence from a BackgroundWorker and reports
' whether it ran to the end. The "CabinSource" setting picks one of two paths. With "0", a PA
' chime is followed by a single generic safety WAV. With any other value, chimes alternate with up
' to three OGG files looked up in an airline-specific folder. Each announcement is mixed over a
' cabin ambient loop, and every missing file is logged and skipped rather than aborting the
' sequence.
Imports System.ComponentModel
Imports System.Data.SqlTypes
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Reflection.Metadata
Imports System.Runtime.CompilerServices
Imports System.Text.Json.Serialization
Imports System.Windows.Forms.MonthCalendar
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports Microsoft.FlightSimulator.SimConnect
Imports Microsoft.Win32
Imports NAudio.Wave
Imports Newtonsoft.Json
Imports QRCoder
Imports sherpa_onnx
Imports SharpDX
Imports SharpDX.DirectInput
Imports Fleck

Partial Public Class frmMain

    ''' <summary>
    ''' Returns True only after every step has run, and False on cancellation or on any exception.
    ''' </summary>
    Private Async Function Set_Play_Script_SafetyBriefing_V2(worker As BackgroundWorker, e As DoWorkEventArgs) As Task(Of Boolean)
        ' The ambient loop is always taken from the application folder, while the announcements
        ' come from fstrSoundFilePath.
        Dim backgroundSoundPath As String = IO.Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")
        ' A null airline becomes an empty string, so ToUpperInvariant never throws on it; a
        ' non-null code such as "dlh" selects the folder "DLH".
        Dim safetyBriefingPath As String = IO.Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", If(Plan.Airline, "").ToUpperInvariant)

        ' --- 1. PA Beep und Hintergrund STARTEN ---
        Dim paxsignPath As String = IO.Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")

        Try
            ' Cancellation is only noticed at these checks, so a running delay or playback always
            ' finishes before the sequence stops.
            If IsWorkerCancelled(worker, e) Then Return False

            ' Pause of 5 seconds before the first chime.
            Await Task.Delay(5000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            ' Any value other than "0" takes the airline-specific OGG path below.
            If Config.Item("CabinSource") = "0" Then
                If IO.File.Exists(paxsignPath) Then
                    Await AudioService.PlayWavAsync(paxsignPath, 1.0F).ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Pax Sign WAV not found: " & paxsignPath).ConfigureAwait(False)
                End If

                Await Task.Delay(1000).ConfigureAwait(False)

                If IsWorkerCancelled(worker, e) Then Return False

                ' --- 2. Allgemeinen Ansage starten ---
                Dim fullAnnouncementPath As String = IO.Path.Combine(New String() {Me.fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "safety.wav"})

                If IO.File.Exists(fullAnnouncementPath) Then
                    ' The announcement plays at full volume while the ambient loop plays
                    ' underneath it at the configured cabin background volume.
                    Await AudioService.PlayWavWithMixerAsync(fullAnnouncementPath, backgroundSoundPath, 1.0F, Me.fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("TelreVex SafetyBriefing played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("TelreVex SafetyBriefing not found: " & fullAnnouncementPath).ConfigureAwait(False)
                End If

                If IsWorkerCancelled(worker, e) Then Return False
            Else
                ' Unlike the "0" branch, this chime is played without first checking that the file
                ' exists.
                Await AudioService.PlayWavAsync(paxsignPath, 1.0F).ConfigureAwait(False)
                Await Task.Delay(1000).ConfigureAwait(False)

                If IsWorkerCancelled(worker, e) Then Return False

                ' ============================================================
                ' 2. Start BEFORE TAKEOFF
                ' ============================================================

                Dim presafetyFile As String =
                    Await FindFileInFolderAsync(safetyBriefingPath, "PreSafetyBriefing", "ogg").ConfigureAwait(False)

                ' A blank result from FindFileInFolderAsync is treated as "not found": the step is
                ' logged and then skipped.
                If Not String.IsNullOrWhiteSpace(presafetyFile) Then
                    ' On this path, announcements use the cockpit cabin volume rather than the
                    ' fixed 1.0 used for the chimes.
                    Await AudioService.PlayOggWithMixerAsync(presafetyFile, backgroundSoundPath,
                                               Me.fsngCabinCockpitVolume, Me.fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("Fenix PreSafetyBriefing played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Fenix PreSafetyBriefing not found.").ConfigureAwait(False)
                End If

                If IsWorkerCancelled(worker, e) Then Return False

                ' Not counting playback time, this path waits 5 s at the start, then 1 s, 5 s, 1 s
                ' and 20 s, which comes to at least 32 s overall.
                Await Task.Delay(5000).ConfigureAwait(False)

                If IsWorkerCancelled(worker, e) Then Return False

                Await AudioService.PlayWavAsync(paxsignPath, 1.0F).ConfigureAwait(False)
                Await Task.Delay(1000).ConfigureAwait(False)

                If IsWorkerCancelled(worker, e) Then Return False

                Dim safetyBriefingFile As String =
                    Await FindFileInFolderAsync(safetyBriefingPath, "SafetyBriefing", "ogg").ConfigureAwait(False)

                If Not String.IsNullOrWhiteSpace(safetyBriefingFile) Then
                    Await AudioService.PlayOggWithMixerAsync(safetyBriefingFile, backgroundSoundPath,
                                               Me.fsngCabinCockpitVolume, Me.fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("Fenix SafetyBriefing played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Fenix SafetyBriefing not found.").ConfigureAwait(False)
                End If

                If IsWorkerCancelled(worker, e) Then Return False

                ' ============================================================
                ' 4. Start CrewSeatsTakeoff
                ' ============================================================
                Await Task.Delay(20000).ConfigureAwait(False)

                ' This gap after the main briefing spaces out the crew-seats call. The check after
                ' it stops the sequence before that last file is even looked up.
                If IsWorkerCancelled(worker, e) Then Return False

                Dim crewSeatsTakeoffFile As String =
                    Await FindFileInFolderAsync(safetyBriefingPath, "CrewSeatsTakeoff", "ogg").ConfigureAwait(False)

                If Not String.IsNullOrWhiteSpace(crewSeatsTakeoffFile) Then
                    Await AudioService.PlayOggWithMixerAsync(crewSeatsTakeoffFile, backgroundSoundPath,
                                               Me.fsngCabinCockpitVolume, Me.fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("Fenix Cabin Crew prepare for Takeoff played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Fenix CrewSeatsTakeoff not found.").ConfigureAwait(False)
                End If
            End If

            ' The status is updated only on the path that was not cancelled and threw no error.
            SetStatusText("SafetyBriefing Script completed.")

            Return True
        Catch ce As OperationCanceledException
            ' Setting e.Cancel marks the worker run as cancelled for its RunWorkerCompleted
            ' handler, rather than reporting it as an error.
            e.Cancel = True
            Return False
        Catch ex As Exception
            ' Other errors are written to the log and the status bar but not rethrown, so the
            ' caller only sees False.
            WriteLog("SafetyBriefing script error: " & ex.Message)
            SetStatusText("SafetyBriefing error: " & ex.Message)
            Return False
        End Try
    End Function

End Class
