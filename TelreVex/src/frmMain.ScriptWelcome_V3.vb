' Plays a timed sequence of cabin announcements on a BackgroundWorker: a chime, then boarding
' complete, doors and welcome announcements, with fixed pauses between them. Config("CabinSource")
' chooses the sound set. "0" uses bundled WAV files from an Announcements folder, and any other
' value uses OGG files found in a per-airline folder. Either set is mixed over a cabin ambient
' loop. Cancellation is checked before each step, and the function returns True only when the
' whole sequence finishes.
Imports System.IO
Imports System.Numerics
Imports System.Reflection.Emit
Imports System.Threading
Imports AutoUpdaterDotNET
Imports TelreVex.modFunction
Imports Microsoft.FlightSimulator.SimConnect
Imports Microsoft.VisualBasic.ApplicationServices

Partial Public Class frmMain
    Inherits Form

#Region "Script"

    ''' <summary>
    ''' Returns False as soon as IsWorkerCancelled reports true, when the worker throws
    ''' OperationCanceledException, or on any other exception, so callers can treat False as "did
    ''' not finish".
    ''' </summary>
    Private Async Function Set_Play_Script_Welcome_V3(worker As System.ComponentModel.BackgroundWorker, e As System.ComponentModel.DoWorkEventArgs) As Task(Of Boolean)
        Dim strCabinSoundSource As String
        Dim strCabinAmbientPath As String
        Dim strAirlinePath As String

        ' The ambient loop is taken from the application folder, not from fstrSoundFilePath like
        ' every other sound here, so both roots must hold their files.
        strCabinAmbientPath = IO.Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")

        Try
            If IsWorkerCancelled(worker, e) Then Return False

            ' Read once, so every later branch uses the same sound set even if the setting changes
            ' mid-sequence.
            strCabinSoundSource = Config("CabinSource")

            ' The airline folder name is the upper-cased airline code. Only the airline set uses it.
            If strCabinSoundSource <> "0" Then
                ' When the source is "0" this path stays unset, but it is only read in the Else
                ' branches, which run under the same condition.
                strAirlinePath = IO.Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", Plan.Airline.ToUpperInvariant())
            End If

            ' Task.Delay is not tied to the worker, so a cancel during this wait is only noticed
            ' at the next check after the wait ends.
            Await Task.Delay(10000).ConfigureAwait(False) 'Timer 10 sec

            ' Every chime and announcement is preceded by a cancel check, so a cancel stops the
            ' sequence before the next sound rather than mid-wait.
            If IsWorkerCancelled(worker, e) Then Return False
            Await AudioService.PlayWavAsync(IO.Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav"), 1.0F).ConfigureAwait(False)

            Await Task.Delay(1000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            'Boarding Complete
            If strCabinSoundSource = "0" Then
                ' A missing WAV is only logged and the sequence moves on, so one absent file does
                ' not stop the later announcements.
                Dim strBoardingComplete As String = IO.Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "boardingcomplete.wav")
                If IO.File.Exists(strBoardingComplete) Then
                    Await AudioService.PlayWavWithMixerAsync(strBoardingComplete, strCabinAmbientPath, 1.0F, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("TelreVex Boarding Complete played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("TelreVex Boarding Complete WAV not found: " & strBoardingComplete).ConfigureAwait(False)
                End If
            Else
                ' An empty or whitespace result means no match was found; the airline OGG plays at
                ' fsngCabinCockpitVolume instead of the fixed 1.0 used for the WAV set.
                Dim strBoardingCompleteFenix As String = Await FindFileInFolderAsync(strAirlinePath, "BoardingComplete", "ogg").ConfigureAwait(False)
                If Not String.IsNullOrWhiteSpace(strBoardingCompleteFenix) Then
                    Await AudioService.PlayOggWithMixerAsync(strBoardingCompleteFenix,
                        strCabinAmbientPath, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("Fenix Boarding Complete played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Fenix BoardingComplete OGG not found.").ConfigureAwait(False)
                End If
            End If

            If IsWorkerCancelled(worker, e) Then Return False
            ' The fixed waits add up to 10 + 1 + 8 + 1 + 8 + 1 = 29 seconds before the welcome,
            ' plus 8 more if the captain welcome plays, on top of however long the awaited play
            ' calls take.
            Await Task.Delay(8000).ConfigureAwait(False) 'Timer 8 sec

            If IsWorkerCancelled(worker, e) Then Return False
            Await AudioService.PlayWavAsync(IO.Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav"), 1.0F).ConfigureAwait(False)

            Await Task.Delay(1000).ConfigureAwait(False)

            ' Doors Automatic or Armed
            If IsWorkerCancelled(worker, e) Then Return False

            If strCabinSoundSource = "0" Then
                Dim strDoorsPath As String = IO.Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "doorsautomatic.wav")
                If IO.File.Exists(strDoorsPath) Then
                    Await AudioService.PlayWavWithMixerAsync(strDoorsPath, strCabinAmbientPath, 1.0F, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("TelreVex Doors Automatic played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("TelreVex Doors Automatic WAV not found: " & strDoorsPath).ConfigureAwait(False)
                End If
            Else
                ' The airline set uses the file matched by "ArmDoors" for the same slot that the
                ' WAV set fills with doorsautomatic.wav.
                Dim strDoorsFenix As String = Await FindFileInFolderAsync(strAirlinePath, "ArmDoors", "ogg").ConfigureAwait(False)
                If Not String.IsNullOrWhiteSpace(strDoorsFenix) Then
                    Await AudioService.PlayOggWithMixerAsync(strDoorsFenix,
                        strCabinAmbientPath, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("Fenix Arm Doors played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Fenix ArmDoors OGG not found.").ConfigureAwait(False)
                End If
            End If

            If IsWorkerCancelled(worker, e) Then Return False
            Await Task.Delay(8000).ConfigureAwait(False) 'Timer 8 sec

            If IsWorkerCancelled(worker, e) Then Return False
            Await AudioService.PlayWavAsync(IO.Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav"), 1.0F).ConfigureAwait(False)
            Await Task.Delay(1000).ConfigureAwait(False)

            'Welcome
            If IsWorkerCancelled(worker, e) Then Return False

            If strCabinSoundSource = "0" Then
                Dim strWelcomePath As String = IO.Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "welcome.wav")
                If IO.File.Exists(strWelcomePath) Then
                    Await AudioService.PlayWavWithMixerAsync(strWelcomePath,
                        strCabinAmbientPath, 1.0F, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("TelreVex Welcome played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("TelreVex Welcome WAV not found: " & strWelcomePath).ConfigureAwait(False)
                End If

                If IsWorkerCancelled(worker, e) Then Return False

                'Captain Welcome - option via Config: PlayCaptainWelcome
                Dim blnCaptainWelcome As Boolean = True
                ' The setting defaults to True, and a blank value keeps that default.
                Dim strCaptainWelcome As String = Config("PlayCaptainWelcome")
                If Not String.IsNullOrWhiteSpace(strCaptainWelcome) Then
                    ' Boolean.TryParse sets its output to False when parsing fails, so a non-blank
                    ' value such as "yes" disables the captain welcome, while "true" or " True "
                    ' in any letter case enables it.
                    Boolean.TryParse(strCaptainWelcome, blnCaptainWelcome)
                End If
                If blnCaptainWelcome Then
                    ' This 8-second pause runs only when the captain welcome is enabled, and the
                    ' cancel check follows it so a cancel during the pause skips the announcement.
                    Await Task.Delay(8000).ConfigureAwait(False)
                    If IsWorkerCancelled(worker, e) Then Return False
                    Dim strCaptainPath As String = IO.Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "captainwelcome.wav")
                    If IO.File.Exists(strCaptainPath) Then
                        Await AudioService.PlayWavWithMixerAsync(strCaptainPath, strCabinAmbientPath, 1.0F, fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Await WriteLogAsync("TelreVex Captain Welcome played.").ConfigureAwait(False)
                    Else
                        Await WriteLogAsync("TelreVex Captain Welcome WAV not found: " & strCaptainPath).ConfigureAwait(False)
                    End If
                Else
                    Await WriteLogAsync("TelreVex Captain Welcome disabled.").ConfigureAwait(False)
                End If
            Else
                ' The airline set has no captain welcome step; its sequence ends after this one
                ' announcement.
                Dim strBoardingWelcomeFenix As String = Await FindFileInFolderAsync(strAirlinePath, "BoardingWelcome", "ogg").ConfigureAwait(False)
                If Not String.IsNullOrWhiteSpace(strBoardingWelcomeFenix) Then
                    Await AudioService.PlayOggWithMixerAsync(strBoardingWelcomeFenix,
                        strCabinAmbientPath, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("Fenix Boarding Welcome played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Fenix BoardingWelcome OGG not found.").ConfigureAwait(False)
                End If
            End If

            ' The completion status is set only on this path; cancelled or failed runs leave the
            ' status unchanged or show the error instead.
            SetStatusText("Welcome Script completed.")
            Return True

        Catch ex As OperationCanceledException
            ' Setting e.Cancel marks the worker's DoWork as cancelled, so its completion handler
            ' can tell a cancel apart from a normal False result.
            e.Cancel = True
            Return False
        Catch ex As Exception
            ' Other errors are logged through the synchronous WriteLog and shown in the status
            ' text, but e.Cancel is left unset.
            WriteLog("Welcome script error: " & ex.Message)
            SetStatusText("Welcome error: " & ex.Message)
            Return False
        End Try
    End Function

#End Region

End Class
