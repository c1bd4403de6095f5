' Plays a pre-takeoff cabin announcement mixed over a looping cabin ambient track, and logs the
' result. It also runs a background monitor that logs stalls in scheduling. Both announcement
' routines share two flags. fbolPrepareTakeoffPlaying is set before the background work starts and
' cleared in Finally on every outcome. fbolPrepareTakeoffPlayed is set only after playback
' completes. PlayFenixTakeOff returns without waiting, while Prepare_For_Takeoff can be awaited.
' The heartbeat loop runs until fctsDiagnosticHeartbeat is cancelled.
Imports System.IO
Imports System.Threading

Partial Public Class frmMain
    Inherits Form

    Private Sub PlayFenixTakeOff(ByVal dblDistance As Double)
        ' Set on the calling thread before Task.Run, so the flag is already true when this Sub
        ' returns, even though playback continues in the background.
        fbolPrepareTakeoffPlaying = True

        Task.Run(Async Function()
                     Try
                         Dim lstrCabinSource As String = Config("CabinSource")
                         Dim lstrBackgroundFile As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "cabinambientloop.wav")

                         ' A CabinSource of "0" selects the fixed wav announcement; any other
                         ' value selects an airline-specific ogg looked up on disk.
                         If lstrCabinSource = "0" Then
                             Dim lstrWavFile As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "preparetakeoff.wav")

                             If System.IO.File.Exists(lstrWavFile) = True Then
                                 ' The announcement plays at full volume (1.0) over the ambient
                                 ' loop. Because the played flag is set only after this await, an
                                 ' exception leaves it false.
                                 Await AudioService.PlayWavWithMixerAsync(lstrWavFile, lstrBackgroundFile, 1.0F, fsngCabinBackgroundVolume).ConfigureAwait(False)
                                 fbolPrepareTakeoffPlayed = True

                                 ' F0 rounds to whole metres, so 1234.56 is logged as "1235 m".
                                 Await WriteLogAsync("TelreVex Prepare for Takeoff played. " & $"Runway distance: {dblDistance:F0} m.").ConfigureAwait(False)
                             Else
                                 Await WriteLogAsync("TelreVex Prepare for Takeoff not found: " & lstrWavFile).ConfigureAwait(False)
                             End If
                         Else
                             ' The folder is named by the upper-cased airline code, so "abc"
                             ' resolves to Sounds\Cabin\ABC.
                             Dim lstrPath As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", Plan.Airline.ToUpperInvariant())
                             Dim lstrCrewSeatsTakeoff As String = Await FindFileInFolderAsync(lstrPath, "CrewSeatsTakeoff", "ogg").ConfigureAwait(False)

                             If String.IsNullOrWhiteSpace(lstrCrewSeatsTakeoff) = False Then
                                 ' Unlike the wav path, the announcement volume here comes from
                                 ' fsngCabinCockpitVolume.
                                 Await AudioService.PlayOggWithMixerAsync(lstrCrewSeatsTakeoff, lstrBackgroundFile, fsngCabinCockpitVolume, fsngCabinBackgroundVolume).ConfigureAwait(False)
                                 fbolPrepareTakeoffPlayed = True
                                 Await WriteLogAsync("Fenix CrewSeatsTakeoff played. " & $"Runway distance: {dblDistance:F0} m.").ConfigureAwait(False)
                             Else
                                 Await WriteLogAsync("Fenix CrewSeatsTakeoff not found.").ConfigureAwait(False)
                             End If
                         End If

                     Catch ex As Exception
                         WriteLog("Prepare for Takeoff error: " & ex.Message)

                     Finally
                         ' Cleared on success, on a missing file and on error alike.
                         fbolPrepareTakeoffPlaying = False

                     End Try
                 End Function)
    End Sub

    ''' <summary>
    ''' Awaitable variant that always plays the wav announcement and ignores CabinSource; the
    ''' returned Task completes only after playback and logging finish.
    ''' </summary>
    Private Async Function Prepare_For_Takeoff(ByVal dblDistance As Double) As Task
        fbolPrepareTakeoffPlaying = True

        Await Task.Run(Async Function()
                           Try
                               Dim lstrWavFile As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "preparetakeoff.wav")
                               Dim lstrBackgroundFile As String = Path.Combine(fstrSoundFilePath, "Sounds", "Cabin", "cabinambientloop.wav")

                               If System.IO.File.Exists(lstrWavFile) = True Then
                                   Await AudioService.PlayWavWithMixerAsync(lstrWavFile, lstrBackgroundFile, 1.0F, fsngCabinBackgroundVolume).ConfigureAwait(False)
                                   fbolPrepareTakeoffPlayed = True
                                   ' F2 keeps two decimals and adds no unit, so 1234.567 is logged
                                   ' as "1234.57".
                                   Await WriteLogAsync("Prepare for Takeoff played. " & $"Runway distance: {dblDistance:F2}").ConfigureAwait(False)
                               Else
                                   Await WriteLogAsync("Prepare for Takeoff not found: " & lstrWavFile).ConfigureAwait(False)
                               End If

                           Catch ex As Exception
                               WriteLog("Prepare for Takeoff error: " & ex.Message)

                           Finally
                               fbolPrepareTakeoffPlaying = False

                           End Try
                       End Function)
    End Function

    Private Sub StartHeartbeatMonitor()
        ' The token is captured once; cancelling its source is the only way the loop ends.
        Dim lToken As CancellationToken = fctsDiagnosticHeartbeat.Token

        Task.Run(Async Function()
                     Dim lastTick As Long
                     Dim sw As Stopwatch = Stopwatch.StartNew()

                     ' Initialize the baseline tick right away
                     lastTick = sw.ElapsedMilliseconds

                     While Not lToken.IsCancellationRequested
                         Try
                             ' When the token is cancelled, the delay throws
                             ' TaskCanceledException, which the handler below turns into a loop
                             ' exit.
                             Await Task.Delay(1000, lToken)

                             Dim nowTick As Long = sw.ElapsedMilliseconds
                             Dim delta As Long = nowTick - lastTick
                             lastTick = nowTick

                             ' The expected delta is about 1000 ms, so at least 1500 means the
                             ' loop resumed 500 ms or more late; a 1720 ms delta logs "1720 ms".
                             ' The baseline moves each pass, so one stall is logged once.
                             If delta >= 1500 Then
                                 WriteLog($"[FSKYLINK HEARTBEAT GAP] {delta} ms")
                             End If

                         Catch ex As TaskCanceledException

                             Exit While

                         Catch ex As Exception

                             ' Any other error is logged and the loop keeps running.
                             Call WriteLog($"[HEARTBEAT ERROR] {ex.Message}")
                         End Try
                     End While
                 End Function)

    End Sub
End Class
