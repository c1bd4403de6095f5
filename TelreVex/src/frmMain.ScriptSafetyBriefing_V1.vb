' Plays a timed sequence of cabin announcements as a background-worker script: the pre-briefing,
' the safety briefing, then the crew-seats-for-takeoff call. Each stage waits first, and the first
' two also play the passenger sign chime. Airline recordings in Ogg format are looked up in a
' folder named after the upper-cased airline code and mixed over the cabin ambience loop. The
' function returns True only if all three stages finish.
Imports AutoUpdaterDotNET
Imports Fleck
Imports Microsoft.Extensions.Configuration
Imports Microsoft.Extensions.Configuration.Json
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports NVorbis
Imports System.Buffers
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.ServiceModel
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Threading.Channels
Imports Websocket.Client

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Script"

    Private Async Function Set_Play_Script_SafetyBriefing_V1(worker As BackgroundWorker, e As DoWorkEventArgs) As Task(Of Boolean)

        ' The ambience loop is read from the application folder, while the announcements come from
        ' fstrSoundFilePath.
        Dim strCabinAmbiance As String = System.IO.Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")
        ' A Nothing airline makes the path the Cabin folder itself; an airline of "abc" gives
        ' ...\Cabin\ABC.
        Dim strAirlineFolderPath As String = IO.Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", If(Plan.Airline, "").ToUpperInvariant)
        Dim strPaxSignFile As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")

        Try

            ' Cancellation is only checked at these points, so a running delay or playback
            ' finishes before the script stops.
            If IsWorkerCancelled(worker, e) Then Return False

            'PRE SAFETY BRIEFING
            Await Task.Delay(5000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            Await AudioService.PlayWavAsync(strPaxSignFile, 1.0F).ConfigureAwait(False)

            Await Task.Delay(1000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            ' A blank result means no airline recording exists; this stage then plays nothing, yet
            ' the log line below is still written.
            Dim preSafetyBriefing As String = Await modFunction.FindFileInFolderAsync(strAirlineFolderPath, "PreSafetyBriefing", "ogg").ConfigureAwait(False)

            If Not String.IsNullOrWhiteSpace(preSafetyBriefing) Then
                Await AudioService.PlayOggWithMixerAsync(preSafetyBriefing, strCabinAmbiance, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
            End If

            Await WriteLogAsync("PreSafetyBriefing played.").ConfigureAwait(False)


            'SAFETY BRIEFING 
            If IsWorkerCancelled(worker, e) Then Return False

            Await Task.Delay(5000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            Await AudioService.PlayWavAsync(strPaxSignFile, 1.0F).ConfigureAwait(False)

            Await Task.Delay(1000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            Dim safetyBriefing As String = Await modFunction.FindFileInFolderAsync(strAirlineFolderPath, "SafetyBriefing", "ogg").ConfigureAwait(False)

            If Not String.IsNullOrWhiteSpace(safetyBriefing) Then
                Await AudioService.PlayOggWithMixerAsync(safetyBriefing, strCabinAmbiance, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
            Else
                ' Unlike the pre-briefing, this stage falls back to a generic WAV when the airline
                ' has no recording.
                Await AudioService.PlayWavAsync(Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "SafetyBriefing.wav"), 1.0F).ConfigureAwait(False)
            End If

            Await WriteLogAsync("SafetyBriefing played.").ConfigureAwait(False)

            'CABIN CREW PREPARE FOR TAKEOFF / SEATS
            If IsWorkerCancelled(worker, e) Then Return False

            ' There is a 20-second gap between the end of the safety briefing and the crew call.
            Await Task.Delay(20000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            Dim takeoffFile As String = Await modFunction.FindFileInFolderAsync(strAirlineFolderPath, "CrewSeatsTakeoff", "ogg").ConfigureAwait(False)


            If Not String.IsNullOrWhiteSpace(takeoffFile) Then
                Await AudioService.PlayOggWithMixerAsync(takeoffFile, strCabinAmbiance, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
            Else
                Await AudioService.PlayWavAsync(Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "cabincrewpreparefortakeoff.wav"), 1.0F).ConfigureAwait(False)
            End If
            Await WriteLogAsync("Cabin Crew prepare for Takeoff played.").ConfigureAwait(False)

            ' The status text is set here only after all three stages have run.
            SetStatusText("SafetyBriefing Script completed.")
            Return True
        Catch oex As OperationCanceledException
            e.Cancel = True
            Return False
        Catch ex As Exception
            WriteLog("SafetyBriefing script error: " & ex.Message)
            SetStatusText("SafetyBriefing error: " & ex.Message)
            Return False
        End Try

    End Function

#End Region

End Class
