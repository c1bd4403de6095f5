<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program's start behind the licence gate, as frmMain_Load runs it after the gate.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartBehindGate_ReachesReady()
        Dim lfrmMain = StartedMainForm()
        Dim lstrStatus = OnUi(Function() Task.FromResult(lfrmMain.ToolStripStatusLabel.Text))
        Assert.Equal("Ready...", lstrStatus)
        Dim lstrLog = LogText()
        Assert.Contains("FlightPlan successfully loaded: DLH 100", lstrLog)
    End Sub

End Class
