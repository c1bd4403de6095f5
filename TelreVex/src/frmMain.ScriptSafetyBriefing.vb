' Plays the cabin safety briefing in the cockpit as one step of a background worker's script. A
' single async function runs pauses, a pax sign chime and announcement clips in a fixed order, and
' checks for cancellation between steps, so a cancel takes effect after the current wait or clip
' finishes. If cockpit cabin announcements are disabled, it only logs and reports success.
' Otherwise the CabinSource setting chooses between one fixed safety WAV and two airline-specific
' OGG files. Each clip follows a chime and is mixed over the cabin ambient loop; the function
' returns True on completion and False on cancellation or error.
Imports System.ComponentModel
Imports System.IO
Imports TelreVex.AudioService
Imports TelreVex.modFunction

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Safety Briefing Script Functions"
    'Cabin Announcements Script - asynchronous function to play cabin announcements based on flight state and progress.
    Private Async Function Set_Play_Script_SafetyBriefing(worker As BackgroundWorker, e As DoWorkEventArgs) As Task(Of Boolean)
        Dim strCabinAmbientFile As String
        Dim strAirlineFolder As String
        Dim paxSignFile As String

        ' The ambient loop is taken from the application's startup folder, whereas every other
        ' sound comes from fstrSoundFilePath.
        strCabinAmbientFile = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")
        ' A null airline becomes an empty string, so the path ends at the Cabin folder; otherwise
        ' the name is upper-cased, e.g. "abc" gives Sounds\Cabin\ABC.
        strAirlineFolder = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin",
             If(Plan.Airline, "").ToUpperInvariant)
        paxSignFile = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")

        Try
            If IsWorkerCancelled(worker, e) Then
                Return False
            End If

            ' Cancellation is checked both before and after this five-second pause, so a cancel
            ' during the wait stops the script before any sound plays.
            Await Task.Delay(5000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then
                Return False
            End If

            ' Returning True here tells the caller the script completed, not that it was
            ' cancelled.
            If Not fbolPlayCabinAnnouncementsCockpit Then
                Await WriteLogAsync("SafetyBriefing not played in cockpit - Cabin cockpit announcements disabled.").ConfigureAwait(False)
                SetStatusText("SafetyBriefing Script completed.")
                Return True
            Else
                ' Only "0" selects the fixed WAV briefing; any other value takes the airline OGG
                ' branch.
                If Config("CabinSource") = "0" Then

                    ' Play Pax Sign WAV first
                    If File.Exists(paxSignFile) Then
                        ' A missing chime is only logged, and the briefing still plays after the
                        ' one-second gap.
                        Await AudioService.PlayWavAsync(paxSignFile, fsngCabinCockpitVolume).ConfigureAwait(False)
                    Else
                        Await WriteLogAsync($"Pax Sign WAV not found: {paxSignFile}").ConfigureAwait(False)
                    End If

                    Await Task.Delay(1000).ConfigureAwait(False)

                    If IsWorkerCancelled(worker, e) Then
                        Return False
                    End If

                    Dim safetyfile As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "safety.wav")
                    If File.Exists(safetyfile) Then
                        ' The cockpit and background volumes are passed separately, so the
                        ' briefing and the ambient loop are levelled independently.
                        Await PlayWavWithMixerAsync(safetyfile, strCabinAmbientFile, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Await WriteLogAsync($"TelreVex SafetyBriefing played.").ConfigureAwait(False)
                    Else
                        Await WriteLogAsync($"TelreVex SafetyBriefing not found: {safetyfile}").ConfigureAwait(False)
                    End If

                    If IsWorkerCancelled(worker, e) Then
                        Return False
                    End If
                Else
                    ' Play Pax Sign WAV first
                    If File.Exists(paxSignFile) Then
                        Await AudioService.PlayWavAsync(paxSignFile, fsngCabinCockpitVolume).ConfigureAwait(False)
                    Else
                        Await WriteLogAsync($"Pax Sign WAV not found: {paxSignFile}").ConfigureAwait(False)
                    End If

                    Await Task.Delay(1000).ConfigureAwait(False)

                    If IsWorkerCancelled(worker, e) Then
                        Return False
                    End If

                    ' An empty or whitespace result from the folder search counts as not found; it
                    ' is logged, and the script moves on to the main briefing.
                    Dim Preboardingfile As String = Await FindFileInFolderAsync(strAirlineFolder, "PreSafetyBriefing", "ogg").ConfigureAwait(False)
                    If Not String.IsNullOrWhiteSpace(Preboardingfile) Then
                        Await PlayOggWithMixerAsync(Preboardingfile, strCabinAmbientFile, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Await WriteLogAsync($"Fenix PreSafetyBriefing played.").ConfigureAwait(False)
                    Else
                        Await WriteLogAsync($"Fenix PreSafetyBriefing not found.").ConfigureAwait(False)
                    End If

                    If IsWorkerCancelled(worker, e) Then
                        Return False
                    End If

                    ' The five-second gap separates the pre-briefing from the second chime and the
                    ' main briefing.
                    Await Task.Delay(5000).ConfigureAwait(False)

                    If IsWorkerCancelled(worker, e) Then
                        Return False
                    End If

                    ' Play Pax Sign WAV first
                    If File.Exists(paxSignFile) Then
                        Await AudioService.PlayWavAsync(paxSignFile, fsngCabinCockpitVolume).ConfigureAwait(False)
                    Else
                        Await WriteLogAsync($"Pax Sign WAV not found: {paxSignFile}").ConfigureAwait(False)
                    End If

                    Await Task.Delay(1000).ConfigureAwait(False)

                    If IsWorkerCancelled(worker, e) Then
                        Return False
                    End If

                    Dim strSafetyFile As String = Await FindFileInFolderAsync(strAirlineFolder, "SafetyBriefing", "ogg").ConfigureAwait(False)
                    If Not String.IsNullOrWhiteSpace(strSafetyFile) Then
                        Await PlayOggWithMixerAsync(strSafetyFile, strCabinAmbientFile, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Await WriteLogAsync($"Fenix SafetyBriefing played.").ConfigureAwait(False)
                    Else
                        Await WriteLogAsync($"Fenix SafetyBriefing not found.").ConfigureAwait(False)
                    End If

                    If IsWorkerCancelled(worker, e) Then
                        Return False
                    End If
                End If

                SetStatusText("SafetyBriefing Script completed.")
                Return True
            End If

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
