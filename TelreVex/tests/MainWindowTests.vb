Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Reflection

''' <summary>
''' The main window's jobs on the started program: menus, shutdown, saving settings, the log and
''' the map connection dialog.
''' </summary>
Public Class MainWindowTests

    Private Shared ReadOnly OpenedLog As String = Path.Combine(WorkFolder, "opened.log")

    ''' <summary>
    ''' Runs once before any test in the class. It puts a recording xdg-open script at the front of
    ''' PATH, so any lookup of xdg-open through PATH from this process or its children reaches the
    ''' script instead of a real opener.
    ''' </summary>
    Shared Sub New()
        ' The system opener records what reaches it instead of starting a browser or file manager.
        Dim lstrBin = Path.Combine(WorkFolder, "opener")
        Directory.CreateDirectory(lstrBin)
        ' The script writes all its arguments on one line and appends them to OpenedLog. Tests
        ' wait for echo's trailing line feed to know the write has finished. The text uses vbLf
        ' only, so sh reads the shebang without a stray carriage return.
        File.WriteAllText(Path.Combine(lstrBin, "xdg-open"), $"#!/bin/sh{vbLf}echo ""$*"" >> ""{OpenedLog}""{vbLf}")
        ' The script must be executable before it can be run. WaitForExit makes sure the mode is
        ' set before PATH is changed.
        Process.Start("chmod", $"+x ""{Path.Combine(lstrBin, "xdg-open")}""").WaitForExit()
        ' Prepending the folder, rather than appending it, makes it win over any xdg-open already
        ' on PATH.
        Environment.SetEnvironmentVariable("PATH", lstrBin & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    ''' <summary>
    ''' Raises the control's or menu item's Click as a user's click does.
    ''' </summary>
    Private Shared Sub Press(lobjItem As Object)
        ' OnClick is protected, so it is found with NonPublic instance flags, and the overload
        ' taking EventArgs is chosen explicitly. Going through OnClick runs the same handlers a
        ' real click runs.
        lobjItem.GetType().GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {GetType(EventArgs)}, Nothing).Invoke(lobjItem, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Presses the item on the UI thread; the modal dialog it shows is read and closed from the
    ''' same thread's message loop. Returns what was read, Nothing if no dialog showed.
    ''' </summary>
    Private Shared Function PressAndRead(lobjItem As Object, lfncRead As Func(Of Form, String)) As String
        Return OnUi(Function()
                        Dim lstrRead As String = Nothing
                        ' This is a Windows Forms timer, so its Tick comes through the message
                        ' loop. That loop keeps running inside a modal dialog, so the handler
                        ' fires while the Press below is still blocked.
                        Dim lobjTimer As New Timer With {.Interval = 300}
                        AddHandler lobjTimer.Tick, Sub()
                                                       ' The main window is not modal. Until a dialog is
                                                       ' up, each 300 ms tick finds nothing and waits for
                                                       ' the next one.
                                                       Dim lfrmDialog = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
                                                       If lfrmDialog Is Nothing Then Exit Sub
                                                       ' Stopping first keeps a later tick from reading or
                                                       ' closing the dialog a second time.
                                                       lobjTimer.Stop()
                                                       lstrRead = lfncRead(lfrmDialog)
                                                       ' Closing ends the modal loop, which lets the
                                                       ' blocked Press return.
                                                       lfrmDialog.Close()
                                                   End Sub
                        lobjTimer.Start()
                        ' When the click shows a dialog, this call blocks until the timer closes
                        ' it. When it shows nothing, it returns at once and lstrRead stays
                        ' Nothing.
                        Press(lobjItem)
                        ' Disposing also stops a timer that never found a dialog, so it cannot
                        ' grab a dialog opened by a later step.
                        lobjTimer.Dispose()
                        Return Task.FromResult(lstrRead)
                    End Function)
    End Function

    <Fact>
    Public Sub Menus_ShowTheirPagesAndOpenTheLicenceFolder()
        Dim lfrmMain = StartedMainForm()
        ' The terms page must show exactly the text of the terms file in the work folder.
        Assert.Equal(File.ReadAllText(Path.Combine(WorkFolder, "TelreVex-Terms.txt")), PressAndRead(lfrmMain.TermsOfUseToolStripMenuItem, Function(f) DirectCast(f, frmTerms).txtTerms.Text))

        ' The flag is set first so the next assert can show that opening the updates page clears
        ' it.
        TelreVex.My.Settings.InfoUpdate = True
        Assert.Equal("frmUpdate", PressAndRead(lfrmMain.ProgramUpdatesToolStripMenuItem, Function(f) f.Name))
        Assert.False(TelreVex.My.Settings.InfoUpdate)

        ' Deleting the record first means the wait below can only be satisfied by this click's
        ' request.
        File.Delete(OpenedLog)
        OnUi(Sub() Press(lfrmMain.LicensesToolStripMenuItem))
        ' The opener runs in its own process and may finish after Press returns, so the test polls
        ' until a complete line is there.
        Assert.True(WaitFor(Function() File.Exists(OpenedLog) AndAlso File.ReadAllText(OpenedLog).EndsWith(vbLf), 10))
        ' TrimEnd accepts the folder path with or without a trailing slash.
        Assert.Equal(Path.Combine(WorkFolder, "Licenses"), File.ReadAllText(OpenedLog).Trim().TrimEnd("/"c))

        Assert.Equal("TelreVex V1.0 Requirements", PressAndRead(lfrmMain.RequirementsToolStripMenuItem, Function(f) f.Text))
        ' No mail program is registered here, so the manual instructions show.
        Assert.Equal("TelreVex - Contact Support", PressAndRead(lfrmMain.ContactSupportToolStripMenuItem, Function(f) f.Text))
        ' The program's My.Application.Info: TelreVex in a run, the runner that hosts it in a test.
        Dim lobjInfo = Global.TelreVex.My.MyProject.Application.Info
        Assert.Equal($"{lobjInfo.ProductName} Version {lobjInfo.Version}", PressAndRead(lfrmMain.AboutTelreVexToolStripMenuItem, Function(f) f.Controls("lblProductName").Text & " " & f.Controls("lblVersion").Text))
    End Sub

    <Fact>
    Public Sub ExitAndCloseButton_RunTheShutdownAndSaveTheWindowPosition()
        StartedMainForm()
        Try
            ' Second main windows, never shown, so the licence gate does not run and the started one stays.
            Dim lobjSeen = OnUi(Function()
                                    ' Manual placement at a known point lets the saved coordinates
                                    ' be checked as 123 and 234. The form is never shown.
                                    Dim lfrmExit As New frmMain With {.StartPosition = FormStartPosition.Manual, .Location = New Drawing.Point(123, 234)}
                                    Press(lfrmExit.ExitToolStripMenuItem)
                                    ' The settings file is read right after the press, so the
                                    ' position must already be written when the exit handler
                                    ' returns.
                                    Dim lobjSettings = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(Path.Combine(WorkFolder, "appsettings.json")))
                                    Dim lfrmClose As New frmMain
                                    ' cmdClose_Click is private, so it is invoked by name with the
                                    ' button as sender, just as the event would call it.
                                    lfrmClose.GetType().GetMethod("cmdClose_Click", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(lfrmClose, {lfrmClose.cmdClose, EventArgs.Empty})
                                    Return Task.FromResult({CStr(lobjSettings("WindowLocationX")), CStr(lobjSettings("WindowLocationY")), CStr(lfrmExit.IsDisposed), CStr(lfrmClose.IsDisposed)})
                                End Function)
            ' Both windows must end up disposed, which shows that each path closed its window.
            Assert.Equal({"123", "234", "True", "True"}, lobjSeen)
            ' The closing entry may reach the log after the handlers return, so it is polled.
            Assert.True(WaitFor(Function() LogText().Contains("[APP CLOSE] FormClosing triggered | CloseReason=UserClosing")))
        Finally
            ' The shutdown stops the shared GSX server; the started program keeps serving.
            OnUi(Sub()
                     GSXBridge.StartServer(7070)
                     ' The window position is reset to 0,0 so later starts do not reuse 123,234.
                     UpdateAppSetting("WindowLocationX", "0")
                     UpdateAppSetting("WindowLocationY", "0")
                 End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub SaveButtons_WriteTheSettingsAndRefuseRatesThatArentNegative()
        Dim lfrmMain = StartedMainForm()
        Dim lstrFile = Path.Combine(WorkFolder, "appsettings.json")
        ' The raw file text is kept so the Finally block can restore the file byte for byte.
        Dim lstrBefore = File.ReadAllText(lstrFile)
        ' The control values are captured as strings. A SelectedIndex of -1 means no card was
        ' chosen.
        Dim lobjControls = OnUi(Function() Task.FromResult({lfrmMain.txtPilotName.Text, lfrmMain.txtInputNr.Text, CStr(lfrmMain.cmbInputcards.SelectedIndex), CStr(lfrmMain.trkVibrationVolume.Value)}))
        Try
            OnUi(Sub()
                     lfrmMain.txtPilotName.Text = "Erika Muster"
                     lfrmMain.txtInputNr.Text = "7"
                     lfrmMain.cmbInputcards.SelectedItem = "Virtual Joystick"
                     ' The slider value 60 is expected in the file as 0.6, that is, divided by
                     ' 100.
                     lfrmMain.trkVibrationVolume.Value = 60
                 End Sub)
            ' Each save button shows a dialog. PressAndRead closes it, and the text it reads is
            ' not used.
            PressAndRead(lfrmMain.cmdSaveSettings_FlightPlan, Function(f) f.Text)
            PressAndRead(lfrmMain.cmdSaveSettings_Input, Function(f) f.Text)
            PressAndRead(lfrmMain.cmdSaveSettings_Vibration, Function(f) f.Text)
            Dim lobjSaved = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(lstrFile))
            ' The keys are read in the same order as the expected values, so each value lines up
            ' with the setting it came from.
            Assert.Equal({"Erika Muster", "7", "Virtual Joystick", "0.6"}, {"PilotName", "Inputnumber", "InterfaceCard", "VibrationVolume"}.Select(Function(k) CStr(lobjSaved(k))).ToArray())
            ' The start reads the settings through Config, which the save reloads.
            Assert.Equal("Erika Muster", frmMain.Config("PilotName"))

            ' A descent rate of 0 is not negative. The press must still show the Settings dialog.
            OnUi(Sub() lfrmMain.txtSetting_VSpeed_Descent.Text = "0")
            Assert.Equal("Settings", PressAndRead(lfrmMain.cmdSaveSettings_Settings, Function(f) f.Text))
            OnUi(Sub()
                     lfrmMain.txtSetting_VSpeed_Descent.Text = "-1500"
                     lfrmMain.txtSetting_VSpeed_Final.Text = "200"
                 End Sub)
            Assert.Equal("Settings", PressAndRead(lfrmMain.cmdSaveSettings_Settings, Function(f) f.Text))
            lobjSaved = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(lstrFile))
            ' The file keeps -700 for the final rate, not the 200 entered, so the positive rate
            ' was not written while -1500 was.
            Assert.Equal({"-1500", "-700"}, {CStr(lobjSaved("Settings_VSpeed_Descent")), CStr(lobjSaved("Settings_VSpeed_Final"))})
        Finally
            OnUi(Sub()
                     File.WriteAllText(lstrFile, lstrBefore)
                     Dim lobjConfig As Object = frmMain.Config
                     ' After the file is restored, Reload makes Config match it before the
                     ' controls are refilled from Config.
                     lobjConfig.Reload()
                     lfrmMain.txtPilotName.Text = lobjControls(0)
                     lfrmMain.txtInputNr.Text = lobjControls(1)
                     ' No card selected warns, so a card chosen here stays selected.
                     If CInt(lobjControls(2)) >= 0 Then lfrmMain.cmbInputcards.SelectedIndex = CInt(lobjControls(2))
                     lfrmMain.trkVibrationVolume.Value = CInt(lobjControls(3))
                     lfrmMain.txtSetting_VSpeed_Descent.Text = CStr(frmMain.Config("Settings_VSpeed_Descent"))
                     lfrmMain.txtSetting_VSpeed_Final.Text = CStr(frmMain.Config("Settings_VSpeed_Final"))
                     ' Reload_Settings is private. It is called by reflection so the whole form
                     ' reflects the restored settings.
                     lfrmMain.GetType().GetMethod("Reload_Settings", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(lfrmMain, Nothing)
                 End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub ClearLog_EmptiesTheLogBox()
        Dim lfrmMain = StartedMainForm()
        Dim lstrLog = OnUi(Function()
                               ' An entry is added first, so an empty result proves the clear
                               ' button removed text that was really there.
                               lfrmMain.txtLogEntrys.AppendText("entry" & vbCrLf)
                               Press(lfrmMain.cmdLogClear)
                               Return Task.FromResult(lfrmMain.txtLogEntrys.Text)
                           End Function)
        Assert.Equal("", lstrLog)
    End Sub

    <Fact>
    Public Sub Map_ShowsCopiesAndOpensTheMapAddress()
        Dim lfrmMain = StartedMainForm()
        ' The machine's LAN address: the first adapter that is up with an IPv4 gateway.
        Dim lobjIP = NetworkInterface.GetAllNetworkInterfaces().
            Where(Function(n) n.OperationalStatus = OperationalStatus.Up AndAlso n.GetIPProperties().GatewayAddresses.Any(Function(g) g.Address.AddressFamily = AddressFamily.InterNetwork)).
            SelectMany(Function(n) n.GetIPProperties().UnicastAddresses).
            Select(Function(a) a.Address).FirstOrDefault(Function(a) a.AddressFamily = AddressFamily.InterNetwork AndAlso Not Net.IPAddress.IsLoopback(a))
        ' This is the text the map dialog is expected to show: the LAN address on port 6060 as a
        ' URL, or the fallback message when no address was found.
        Dim lstrUrl = If(lobjIP Is Nothing, "No network connection", $"http://{lobjIP}:6060/")
        File.Delete(OpenedLog)
        Dim lstrSeen = PressAndRead(lfrmMain.cmdMap, Function(f)
                                                         Dim lfrmMap = DirectCast(f, frmMapConnection)
                                                         ' Both buttons are pressed while the dialog is still
                                                         ' open, inside the reader that runs before the
                                                         ' dialog is closed.
                                                         Press(lfrmMap.cmdCopyURL)
                                                         Press(lfrmMap.cmdOpenBrowser)
                                                         ' The QR image is reported as True or False. The
                                                         ' clipboard is read only when an address exists,
                                                         ' because without one there is no URL to copy.
                                                         Return $"{lfrmMap.lblURL.Text}|{lfrmMap.picQRCode.Image IsNot Nothing}|{If(lobjIP Is Nothing, "", Clipboard.GetText())}"
                                                     End Function)
        If lobjIP Is Nothing Then
            ' With no network, the label holds the message and no QR code is drawn.
            Assert.Equal($"{lstrUrl}|False|", lstrSeen)
        Else
            Assert.Equal($"{lstrUrl}|True|{lstrUrl}", lstrSeen)
            Assert.True(WaitFor(Function() File.Exists(OpenedLog) AndAlso File.ReadAllText(OpenedLog).EndsWith(vbLf), 10))
            ' The opener must have received exactly the map URL.
            Assert.Equal(lstrUrl, File.ReadAllText(OpenedLog).Trim())
        End If
    End Sub

End Class
