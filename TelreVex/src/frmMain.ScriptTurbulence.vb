' Two cabin-announcement scripts for a BackgroundWorker, each waiting a second, playing the
' passenger-sign chime, waiting again, then playing an announcement over the cabin ambient loop.
' Cancellation is polled through IsWorkerCancelled between steps. An OperationCanceledException
' sets e.Cancel instead. Both return True only when they reach the end, and False on cancellation
' or any caught exception. Announcement clips come either from a folder named after the plan's
' airline in upper case or from fixed wav files under fstrSoundFilePath.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Reflection.Metadata.ProjectProperties
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Text.Json
Imports System.Threading.Thread
Imports System.Windows.Markup.JavaScriptProjection
Imports TelreVex.AudioManager
Imports TelreVex.AudioService
Imports TelreVex.frmWhisperModels
Imports TelreVex.modFunction
Imports Microsoft.VisualBasic.CompilerServices
Imports NAudio.CoreAudioApi
Imports NAudio.Utils
Imports Newtonsoft.Json
Imports QRCoder
Imports sherpa_onnx
Imports Windows.Media.Protection.PlayReady

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Returns True only after the clip has played and the log line is written. Each cancellation
    ''' point returns False without further audio.
    ''' </summary>
    Private Async Function Set_Play_Script_DoorsOpen_V1(worker As BackgroundWorker, e As DoWorkEventArgs) As Task(Of Boolean)
        Try
            ' The ambient loop is resolved from the application's startup folder, unlike every
            ' other sound here, which comes from fstrSoundFilePath.
            Dim cabinAmbientPath As String = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")
            ' A plan without an airline gives the Cabin folder itself.
            Dim cabinSoundsPath As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", If(Plan.Airline, "").ToUpperInvariant())
            Dim cabinPaxSignPath As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")

            ' 1) Wait 1 second (non‐blocking)
            If IsWorkerCancelled(worker, e) Then Return False
            ' With ConfigureAwait(False), the rest of the method may resume on a thread-pool
            ' thread, so the later status and log calls can run off the UI thread.
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then Return False

            ' 3) Play PAX_SIGN
            Await AudioService.PlayWavAsync(cabinPaxSignPath, 1.0F).ConfigureAwait(False)

            ' 4) Wait 1 second
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then Return False

            ' 5) Play DOORS_OPEN if exist 
            Dim doorsOpenActivePath As String = Await FindFileInFolderAsync(cabinSoundsPath, "DisarmDoors", "ogg").ConfigureAwait(False)
            If Not String.IsNullOrWhiteSpace(doorsOpenActivePath) Then
                ' The clip plays at the cockpit volume and the ambient loop plays underneath it at
                ' the background volume.
                Await AudioService.PlayOggWithMixerAsync(
                    doorsOpenActivePath, cabinAmbientPath,
                    fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
            Else
                ' The fallback wav plays alone at full volume, with no ambient mix.
                Await AudioService.PlayWavAsync(Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "doors_manual.wav"), 1.0F).ConfigureAwait(False)
            End If

            If IsWorkerCancelled(worker, e) Then Return False

            Await WriteLogAsync("Doors Open played.").ConfigureAwait(False)
            SetStatusText("Doors Open Script completed.")
            Return True

        Catch oex As OperationCanceledException
            ' Marking e.Cancel lets the worker report cancellation rather than an error.
            e.Cancel = True
            Return False
        Catch ex As Exception
            ' Other exceptions are logged, shown in the status bar and swallowed, so the caller
            ' only sees False.
            WriteLog("Doors Open script error: " & ex.Message)
            SetStatusText("Doors Open error: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Follows the doors-open sequence, but Config("CabinSource") chooses where the announcement
    ''' comes from.
    ''' </summary>
    Private Async Function Set_Play_Script_Turbulence(worker As BackgroundWorker, e As DoWorkEventArgs) As Task(Of Boolean)
        Try
            Dim cabinAmbientPath As String = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")
            Dim cabinSoundsPath As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", If(Plan.Airline, "").ToUpperInvariant())
            Dim cabinPaxSignPath As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")

            ' 1) Wait 1 second (non‐blocking)
            If IsWorkerCancelled(worker, e) Then Return False
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then Return False

            ' 3) Play PAX_SIGN
            Await AudioService.PlayWavAsync(cabinPaxSignPath, 1.0F).ConfigureAwait(False)

            ' 4) Wait 1 second
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then Return False

            ' 5) Play TURBULENCE if exist 
            If Config("CabinSource") = "0" Then
                Dim turbulencePath As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "turbulence.wav")
                If File.Exists(turbulencePath) Then
                    ' Unlike the ogg branch, the announcement is mixed at a fixed volume of 1.0
                    ' rather than the cockpit volume.
                    Await AudioService.PlayWavWithMixerAsync(turbulencePath, cabinAmbientPath, 1.0F, fsngCabinBackgroundVolume).ConfigureAwait(False)

                    Await WriteLogAsync($"TelreVex Turbulence played.").ConfigureAwait(False)

                Else
                    ' A missing file is only logged, so the script still completes and returns
                    ' True.
                    Await WriteLogAsync($"TelreVex Turbulence not found: {turbulencePath}").ConfigureAwait(False)

                End If

            Else
                Dim turbulenceActivePath As String = Await FindFileInFolderAsync(cabinSoundsPath, "Turbulence", "ogg").ConfigureAwait(False)

                ' Checked right after the folder search so a cancel during the lookup skips
                ' playback.
                If IsWorkerCancelled(worker, e) Then Return False

                If Not String.IsNullOrWhiteSpace(turbulenceActivePath) Then
                    Await AudioService.PlayOggWithMixerAsync(turbulenceActivePath, cabinAmbientPath, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)

                    Await WriteLogAsync("Fenix Turbulence played.").ConfigureAwait(False)

                Else
                    Await WriteLogAsync("Fenix Turbulence not found.").ConfigureAwait(False)

                End If

            End If

            ' A cancel requested while the announcement was playing still makes the script return
            ' False.
            If IsWorkerCancelled(worker, e) Then Return False

            SetStatusText("Turbulence Script completed.")
            Return True

        Catch oex As OperationCanceledException
            e.Cancel = True
            Return False
        Catch ex As Exception
            WriteLog("Turbulence script error: " & ex.Message)
            SetStatusText("Turbulence error: " & ex.Message)
            Return False
        End Try
    End Function

End Class
