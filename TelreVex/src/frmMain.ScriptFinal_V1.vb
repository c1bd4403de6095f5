' Plays the final-approach cabin sequence on a background worker: the paxsign sound, a
' crew-seats-for-landing announcement, a 20-second pause, the paxsign sound again, and a
' prepare-for-landing announcement. For each announcement it first looks for an airline-specific
' OGG file in a folder named by the upper-cased airline code. If found, that file is mixed over
' the cabin ambient loop at the cockpit and background volumes; otherwise a fixed WAV is played.
' Cancellation is polled between steps, and the Boolean result tells the caller whether the whole
' sequence finished.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Text.Json
Imports System.Xml.Serialization
Imports AutoUpdaterDotNET
Imports Microsoft.FlightSimulator.SimConnect
Imports Microsoft.VisualBasic.Devices
Imports Microsoft.Win32
Imports QRCoder
Imports SharpDX.DirectInput
Imports System.ComponentModel.Design
Imports NAudio.Wave
Imports NAudio.Dsp
Imports System.Media
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices

Partial Public Class frmMain

    ' ------------------------------------------------------------------------------
    '  Final Script (v1)
    '  Modified 02.07.2025
    ' ------------------------------------------------------------------------------
    Private Async Function Set_Play_Script_Final_V1(worker As BackgroundWorker, e As DoWorkEventArgs) As Task(Of Boolean)
        ' These base names are passed to FindFileInFolderAsync with the extension "ogg" to look up
        ' the airline's own recordings.
        Const chCrewSeatsLanding As String = "CrewSeatsLanding"
        Const chCallCabinSecureLanding As String = "CallCabinSecureLanding"

        ' 3) Final Sequence

        Dim strMainPath = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")
        ' A null Plan.Airline becomes an empty string, so the search then runs in the Cabin folder
        ' itself.
        Dim strAirlinePath = Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", If(Plan.Airline, "").ToUpperInvariant)
        Dim strCommonPath = Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")

        ' An OperationCanceledException sets e.Cancel, while any other exception is logged and
        ' shown in the status text; every path out of the Catch blocks returns False.
        Try

            If IsWorkerCancelled(worker, e) Then Return False

            ' --- Play Crew Seats Landing Announcement ---
            Await Task.Delay(1000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            Await AudioService.PlayWavAsync(strCommonPath, 1.0F).ConfigureAwait(False)

            Await Task.Delay(1000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            ' A null or blank result selects the default befland.wav below.
            Dim airlineCrewSeatsLanding = Await FindFileInFolderAsync(strAirlinePath, chCrewSeatsLanding, "ogg").ConfigureAwait(False)

            If Not String.IsNullOrWhiteSpace(airlineCrewSeatsLanding) Then
                ' Use airline-specific file with mixer (background + announcement)
                Await AudioService.PlayOggWithMixerAsync(airlineCrewSeatsLanding, strMainPath, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
            Else
                ' Use default WAV file (optionally layer background separately if needed)
                Await AudioService.PlayWavAsync(Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", "befland.wav"), 1.0F).ConfigureAwait(False)
            End If

            Await WriteLogAsync("Crew Seats Landing played.").ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            ' === 20s Pause ===
            For i As Integer = 1 To 20
                ' Waiting in twenty one-second steps lets a cancellation take effect within about
                ' a second instead of after the full 20 seconds.
                If IsWorkerCancelled(worker, e) Then Return False
                Await Task.Delay(1000).ConfigureAwait(False)
            Next

            If IsWorkerCancelled(worker, e) Then Return False

            ' --- Play Cabin Crew pre Landing Announcement ---
            Await AudioService.PlayWavAsync(strCommonPath, 1.0F).ConfigureAwait(False)

            Await Task.Delay(1000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            ' Same lookup as before; the fallback is cabincrewprepareforlanding.wav.
            Dim airlineCallCabinSecureLanding = Await FindFileInFolderAsync(strAirlinePath, chCallCabinSecureLanding, "ogg").ConfigureAwait(False)

            If Not String.IsNullOrWhiteSpace(airlineCallCabinSecureLanding) Then
                ' Use airline-specific file with mixer (background + announcement)
                Await AudioService.PlayOggWithMixerAsync(airlineCallCabinSecureLanding, strMainPath, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
            Else
                ' Use default WAV file (optionally layer background separately if needed)
                Await AudioService.PlayWavAsync(Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", "cabincrewprepareforlanding.wav"), 1.0F).ConfigureAwait(False)
            End If

            Await WriteLogAsync("Cabin Crew prepare for Landing played.").ConfigureAwait(False)

            SetStatusText("Final Script completed.")

            ' True is reached only after both announcements have played without cancellation or
            ' error.
            Return True

        Catch ex As OperationCanceledException
            ' Marking the DoWork arguments as cancelled tells the BackgroundWorker the run ended
            ' by cancellation rather than completing.
            e.Cancel = True
            Return False
        Catch ex As Exception
            WriteLog("Final script error: " & ex.Message)
            SetStatusText("Final error: " & ex.Message)
            Return False
        End Try

    End Function

End Class
