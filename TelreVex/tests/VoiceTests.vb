Imports System.Reflection
Imports NAudio.Wave

''' <summary>
''' The program's voices: cabin voices made from the plan, the captain test announcement, the
''' automatic cabin announcements of the flight phases, and the checklist WAV generator.
''' </summary>
Public Class VoiceTests

    ''' <summary>
    ''' Reads a member of the started main form by name, trying an instance property first and then
    ''' an instance field, public or not. This lets tests read the form's private state. If neither
    ''' exists, GetField returns Nothing and the GetValue call on it throws.
    ''' </summary>
    Private Shared Function Member(lstrName As String) As Object
        Dim lobjMain = StartedMainForm()
        Dim lobjProperty = GetType(frmMain).GetProperty(lstrName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        If lobjProperty IsNot Nothing Then Return lobjProperty.GetValue(lobjMain)
        Return GetType(frmMain).GetField(lstrName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(lobjMain)
    End Function

    ''' <summary>
    ''' Finds only non-public instance fields, so it cannot write a property or a public field. A
    ''' structure read through Member arrives as a boxed copy, so any change to it has to be written
    ''' back through here.
    ''' </summary>
    Private Shared Sub SetMember(lstrName As String, lobjValue As Object)
        GetType(frmMain).GetField(lstrName, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(StartedMainForm(), lobjValue)
    End Sub

    ''' <summary>
    ''' Length and peak of a WAV file.
    ''' </summary>
    Private Shared Function Measure(lstrWav As String) As (Seconds As Double, Peak As Single)
        ' Gets the length from the file header's TotalTime and the peak by reading every sample as
        ' a float. For PCM that float runs from -1 to 1, so samples of -0.6 and 0.4 give a peak of
        ' 0.6. The tests treat a peak above 0.1 (0.05 for the cabin test) as speech and anything
        ' lower as silence or a chime.
        Using lobjReader As New WaveFileReader(lstrWav)
            Dim lobjSamples = lobjReader.ToSampleProvider()
            Dim lsngBuffer(4095) As Single, lsngPeak As Single, lintRead As Integer
            ' Reads until Read returns 0. Only the first lintRead values of each fill are scanned,
            ' so values left over from the previous, longer fill never count toward the peak.
            Do
                lintRead = lobjSamples.Read(lsngBuffer, 0, lsngBuffer.Length)
                For i = 0 To lintRead - 1
                    lsngPeak = Math.Max(lsngPeak, Math.Abs(lsngBuffer(i)))
                Next
            Loop While lintRead > 0
            Return (lobjReader.TotalTime.TotalSeconds, lsngPeak)
        End Using
    End Function

    ''' <summary>
    ''' A UI timer that notes the status texts, the progress dialog's counter and the message
    ''' boxes (which it closes), and hands each other open dialog to lsubDialog.
    ''' </summary>
    Private Shared Function WatchUi(lobjSeen As List(Of String), Optional lsubDialog As Action(Of Form) = Nothing) As Timer
        ' Fetched before posting because StartedMainForm may itself post to the UI thread and
        ' wait. Doing that from inside UI work would block the thread it waits on.
        Dim lfrmMain = StartedMainForm()
        Return OnUi(Function()
                        ' A Windows Forms timer created on the UI thread, so each Tick runs there
                        ' and may read controls and close forms. The caller owns it and must
                        ' dispose it through OnUi.
                        Dim lobjTimer As New Timer With {.Interval = 20}
                        AddHandler lobjTimer.Tick,
                            Sub()
                                SyncLock lobjSeen
                                    ' Collects the status label and the label of each open
                                    ' progress dialog. A text is added only the first time it
                                    ' appears, so a counter such as "1/2" then "2/2" is recorded
                                    ' once per value, in the order first seen.
                                    For Each lstrText In {lfrmMain.ToolStripStatusLabel.Text}.Concat(Application.OpenForms.OfType(Of frmProgress).Select(Function(f) f.lblProgress.Text))
                                        If Not lobjSeen.Contains(lstrText) Then lobjSeen.Add(lstrText)
                                    Next
                                    ' Takes a snapshot with ToList because closing a message box
                                    ' changes OpenForms, and enumerating it directly while it
                                    ' changes would throw.
                                    For Each lfrmOpen In Application.OpenForms.Cast(Of Form).ToList()
                                        ' Recognises message boxes by the runtime type name and
                                        ' reads their text from the non-public msgbox_text field.
                                        ' The "BOX: " prefix keeps them apart from status texts.
                                        ' Closing the box lets the program's code behind it go on.
                                        If lfrmOpen.GetType().Name = "MessageBoxForm" Then
                                            lobjSeen.Add("BOX: " & CStr(lfrmOpen.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(lfrmOpen)))
                                            lfrmOpen.Close()
                                        ElseIf lfrmOpen IsNot lfrmMain AndAlso lsubDialog IsNot Nothing Then
                                            lsubDialog(lfrmOpen)
                                        End If
                                    Next
                                End SyncLock
                            End Sub
                        lobjTimer.Start()
                        Return Task.FromResult(lobjTimer)
                    End Function)
    End Function

    Private Shared Function Seen(lobjSeen As List(Of String), lstrText As String) As Boolean
        SyncLock lobjSeen
            Return lobjSeen.Contains(lstrText)
        End SyncLock
    End Function

    ''' <summary>
    ''' Clicks the button as the user does (PerformClick does nothing while the form is hidden).
    ''' </summary>
    Private Shared Sub Click(lobjButton As Button)
        ' Posts the click to the UI thread with BeginInvoke and raises Click directly through the
        ' protected OnClick. The call returns before the handler has run, so each test polls with
        ' WaitFor for the outcome.
        StartedMainForm().BeginInvoke(New Action(Sub() GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(lobjButton, {EventArgs.Empty})))
    End Sub

    ''' <summary>
    ''' The voices built after the plan loads must finish with True first. Then one WAV is deleted
    ''' and another's hash is made stale, so the button has exactly two voices to rebuild, which
    ''' shows as the counter "2/2".
    ''' </summary>
    <Fact>
    Public Sub CreateVoices_SpeaksStaleAnnouncements_ThenFindsAllUpToDate()
        Dim lfrmMain = StartedMainForm()
        Dim lstrFolder = Path.Combine(WorkFolder, "Sounds", "Cabin", "Announcements")
        ' The task is read through reflection from a private member. A task that is still running
        ' after 60 s, or that ends with False, fails the test here.
        Dim lobjStartTask = CType(Member("fobjCabinGenerationTask"), Task(Of Boolean))
        Assert.True(lobjStartTask.Wait(TimeSpan.FromSeconds(60)) AndAlso lobjStartTask.Result, "the voices made after the plan load")
        ' Deleting the WAV makes its voice missing. The wrong hash text makes the existing
        ' safety.wav count as out of date.
        File.Delete(Path.Combine(lstrFolder, "preparetakeoff.wav"))
        File.WriteAllText(Path.Combine(lstrFolder, "safety.wav.hash"), "stale")

        Dim lobjSeen As New List(Of String)
        Dim lobjTimer = WatchUi(lobjSeen)
        Try
            Click(lfrmMain.cmdCreateVoices)
            ' If the box never appears, the failure message lists every status and box text seen
            ' so far.
            Assert.True(WaitFor(Function() Seen(lobjSeen, "BOX: Voice files are ready."), 60), String.Join(" | ", lobjSeen))
            Assert.Contains("2/2", lobjSeen)
            Dim lobjShort = Measure(Path.Combine(lstrFolder, "preparetakeoff.wav"))
            Dim lobjLong = Measure(Path.Combine(lstrFolder, "safety.wav"))
            Assert.True(lobjShort.Peak > 0.1 AndAlso lobjLong.Peak > 0.1, "speech, not silence")
            ' "Cabin crew, please be seated for take-off." against the bilingual safety briefing.
            Assert.InRange(lobjShort.Seconds, 1.5, 5)
            ' The safety briefing has to last more than five times as long as the short call. For
            ' example, a 3 s short call needs a briefing longer than 15 s.
            Assert.True(lobjLong.Seconds > 5 * lobjShort.Seconds, $"{lobjLong.Seconds} s against {lobjShort.Seconds} s")
            Assert.NotEqual("stale", File.ReadAllText(Path.Combine(lstrFolder, "safety.wav.hash")))
            Assert.True(File.Exists(Path.Combine(lstrFolder, "preparetakeoff.wav.hash")))

            ' A second run finds everything up to date and writes nothing.
            Dim ldatWritten = File.GetLastWriteTimeUtc(Path.Combine(lstrFolder, "safety.wav"))
            ' Cleared under the lock so the second run's texts are not mixed with the first run's.
            SyncLock lobjSeen
                lobjSeen.Clear()
            End SyncLock
            Click(lfrmMain.cmdCreateVoices)
            Assert.True(WaitFor(Function() Seen(lobjSeen, "BOX: Voice files are ready."), 30), String.Join(" | ", lobjSeen))
            Assert.Contains("Cabin Audio is up to date.", lobjSeen)
            ' An unchanged last-write time shows the second run left safety.wav alone.
            Assert.Equal(ldatWritten, File.GetLastWriteTimeUtc(Path.Combine(lstrFolder, "safety.wav")))

            ' Without a plan the button asks for one.
            Dim lobjPlan = modFunction.Plan
            ' The shared plan is cleared only for this check and restored in Finally, so later
            ' tests still have it.
            modFunction.Plan = Nothing
            Try
                Click(lfrmMain.cmdCreateVoices)
                Assert.True(WaitFor(Function() Seen(lobjSeen, "BOX: Please load a SimBrief flight plan first."), 10), String.Join(" | ", lobjSeen))
            Finally
                modFunction.Plan = lobjPlan
            End Try
        Finally
            OnUi(Sub() lobjTimer.Dispose())
        End Try
    End Sub

    <Fact>
    Public Sub TestCaptainVoice_PlaysTheCaptainOverTheCabinAmbience()
        Dim lfrmMain = StartedMainForm()
        ' Points TELREVEX_AUDIO_OUT at a fresh folder, where each played sound appears as a file.
        ' The Finally clears the variable again.
        Dim lstrOut = NewAudioOut()
        Try
            Dim lobjSeen As New List(Of String)
            Dim lobjTimer = WatchUi(lobjSeen)
            Click(lfrmMain.cmdTestKIVoice)
            Assert.True(WaitFor(Function() Seen(lobjSeen, "✅ Ansage abgespielt."), 60), String.Join(" | ", lobjSeen))
            OnUi(Sub() lobjTimer.Dispose())

            ' Single requires exactly one generated captain file whose name matches the plan's
            ' departure and arrival. Finding none, or several, throws.
            Dim lstrCaptain = Directory.GetFiles(Path.Combine(WorkFolder, "Sounds", "Generated"), $"Captain_EN_SID*_{modFunction.Plan.DepartureICAO}_{modFunction.Plan.ArrivalICAO}.wav").Single()
            ' Sorted by file name. The test takes this as the play order.
            Dim lobjPlayed = Directory.GetFiles(lstrOut).OrderBy(Function(f) f).Select(Function(f) Measure(f)).ToList()
            ' The (silent) ambience loop plays under the captain, who speaks for the generated file's length.
            Assert.Equal(2, lobjPlayed.Count)
            ' Of the two played files, only the captain's may have a peak above 0.1. Single throws
            ' if the ambience file is loud as well.
            Dim lobjCaptain = lobjPlayed.Single(Function(p) p.Peak > 0.1)
            ' The third argument makes xUnit compare both lengths rounded to one decimal place.
            Assert.Equal(Measure(lstrCaptain).Seconds, lobjCaptain.Seconds, 1)
            Assert.True(lobjCaptain.Seconds > 5, "the captain's announcement")
        Finally
            Environment.SetEnvironmentVariable("TELREVEX_AUDIO_OUT", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' A short tone as the airline's OGG recording, made with Debian's oggenc.
    ''' </summary>
    Private Shared Sub WriteOgg(lstrPath As String, ldblSeconds As Double)
        ' Writes a 440 Hz sine wave at half amplitude, 22050 Hz, 16-bit mono, to a temporary WAV
        ' beside the target. oggenc converts it quietly (-Q), and the WAV is then deleted. For
        ' example, 0.3 s gives 6615 samples.
        Dim lstrWav = Path.ChangeExtension(lstrPath, ".wav")
        Using lobjWriter As New WaveFileWriter(lstrWav, New WaveFormat(22050, 16, 1))
            For i = 0 To CInt(22050 * ldblSeconds) - 1
                lobjWriter.WriteSample(CSng(0.5 * Math.Sin(2 * Math.PI * 440 * i / 22050)))
            Next
        End Using
        Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("oggenc", $"-Q -o ""{lstrPath}"" ""{lstrWav}""") With {.UseShellExecute = False}).WaitForExit()
        File.Delete(lstrWav)
    End Sub

    <Fact>
    Public Sub CabinAnnouncements_PlayInPhaseOrder_FromBothSources()
        Dim lfrmMain = StartedMainForm()
        ' The cabin manager instance is taken from the form's private field, so the calls below
        ' act on the instance the program uses.
        Dim lobjCabin = CType(Member("myCabinManager"), CabinManager)
        ' The recordings go in a folder named after the plan's airline in upper case. Finally
        ' deletes the folder.
        Dim lstrAirline = Path.Combine(WorkFolder, "Sounds", "Cabin", modFunction.Plan.Airline.ToUpperInvariant())
        Dim larrRecordings = {"AfterTakeoff", "DescentSeatbelts", "CrewSeatsLanding", "CallCabinSecureLanding", "AfterLanding", "DisarmDoors", "Turbulence"}
        Directory.CreateDirectory(lstrAirline)
        For i = 0 To larrRecordings.Length - 1
            WriteOgg(Path.Combine(lstrAirline, larrRecordings(i) & ".ogg"), 0.3 + 0.15 * i)
        Next
        Dim lstrOut = NewAudioOut()
        ' The test stands in for the flight logic's tick, which would recompute the state from the simulator.
        Dim lobjFlightLogic = CType(Member("tmrFlightLogic"), Timer)
        ' These values are saved so Finally can put them back. The pushback data is a boxed copy,
        ' so restoring it needs SetMember.
        Dim lobjSavedPushback = Member("pushBackDataStruct"), ldblSavedVerticalSpeed = Member("fdblVerticalSpeed")
        OnUi(Sub()
                 ' The flight logic timer is stopped so it cannot overwrite the state the test
                 ' sets. Finally starts it again.
                 lobjFlightLogic.Stop()
                 lfrmMain.chkPlayCabinAnnouncementsCockpit.Checked = True
             End Sub)
        Try
            ' Generated voices: "prepare for takeoff" once the departure runway is near.
            Dim lobjPushback = CType(Member("pushBackDataStruct"), frmMain.PushbackData)
            lobjPushback.OnGround = 1
            SetMember("pushBackDataStruct", lobjPushback)
            ' Clearing the flag lets the prepare-takeoff announcement play again. Setting the
            ' distance to 300 counts as near the runway. Finally sets the distance back to
            ' Double.MaxValue.
            SetMember("fbolPrepareTakeoffPlayed", False)
            CType(Member("Flow"), GroundFlow).DepartureRunwayDistance = 300
            ' The private check is invoked on the UI thread. The test then polls until it sets its
            ' flag.
            OnUi(Sub() GetType(frmMain).GetMethod("CheckPrepareTakeoffAnnouncement", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(lfrmMain, Nothing))
            Assert.True(WaitFor(Function() CBool(Member("fbolPrepareTakeoffPlayed")), 20))

            ' The airline's recordings, phase by phase as the flight logic finds them.
            modFunction.UpdateAppSetting("CabinSource", "1")
            OnUi(Sub() lobjCabin.ResetForNewFlight())
            Dim lsubPhase = Sub(lintPhase As Integer, lstrWorker As String)
                                ' Builds nine flags with only the given phase True. For example,
                                ' phase 5 passes False for every flag except b(5).
                                Dim b = Enumerable.Range(0, 9).Select(Function(i) i = lintPhase).ToArray()
                                OnUi(Sub() lobjCabin.EvaluatePhaseState(b(0), b(1), b(2), b(3), b(4), b(5), b(6), b(7), b(8)))
                                ' Waits until that phase's worker is idle before moving to the
                                ' next phase, so the announcements play one after another and the
                                ' file order matches the phase order.
                                Dim lobjWorker = CType(Member(lstrWorker), ComponentModel.BackgroundWorker)
                                Assert.True(WaitFor(Function() Not lobjWorker.IsBusy, 30), lstrWorker)
                            End Sub
            lsubPhase(2, "bgWorker_CrewClimb")
            ' Before the descent phase, the vertical speed is set to the configured descent value.
            ' Before the final phase, it is set to 1.5 times the configured final value.
            SetMember("fdblVerticalSpeed", CDbl(Member("fdblSettings_VSpeed_Descent")))
            lsubPhase(5, "bgWorker_Descent")
            SetMember("fdblVerticalSpeed", CDbl(Member("fdblSettings_VSpeed_Final")) * 1.5)
            lsubPhase(6, "bgWorker_Final")
            lsubPhase(7, "bgWorker_TaxiLanding")
            lsubPhase(8, "bgWorker_DoorsOpen")
            ' Turbulence in flight starts its announcement.
            SetMember("fenuCurrentTurbulenceLevel", modFunction.TurbulenceLevel.Moderate)
            OnUi(Sub() GetType(frmMain).GetMethod("UpdateVerticalSpeedAndTurbulence", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(lfrmMain, Nothing))
            Assert.True(WaitFor(Function() CType(Member("bgWorker_Turbulence"), ComponentModel.BackgroundWorker).IsBusy, 5))
            Assert.True(WaitFor(Function() Not CType(Member("bgWorker_Turbulence"), ComponentModel.BackgroundWorker).IsBusy, 30))

            ' Spoken announcements in play order, each identified by its length; silent ones are chimes.
            Dim lobjPlayed = Directory.GetFiles(lstrOut).OrderBy(Function(f) f).Select(Function(f) Measure(f)).ToList()
            Dim lobjSpoken = lobjPlayed.Where(Function(p) p.Peak > 0.05).Select(Function(p) p.Seconds).ToList()
            ' The first spoken file must last as long as the generated preparetakeoff.wav,
            ' compared to one decimal place.
            Assert.Equal(Measure(Path.Combine(WorkFolder, "Sounds", "Cabin", "Announcements", "preparetakeoff.wav")).Seconds, lobjSpoken(0), 1)
            ' The remaining spoken lengths, rounded to one decimal, must equal the seven recording
            ' lengths in array order.
            Assert.Equal(larrRecordings.Select(Function(r, i) Math.Round(0.3 + 0.15 * i, 1)), lobjSpoken.Skip(1).Select(Function(s) Math.Round(s, 1)))
            ' Chime before crew climb, descent, final, taxi after landing and turbulence.
            Assert.Equal(5, lobjPlayed.Where(Function(p) p.Peak <= 0.05).Count())
        Finally
            ' Restores everything changed above: the setting, the checkbox, the timer, turbulence,
            ' pushback data, vertical speed, runway distance, the cabin manager, the status text,
            ' the audio variable and the airline folder.
            modFunction.UpdateAppSetting("CabinSource", "0")
            OnUi(Sub()
                     lfrmMain.chkPlayCabinAnnouncementsCockpit.Checked = False
                     lobjFlightLogic.Start()
                 End Sub)
            SetMember("fenuCurrentTurbulenceLevel", modFunction.TurbulenceLevel.None)
            SetMember("pushBackDataStruct", lobjSavedPushback)
            SetMember("fdblVerticalSpeed", ldblSavedVerticalSpeed)
            CType(Member("Flow"), GroundFlow).DepartureRunwayDistance = Double.MaxValue
            OnUi(Sub()
                     lobjCabin.ResetForNewFlight()
                     lfrmMain.ToolStripStatusLabel.Text = "Ready..."
                 End Sub)
            Environment.SetEnvironmentVariable("TELREVEX_AUDIO_OUT", Nothing)
            Directory.Delete(lstrAirline, True)
        End Try
    End Sub

    <Fact>
    Public Sub ChecklistWavGenerator_SpeaksTheAircraftsChecklists_AndSavesTheCoPilotVoice()
        Dim lfrmMain = StartedMainForm()
        Dim lstrFolder = Path.Combine(WorkFolder, "Sounds", "Checklists", "Boeing - 737-800")
        Dim ldatStart = DateTime.UtcNow
        Dim lobjSeen As New List(Of String)
        Dim lbolStarted As Boolean
        ' Runs on every tick for each open dialog. On the first pass it picks a co-pilot voice and
        ' clicks Generate All, and lbolStarted makes sure that click happens once. Once the
        ' success box has been seen, it copies the dialog's log into the list and closes the
        ' dialog. The callback already runs inside the tick's lock on the same thread, and
        ' SyncLock allows re-entry, so Seen and Add need no extra locking here.
        Dim lobjTimer = WatchUi(lobjSeen, Sub(lfrmDialog)
                                              If TypeOf lfrmDialog IsNot frmChecklistWavGenerator Then Exit Sub
                                              Dim lfncField = Function(n As String) GetType(frmChecklistWavGenerator).GetField(n, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(lfrmDialog)
                                              If Not lbolStarted Then
                                                  lbolStarted = True
                                                  CType(lfncField("fobjCmbCoPilotVoice"), ComboBox).SelectedItem = "Female 3"
                                                  GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(lfncField("fobjBtnGenerateAll"), {EventArgs.Empty})
                                              ElseIf Seen(lobjSeen, "BOX: All checklist WAV files generated successfully!") Then
                                                  lobjSeen.Add(CType(lfncField("fobjLog"), TextBox).Text)
                                                  lfrmDialog.Close()
                                              End If
                                          End Sub)
        Try
            Click(lfrmMain.cmdChecklistWavGenerator)
            ' Up to 120 s for the success box, then the dialog has to be closed by the callback.
            Assert.True(WaitFor(Function() Seen(lobjSeen, "BOX: All checklist WAV files generated successfully!"), 120), String.Join(" | ", lobjSeen))
            Assert.True(WaitFor(Function() Not Application.OpenForms.OfType(Of frmChecklistWavGenerator).Any(), 10))
        Finally
            OnUi(Sub() lobjTimer.Dispose())
        End Try

        Dim lobjWritten = Directory.GetFiles(lstrFolder, "*.wav", SearchOption.AllDirectories).Where(Function(f) File.GetLastWriteTimeUtc(f) >= ldatStart.AddSeconds(-1)).ToList()
        ' The log's completed count has to equal the number of WAV files written during the run.
        Assert.Contains(lobjSeen, Function(t) t.Contains($"COMPLETED: {lobjWritten.Count} WAV files"))
        Assert.Contains(lobjWritten, Function(f) f.Contains(Path.Combine("Pilot", "BeforeStartChecklist.wav")))
        Dim lobjCompleted = Measure(Path.Combine(lstrFolder, "CoPilot", "BeforeStartChecklistCompleted.wav"))
        Assert.True(lobjCompleted.Peak > 0.1 AndAlso lobjCompleted.Seconds > 1, "spoken phrase")
        ' The chosen co-pilot voice is saved in appsettings.json as the value "2".
        Assert.Contains("""ChecklistCoPilotVoice"": ""2""", File.ReadAllText(Path.Combine(WorkFolder, "appsettings.json")))
    End Sub

End Class
