<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program's start behind the licence gate, as frmMain_Load runs it after the gate.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartBehindGate_ReachesReady()
        ' Saved: captain voice 7, no BeyondATC renderer, no final approach rate, the GalbeRia A320;
        ' an older settings file has no aircraft provider at all.
        EnsureStarted()
        WriteSettings(New Dictionary(Of String, String) From {{"CaptainVoice", "7"}, {"BATCRenderer", ""}, {"Settings_VSpeed_Final", "0"}, {"AircraftVersion", "GalbeRiaA320"}, {"AircraftProvider", Nothing}})
        Dim lfrmMain = StartedMainForm()
        Dim lstrStatus = OnUi(Function() Task.FromResult(lfrmMain.ToolStripStatusLabel.Text))
        Assert.Equal("Ready...", lstrStatus)
        Dim lstrLog = LogText()
        Assert.Contains("FlightPlan successfully loaded: DLH 100", lstrLog)

        Assert.Equal(7, GetType(frmMain).GetField("fintCaptainSpeakerID", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(lfrmMain))
        Assert.Equal({"Automatic", "-700"}, OnUi(Function() Task.FromResult({CStr(lfrmMain.cmbBATCRenderer.SelectedItem), lfrmMain.txtSetting_VSpeed_Final.Text})))
        Assert.Equal("GalbeRiaA320", OnUi(Function() Task.FromResult(lfrmMain.cmbGalbeRiaVersion.Text)))
    End Sub

End Class
