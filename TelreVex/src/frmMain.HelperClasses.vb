' Small carrier classes each hold the values that one parameterless method needs, mostly with an
' Owner reference to the main form, and that method applies them as label text, status, sign state
' or checklist selection. The audio helpers either block until NAudio raises PlaybackStopped, with
' PlaybackStopWaiter setting a ManualResetEvent that AudioFilePlayback waits on, or release the
' output and reader and complete a TaskCompletionSource once playback ends. Other helpers match
' taxi parking entries and graph edges, load update text and play the prepare-for-takeoff cabin
' audio. The public fields are read only when the method runs, so callers must assign them first.
Imports System.IO
Imports System.Media
Imports System.Threading
Imports NAudio.Wave

Partial Public Class frmMain
    Inherits Form

    Partial Friend NotInheritable Class ParkingSpotMatcher
        ''' <summary>
        ''' True only when the entry's Name, Number and Suffix all equal the fixed values below; the
        ''' dictionary key is not checked.
        ''' </summary>
        Private Function IsTargetParking(p As KeyValuePair(Of Integer, TaxiParkingFacilityData)) As Boolean
            Return p.Value.Name = 16UL AndAlso p.Value.Number = 44UL AndAlso p.Value.Suffix = 0UL
        End Function
    End Class

    Friend NotInheritable Class FrameRateLabelUpdate
        Public FrameGenText As String
        Public FpsText As String
        Public Owner As frmMain

        Friend Sub UpdateLabels()
            ' Skips the write once the form is disposed or being disposed, so a late update does
            ' not touch controls that are being torn down.
            If Not Owner.IsDisposed AndAlso Not Owner.Disposing Then
                Owner.ToolStripFrameGenLabel.Text = FrameGenText
                Owner.ToolStripFPSLabel.Text = FpsText
            End If
        End Sub
    End Class

    Friend NotInheritable Class SoundPlayerTask
        Public FilePath As String

        ''' <summary>
        ''' PlaySync blocks the calling thread until the wav ends; a missing file raises a modal
        ''' warning instead of an exception.
        ''' </summary>
        Friend Sub PlaySound()
            If File.Exists(FilePath) Then
                Using player As New SoundPlayer(FilePath)
                    player.PlaySync()
                End Using
            Else
                MessageBox.Show("Audio not found: " & FilePath, "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End Sub
    End Class

    Friend NotInheritable Class AudioFilePlayback
        Public FilePath As String
        Public Volume As Single

        ''' <summary>
        ''' Runs synchronously: the reader carries the volume, and the method returns only after
        ''' PlaybackStopped sets the waiter's event, after which output and reader are disposed in
        ''' reverse order.
        ''' </summary>
        Friend Sub PlayAudio()
            Using reader As New AudioFileReader(FilePath)
                reader.Volume = Volume
                Using output As New WaveOutEvent()
                    Dim waiter As New PlaybackStopWaiter()
                    waiter.Finished = New ManualResetEvent(False)
                    ' The handler is attached before Init and Play, so a stop raised right after
                    ' playback starts still releases the wait below.
                    AddHandler output.PlaybackStopped, AddressOf waiter.OnPlaybackStopped
                    output.Init(reader)
                    output.Play()
                    waiter.Finished.WaitOne()
                End Using
            End Using
        End Sub
    End Class

    Friend NotInheritable Class PlaybackStopWaiter
        Public Finished As ManualResetEvent

        Friend Sub OnPlaybackStopped(sender As Object, e As StoppedEventArgs)
            SignalFinished()
        End Sub

        Friend Sub SignalFinished()
            Finished.Set()
        End Sub
    End Class

    Friend NotInheritable Class MixerPlaybackCleanup
        Public Output As WaveOutEvent
        Public Reader As AudioFileReader
        Public Completion As TaskCompletionSource(Of Boolean)

        ''' <summary>
        ''' Disposes output then reader and completes the task; TrySetResult keeps a second Cleanup
        ''' call from throwing when the result is already set.
        ''' </summary>
        Friend Sub OnPlaybackStopped(sender As Object, e As StoppedEventArgs)
            Cleanup()
        End Sub

        Friend Sub Cleanup()
            Output.Dispose()
            Reader.Dispose()
            Completion.TrySetResult(True)
        End Sub
    End Class

    Friend NotInheritable Class StatusLabelUpdate
        Public Text As String
        Public Owner As frmMain

        Friend Sub ApplyText()
            Owner.ToolStripStatusLabel.Text = Text
        End Sub
    End Class

    Friend NotInheritable Class CheckPhraseAdvance
        Public Args As ItemCheckEventArgs
        Public Owner As frmMain

        ''' <summary>
        ''' ItemCheck fires before the check state changes, so GetItemChecked still gives the old
        ''' value and only an unchecked-to-checked transition counts. Example with 5 phrases:
        ''' checking index 2 scrolls index 3 to the top. Checking index 4, the last one, advances
        ''' lstCheckList to its next entry, unless that list is already at its last entry.
        ''' </summary>
        Friend Sub AdvanceAfterCheck()
            Dim index As Integer = Args.Index
            If Not Owner.lstCheckPhrase.GetItemChecked(index) AndAlso Args.NewValue = CheckState.Checked Then
                If index < Owner.lstCheckPhrase.Items.Count - 1 Then
                    Owner.lstCheckPhrase.TopIndex = index + 1
                    Return
                End If
                If Owner.lstCheckList.SelectedIndex < Owner.lstCheckList.Items.Count - 1 Then
                    Owner.lstCheckList.SelectedIndex += 1
                End If
            End If
        End Sub
    End Class

    Friend NotInheritable Class StatusColorUpdate
        Public Message As String
        Public StatusColor As Color
        Public Owner As frmMain

        Friend Sub ApplyStatus()
            Owner.UpdateStatus(Message, StatusColor)
        End Sub
    End Class

    Friend NotInheritable Class SeatbeltSignUpdate
        Public IsOn As Boolean
        Public Owner As frmMain

        Friend Sub ApplySign()
            ' On shows green "ON"; off shows black "OFF". The smoking sign below follows the same
            ' rule.
            Owner.lblSeatbeltSign.Text = If(IsOn, "ON", "OFF")
            Owner.lblSeatbeltSign.ForeColor = If(IsOn, Color.Green, Color.Black)
        End Sub
    End Class

    Friend NotInheritable Class SmokingSignUpdate
        Public IsOn As Boolean
        Public Owner As frmMain

        Friend Sub ApplySign()
            Owner.lblSmokingSign.Text = If(IsOn, "ON", "OFF")
            Owner.lblSmokingSign.ForeColor = If(IsOn, Color.Green, Color.Black)
        End Sub
    End Class

    Friend NotInheritable Class ChecklistIndexUpdate
        Public Index As Integer
        Public Owner As frmMain

        ''' <summary>
        ''' Ignores the request while a checklist is playing, when Index is outside 0 to Count-1
        ''' (logged; with 10 items, Index 10 is rejected), or when it repeats the last applied
        ''' index. Exceptions are logged, not rethrown.
        ''' </summary>
        Friend Sub UpdateChecklist()
            Try
                If Owner.myChecklist IsNot Nothing AndAlso Owner.myChecklist.IsChecklistPlaying Then
                    Return
                End If
                Dim itemCount As Integer = Owner.lstCheckList.Items.Count
                If Index < 0 OrElse Index >= itemCount Then
                    modFunction.WriteLog("Ungültiger Checklist-Index. " & String.Format("Index={0}, ", Index) & String.Format("Items.Count={0}", itemCount))
                    Return
                End If
                If Index = Owner.fintLastChecklistIndex Then
                    Return
                End If
                ' A checked item is not reselected, but its index is still recorded below, so the
                ' same index arriving again returns early.
                If Not Owner.lstCheckList.GetItemChecked(Index) Then
                    Owner.lstCheckList.SelectedIndex = Index
                End If
                Owner.fintLastChecklistIndex = Index
            Catch ex As ArgumentOutOfRangeException
                modFunction.WriteLog("INDEXFEHLER in UpdateChecklist: " & String.Format("{0} | ", ex.Message) & String.Format("Index={0} | ", Index) & String.Format("Items.Count={0} | ", Owner.lstCheckList.Items.Count) & String.Format("StackTrace={0}", ex.StackTrace))
            Catch ex As Exception
                modFunction.WriteLog("FEHLER in UpdateChecklist: " & String.Format("{0} | ", ex.Message) & String.Format("Typ={0} | ", ex.GetType().FullName) & String.Format("StackTrace={0}", ex.StackTrace))
            End Try
        End Sub
    End Class

    Friend NotInheritable Class TaxiEdgeMatcher
        Public FirstNode As MSFSFacilityTaxiGraph.Node
        Public SecondNode As MSFSFacilityTaxiGraph.Node

        ''' <summary>
        ''' Copy constructor; passing Nothing leaves both nodes Nothing.
        ''' </summary>
        Public Sub New(other As TaxiEdgeMatcher)
            If other IsNot Nothing Then
                FirstNode = other.FirstNode
                SecondNode = other.SecondNode
            End If
        End Sub

        ''' <summary>
        ''' Direction-independent and by reference identity: an edge from A to B matches when
        ''' FirstNode is B and SecondNode is A as well as the other way round.
        ''' </summary>
        Friend Function Connects(e As MSFSFacilityTaxiGraph.Edge) As Boolean
            Return (e.FromNode Is FirstNode AndAlso e.ToNode Is SecondNode) OrElse (e.ToNode Is FirstNode AndAlso e.FromNode Is SecondNode)
        End Function
    End Class

    Friend NotInheritable Class UpdatesTextLoader
        Public FirstArgument As String
        Public SecondArgument As String
        Public Owner As frmMain

        Friend Function LoadUpdatesText() As Boolean
            Return Owner.Get_LoadUpdatesText(FirstArgument, SecondArgument)
        End Function
    End Class

    Friend NotInheritable Class StatusTextUpdate
        Public Text As String
        Public Owner As frmMain

        Friend Sub ApplyStatusText()
            Owner.UpdateStatusText(Text)
        End Sub
    End Class

    Friend NotInheritable Class CabinConditionsUpdate
        Public Conditions As String
        Public Owner As frmMain

        Friend Sub ApplyCabinConditions()
            Owner.UpdateCabinConditions(Conditions)
        End Sub
    End Class

    Friend NotInheritable Class PrepareTakeoffAnnouncement
        Public RunwayDistance As Double
        Public Owner As frmMain

        ''' <summary>
        ''' Config "CabinSource" picks the source: "0" plays the wav announcement at full volume
        ''' mixed with the ambient loop. Any other value searches the folder named after the
        ''' uppercased airline for a CrewSeatsTakeoff ogg file and plays it at the cockpit volume.
        ''' fbolPrepareTakeoffPlayed is set only after playback completes; a missing file is just
        ''' logged. ConfigureAwait(False) lets the later Owner field writes run off the caller's
        ''' context.
        ''' </summary>
        Friend Async Function PlayPrepareTakeoffAsync() As Task
            Try
                Dim cabinSource As String = frmMain.Config("CabinSource")
                Dim backgroundFile As String = Path.Combine(Owner.fstrSoundFilePath, "Sounds", "Cabin", "cabinambientloop.wav")
                If cabinSource = "0" Then
                    Dim announcementFile As String = Path.Combine(Owner.fstrSoundFilePath, "Sounds", "Cabin", "Announcements", "preparetakeoff.wav")
                    If File.Exists(announcementFile) Then
                        Await AudioService.PlayWavWithMixerAsync(announcementFile, backgroundFile, 1.0F, Owner.fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Owner.fbolPrepareTakeoffPlayed = True
                        Await modFunction.WriteLogAsync("TelreVex Prepare for Takeoff played. " & String.Format("Runway distance: {0:F0} m.", RunwayDistance)).ConfigureAwait(False)
                    Else
                        Await modFunction.WriteLogAsync("TelreVex Prepare for Takeoff not found: " & announcementFile).ConfigureAwait(False)
                    End If
                Else
                    ' If Airline is Nothing, ToUpperInvariant throws; the Catch below logs it and
                    ' the played flag stays unset.
                    Dim crewFile As String = Await modFunction.FindFileInFolderAsync(Path.Combine(Owner.fstrSoundFilePath, "Sounds", "Cabin", modFunction.Plan.Airline.ToUpperInvariant()), "CrewSeatsTakeoff", "ogg").ConfigureAwait(False)
                    If Not String.IsNullOrWhiteSpace(crewFile) Then
                        Await AudioService.PlayOggWithMixerAsync(crewFile, backgroundFile, Owner.fsngCabinCockpitVolume, Owner.fsngCabinBackgroundVolume).ConfigureAwait(False)
                        Owner.fbolPrepareTakeoffPlayed = True
                        Await modFunction.WriteLogAsync("Fenix CrewSeatsTakeoff played. " & String.Format("Runway distance: {0:F0} m.", RunwayDistance)).ConfigureAwait(False)
                    Else
                        Await modFunction.WriteLogAsync("Fenix CrewSeatsTakeoff not found.").ConfigureAwait(False)
                    End If
                End If
            Catch ex As Exception
                ' The error is logged and swallowed, so an awaiting caller sees the task complete
                ' normally.
                modFunction.WriteLog("Prepare for Takeoff error: " & ex.Message)
            Finally
                ' Cleared on every path, success, missing file or error, so the announcement can
                ' be triggered again.
                Owner.fbolPrepareTakeoffPlaying = False
            End Try
        End Function
    End Class

    Partial Friend NotInheritable Class RunwayDistanceState
        Public Distance As Double
        Public Owner As frmMain
    End Class
End Class
