' Runs the cruise phase of the cabin announcement script on a background worker, playing cabin WAV
' files in a fixed order through AudioService and logging each step. The order is: a one-second
' pause, a settings check, a pax sign chime, a cruise announcement for flights of 45 minutes or
' more followed by a 30-second wait, and then an electronic devices announcement. Worker
' cancellation is checked between steps, so a cancel takes effect before the next sound starts.
' Form fields supply the sound folder and the cockpit and background volumes.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http.Json
Imports System.Text.Json
Imports TelreVex.TelreVexServer
Imports Microsoft.FlightSimulator.SimConnect
Imports Microsoft.VisualBasic.Devices
Imports NAudio.Wave

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Returns True when the script finishes or is switched off, and False on cancellation or
    ''' error.
    ''' </summary>
    Private Async Function Set_Play_Script_Cruise(worker As BackgroundWorker, e As DoWorkEventArgs) As Task(Of Boolean)
        ' The ambient loop is mixed under both announcements at the background volume.
        Dim ambientFile As String = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")
        Try
            If IsWorkerCancelled(worker, e) Then Return False

            Await Task.Delay(1000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            ' When announcements are disabled, the method still reports success so the caller
            ' treats the phase as done.
            If Not fbolPlayCabinAnnouncementsCockpit Then
                Await WriteLogAsync("[CRUISE] Cabin announcements not played in cockpit - Cabin cockpit announcements disabled.").ConfigureAwait(False)
                SetStatusText("Cruise Script completed.")
                Return True
            End If

            Dim strCabinSource As String = Config("CabinSource")
            Await WriteLogAsync("[CRUISE] Set_Play_Script_Cruise started | CabinSource=" & strCabinSource).ConfigureAwait(False)

            ' Sounds play only for the value "0"; any other value skips straight to completion.
            If strCabinSource = "0" Then
                ' For example, a 40-minute plan skips the cruise announcement, while a 45-minute
                ' plan plays it.
                Dim flightMinutes As Integer = GetFlightTimeMinutes(Plan.FlightTime)
                Await WriteLogAsync(String.Format("[CRUISE] FlightTime={0} min.", flightMinutes)).ConfigureAwait(False)
                Dim filePath As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")
                ' A missing file is only logged, and the sequence carries on.
                If File.Exists(filePath) Then
                    Await AudioService.PlayWavAsync(filePath, fsngCabinCockpitVolume).ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Pax Sign WAV not found: " & filePath).ConfigureAwait(False)
                End If
                Await Task.Delay(1000).ConfigureAwait(False)

                If IsWorkerCancelled(worker, e) Then Return False

                ' Play long flight announcement only when flight time >= 45 min. otherwise skip
                If flightMinutes >= 45 Then
                    Dim filePath2 = Path.Combine(
                    fstrSoundFilePath,
                    "Sounds", "Cabin", "Announcements", "cruise.wav")

                    If File.Exists(filePath2) Then
                        Await AudioService.PlayWavWithMixerAsync(filePath2, ambientFile, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Await WriteLogAsync("TelreVex Cruise Announcement played.").ConfigureAwait(False)
                        If IsWorkerCancelled(worker, e) Then Return False
                        ' ---------- Long flight wait ----------
                        For i = 1 To 30
                            ' The 30-second wait checks cancellation once per second, so a cancel
                            ' is seen within about a second.
                            If IsWorkerCancelled(worker, e) Then Return False
                            Await Task.Delay(1000).ConfigureAwait(False)
                        Next
                    Else
                        Await WriteLogAsync("TelreVex Cruise Announcement not found: " & filePath2).ConfigureAwait(False)
                    End If
                Else
                    Await WriteLogAsync("[CRUISE] Cruise Announcement skipped - " & String.Format("short flight ({0} min).", flightMinutes)).ConfigureAwait(False)
                End If
                If IsWorkerCancelled(worker, e) Then Return False

                Dim filePath3 = Path.Combine(
                fstrSoundFilePath,
                "Sounds", "Cabin", "Announcements", "electronicdevices.wav")

                ' This announcement plays whatever the flight time.
                If File.Exists(filePath3) Then
                    Await AudioService.PlayWavWithMixerAsync(filePath3, ambientFile, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("TelreVex Electronic Devices Announcement played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("TelreVex Electronic Devices Announcement not found: " & filePath3).ConfigureAwait(False)
                End If
            Else
                Await WriteLogAsync("Cruise Announcement skipped - CabinSource=Fenix.").ConfigureAwait(False)
            End If

            If IsWorkerCancelled(worker, e) Then Return False

            SetStatusText("Cruise Script completed.")
            Return True

        Catch ex As OperationCanceledException
            ' Setting e.Cancel tells the BackgroundWorker that the run ended by cancellation
            ' rather than by failing.
            e.Cancel = True
            Return False
        Catch ex As Exception
            ' Other errors are logged synchronously and shown in the status text.
            WriteLog("Cruise script error: " & ex.Message)
            SetStatusText("Cruise error: " & ex.Message)
            Return False
        End Try
    End Function


End Class
