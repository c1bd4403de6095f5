' Two async scripts play a crew-climb cabin announcement from a background worker: a pause, a
' passenger-sign chime, another pause, then the announcement mixed over an ambient cabin loop.
' Between steps, cancellation is polled with IsWorkerCancelled. An OperationCanceledException sets
' e.Cancel, and other exceptions are logged and shown in the status text; both cases return False,
' while a finished run returns True. The second function also checks the cockpit-announcement
' setting, checks that files exist, and picks the announcement source from the "CabinSource"
' config value.
Imports System.ComponentModel
Imports System.IO

Partial Public Class frmMain
    Inherits Form

#Region "Script"

    ''' <summary>
    ''' Plays the chime and announcement with no setting check, and falls back to the generic
    ''' crewclimb.wav when the airline folder has no AfterTakeoff ogg.
    ''' </summary>
    Private Async Function Set_Play_Script_CrewClimb_V1(worker As BackgroundWorker, e As DoWorkEventArgs) As Task(Of Boolean)

        ' The ambient loop is read from the application folder, while chimes and announcements
        ' come from fstrSoundFilePath.
        Dim strBackgroundAudioFile As String = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")
        Dim strSoundFolder As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", If(Plan.Airline, "").ToUpperInvariant)
        Dim strPaxSignFile As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")

        Try

            ' Play crew climb in cockpit
            If IsWorkerCancelled(worker, e) Then Return False
            ' Because of ConfigureAwait(False), the rest of the function may resume on a
            ' thread-pool thread rather than the caller's context.
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then Return False
            Await AudioService.PlayWavAsync(strPaxSignFile).ConfigureAwait(False)
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then Return False

            ' If no AfterTakeoff ogg is found for the airline, the result is null or blank, and
            ' the generic wav below is played instead.
            Dim strAfterTakeoffFile As String = Await FindFileInFolderAsync(strSoundFolder, "AfterTakeoff", "ogg").ConfigureAwait(False)
            If Not String.IsNullOrWhiteSpace(strAfterTakeoffFile) Then
                ' We found a plane specific file.
                Await AudioService.PlayOggWithMixerAsync(strAfterTakeoffFile, strBackgroundAudioFile, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
            Else
                Await AudioService.PlayWavAsync(Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "crewclimb.wav")).ConfigureAwait(False)
            End If

            Await WriteLogAsync("Crew Climb played.").ConfigureAwait(False)
            SetStatusText("Crew Climb Script completed.")
            Return True
        Catch ex As System.OperationCanceledException
            e.Cancel = True
            Return False
        Catch ex As Exception
            ' Errors are reported here and not rethrown, so the caller only sees False.
            WriteLog("Crew Climb script error: " & ex.Message)
            SetStatusText("Crew Climb error: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each sound plays only if it is enabled and its file exists; a missing file is logged and the
    ''' step is skipped, so a run that plays nothing can still return True.
    ''' </summary>
    Private Async Function Set_Play_Script_CrewClimb(worker As BackgroundWorker, e As DoWorkEventArgs) As Task(Of Boolean)

        Dim strBackgroundAudioFile As String = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")
        ' Plan.Airline is upper-cased into a folder name here; a plan without an airline gives
        ' the Cabin folder itself.
        Dim strSoundFolder As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", If(Plan.Airline, "").ToUpperInvariant)
        Dim strPaxSignFile As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")

        Try
            ' Play crew climb in cockpit
            If IsWorkerCancelled(worker, e) Then Return False
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then Return False

            ' With cockpit announcements off, no audio plays, but the script still completes and
            ' returns True unless cancelled afterward.
            If fbolPlayCabinAnnouncementsCockpit Then
                ' A missing chime is only logged, so the announcement still plays after the delay.
                If File.Exists(strPaxSignFile) Then
                    Await AudioService.PlayWavAsync(strPaxSignFile, fsngCabinCockpitVolume).ConfigureAwait(False)
                Else
                    Await WriteLogAsync($"Pax Sign WAV not found: {strPaxSignFile}").ConfigureAwait(False)
                End If
                Await Task.Delay(1000).ConfigureAwait(False)

                If IsWorkerCancelled(worker, e) Then Return False

                ' A CabinSource of "0" uses the bundled Announcements/crewclimb.wav, and any other
                ' value searches the airline folder; neither branch falls back to the other.
                If Config("CabinSource") = "0" Then
                    Dim crewClimbFile As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "crewclimb.wav")
                    If File.Exists(crewClimbFile) Then
                        Await AudioService.PlayWavWithMixerAsync(crewClimbFile, strBackgroundAudioFile, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Await WriteLogAsync("TelreVex Crew Climb played.").ConfigureAwait(False)
                    Else
                        Await WriteLogAsync($"TelreVex Crew Climb not found: {crewClimbFile}").ConfigureAwait(False)
                    End If
                Else
                    Dim strAfterTakeoffFile As String = Await FindFileInFolderAsync(strSoundFolder, "AfterTakeoff", "ogg").ConfigureAwait(False)
                    If Not String.IsNullOrWhiteSpace(strAfterTakeoffFile) Then
                        ' We found a plane specific file.
                        Await AudioService.PlayOggWithMixerAsync(strAfterTakeoffFile, strBackgroundAudioFile, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Await WriteLogAsync("Fenix Crew Climb played.").ConfigureAwait(False)
                    Else
                        Await WriteLogAsync("Fenix AfterTakeoff not found.").ConfigureAwait(False)
                    End If
                End If

            Else
                Await WriteLogAsync("[CREW CLIMB] Announcement not played in cockpit - Cabin cockpit announcements disabled.").ConfigureAwait(False)
            End If

            ' Checks again so that a cancellation during the announcement returns False instead of
            ' reporting completion.
            If IsWorkerCancelled(worker, e) Then Return False

            SetStatusText("Crew Climb Script completed.")
            Return True
        Catch ex As System.OperationCanceledException
            e.Cancel = True
            Return False
        Catch ex As Exception
            WriteLog("Crew Climb script error: " & ex.Message)
            SetStatusText("Crew Climb error: " & ex.Message)
            Return False
        End Try
    End Function

#End Region

End Class
