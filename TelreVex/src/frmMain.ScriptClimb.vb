' Three climb-phase cabin scripts run on a BackgroundWorker. Each one waits in one-second steps
' and checks for cancellation between the steps. Each returns True when it finishes and False when
' it is cancelled or fails. Set_Play_Script_CrewClimb_V2 plays a passenger-sign chime and then a
' crew announcement mixed over the ambient cabin loop. The "CabinSource" setting chooses between a
' bundled WAV file and an airline-specific OGG file. In every routine, an
' OperationCanceledException sets e.Cancel, and any other exception is logged and shown in the
' status text.
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Drawing.Text
Imports TelreVex.SkyBridgeWS
Imports System.Diagnostics.Eventing.Reader
Imports System.IO.Ports
Imports System.Threading.Tasks
Imports NAudio.Wave
Imports NVorbis
Imports TelreVex.modAcars
Imports TelreVex.modAudio
Imports System.IO
Imports TelreVex.modWasApi
Imports NAudio.CoreAudioApi

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    '-------------------------
    ' Climb
    Private Async Function Set_Play_Script_CrewClimb_V2(ByVal worker As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs) As Task(Of Boolean)

        'sounds/cabin/announcements/crewclimb.wav

        Dim Cabin_BackgroundFile As String = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")
        ' If(Plan.Airline, "") turns a null airline into an empty string, and the result is
        ' upper-cased, so an airline "abc" resolves to Sounds/Cabin/ABC. The ambient loop above
        ' comes from the application folder, while these paths come from fstrSoundFilePath.
        Dim Airline_Folder As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", If(Plan.Airline, "").ToUpperInvariant())
        Dim Pax_Sign_Source As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")

        Try

            ' =====================================================
            ' PAX SIGN SOUND
            ' =====================================================

            If IsWorkerCancelled(worker, e) Then Return False

            ' A one-second pause comes before the chime, with a cancellation check on each side of
            ' it.
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then Return False

            ' The chime plays at full volume 1.0 and is awaited before the next pause starts.
            Await AudioService.PlayWavAsync(Pax_Sign_Source, 1.0F).ConfigureAwait(False)

            ' =====================================================
            ' CREW CLIMB SOUND
            ' =====================================================

            Await Task.Delay(1000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            ' Only the value "0" selects the bundled WAV announcement; any other value takes the
            ' OGG branch.
            If Config("CabinSource") = "0" Then
                Dim AudioCrewClimb As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "crewclimb.wav")
                If File.Exists(AudioCrewClimb) Then
                    ' The announcement plays at 1.0 over the ambient loop at the configured
                    ' background volume.
                    Await AudioService.PlayWavWithMixerAsync(AudioCrewClimb, Cabin_BackgroundFile, 1.0F, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("TelreVex Crew Climb played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("TelreVex Crew Climb not found: " & AudioCrewClimb).ConfigureAwait(False)
                End If
            Else
                ' for Fenix
                Dim AfterTakeoffFile As String = Await FindFileInFolderAsync(Airline_Folder, "AfterTakeoff", "ogg").ConfigureAwait(False)
                ' A null or blank result from the folder search means no matching file was found.
                If Not String.IsNullOrWhiteSpace(AfterTakeoffFile) Then
                    ' Unlike the WAV branch, the announcement volume here comes from
                    ' fsngCabinCockpitVolume.
                    Await AudioService.PlayOggWithMixerAsync(AfterTakeoffFile, Cabin_BackgroundFile, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("Fenix Crew Climb played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Fenix AfterTakeoff not found.").ConfigureAwait(False)
                End If
            End If

            ' This line is also reached when no announcement file was found, so missing audio is
            ' only logged and still counts as success.
            SetStatusText("Crew Climb Script completed.")
            Return True

        Catch oce As OperationCanceledException
            ' A cancellation raised from inside an awaited call is reported to the worker as
            ' cancelled, not as an error.
            e.Cancel = True
            Return False
        Catch ex As Exception
            ' The logging call is synchronous here, although the logging above is awaited.
            WriteLog("Crew Climb script error: " & ex.Message)
            SetStatusText("Crew Climb error: " & ex.Message)
            Return False
        End Try

    End Function


    ' Climb
    Private Async Function Set_Play_Script_Climb(ByVal worker As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs) As Task(Of Boolean)

        ' The routine is only a one-second pause wrapped in cancellation checks.
        Try

            If IsWorkerCancelled(worker, e) Then Return False

            Await Task.Delay(1000).ConfigureAwait(False) ' wait 1 second before climb

            If IsWorkerCancelled(worker, e) Then Return False

            SetStatusText("Climb Script completed.")
            Return True

        Catch oce As OperationCanceledException
            e.Cancel = True
            Return False
        Catch ex As Exception
            WriteLog("Climb script error: " & ex.Message)
            SetStatusText("Climb error: " & ex.Message)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' The routine runs for about 93 seconds: two 1-second pauses, a 90-second loop and a final
    ''' second.
    ''' </summary>
    Private Async Function Set_Play_Script_Climb_V1(ByVal worker As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs) As Task(Of Boolean)

        Try

            If IsWorkerCancelled(worker, e) Then Return False

            Await Task.Delay(1000).ConfigureAwait(False) ' wait 1 second before climb

            If IsWorkerCancelled(worker, e) Then Return False

            Await Task.Delay(1000).ConfigureAwait(False) ' wait 1 second

            If IsWorkerCancelled(worker, e) Then Return False

            ' ** Start climb phase
            Dim time_start_climb As Integer = 1
            ' The counter runs from 1 to 90 inclusive, which gives 90 one-second waits.
            ' Cancellation is checked on each pass, so a cancel is noticed within about one
            ' second.
            While time_start_climb <= 90
                If IsWorkerCancelled(worker, e) Then Return False
                Await Task.Delay(1000).ConfigureAwait(False) ' wait 1 second
                time_start_climb = time_start_climb + 1
            End While

            If IsWorkerCancelled(worker, e) Then Return False

            Await Task.Delay(1000).ConfigureAwait(False) ' wait 1 second before speed down

            If IsWorkerCancelled(worker, e) Then Return False

            SetStatusText("Climb Script completed.")
            Return True

        Catch oce As OperationCanceledException
            ' The same cancellation and error handling is used as in the other two routines.
            e.Cancel = True
            Return False
        Catch ex As Exception
            WriteLog("Climb script error: " & ex.Message)
            SetStatusText("Climb error: " & ex.Message)
            Return False
        End Try

    End Function


End Class
