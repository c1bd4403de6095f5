' Runs the final-approach cabin audio sequence as an async step for a BackgroundWorker. After a
' one-second pause it may play the passenger-sign chime and a before-landing announcement in the
' cockpit, then waits about twenty seconds and plays a prepare-for-landing announcement. The
' CabinSource config value decides between bundled WAV announcements ("0") and OGG files looked up
' in a per-airline folder. Cancellation is checked between steps and makes the function return
' False, and a missing sound file is logged rather than raised as an error.
Imports System.IO.Ports
Imports TelreVex.modEFBConnect
Imports TelreVex.modFunction
Imports SharpDX.DirectInput

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Async Function Set_Play_Script_Final(
                        ByVal worker As System.ComponentModel.BackgroundWorker,
                        ByVal e As System.ComponentModel.DoWorkEventArgs) As Task(Of Boolean)

        ' The ambient loop comes from the application's own folder, not from fstrSoundFilePath,
        ' and is mixed under each announcement below.
        Dim wavCabinAmbient As String = IO.Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")

        ' The per-airline folder name is the airline code in upper case, so airline "abc" gives
        ' Sounds\Cabin\ABC, while a Nothing airline gives the Cabin folder itself.
        Dim strFolder As String = IO.Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", If(Plan.Airline, "").ToUpperInvariant)
        Dim wavPaxSign As String = IO.Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")

        Try
            If IsWorkerCancelled(worker, e) Then Return False
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then Return False

            ' "0" selects the bundled WAV announcements, and any other value selects the OGG
            ' lookup in strFolder.
            Dim strSource As String = Config("CabinSource")

            ' With cockpit announcements off, only the chime and the first announcement are
            ' skipped; the wait and the prepare-for-landing announcement below still run.
            If fbolPlayCabinAnnouncementsCockpit Then
                If IO.File.Exists(wavPaxSign) Then
                    ' The chime plays at cockpit volume only, without the ambient mix.
                    Await AudioService.PlayWavAsync(wavPaxSign, fsngCabinCockpitVolume).ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Pax Sign WAV not found: " & wavPaxSign).ConfigureAwait(False)
                End If
                Await Task.Delay(1000).ConfigureAwait(False)

                If IsWorkerCancelled(worker, e) Then Return False


                If strSource = "0" Then
                    Dim wavBeforeLanding As String = IO.Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "beforelanding.wav")
                    If IO.File.Exists(wavBeforeLanding) Then
                        Await AudioService.PlayWavWithMixerAsync(wavBeforeLanding, wavCabinAmbient, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Await WriteLogAsync("TelreVex Before Landing played.").ConfigureAwait(False)
                    Else
                        Await WriteLogAsync("TelreVex Before Landing not found: " & wavBeforeLanding).ConfigureAwait(False)
                    End If
                Else
                    ' An empty or whitespace result is treated as no match, and that miss is only
                    ' logged.
                    Dim CrewSeatsLanding As String = Await FindFileInFolderAsync(strFolder, "CrewSeatsLanding", "ogg").ConfigureAwait(False)

                    If Not String.IsNullOrWhiteSpace(CrewSeatsLanding) Then
                        Await AudioService.PlayOggWithMixerAsync(CrewSeatsLanding, wavCabinAmbient, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Await WriteLogAsync("Fenix Crew Seats Landing played.").ConfigureAwait(False)
                    Else
                        Await WriteLogAsync("Fenix CrewSeatsLanding not found.").ConfigureAwait(False)
                    End If
                End If

            Else
                Await WriteLogAsync("[FINAL] Before Landing cabin announcement not played in cockpit - Cabin cockpit announcements disabled.").ConfigureAwait(False)
            End If


            If IsWorkerCancelled(worker, e) Then Return False
            ' Twenty one-second waits instead of one long delay, so a cancellation is noticed
            ' within about a second.
            For i As Integer = 1 To 20
                If IsWorkerCancelled(worker, e) Then Return False
                Await Task.Delay(1000).ConfigureAwait(False)
            Next

            If IsWorkerCancelled(worker, e) Then Return False

            If strSource = "0" Then
                Dim wavprepare As String = IO.Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "preparelanding.wav")
                If IO.File.Exists(wavprepare) Then
                    Await AudioService.PlayWavWithMixerAsync(wavprepare, wavCabinAmbient, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("TelreVex Prepare for Landing played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("TelreVex Prepare for Landing not found: " & wavprepare).ConfigureAwait(False)
                End If
            Else
                Dim CallCabinSecureLanding As String = Await FindFileInFolderAsync(strFolder, "CallCabinSecureLanding", "ogg").ConfigureAwait(False)

                If Not String.IsNullOrWhiteSpace(CallCabinSecureLanding) Then
                    Await AudioService.PlayOggWithMixerAsync(CallCabinSecureLanding, wavCabinAmbient, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("Fenix Cabin Secure Landing played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Fenix CallCabinSecureLanding not found.").ConfigureAwait(False)
                End If
            End If

            If IsWorkerCancelled(worker, e) Then Return False
            ' Reached only on an uncancelled run, and missing announcement files still count as
            ' success.
            SetStatusText("Final Script completed.")
            Return True

        Catch ex As OperationCanceledException
            ' Cancellation thrown from inside an awaited call is marked on the worker's event args
            ' and ends the run with False.
            e.Cancel = True
            Return False
        Catch ex As Exception
            ' Other errors are logged and shown in the status text but not rethrown, so the caller
            ' sees only False.
            WriteLog("Final script error: " & ex.Message)
            SetStatusText("Final error: " & ex.Message)
            Return False
        End Try
    End Function
End Class
