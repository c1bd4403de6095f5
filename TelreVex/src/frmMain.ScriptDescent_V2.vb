' Runs the descent cabin sequence as an asynchronous background-worker step: a seatbelt chime,
' then a descent announcement chosen by the CabinSource setting, then a wait of about ninety
' seconds before reporting completion. IsWorkerCancelled is polled between steps, and a cancel at
' any check returns False. The shared descent flag is set only after the announcement stage, so
' cancelling earlier leaves it unchanged.
Imports System.ComponentModel
Imports System.IO
Imports Microsoft.VisualBasic.Devices
Imports System.Diagnostics.Eventing.Reader
Imports System.Net.Http
Imports Microsoft.FlightSimulator.SimConnect
Imports CFIT.AppLogger
Imports NAudio
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports System.Windows.Forms

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Async Function Set_Play_Script_Descent_V2(ByVal worker As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs) As Task(Of Boolean)
        Dim paxSignPath As String
        Dim cabinambientpath As String
        Dim seatpath As String

        ' Sound paths
        cabinambientpath = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")
        ' When Plan.Airline is Nothing the empty segment leaves the path at the Cabin folder
        ' itself; otherwise the upper-cased airline code names the subfolder.
        seatpath = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", If(Plan.Airline, "").ToUpperInvariant)
        paxSignPath = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")

        Try

            ' ======================
            ' STAGE 1 — Descent chimes (ground-safe)
            ' ======================
            If IsWorkerCancelled(worker, e) Then Return False
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then Return False
            Await AudioService.PlayWavAsync(paxSignPath, 1.0F).ConfigureAwait(False)
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then Return False

            ' ======================
            ' STAGE 2 — PA based on cabin source
            ' ======================
            If Config("CabinSource") = "0" Then
                ' A CabinSource of "0" plays the bundled WAV mixed over the ambient loop; any
                ' other value searches the airline folder for an OGG file.
                Dim cabinAnnouncement As String =
            Path.Combine(fstrSoundFilePath,
                         "Sounds", "Cabin", "Announcements",
                         "descent.wav")
                ' A missing announcement is only logged, and the script still goes on to the
                ' monitoring window.
                If File.Exists(cabinAnnouncement) Then

                    Await AudioService.PlayWavWithMixerAsync(
                            cabinAnnouncement,
                            cabinambientpath,
                            1.0F, fsngCabinBackgroundVolume
                            ).ConfigureAwait(False)

                    Await WriteLogAsync("TelreVex Descent played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("TelreVex Descent not found: " & cabinAnnouncement).ConfigureAwait(False)
                End If
            Else
                ' Fenix PA
                Dim seatbeltsFile As String = Await FindFileInFolderAsync(seatpath, "DescentSeatbelts", "ogg").ConfigureAwait(False)
                ' An empty or whitespace result counts as not found and is only logged.
                If String.IsNullOrWhiteSpace(seatbeltsFile) Then
                    Await WriteLogAsync("Fenix DescentSeatbelts not found.").ConfigureAwait(False)
                Else
                    ' Unlike the fixed 1.0 volume used for the WAV announcement, this announcement
                    ' plays at the cockpit volume setting.
                    Await AudioService.PlayOggWithMixerAsync(seatbeltsFile, cabinambientpath, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("Fenix Descent played.").ConfigureAwait(False)
                End If
            End If

            If IsWorkerCancelled(worker, e) Then Return False

            fbolDescentFlag = True

            ' ======================
            ' STAGE 3 — Monitoring window
            ' ======================
            For i As Integer = 1 To 90
                ' Checking every second means a cancel is noticed within about one second; the
                ' loop plus the final delay totals roughly 91 seconds.
                If IsWorkerCancelled(worker, e) Then Return False
                Await Task.Delay(1000).ConfigureAwait(False)
            Next

            If IsWorkerCancelled(worker, e) Then Return False
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then Return False

            SetStatusText("Descent Script completed.")
            Return True

        Catch opEx As OperationCanceledException
            ' Cancellation is reported through e.Cancel rather than being logged as an error.
            e.Cancel = True
            Return False
        Catch ex As Exception
            ' Any other failure is logged and shown in the status bar, and a descent flag that was
            ' already set stays set.
            WriteLog("Descent script error: " & ex.Message)
            SetStatusText("Descent error: " & ex.Message)
            Return False
        End Try
    End Function


End Class
