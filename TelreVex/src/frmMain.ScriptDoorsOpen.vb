' Two async routines play a doors-open cabin announcement from a background worker, and return
' True only when the sequence finishes. The CabinSource setting picks the sound: "0" plays a WAV
' announcement, and any other value plays an OGG found in a folder named after the plan's airline.
' Either sound is mixed with an ambient loop. Cancellation is checked after each delay and after
' playback, so a cancel request stops the sequence at the next checkpoint. The second routine
' first plays a passenger sign chime, and it does not schedule the navigation lights display
' refresh.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.WebSockets
Imports System.Runtime.InteropServices.JavaScript.JSType
Imports System.Text.Json

Imports Microsoft.FlightSimulator.SimConnect
Imports Microsoft.VisualBasic.ApplicationServices
Imports NAudio
Imports NAudio.Utils

Imports NAudio.Wave
Imports sherpa_onnx
Imports Websocket.Client

Partial Public Class frmMain
    Inherits Form

    Private Async Function Set_Play_Script_DoorsOpen(worker As BackgroundWorker, e As System.ComponentModel.DoWorkEventArgs) As Task(Of Boolean)
        ' Compute file paths.
        Dim cabinAmbientLoop As String = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")
        ' If(Plan.Airline, "") keeps ToUpperInvariant from being called on Nothing; an airline of
        ' "abc" gives the folder "ABC".
        Dim Buffer_Disarm As String = Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", If(Plan.Airline, "").ToUpperInvariant())

        Try
            If IsWorkerCancelled(worker, e) Then
                Return False
            End If

            ' Wait 1 second (non-blocking) then proceed.
            Await Task.Delay(1000).ConfigureAwait(False)
            ' This check follows the delay, so a cancel that arrives during the wait skips all
            ' playback.
            If IsWorkerCancelled(worker, e) Then
                Return False
            End If

            ' Play the door announcement.
            If Config("CabinSource") = "0" Then
                ' The WAV announcement plays at a fixed 1.0 announcement volume, while the OGG
                ' branch uses the cockpit volume.
                Dim doorsManual As String = Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "doorsmanual.wav")
                If File.Exists(doorsManual) Then
                    ' The ambient loop is read from the application's startup folder, not from
                    ' fstrSoundFilePath.
                    Await AudioService.PlayWavWithMixerAsync(doorsManual, cabinAmbientLoop, 1.0F, Me.fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("TelreVex Doors Manual played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("TelreVex Doors Manual not found: " & doorsManual).ConfigureAwait(False)
                End If
            Else ' Play the Fenix disarm doors sound.
                ' A null or whitespace result counts as not found, so nothing plays and only a log
                ' line is written.
                Dim fxDisarm As String = Await FindFileInFolderAsync(Buffer_Disarm, "DisarmDoors", "ogg").ConfigureAwait(False)
                If Not String.IsNullOrWhiteSpace(fxDisarm) Then
                    Await AudioService.PlayOggWithMixerAsync(fxDisarm, cabinAmbientLoop, Me.fsngCabinCockpitVolume, Me.fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("Fenix Disarm Doors played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Fenix DisarmDoors not found.").ConfigureAwait(False)
                End If
            End If

            ' A cancel that arrives during playback still returns False, even though the sound has
            ' already played.
            If IsWorkerCancelled(worker, e) Then
                Return False
            End If

            SetStatusText("Doors Open Script completed.")
            ' BeginInvoke posts the refresh to the UI thread because ConfigureAwait(False) may
            ' resume on a pool thread. The guard avoids calling it on a disposed form or one
            ' without a window handle.
            If Not Me.IsDisposed AndAlso Me.IsHandleCreated Then
                Me.BeginInvoke(New Action(AddressOf UpdateNavLightsDisplay))
            End If
            Return True

        Catch ocEx As OperationCanceledException
            ' Setting e.Cancel lets the BackgroundWorker report the run as cancelled instead of
            ' completed.
            e.Cancel = True
            Return False

        Catch ex As Exception
            ' Any other failure returns False after being logged and shown in the status bar; it
            ' is not rethrown to the worker.
            WriteLog("Doors Open script error: " & ex.Message)
            SetStatusText("Doors Open error: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This follows the same flow as Set_Play_Script_DoorsOpen, with a chime and an extra
    ''' one-second delay before the announcement, about two seconds in all. It ends without the
    ''' navigation lights refresh.
    ''' </summary>
    Private Async Function Set_Play_Script_DoorsOpen_V2(worker As BackgroundWorker, e As System.ComponentModel.DoWorkEventArgs) As Task(Of Boolean)
        ' Compute file paths.
        Dim cabinAmbientLoop As String = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")
        Dim Buffer_Disarm As String = Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", If(Plan.Airline, "").ToUpperInvariant())
        Dim Paxsign_Sound As String = Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")

        Try
            If IsWorkerCancelled(worker, e) Then
                Return False
            End If

            ' Wait 1 second (non-blocking) then play the pax sign sound.
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then
                Return False
            End If
            ' The chime plays on its own at volume 1.0, without the ambient loop mixer used for
            ' the announcement.
            Await AudioService.PlayWavAsync(Paxsign_Sound, 1.0F).ConfigureAwait(False)

            ' Wait 1 second (non-blocking) then proceed.
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then
                Return False
            End If

            ' Play the door announcement.
            If Config("CabinSource") = "0" Then
                Dim doorsManual As String = Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "doorsmanual.wav")
                If File.Exists(doorsManual) Then
                    Await AudioService.PlayWavWithMixerAsync(doorsManual, cabinAmbientLoop, 1.0F, Me.fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("TelreVex Doors Manual played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("TelreVex Doors Manual not found: " & doorsManual).ConfigureAwait(False)
                End If
            Else ' Play the Fenix disarm doors sound.
                Dim fxDisarm As String = Await FindFileInFolderAsync(Buffer_Disarm, "DisarmDoors", "ogg").ConfigureAwait(False)
                If Not String.IsNullOrWhiteSpace(fxDisarm) Then
                    Await AudioService.PlayOggWithMixerAsync(fxDisarm, cabinAmbientLoop, Me.fsngCabinCockpitVolume, Me.fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("Fenix Disarm Doors played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Fenix DisarmDoors not found.").ConfigureAwait(False)
                End If
            End If

            ' A cancel here returns False even though the announcement has already played.
            If IsWorkerCancelled(worker, e) Then
                Return False
            End If

            SetStatusText("Doors Open Script completed.")
            Return True

        Catch ocEx As OperationCanceledException
            ' e.Cancel marks the run as cancelled for the BackgroundWorker, as in the first
            ' routine.
            e.Cancel = True
            Return False

        Catch ex As Exception
            WriteLog("Doors Open script error: " & ex.Message)
            SetStatusText("Doors Open error: " & ex.Message)
            Return False
        End Try
    End Function

End Class
