' Plays the final-approach cabin sequence on a background worker: a passenger-sign chime, a
' before-landing announcement, a twenty-second wait, then a prepare-for-landing announcement. Each
' announcement is mixed over the cabin ambient loop. The config value CabinSource chooses between
' fixed WAV files in the Announcements folder and OGG files found in a folder named after the
' plan's airline. Cancellation is checked between steps and once a second during the wait. Errors
' are logged and shown in the status text instead of being rethrown.
Imports TelreVex.modWebSocket
Imports TelreVex.modFunction
Imports System.IO
Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Reactive.Joins
Imports TelreVex.frmMain
Imports System.Windows.Forms
Imports Microsoft.FlightSimulator.SimConnect
Imports TelreVex.modSimconnect
Imports System.Net.Sockets
Imports System.Threading.Thread
Imports System.Runtime.Intrinsics.Arm
Imports AutoUpdaterDotNET
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Text

Partial Public Class frmMain

    ''' <summary>
    ''' Returns True only when every step runs to the end. It returns False on cancellation or on
    ''' any exception.
    ''' </summary>
    Private Async Function Set_Play_Script_Final_V2(worker As BackgroundWorker, e As System.ComponentModel.DoWorkEventArgs) As Task(Of Boolean)
        ' The ambient loop is read from the application's own Sounds folder, while the chime and
        ' announcements come from fstrSoundFilePath.
        Dim strcabinAmbientLoop As String = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")
        ' A Nothing airline becomes an empty string, which leaves the path at the Cabin folder
        ' itself. For example, airline "abc" gives Sounds\Cabin\ABC, because the name is
        ' upper-cased.
        Dim AudioFolder As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", If(Plan.Airline, "").ToUpperInvariant)
        Dim strPaxSignFile As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")
        Try
            ' This check is repeated before and after each step, so a cancel stops the script
            ' before the next clip starts.
            If IsWorkerCancelled(worker, e) Then
                Return False
            End If
            ' Simulate some lengthy operation
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then
                Return False
            End If
            ' The chime plays at fixed volume 1, and a one-second pause separates it from the
            ' first announcement.
            Await AudioService.PlayWavAsync(strPaxSignFile, 1).ConfigureAwait(False)
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then
                Return False
            End If

            ' CabinSource is read once, so both announcements use the same source even if the
            ' config changes mid-script.
            Dim strCabinSource As String = Config("CabinSource")


            ' Only the exact value "0" selects the built-in WAV files. Any other value, including
            ' an empty one, uses the airline OGG search.
            If strCabinSource = "0" Then
                Dim filePath As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "beforelanding.wav")
                If File.Exists(filePath) Then
                    ' The WAV path plays at fixed volume 1, while the OGG path uses
                    ' fsngCabinCockpitVolume. Both use fsngCabinBackgroundVolume for the ambient
                    ' loop.
                    Await AudioService.PlayWavWithMixerAsync(filePath, strcabinAmbientLoop, 1, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("TelreVex Before Landing played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("TelreVex Before Landing not found: " & filePath).ConfigureAwait(False)
                End If
            Else
                ' A blank result means no match was found. A missing clip is only logged, and the
                ' sequence still goes on to the wait and the second announcement.
                Dim AudioPath As String = Await FindFileInFolderAsync(AudioFolder, "CrewSeatsLanding", "ogg").ConfigureAwait(False)

                If (Not String.IsNullOrWhiteSpace(AudioPath)) Then
                    Await AudioService.PlayOggWithMixerAsync(
                    AudioPath, strcabinAmbientLoop,
                    fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("Fenix Crew Seats Landing played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Fenix CrewSeatsLanding not found.").ConfigureAwait(False)
                End If

            End If
            If IsWorkerCancelled(worker, e) Then
                Return False
            End If

            ' Twenty one-second delays give about twenty seconds between announcements. Checking
            ' on each pass lets a cancel end the wait early.
            For intI As Integer = 1 To 20
                If IsWorkerCancelled(worker, e) Then
                    Return False
                End If
                Await Task.Delay(1000).ConfigureAwait(False)
            Next

            If IsWorkerCancelled(worker, e) Then
                Return False
            End If

            If strCabinSource = "0" Then
                Dim filePath As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "preparelanding.wav")
                If File.Exists(filePath) Then
                    Await AudioService.PlayWavWithMixerAsync(filePath, strcabinAmbientLoop, 1, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("TelreVex Prepare for Landing played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("TelreVex Prepare for Landing not found: " & filePath).ConfigureAwait(False)
                End If
            Else
                Dim AudioPath As String = Await FindFileInFolderAsync(AudioFolder, "CallCabinSecureLanding", "ogg").ConfigureAwait(False)

                If (Not String.IsNullOrWhiteSpace(AudioPath)) Then
                    Await AudioService.PlayOggWithMixerAsync(
                    AudioPath, strcabinAmbientLoop,
                    fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("Fenix Cabin Secure Landing played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Fenix CallCabinSecureLanding not found.").ConfigureAwait(False)
                End If
            End If

            If IsWorkerCancelled(worker, e) Then
                Return False
            End If


            ' The completion status is set only on this path. Cancelled and failed runs leave a
            ' different status or none.
            SetStatusText("Final Script completed.")
            Return True

        Catch exCancel As OperationCanceledException
            ' Likely triggered by pressing Cancel, so e.Cancel = True
            e.Cancel = True
            ' Setting e.Cancel makes the worker report a cancellation rather than an error when an
            ' awaited call throws OperationCanceledException.
            Return False
        Catch ex As Exception
            ' Any other exception aborts the remaining steps. Its message goes to both the log and
            ' the status text.
            WriteLog("Final script error: " & ex.Message)
            SetStatusText("Final error: " & ex.Message)
            Return False
        End Try
    End Function


End Class
