' Plays the cruise-phase cabin sound sequence on a background worker. When the configured cabin
' source is "0" it plays the passenger-sign chime, then a cruise announcement mixed over the cabin
' ambient loop if the flight is long enough, then the electronic-devices announcement. Any other
' cabin source only logs the skip. IsWorkerCancelled is polled between steps, and the function
' returns False as soon as it reports cancellation. Errors are logged and shown in the status
' text.
Imports System.ComponentModel
Imports System.Drawing.Text
Imports System.IO
Imports System.Net.WebSockets
Imports System.Security.Cryptography
Imports System.Text.Json
Imports Microsoft.FlightSimulator.SimConnect
Imports Microsoft.IO
Imports Newtonsoft.Json
Imports NVorbis

Partial Public Class frmMain
    Inherits Form

#Region "Set Script"


#End Region

#Region "Set Script for Cruise"
    ''' <summary>
    ''' Returns True only when every step ran without cancellation or error, so a False result can
    ''' mean either a cancel or a failure.
    ''' </summary>
    Private Async Function Set_Play_Script_Cruise_V3(worker As BackgroundWorker, e As DoWorkEventArgs) As Task(Of Boolean)
        Dim cabinSource As String
        Dim paxSignFile As String
        Dim electronicDevicesFile As String
        Dim FlightTime As Integer
        Dim CabinAmbientLoopFile As String

        ' The ambient loop path is built from Application.StartupPath, while the announcement
        ' files come from fstrSoundFilePath.
        CabinAmbientLoopFile = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")

        Try
            If IsWorkerCancelled(worker, e) Then Return False

            ' Kurze Pause nach Disconnect
            Await Task.Delay(1000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            ' ===== SCHRITT: CABIN SOURCE UND ANKÜNDIGUNG =====
            cabinSource = Config("CabinSource")
            Await WriteLogAsync("[CRUISE] Set_Play_Script_Cruise started | CabinSource=" & cabinSource).ConfigureAwait(False)

            ' Only the value "0" runs these sounds; the else branch logs that Fenix is the cabin
            ' source and plays nothing.
            If cabinSource = "0" Then
                ' The minute count decides the announcement below: a plan of 40 minutes skips the
                ' cruise announcement, while 45 or more plays it.
                FlightTime = GetFlightTimeMinutes(Plan.FlightTime)
                Await WriteLogAsync($"[CRUISE] FlightTime={FlightTime} min.").ConfigureAwait(False)

                paxSignFile = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")
                ' A missing file is only logged, and the sequence carries on to the next step
                ' instead of failing.
                If File.Exists(paxSignFile) Then
                    Await AudioService.PlayWavAsync(paxSignFile, 1.0F).ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Pax Sign WAV not found: " & paxSignFile).ConfigureAwait(False)
                End If

                ' Pause 1 Sekunde
                Await Task.Delay(1000).ConfigureAwait(False)

                ' === SCHRITT: ANNOUNCEMENT ===
                If IsWorkerCancelled(worker, e) Then Return False

                ' Ansage nur bei Flugzeit >= 45 Minuten
                If FlightTime >= 45 Then
                    Dim audioAnnouncement As String
                    audioAnnouncement = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "cruise.wav")
                    If File.Exists(audioAnnouncement) Then
                        ' The announcement plays at full volume, with the ambient loop mixed in at
                        ' fsngCabinBackgroundVolume.
                        Await AudioService.PlayWavWithMixerAsync(audioAnnouncement, CabinAmbientLoopFile, 1.0F, fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Await WriteLogAsync("TelreVex Cruise Announcement played.").ConfigureAwait(False)

                        ' Warten bis Announcement Audio fertig ist (geschätzt 25-30 Sekunden)
                        If IsWorkerCancelled(worker, e) Then Return False

                        ' This fixed wait of about thirty seconds stands in for the announcement
                        ' length. Polling cancellation every second lets a cancel take effect
                        ' within about a second instead of after the whole wait.
                        For counter As Integer = 1 To 30 ' ca. 30 Sekunden Ansage
                            If IsWorkerCancelled(worker, e) Then Return False
                            Await Task.Delay(1000).ConfigureAwait(False)
                        Next
                    Else
                        Await WriteLogAsync("TelreVex Cruise Announcement not found: " & audioAnnouncement).ConfigureAwait(False)
                    End If

                Else
                    Await WriteLogAsync("[CRUISE] Cruise Announcement skipped - " &
                                        $"short flight ({FlightTime} min).").ConfigureAwait(False)
                End If


                ' ELECTRONIC DEVICES ANNOUNCEMENT
                If IsWorkerCancelled(worker, e) Then Return False
                ' This announcement is not gated by flight time and plays after the cruise
                ' announcement or after the short-flight skip.
                electronicDevicesFile = Path.Combine(
                    fstrSoundFilePath, "Sounds", "Cabin", "Announcements",
                    "electronicdevices.wav")

                If File.Exists(electronicDevicesFile) Then
                    Await AudioService.PlayWavWithMixerAsync(
                        electronicDevicesFile, CabinAmbientLoopFile,
                        1.0F, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync(
                        "TelreVex Electronic Devices Announcement played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync(
                        "TelreVex Electronic Devices Announcement not found: " &
                        electronicDevicesFile).ConfigureAwait(False)
                End If

            Else
                Await WriteLogAsync("Cruise Announcement skipped - CabinSource=Fenix.").ConfigureAwait(False)
            End If

            If IsWorkerCancelled(worker, e) Then Return False

            SetStatusText("Cruise Script completed.")

            Return True

        Catch ex As OperationCanceledException
            ' Setting e.Cancel tells the BackgroundWorker that the work ended by cancellation
            ' rather than by an error.
            e.Cancel = True
            Return False

        Catch ex As Exception
            ' The synchronous WriteLog is used here instead of the awaited WriteLogAsync used
            ' elsewhere in this function.
            WriteLog("Cruise script error: " & ex.Message)
            SetStatusText("Cruise error: " & ex.Message)
            Return False
        End Try
    End Function

#End Region

End Class
