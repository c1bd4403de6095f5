' Plays the after-landing cabin sequence from a background worker: a pause, the passenger sign
' chime, then an announcement mixed over the cabin ambient loop at the cockpit and background
' volumes held in form fields. Cancellation is checked between steps, and a cancel returns False
' before any later sound plays. The CabinSource setting picks the announcement: "0" uses a fixed
' WAV, any other value searches the airline's folder for an OGG. Missing files are logged and
' skipped, not raised.
Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Cabin Announcements Status"
    Private Async Function Set_Play_Script_TaxiLanding(worker As System.ComponentModel.BackgroundWorker, e As System.ComponentModel.DoWorkEventArgs) As Task(Of Boolean)
        ' Define sound file paths
        Dim sCabinAmbientLoopWav As String = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")
        ' A missing airline is turned into an empty folder segment, so the path is still built
        ' instead of failing on Nothing.
        Dim sCabinAnnouncements As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", If(Plan.Airline, "").ToUpperInvariant)

        Dim sPaxSignPath As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")

        Try
            ' Check if cancellation is requested
            If IsWorkerCancelled(worker, e) Then
                Return False
            End If

            ' After Landing announcement
            Await Task.Delay(1000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            ' Play Pax Sign chime
            If fbolPlayCabinAnnouncementsCockpit Then
                If File.Exists(sPaxSignPath) Then
                    Await AudioService.PlayWavAsync(sPaxSignPath, fsngCabinCockpitVolume).ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Pax Sign WAV not found: " & sPaxSignPath).ConfigureAwait(False)
                End If

                Await Task.Delay(1000).ConfigureAwait(False)

                ' Checked again after the chime so a cancel during the pause stops before the
                ' longer announcement starts.
                If IsWorkerCancelled(worker, e) Then Return False
                ' Check cabin audio source setting
                If Config("CabinSource") = "0" Then
                    ' Play the WAV announcement over the cabin ambient loop
                    Dim sAfterLandingAnnouncement As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "afterlanding.wav")
                    If File.Exists(sAfterLandingAnnouncement) Then
                        Await AudioService.PlayWavWithMixerAsync(sAfterLandingAnnouncement, sCabinAmbientLoopWav, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Await WriteLogAsync("TelreVex After Landing played.").ConfigureAwait(False)
                    Else
                        Await WriteLogAsync("TelreVex After Landing not found: " & sAfterLandingAnnouncement).ConfigureAwait(False)
                    End If
                Else
                    ' Play the airline's OGG announcement over the cabin ambient loop
                    Dim sAfterLandingAnnouncement As String = Await FindFileInFolderAsync(sCabinAnnouncements, "AfterLanding", "ogg").ConfigureAwait(False)

                    ' A blank search result is treated as not found.
                    If Not String.IsNullOrWhiteSpace(sAfterLandingAnnouncement) Then
                        Await AudioService.PlayOggWithMixerAsync(sAfterLandingAnnouncement, sCabinAmbientLoopWav, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Await WriteLogAsync("Fenix After Landing played.").ConfigureAwait(False)
                    Else
                        Await WriteLogAsync("Fenix AfterLanding not found.").ConfigureAwait(False)
                    End If
                End If

            Else
                Await WriteLogAsync("[TAXI LANDING] After Landing announcement not played in cockpit - Cabin cockpit announcements disabled.").ConfigureAwait(False)
            End If

            If IsWorkerCancelled(worker, e) Then Return False
            ' The status is only set once every step has run without a cancel.
            SetStatusText("Taxi Landing Script completed.")
            Return True
        Catch ex As OperationCanceledException
            ' Marking e.Cancel makes the worker report a cancellation rather than an error.
            e.Cancel = True
            Return False
        Catch ex As Exception
            Call WriteLog("Taxi Landing script error: " & ex.Message)
            SetStatusText("Taxi Landing error: " & ex.Message)
            Return False
        End Try
    End Function

#End Region

End Class
