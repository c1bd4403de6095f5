' Plays a timed cabin boarding sequence of three rounds, each a delay, a chime and an
' announcement: boarding complete, arm doors, then a welcome. Announcement files are looked up by
' name in a per-airline folder and mixed over an ambient loop. Between every step the worker is
' checked, and the function returns False as soon as IsWorkerCancelled reports cancellation. It
' returns True only after the last announcement, and False on cancellation or any error.
Imports System.ComponentModel
Imports System.IO


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    Private Async Function Set_Play_Script_Welcome_V1(worker As BackgroundWorker, e As DoWorkEventArgs) As Task(Of Boolean)

        ' The ambient loop comes from the application folder, not from fstrSoundFilePath, and is
        ' the background track for every mixed announcement.
        Dim WavFile = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")
        ' A null airline becomes an empty string, so the lookups then search the plain Cabin
        ' folder; the upper-casing means folder names are expected in capitals.
        Dim LSKSoundFolder = Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", If(Plan.Airline, "").ToUpperInvariant)

        Try

            ' Cancellation check before starting
            If IsWorkerCancelled(worker, e) Then Return False

            ' Cancellation is only seen between steps, so a cancel during this wait takes effect
            ' up to ten seconds later.
            Await Task.Delay(10000).ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            Await AudioService.PlayWavAsync(Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav"), 1.0F).ConfigureAwait(False)
            Await Task.Delay(1000).ConfigureAwait(False)

            ' Cancellation check before next step
            If IsWorkerCancelled(worker, e) Then Return False

            ' A blank or null result counts as not found and only logs, so the sequence continues
            ' without this announcement.
            Dim BoardingCompleteOGG = Await FindFileInFolderAsync(LSKSoundFolder, "BoardingComplete", "ogg").ConfigureAwait(False)

            If Not String.IsNullOrWhiteSpace(BoardingCompleteOGG) Then
                Await AudioService.PlayOggWithMixerAsync(BoardingCompleteOGG, WavFile, Me.fsngCabinCockpitVolume, Me.fsngCabinBackgroundVolume).ConfigureAwait(False)
            Else
                Await WriteLogAsync("BoardingComplete OGG not found.").ConfigureAwait(False)
            End If

            Await WriteLogAsync("Boarding Complete played.").ConfigureAwait(False)

            ' Cancellation check before doors
            If IsWorkerCancelled(worker, e) Then Return False

            ' The minimum time from start to the welcome is 10 + 1 + 8 + 1 + 8 + 1 = 29 seconds,
            ' plus the length of each played file.
            Await Task.Delay(8000).ConfigureAwait(False)

            ' Cancellation check before passenger sign
            If IsWorkerCancelled(worker, e) Then Return False

            Await AudioService.PlayWavAsync(Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav"), 1.0F).ConfigureAwait(False)
            Await Task.Delay(1000).ConfigureAwait(False)

            ' Cancellation check before doors OGG
            If IsWorkerCancelled(worker, e) Then Return False

            Dim DoorsOggFilePath = Await FindFileInFolderAsync(LSKSoundFolder, "ArmDoors", "ogg").ConfigureAwait(False)

            If Not String.IsNullOrWhiteSpace(DoorsOggFilePath) Then
                Await AudioService.PlayOggWithMixerAsync(DoorsOggFilePath, WavFile, Me.fsngCabinCockpitVolume, Me.fsngCabinBackgroundVolume).ConfigureAwait(False)
            Else
                ' Without an airline-specific doors file, a generic WAV plays at full volume with
                ' no ambient mix.
                Await AudioService.PlayWavAsync(Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", "doors_automatic.wav"), 1.0F).ConfigureAwait(False)
            End If
            Await WriteLogAsync("Doors Automatic played.").ConfigureAwait(False)

            ' Cancellation check before final welcome
            If IsWorkerCancelled(worker, e) Then Return False

            Await Task.Delay(8000).ConfigureAwait(False)

            ' Cancellation check before passenger sign
            If IsWorkerCancelled(worker, e) Then Return False

            Await AudioService.PlayWavAsync(Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav"), 1.0F).ConfigureAwait(False)
            Await Task.Delay(1000).ConfigureAwait(False)

            ' Cancellation check before final announcement
            If IsWorkerCancelled(worker, e) Then Return False

            ' A CabinSource of "0" selects the bundled welcome WAV; any other value uses the
            ' airline folder's OGG.
            If Config("CabinSource") = "0" Then

                Dim WelcomeWav = Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "welcome.wav")

                If File.Exists(WelcomeWav) Then
                    ' The voice plays at a fixed 1.0 rather than the cockpit volume used for the
                    ' OGG announcements.
                    Await AudioService.PlayWavWithMixerAsync(WelcomeWav, WavFile, 1.0F, Me.fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("TelreVex Welcome played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("TelreVex Welcome WAV not found: " & WelcomeWav).ConfigureAwait(False)
                End If

            Else

                Dim BoardingWelcomeOGG = Await FindFileInFolderAsync(LSKSoundFolder, "BoardingWelcome", "ogg").ConfigureAwait(False)

                If Not String.IsNullOrWhiteSpace(BoardingWelcomeOGG) Then
                    Await AudioService.PlayOggWithMixerAsync(BoardingWelcomeOGG, WavFile, Me.fsngCabinCockpitVolume, Me.fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("Fenix Boarding Welcome played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Fenix BoardingWelcome OGG not found.").ConfigureAwait(False)
                End If

            End If

            Await WriteLogAsync("Boarding Welcome played.").ConfigureAwait(False)

            ' Completion
            SetStatusText("Welcome Script completed.")
            Return True

        Catch ex As OperationCanceledException
            e.Cancel = True
            Return False
        Catch ex As Exception
            ' Any other failure is logged and shown in the status text, and the remaining steps
            ' are skipped.
            WriteLog("Welcome script error: " & ex.Message)
            SetStatusText("Welcome error: " & ex.Message)
            Return False
        End Try

    End Function

End Class
