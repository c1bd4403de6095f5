Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' The checklists of the started program: loading and choosing, playback by a button of the
''' virtual joystick (stubs' DirectInput stand-in) and from the tablet, the automatic choice of the
''' flight logic, ticking an item and the "…" button. The Boeing 737-800 "Taxi" row (3) has the
''' items "Flaps, Set" and "Flight Controls, Checked".
''' </summary>
Public Class ChecklistTests
    Private Const Taxi As Integer = 3
    Private Shared ReadOnly TaxiLines As String() = {"Pilot/TaxiChecklist", "CoPilot/Flaps", "Pilot/Set", "CoPilot/FlightControls", "Pilot/Checked", "CoPilot/TaxiChecklistCompleted"}

    <Fact>
    Public Sub LoadAndChoose_ShowsItemsOfChosenChecklist()
        Dim f = StartedMainForm()
        OnUi(Sub()
                 Assert.Equal(12, f.lstCheckList.Items.Count)
                 ChooseTaxi(f)
                 Assert.Equal({"Flaps, Set", "Flight Controls, Checked"}, f.lstCheckPhrase.Items.Cast(Of String)())
             End Sub)
    End Sub

    <Fact>
    Public Sub PlayByButton_PlaysLinesInOrder_AndWithPlayResponseWaitsForEachPress()
        Dim f = StartedMainForm()
        Dim lstrAudio = NewAudioOut()
        Environment.SetEnvironmentVariable("TELREVEX_JOYSTICK", Path.Combine(lstrAudio, "joystick.txt"))
        Try
            ' The input card and button as the user saves them on the Input tab, then another tab.
            OnUi(Sub()
                     f.cmbInputcards.SelectedIndex = f.cmbInputcards.FindStringExact("Virtual Joystick")
                     f.txtInputNr.Text = "5"
                     f.chkPlayResponse.Checked = False
                     CloseDialogSoon()
                     Click(f.cmdSaveSettings_Input)
                     f.TabControl.SelectedTab = f.TabPage1
                     ChooseTaxi(f)
                 End Sub)
            Dim lintLog = LogText().Length
            Press(f)
            Assert.True(WaitFor(Function() PlayedLines(lintLog).Length = 6 AndAlso OnUi(Function() Task.FromResult(f.lstCheckList.GetItemChecked(Taxi)))))
            Assert.Equal(TaxiLines, PlayedLines(lintLog))
            Assert.Equal(6, Directory.GetFiles(lstrAudio, "*.wav").Length)

            ' Play Response: the first press announces and calls the first item, each further
            ' press plays the response and the next call.
            OnUi(Sub()
                     f.chkPlayResponse.Checked = True
                     ChooseTaxi(f)
                 End Sub)
            lintLog = LogText().Length
            For Each lintLines In {2, 4, 5}
                Press(f)
                Assert.True(WaitFor(Function() PlayedLines(lintLog).Length = lintLines))
                Threading.Thread.Sleep(1500)
                Assert.Equal(lintLines, PlayedLines(lintLog).Length)
            Next
            Assert.Equal(TaxiLines.Take(5), PlayedLines(lintLog))
            ' With the completion call, which plays after the item is checked.
            Assert.True(WaitFor(Function() OnUi(Function() Task.FromResult(f.lstCheckList.GetItemChecked(Taxi))) AndAlso Directory.GetFiles(lstrAudio, "*.wav").Length >= 12, 5))
            Assert.Equal(12, Directory.GetFiles(lstrAudio, "*.wav").Length)

            ' Takeoff (row 5) announces its own checklist.
            OnUi(Sub() f.lstCheckList.SelectedIndex = 5)
            lintLog = LogText().Length
            For Each lintLines In {2, 4, 5}
                Press(f)
                Assert.True(WaitFor(Function() PlayedLines(lintLog).Length = lintLines))
                Threading.Thread.Sleep(1500)
            Next
            Assert.Equal("Pilot/TakeoffChecklist", PlayedLines(lintLog)(0))
        Finally
            Directory.Delete(lstrAudio, True)
            Environment.SetEnvironmentVariable("TELREVEX_AUDIO_OUT", Nothing)
            OnUi(Sub()
                     f.chkPlayResponse.Checked = False
                     UpdateAppSetting("InterfaceCard", "")
                     UpdateAppSetting("Inputnumber", "0")
                 End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub PlayFromTablet_StartAndNext_BusyWhilePlaying()
        Dim f = StartedMainForm()
        Const lstrUrl = "http://127.0.0.1:6060/update_checklist?command="
        OnUi(Sub()
                 f.chkPlayResponse.Checked = True
                 ChooseTaxi(f)
             End Sub)
        Try
            Dim lintLog = LogText().Length
            Dim lobjStart = Http.GetAsync(lstrUrl & "START")
            Assert.True(WaitFor(Function() PlayedLines(lintLog).Length = 1))
            Dim lobjBusy = Http.GetAsync(lstrUrl & "NEXT").Result
            Assert.Equal(429, CInt(lobjBusy.StatusCode))
            Assert.Equal("OK", lobjStart.Result.Content.ReadAsStringAsync().Result)
            Assert.Equal("OK", Http.GetStringAsync(lstrUrl & "NEXT").Result)
            Assert.Equal("OK", Http.GetStringAsync(lstrUrl & "NEXT").Result)
            Assert.Equal(TaxiLines.Skip(1), PlayedLines(lintLog))
            Assert.True(OnUi(Function() Task.FromResult(f.lstCheckList.GetItemChecked(Taxi))))
        Finally
            OnUi(Sub() f.chkPlayResponse.Checked = False)
        End Try
    End Sub

    ''' <summary>
    ''' GroundFlow's rules as the flight logic reaches them through frmMain.UpdateChecklist.
    ''' </summary>
    <Fact>
    Public Sub AutomaticChoice_SelectsRowForFlightState()
        Dim f = StartedMainForm()
        Dim lobjTimer = DirectCast(Member(f, "_tmrFlightLogic"), Timer)
        OnUi(Sub() lobjTimer.Stop())
        Try
            Dim lobjWeb = DirectCast(Member(f, "myWebServer"), WebServer)
            ' A new flight: the rows go forward from here.
            Http.GetStringAsync("http://127.0.0.1:6060/api/reset").Wait()
            Dim lobjRunway = lobjWeb.CurrentAirport.Runways.First(Function(r) r.Name.Split("/"c).Contains("25C"))
            ' (on ground, moving with taxi lights, at the 25C threshold, flags welcome … doors open) → row;
            ' the last cases (airborne, no flag; taxiing again after the flight) keep the row.
            Dim lobjCases = {(True, False, False, "010000000", 2), (True, True, False, "000000000", 3), (True, True, True, "000000000", 4),
                             (False, False, False, "000100000", 6), (False, False, False, "000001000", 7), (False, False, False, "000000100", 8),
                             (True, False, False, "000000010", 9), (True, False, False, "000000001", 10), (False, False, False, "000000000", 10),
                             (True, True, False, "000000000", 10)}
            For Each c In lobjCases
                OnUi(Sub()
                         Member(f, "fdatLastUpdate", Date.MinValue)
                         Member(f, "fbolTaxiLights", c.Item2)
                         lobjWeb.Aircraft.Latitude = If(c.Item3, lobjRunway.EndLat, 0)
                         lobjWeb.Aircraft.Longitude = If(c.Item3, lobjRunway.EndLon, 0)
                         gstrDepartureRunway = "25C"
                         Dim lobjPush As New frmMain.PushbackData With {.OnGround = If(c.Item1, 1, 0), .GroundSpeed = If(c.Item2, 10, 0)}
                         Dim lobjArgs As New List(Of Object) From {lobjPush}
                         lobjArgs.AddRange(c.Item4.Select(Function(ch) CObj(ch = "1"c)))
                         GetType(frmMain).GetMethod("UpdateChecklist", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, lobjArgs.ToArray())
                     End Sub)
                Assert.True(WaitFor(Function() OnUi(Function() Task.FromResult(f.lstCheckList.SelectedIndex)) = c.Item5, 5), $"{c} gave {f.lstCheckList.SelectedIndex}")
            Next
        Finally
            OnUi(Sub() lobjTimer.Start())
        End Try
    End Sub

    <Fact>
    Public Sub TickingAnItem_StoresIt()
        Dim f = StartedMainForm()
        For Each lbolChecked In {True, False}
            OnUi(Sub()
                     ChooseTaxi(f)
                     gbolIsProgrammaticChange = True
                     f.lstCheckPhrase.SetItemChecked(1, Not lbolChecked)
                     gbolIsProgrammaticChange = False
                     f.lstCheckPhrase.SetItemChecked(1, lbolChecked)
                 End Sub)
            Assert.True(WaitFor(Function() SharedText(Path.Combine(WorkFolder, "appsettings.json")).Contains($"""Flight Controls, Checked"": ""{lbolChecked}""")))
        Next
    End Sub

    <Fact>
    Public Sub XmlLoadButton_ReloadsChecklists()
        Dim f = StartedMainForm()
        OnUi(Sub()
                 f.lstCheckList.Items.Clear()
                 Click(f.cmdXMLLoad)
                 Assert.Equal(12, f.lstCheckList.Items.Count)
                 Assert.Equal("Before Start", f.lstCheckList.SelectedItem)
                 Assert.Equal(3, f.lstCheckPhrase.Items.Count)

                 ' The GalbeRia A320 gets the Airbus lists, as its checklist audio does.
                 Dim lstrVersion = gstrAircraftVersion
                 gstrAircraftVersion = "GalbeRiaA320"
                 Try
                     Click(f.cmdXMLLoad)
                     Assert.StartsWith("Windows and Doors", CStr(f.lstCheckPhrase.Items(2)))
                 Finally
                     gstrAircraftVersion = lstrVersion
                     Click(f.cmdXMLLoad)
                 End Try
             End Sub)
    End Sub

    Private Shared Sub ChooseTaxi(f As frmMain)
        f.lstCheckList.SetItemChecked(Taxi, False)
        f.lstCheckList.ClearSelected()
        f.lstCheckList.SelectedIndex = Taxi
    End Sub

    ''' <summary>
    ''' Holds button 5 of the virtual joystick until the checklist's poll shows it, then lets go.
    ''' </summary>
    Private Shared Sub Press(f As frmMain)
        Dim lstrFile = Environment.GetEnvironmentVariable("TELREVEX_JOYSTICK")
        File.WriteAllText(lstrFile, "5")
        Assert.True(WaitFor(Function() OnUi(Function() Task.FromResult(f.lblStatus_Checklist.Text)) = "Pressed Button: 5", 5))
        File.WriteAllText(lstrFile, "")
        Assert.True(WaitFor(Function() OnUi(Function() Task.FromResult(f.lblStatus_Checklist.Text)) = "No Key pressed", 5))
    End Sub

    ''' <summary>
    ''' The checklist lines played since the log had the given length, as "Pilot/Name".
    ''' </summary>
    Private Shared Function PlayedLines(lintFrom As Integer) As String()
        Return Regex.Matches(LogText().Substring(lintFrom), "\[CHECKLIST WAV\] Playing: .*[/\\](\w+)[/\\](\w+)\.wav").Cast(Of Match)().
            Select(Function(m) m.Groups(1).Value & "/" & m.Groups(2).Value).ToArray()
    End Function

    ''' <summary>
    ''' Closes the program's next modal message box from the UI thread's message loop.
    ''' </summary>
    Private Shared Sub CloseDialogSoon()
        Dim lobjTimer As New Timer With {.Interval = 200}
        AddHandler lobjTimer.Tick, Sub()
                                       For Each lfrmDialog In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
                                           lobjTimer.Stop()
                                           lfrmDialog.Close()
                                       Next
                                   End Sub
        lobjTimer.Start()
    End Sub

    ''' <summary>
    ''' A click as the user makes it; PerformClick does nothing while the form is not shown.
    ''' </summary>
    Private Shared Sub Click(lobjButton As Button)
        GetType(Button).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(lobjButton, {EventArgs.Empty})
    End Sub

    Private Shared Function Member(f As frmMain, lstrName As String, Optional lobjValue As Object = Nothing) As Object
        Dim lobjField = GetType(frmMain).GetField(lstrName, BindingFlags.NonPublic Or BindingFlags.Instance)
        If lobjValue IsNot Nothing Then lobjField.SetValue(f, lobjValue)
        Return lobjField.GetValue(f)
    End Function
End Class
