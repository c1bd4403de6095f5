' Plays the cabin descent sequence on a background worker: a seat-belt chime, then an
' airline-specific descent announcement mixed with the cabin ambient loop, or a generic descent
' WAV if no airline file exists. It then sets the descent flag and waits about 92 seconds before
' reporting completion. Cancellation is checked between steps. Returns True only if every step
' finishes; cancellation or any error returns False.
Imports System.ComponentModel
Imports System.IO
Imports SharpDX
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports TelreVex.clsShared
Imports System.Text.Json.Serialization
Imports System.Numerics
Imports NAudio.CoreAudioApi
Imports System.Double

Partial Public Class frmMain
    Inherits Form

    Private Async Function Set_Play_Script_Descent_V1(worker As BackgroundWorker, e As DoWorkEventArgs) As Task(Of Boolean)

        ' The ambient loop comes from the application's startup folder, while the other sounds
        ' come from fstrSoundFilePath.
        Dim cabinAmbientLoop As String = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")
        ' A Nothing airline becomes an empty segment, so ToUpperInvariant is never called on
        ' Nothing.
        Dim strAirlineFolder As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", If(Plan.Airline, "").ToUpperInvariant())
        Dim PAXSign As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")

        Try
            ' Abort if the worker has already been cancelled
            If IsWorkerCancelled(worker, e) Then Return False
            Await Task.Delay(1000).ConfigureAwait(False)
            ' Step 1: Play seat belts on sign (sound)
            If IsWorkerCancelled(worker, e) Then Return False
            Await AudioService.PlayWavAsync(PAXSign, 1.0F).ConfigureAwait(False)

            Await Task.Delay(1000).ConfigureAwait(False)

            ' Step 2: Descent announcement
            If IsWorkerCancelled(worker, e) Then Return False

            ' Try to find an airline-specific seatbelts OGG file
            Dim strSeatbeltsOGG As String = Await modFunction.FindFileInFolderAsync(strAirlineFolder, "DescentSeatbelts", "ogg").ConfigureAwait(False)
            ' A blank search result means no airline-specific announcement exists.
            If Not String.IsNullOrWhiteSpace(strSeatbeltsOGG) Then
                ' Play the found OGG mixed with the cabin ambient loop
                Await AudioService.PlayOggWithMixerAsync(strSeatbeltsOGG, cabinAmbientLoop, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
            Else
                ' No OGG found - play the default cabin descent WAV
                Await AudioService.PlayWavAsync(Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "descent.wav"), 1.0F).ConfigureAwait(False)
            End If

            Await WriteLogAsync("Descent played.").ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            ' The flag is set only after the announcement and a cancellation check.
            fbolDescentFlag = True

            ' Step 3: Wait 90 intervals, checking for cancellation each time
            Dim secondCounter As Integer = 1
            ' The counter runs from 1 to 90, so the body runs 90 times. Cancellation is checked
            ' before each one-second delay, so a cancel is noticed within about a second.
            Do
                If IsWorkerCancelled(worker, e) Then Return False

                Await Task.Delay(1000).ConfigureAwait(False)

                secondCounter += 1
            Loop While secondCounter <= 90

            If IsWorkerCancelled(worker, e) Then Return False

            ' Step 4: Final pause before completion
            Await Task.Delay(1000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            SetStatusText("Descent Script completed.")

            Return True

        Catch ex As OperationCanceledException
            ' Setting e.Cancel reports the run to the BackgroundWorker as cancelled rather than
            ' failed.
            e.Cancel = True
            Return False
        Catch ex As Exception
            ' Other exceptions are logged and shown in the status bar, not rethrown.
            modFunction.WriteLog("Descent script error: " & ex.Message)
            SetStatusText("Descent error: " & ex.Message)
            Return False
        End Try
    End Function

End Class
