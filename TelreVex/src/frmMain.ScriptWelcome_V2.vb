' Plays a timed cabin announcement sequence on a background worker: boarding complete, then doors,
' then welcome. Each announcement comes after a chime and a one-second pause, with cancellation
' checks between every step. The CabinSource setting picks the audio for all three steps. "0"
' plays bundled WAV files over the ambient loop, and any other value looks for airline-specific
' OGG files by name. A missing file is logged and skipped, and the sequence continues.
Imports AutoUpdaterDotNET
Imports TelreVex.CDUConstants
Imports TelreVex.Converters
Imports TelreVex.frmVoiceChat
Imports Microsoft.FlightSimulator.SimConnect
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32
Imports Newtonsoft.Json.Linq
Imports System.ComponentModel
Imports System.Diagnostics.Eventing
Imports System.IO
Imports System.Net.Http
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports System.Security.Cryptography
Imports System.Windows.Forms.Design

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Returns True when all three steps are reached and False on cancellation or error. With the
    ''' fixed waits of 10 + 1 + 8 + 1 + 8 + 1 seconds, a run lasts at least 29 seconds plus playback
    ''' time.
    ''' </summary>
    Private Async Function Set_Play_Script_Welcome_V2(worker As BackgroundWorker, e As DoWorkEventArgs) As Task(Of Boolean)
        Dim backgroundPath As String = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")
        ' A missing airline becomes an empty string, because ToUpperInvariant on Nothing would
        ' throw.
        Dim airlineFolder As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", If(Plan.Airline, "").ToUpperInvariant())

        Try
            If IsWorkerCancelled(worker, e) Then Return False
            ' The setting is read once, so all three announcements use the same source even if the
            ' setting changes during the run.
            Dim source As String = Config("CabinSource")

            ' Waits ten seconds before the first chime. ConfigureAwait(False) means the code after
            ' each await is not sent back to the caller's context.
            Await Task.Delay(10000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            Await AudioService.PlayWavAsync(Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav"), 1.0F).ConfigureAwait(False)
            Await Task.Delay(1000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            ' The bundled branch plays each announcement at full volume over the ambient loop.
            If source = "0" Then
                Dim path1 = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "boardingcomplete.wav")
                ' File.Exists is checked first, so a missing WAV produces a log entry instead of a
                ' playback failure.
                If File.Exists(path1) Then
                    Await AudioService.PlayWavWithMixerAsync(path1, backgroundPath, 1.0F, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("TelreVex Boarding Complete played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("TelreVex Boarding Complete WAV not found: " & path1).ConfigureAwait(False)
                End If
            Else
                ' An empty or whitespace result from the folder search is treated as no matching
                ' file.
                Dim file1 = Await FindFileInFolderAsync(airlineFolder, "BoardingComplete", "ogg").ConfigureAwait(False)

                If Not String.IsNullOrWhiteSpace(file1) Then
                    ' In the airline branch the announcement uses the cockpit cabin volume instead
                    ' of a fixed 1.0.
                    Await AudioService.PlayOggWithMixerAsync(file1, backgroundPath, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("Fenix Boarding Complete played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Fenix BoardingComplete OGG not found.").ConfigureAwait(False)
                End If
            End If

            ' Checking both before and after the eight-second wait stops a cancel made during
            ' playback before the wait. It also stops a cancel made during the wait before the
            ' next chime.
            If IsWorkerCancelled(worker, e) Then Return False

            Await Task.Delay(8000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            Await AudioService.PlayWavAsync(Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav"), 1.0F).ConfigureAwait(False)
            Await Task.Delay(1000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            If source = "0" Then
                Dim path2 = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "doorsautomatic.wav")

                If File.Exists(path2) Then
                    Await AudioService.PlayWavWithMixerAsync(path2, backgroundPath, 1.0F, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("TelreVex Doors Automatic played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("TelreVex Doors Automatic WAV not found: " & path2).ConfigureAwait(False)
                End If
            Else
                ' Only the name passed to the search changes between the three steps; the lookup
                ' logic is the same.
                Dim file2 = Await FindFileInFolderAsync(airlineFolder, "ArmDoors", "ogg").ConfigureAwait(False)

                If Not String.IsNullOrWhiteSpace(file2) Then
                    Await AudioService.PlayOggWithMixerAsync(file2, backgroundPath, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("Fenix Arm Doors played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Fenix ArmDoors OGG not found.").ConfigureAwait(False)
                End If
            End If

            If IsWorkerCancelled(worker, e) Then Return False

            Await Task.Delay(8000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            Await AudioService.PlayWavAsync(Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav"), 1.0F).ConfigureAwait(False)
            Await Task.Delay(1000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            If source = "0" Then
                Dim path5 = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "welcome.wav")

                If File.Exists(path5) Then
                    Await AudioService.PlayWavWithMixerAsync(path5, backgroundPath, 1.0F, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("TelreVex Welcome played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("TelreVex Welcome WAV not found: " & path5).ConfigureAwait(False)
                End If
            Else
                ' This is the last announcement, so no cancellation check or delay follows it.
                Dim file5 = Await FindFileInFolderAsync(airlineFolder, "BoardingWelcome", "ogg").ConfigureAwait(False)

                If Not String.IsNullOrWhiteSpace(file5) Then
                    Await AudioService.PlayOggWithMixerAsync(file5, backgroundPath, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("Fenix Boarding Welcome played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Fenix BoardingWelcome OGG not found.").ConfigureAwait(False)
                End If
            End If

            ' This line is reached even when some announcements were missing and only logged.
            SetStatusText("Welcome Script completed.")
            Return True

        Catch ex As OperationCanceledException
            ' Cancellation thrown from an awaited call is reported to the worker as a cancel, not
            ' as an error.
            e.Cancel = True
            Return False

        Catch ex As Exception
            ' Any other failure is logged and shown in the status text, then swallowed. The caller
            ' only sees False.
            WriteLog("Welcome script error: " & ex.Message)
            SetStatusText("Welcome error: " & ex.Message)
            Return False
        End Try
    End Function

End Class
