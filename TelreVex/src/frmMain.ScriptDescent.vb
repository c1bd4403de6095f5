' Runs the descent cabin sequence on a background worker. After a short pause it plays the
' passenger-sign chime, then plays a descent announcement mixed over a cabin ambient loop. The
' CabinSource setting decides whether that announcement is a fixed WAV or an airline-specific OGG.
' Cancellation is checked between steps, and the descent flag is set after the announcement step.
' Errors are logged and shown in the status text, and any failure or cancellation returns False.
Imports System.ComponentModel
Imports System.IO

Partial Public Class frmMain
    Inherits Form

    Private Async Function Set_Play_Script_Descent(worker As BackgroundWorker, e As System.ComponentModel.DoWorkEventArgs) As Task(Of Boolean)

        Dim cockpitPaxSignPath As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")
        ' The ambient loop is read from the application folder, not from fstrSoundFilePath, so it
        ' has to ship alongside the executable.
        Dim get_background_noise = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")
        ' The airline folder name is upper-cased, and a null airline makes this path the Cabin
        ' folder itself.
        Dim sAirline = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", If(Plan.Airline, "").ToUpperInvariant)


        Try
            If IsWorkerCancelled(worker, e) Then Return False
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then Return False

            If fbolPlayCabinAnnouncementsCockpit Then

                If File.Exists(cockpitPaxSignPath) Then
                    Await AudioService.PlayWavAsync(cockpitPaxSignPath, fsngCabinCockpitVolume).ConfigureAwait(False)
                Else
                    Await WriteLogAsync($"Pax Sign WAV not found: {cockpitPaxSignPath}").ConfigureAwait(False)
                End If

                Await Task.Delay(1000).ConfigureAwait(False)
                If IsWorkerCancelled(worker, e) Then Return False

                ' Any CabinSource value other than "0", including a missing one, takes the airline
                ' OGG branch.
                If Config("CabinSource") = "0" Then
                    Dim sFile = Path.Combine({fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "descent.wav"})
                    If File.Exists(sFile) Then
                        Await AudioService.PlayWavWithMixerAsync(sFile, get_background_noise, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Await WriteLogAsync("TelreVex Descent played.").ConfigureAwait(False)
                    Else
                        Await WriteLogAsync($"TelreVex Descent not found: {sFile}").ConfigureAwait(False)
                    End If

                Else
                    ' A null or whitespace result means no match, so only a log entry is written
                    ' and the sequence continues.
                    Dim Get_File As String = Await FindFileInFolderAsync(sAirline, "DescentSeatbelts", "ogg").ConfigureAwait(False)
                    If Not String.IsNullOrWhiteSpace(Get_File) Then
                        Await AudioService.PlayOggWithMixerAsync(Get_File, get_background_noise, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Await WriteLogAsync("Fenix Descent played.").ConfigureAwait(False)
                    Else
                        Await WriteLogAsync("Fenix DescentSeatbelts not found.").ConfigureAwait(False)
                    End If
                End If

            Else
                Await WriteLogAsync("[DESCENT] Cabin announcement not played in cockpit - Cabin cockpit announcements disabled.").ConfigureAwait(False)
            End If

            If IsWorkerCancelled(worker, e) Then Return False
            ' The flag is set before the final delay, so a cancellation during that delay leaves
            ' it True while the method returns False.
            fbolDescentFlag = True

            If IsWorkerCancelled(worker, e) Then Return False
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then Return False

            SetStatusText("Descent Script completed.")
            Return True

        Catch ex As OperationCanceledException
            e.Cancel = True
            Return False
        Catch ex As Exception
            WriteLog($"Descent script error: {ex.Message}")
            SetStatusText($"Descent error: {ex.Message}")
            Return False
        End Try
    End Function
End Class
