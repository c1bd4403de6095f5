' Plays the cabin announcement sequence from boarding to welcome as an async step run by a
' BackgroundWorker. The "CabinSource" setting chooses the sounds. "0" uses fixed WAV files under
' fstrSoundFilePath and may first wait for fobjCabinGenerationTask. Any other value searches for
' named OGG files in a folder named after the plan's airline. Fixed delays separate the stages,
' with worker cancellation checks around each one. Missing sound files are only logged, so the
' sequence goes on.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.WebSockets
Imports System.Text.Json
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports AutoUpdaterDotNET
Imports Microsoft.Extensions.Configuration
Imports Microsoft.FlightSimulator.SimConnect
Imports Microsoft.Win32
Imports NAudio.CoreAudioApi

Imports TelreVex.AcarsService
Imports TelreVex.AircraftTypeDiscovery
Imports TelreVex.AudioService
Imports TelreVex.DownloadService
Imports TelreVex.InstallationService
Imports TelreVex.SimBridgeClientService
Imports TelreVex.WebserverService
Imports TelreVex.WebSocketService
Imports TelreVex.SerialListenerService
Imports TelreVex.VatsimService
Imports TelreVex.FSLTLService
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Scripts"

#Region "Welcome"

    ''' <summary>
    ''' Returns True only after every stage has run. It returns False on cancellation, on a failed
    ''' generation task or on any exception. Stage order is: optional generation wait, 10 s,
    ''' boarding complete, 8 s, doors, 8 s, welcome, then the captain welcome for source "0" only.
    ''' With the cockpit flag on and source "0", the fixed waits add up to 10+1+8+8+1+8 = 36 s
    ''' before playback time is counted.
    ''' </summary>
    Private Async Function Set_Play_Script_Welcome(
    worker As BackgroundWorker,
    e As DoWorkEventArgs
) As Task(Of Boolean)

        Dim strCabinSource As String
        Dim strCabinAnnouncementsPath As String
        Dim strBackgroundLoopPath As String

        ' The ambient loop comes from the application folder, not fstrSoundFilePath. It is mixed
        ' under every announcement played through the mixer helpers.
        strBackgroundLoopPath =
        Path.Combine(
            Application.StartupPath,
            "Sounds", "Cabin",
            "cabinambientloop.wav")

        ' A Nothing airline becomes an empty segment, so the lookup folder ends at Sounds\Cabin.
        ' An airline of "abc" gives ...\Sounds\Cabin\ABC, because the name is upper-cased with the
        ' invariant culture.
        strCabinAnnouncementsPath =
        Path.Combine(fstrSoundFilePath,
            "Sounds", "Cabin",
            If(Plan.Airline, "").ToUpperInvariant
        )

        ' Every early exit inside this block returns False without setting e.Cancel. Only an
        ' OperationCanceledException sets that flag.
        Try

            'Cancelation Token
            If IsWorkerCancelled(worker, e) Then
                Return False
            End If

            'First Check if Cabin Announcements are enabled
            strCabinSource = Config("CabinSource")
            ' Only source "0" depends on the generation task. Other sources start the timed
            ' sequence at once.
            If strCabinSource = "0" Then
                'Wait for Cabin Announcements to be available
                If fobjCabinGenerationTask IsNot Nothing Then
                    WriteLog("Waiting for Cabin announcements...")
                    ' A False result ends the script before any sound or delay.
                    Dim ok As Boolean = Await fobjCabinGenerationTask.ConfigureAwait(False)
                    If Not ok Then
                        WriteLog("Cabin announcements are not available.")
                        Return False
                    End If
                    WriteLog("Cabin announcements ready.")
                End If
            End If

            'wait for 10 Seconds
            Await Task.Delay(10000).ConfigureAwait(False)

            'Cancelation Token
            If IsWorkerCancelled(worker, e) Then
                Return False
            End If

            'Boarding
            If fbolPlayCabinAnnouncementsCockpit Then
                ' The seat-belt chime comes first, followed by a 1 s gap before the announcement.
                ' Both are skipped when cockpit playback is off.
                Await AudioService.PlayWavAsync(Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav"), fsngCabinCockpitVolume).ConfigureAwait(False)
                Await Task.Delay(1000).ConfigureAwait(False)

                'Cancelation Token
                If IsWorkerCancelled(worker, e) Then
                    Return False
                End If

                'Genenric Boarding Complete Announcement
                If strCabinSource = "0" Then
                    ' Source "0" takes a fixed file name in the shared Announcements folder, not
                    ' the airline folder.
                    Dim strPath As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "boardingcomplete.wav")
                    If File.Exists(strPath) Then
                        Await PlayWavWithMixerAsync(strPath, strBackgroundLoopPath, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Await WriteLogAsync("TelreVex Boarding Complete played in cockpit.").ConfigureAwait(False)
                    Else
                        Await WriteLogAsync("TelreVex Boarding Complete WAV not found: " & strPath).ConfigureAwait(False)
                    End If
                Else
                    ' Other sources search the airline folder by name fragment and extension. A
                    ' null or blank result means nothing matched, and only a log line is written.
                    Dim strPath As String = Await FindFileInFolderAsync(strCabinAnnouncementsPath, "BoardingComplete", "ogg").ConfigureAwait(False)
                    If Not String.IsNullOrWhiteSpace(strPath) Then
                        Await PlayOggWithMixerAsync(strPath, strBackgroundLoopPath, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Await WriteLogAsync("Fenix Boarding Complete played in cockpit.").ConfigureAwait(False)
                    Else
                        Await WriteLogAsync("Fenix BoardingComplete OGG not found.").ConfigureAwait(False)
                    End If
                End If
            Else
                Await WriteLogAsync("Boarding Complete not played in cockpit.").ConfigureAwait(False)
            End If

            'Cancelation Token
            If IsWorkerCancelled(worker, e) Then
                Return False
            End If

            'Arm Doors Sound
            Await Task.Delay(8000).ConfigureAwait(False)

            'Cancelation Token
            If IsWorkerCancelled(worker, e) Then
                Return False
            End If

            ' The doors announcement does not depend on fbolPlayCabinAnnouncementsCockpit, unlike
            ' the boarding and welcome stages, so it plays even when cockpit playback is off.
            If strCabinSource = "0" Then
                Dim strPath As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "doorsautomatic.wav")
                If File.Exists(strPath) Then
                    ' The WAV plays at a fixed 1.0 volume, while the OGG branch below uses the
                    ' cockpit volume.
                    Await PlayWavWithMixerAsync(strPath, strBackgroundLoopPath, 1.0F, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("TelreVex Doors Automatic played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("TelreVex Doors Automatic WAV not found: " & strPath).ConfigureAwait(False)
                End If
            Else
                ' Same folder search as the boarding stage, here matching "ArmDoors".
                Dim strPath As String = Await FindFileInFolderAsync(strCabinAnnouncementsPath, "ArmDoors", "ogg").ConfigureAwait(False)
                If Not String.IsNullOrWhiteSpace(strPath) Then
                    Await PlayOggWithMixerAsync(strPath, strBackgroundLoopPath, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("Fenix Arm Doors played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Fenix ArmDoors OGG not found.").ConfigureAwait(False)
                End If
            End If

            'Cancelation Token
            If IsWorkerCancelled(worker, e) Then
                Return False
            End If

            'Welcome Sound
            Await Task.Delay(8000).ConfigureAwait(False)

            'Cancelation Token
            If IsWorkerCancelled(worker, e) Then
                Return False
            End If

            ' Same chime, gap and source split as the boarding stage, now for the welcome
            ' announcement.
            If fbolPlayCabinAnnouncementsCockpit Then
                Await AudioService.PlayWavAsync(Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav"), fsngCabinCockpitVolume).ConfigureAwait(False)
                Await Task.Delay(1000).ConfigureAwait(False)

                'Cancelation Token
                If IsWorkerCancelled(worker, e) Then
                    Return False
                End If

                'Generic Welcome Announcement
                If strCabinSource = "0" Then
                    ' Fixed WAV name in the shared Announcements folder, used when the source is
                    ' "0".
                    Dim strPath As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "welcome.wav")
                    If File.Exists(strPath) Then
                        Await PlayWavWithMixerAsync(strPath, strBackgroundLoopPath, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Await WriteLogAsync("TelreVex Welcome played in cockpit.").ConfigureAwait(False)
                    Else
                        Await WriteLogAsync("TelreVex Welcome WAV not found: " & strPath).ConfigureAwait(False)
                    End If
                Else
                    ' Matches "BoardingWelcome" in the airline folder for other sources.
                    Dim strPath As String = Await FindFileInFolderAsync(strCabinAnnouncementsPath, "BoardingWelcome", "ogg").ConfigureAwait(False)
                    If Not String.IsNullOrWhiteSpace(strPath) Then
                        Await PlayOggWithMixerAsync(strPath, strBackgroundLoopPath, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Await WriteLogAsync("Fenix Boarding Welcome played in cockpit.").ConfigureAwait(False)
                    Else
                        Await WriteLogAsync("Fenix BoardingWelcome OGG not found.").ConfigureAwait(False)
                    End If
                End If
            Else
                Await WriteLogAsync("Welcome not played in cockpit.").ConfigureAwait(False)
            End If

            'Cancelation Token
            If IsWorkerCancelled(worker, e) Then
                Return False
            End If

            'Captain Welcome Sound
            'Only if enabled in config
            If strCabinSource = "0" Then
                ' The setting is missing or blank, so the captain welcome is on by default.
                Dim bolPlayWelcomeCaptain As Boolean = True
                Dim strPlayWelcomeCaptain As String = Config("PlayCaptainWelcome")
                If Not String.IsNullOrWhiteSpace(strPlayWelcomeCaptain) Then
                    ' Boolean.TryParse accepts only "True" or "False", in any letter case. Any
                    ' other text, such as "yes", makes TryParse write False into the flag, which
                    ' turns the captain welcome off.
                    Boolean.TryParse(strPlayWelcomeCaptain, bolPlayWelcomeCaptain)
                End If
                If bolPlayWelcomeCaptain Then
                    '8 Seconds wait time
                    Await Task.Delay(8000).ConfigureAwait(False)

                    'Cancelation Token
                    If IsWorkerCancelled(worker, e) Then
                        Return False
                    End If

                    ' This stage has its own 8 s wait and cancellation check, which run only when
                    ' it is enabled. A disabled stage ends the script without that delay.
                    Dim strPath As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "captainwelcome.wav")
                    If File.Exists(strPath) Then
                        ' Like the doors WAV, the captain welcome plays at a fixed 1.0 volume
                        ' instead of the cockpit volume.
                        Await PlayWavWithMixerAsync(strPath, strBackgroundLoopPath, 1.0F, fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Await WriteLogAsync("TelreVex Captain Welcome played.").ConfigureAwait(False)
                    Else
                        Await WriteLogAsync("TelreVex Captain Welcome WAV not found: " & strPath).ConfigureAwait(False)
                    End If
                Else
                    Await WriteLogAsync("TelreVex Captain Welcome disabled.").ConfigureAwait(False)
                End If
            End If
            ' The Fenix boarding welcome already contains a captain welcome, so the default captain welcome is only played for the generated announcements.

            SetStatusText("Welcome Script completed.")
            ' Success is reported only after the last stage has played, been skipped or been
            ' logged as missing.
            Return True

        Catch ex As OperationCanceledException
            ' Awaited calls may throw cancellation. Setting e.Cancel lets the BackgroundWorker
            ' report the run as cancelled, not failed.
            e.Cancel = True
            Return False
        Catch ex As Exception

            ' Any other error is written to the log and shown in the status text, and the
            ' exception is not rethrown.
            WriteLog("Welcome script error: " & ex.Message)
            SetStatusText("Welcome error: " & ex.Message)
            Return False
        End Try

    End Function

#End Region

#End Region

End Class
