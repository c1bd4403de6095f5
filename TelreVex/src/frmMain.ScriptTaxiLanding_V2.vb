' Plays the cabin sound sequence after landing from a BackgroundWorker: a passenger-sign chime, a
' one-second pause each side of it, then an after-landing announcement mixed over an ambient cabin
' loop. Two variants share the same path setup, timing and cancellation handling. V2 picks a WAV
' or an airline-specific OGG announcement according to the CabinSource setting. V1 always looks
' for the airline OGG and falls back to a legacy WAV. Both return True only when the whole
' sequence finishes without cancellation.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Threading.Tasks
Imports TelreVex.PmdgModule
Imports Microsoft.FlightSimulator.SimConnect
Imports sherpa_onnx


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


#Region "Scripts"

    ''' <summary>
    ''' V2 variant. The worker is checked for cancellation only between awaited steps, because no
    ''' token is passed to the audio calls, so a clip that is already playing runs to its end.
    ''' </summary>
    Private Async Function Set_Play_Script_TaxiLanding_V2(worker As BackgroundWorker, e As System.ComponentModel.DoWorkEventArgs) As Task(Of Boolean)
        '-- taxilanding.wav v04.01.08
        Dim fstrAfterLanding_Path As String
        Dim fstrCabin_File As String
        Dim fstrCabinAnnouncement_File As String

        ' The ambient loop comes from the application folder, while the other clips come from
        ' fstrSoundFilePath, so the two roots can differ.
        fstrCabinAnnouncement_File = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")

        ' A null airline becomes an empty string, so ToUpperInvariant cannot throw. The folder
        ' name is upper-cased, so it must match the airline code written in capitals.
        fstrCabin_File = Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", If(modFunction.Plan.Airline, "").ToUpperInvariant())

        fstrAfterLanding_Path = Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")

        Try
            If IsWorkerCancelled(worker, e) Then Return False

            ' Wait1 (original: ~1000 ms)
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then Return False

            ' 2) Announcement#3 Sounds/Cabin/paxsign.wav
            Await AudioService.PlayWavAsync(fstrAfterLanding_Path, 1).ConfigureAwait(False)

            '-- Wait 2 (original ~1000 ms)
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then Return False


            ' A CabinSource of "0" selects the generic WAV announcement. Any other value,
            ' including an unset one that does not equal "0", takes the airline OGG branch.
            If Config("CabinSource") = "0" Then
                Dim AfterLanding_File As String = Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "afterlanding.wav")
                If File.Exists(AfterLanding_File) Then
                    ' The voice plays at full volume (1), and the ambient loop plays underneath it
                    ' at the cabin background volume.
                    Await AudioService.PlayWavWithMixerAsync(AfterLanding_File, fstrCabinAnnouncement_File, 1, Me.fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("TelreVex After Landing played.").ConfigureAwait(False)
                Else
                    Await WriteLogAsync("TelreVex After Landing not found: " & AfterLanding_File).ConfigureAwait(False)
                End If
            Else

                ' --- AfterLanding (Fenix) : find ogg clip in the airline folder ending with "AfterLanding" ---
                Dim CabinFenix_File As String = Await FindFileInFolderAsync(fstrCabin_File, "AfterLanding", "ogg")
                ' A null or whitespace result from the folder search counts as not found. The
                ' sequence then only logs and still completes successfully.
                If Not String.IsNullOrWhiteSpace(CabinFenix_File) Then
                    Await AudioService.PlayOggWithMixerAsync(CabinFenix_File, fstrCabinAnnouncement_File, Me.fsngCabinCockpitVolume, Me.fsngCabinBackgroundVolume).ConfigureAwait(False)
                    Await WriteLogAsync("Fenix After Landing played.").ConfigureAwait(False)
                Else
                    ' optional: log that file not found
                    Await WriteLogAsync("Fenix AfterLanding not found.").ConfigureAwait(False)
                End If
            End If


            ' This final check lets a cancellation requested during the announcement return False
            ' instead of reporting success.
            If IsWorkerCancelled(worker, e) Then Return False
            Me.SetStatusText("Taxi Landing Script completed.")
            ' success
            Return True

        Catch ex As OperationCanceledException
            ' Setting e.Cancel tells the BackgroundWorker that the run ended by cancellation, not
            ' by an error.
            e.Cancel = True
            Return False
        Catch ex As Exception
            ' The synchronous WriteLog is used here because Visual Basic does not allow Await
            ' inside a Catch block.
            WriteLog("Taxi Landing script error: " & ex.Message)
            Me.SetStatusText("Taxi Landing error: " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' V1 variant. It has the same timing as V2 but no CabinSource switch.
    ''' </summary>
    Private Async Function Set_Play_Script_TaxiLanding_V1(worker As BackgroundWorker, e As System.ComponentModel.DoWorkEventArgs) As Task(Of Boolean)
        '-- taxilanding.wav v04.01.08
        Dim fstrSilence_File As String
        Dim fstrAfterLanding_Path As String
        Dim fstrCabin_File As String
        Dim fstrCabinAnnouncement_File As String

        fstrCabinAnnouncement_File = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")

        fstrCabin_File = Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", If(modFunction.Plan.Airline, "").ToUpperInvariant())

        fstrAfterLanding_Path = Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")

        Try
            If IsWorkerCancelled(worker, e) Then Return False

            ' Wait1 (original: ~1000 ms)
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then Return False

            ' 2) Announcement#3 Sounds/Cabin/paxsign.wav
            Await AudioService.PlayWavAsync(fstrAfterLanding_Path, 1).ConfigureAwait(False)

            '--Wait 2 (original ~1000 ms)
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then Return False


            ' --- AfterLanding (Fenix) : find ogg clip in the airline folder ending with "AfterLanding" ---
            Dim CabinFenix_File As String = Await FindFileInFolderAsync(fstrCabin_File, "AfterLanding", "ogg")
            ' The OGG clip is mixed using the cockpit volume for the voice, unlike the fixed
            ' volume of 1 used for the WAV path in V2.
            If Not String.IsNullOrWhiteSpace(CabinFenix_File) Then
                Await AudioService.PlayOggWithMixerAsync(CabinFenix_File, fstrCabinAnnouncement_File, Me.fsngCabinCockpitVolume, Me.fsngCabinBackgroundVolume).ConfigureAwait(False)
            Else
                ' fallback: play the legacy "taxilanding.wav" once
                fstrSilence_File = Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", "taxilanding.wav")
                ' The fallback WAV plays without the ambient mixer. Its file is not checked for
                ' existence first, so a missing file surfaces through the general exception
                ' handler.
                Await AudioService.PlayWavAsync(fstrSilence_File, 1).ConfigureAwait(False)
            End If


            ' The "played" log line is written for either branch, so it does not show whether the
            ' OGG clip or the fallback WAV was used.
            If IsWorkerCancelled(worker, e) Then Return False
            Await WriteLogAsync("Taxi Landing played.").ConfigureAwait(False)
            Me.SetStatusText("Taxi Landing Script completed.")
            ' success
            Return True

        Catch ex As OperationCanceledException
            e.Cancel = True
            Return False
        Catch ex As Exception
            WriteLog("Taxi Landing script error: " & ex.Message)
            Me.SetStatusText("Taxi Landing error: " & ex.Message)
            Return False
        End Try

    End Function


#End Region


End Class
