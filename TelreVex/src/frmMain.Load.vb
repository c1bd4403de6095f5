Imports CFIT.AppLogger
Imports TelreVex.modFunction
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports NVorbis.NAudioSupport
Imports System.IO
Imports System.IO.Ports
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml
Imports System.Xml.Serialization

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Startup runs as an Async Sub, so each Await lets the form keep handling messages and
    ''' then resumes on the UI thread. Steps before the Try block (the licence, trial and
    ''' provider setup) have no handler in this method.
    ''' </summary>
    Private Async Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ClearApplicationLog()
        WriteLog("TelreVex started.")

        ' ============================================================
        ' Initial license check
        ' ============================================================
        Dim licenseOK As Boolean = LicenseManager.ValidateLicense()

        ' The server status is asked for only when the local check passes. "active" and
        ' "offline_grace" are accepted. "blocked" and every other status, including an empty
        ' one, close the application.
        If licenseOK Then
            Dim status As String = Await LicenseManager.CheckLicenseStatusAsync()

            If status = "active" OrElse status = "offline_grace" Then
                WriteLog("[LICENSE] License accepted: " & status)
            ElseIf status = "blocked" Then
                MessageBox.Show("This license has been blocked." & vbCrLf &
                            "Please contact TelreVex support.",
                            "TelreVex License",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
                ' Application.Exit only asks the message loop to close and does not end this
                ' method. The Return is needed, or startup would continue after the user was
                ' told the licence is blocked.
                Application.Exit()
                Return
            Else
                MessageBox.Show("License verification failed." & vbCrLf &
                            "Status: " & status,
                            "TelreVex License",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
                Application.Exit()
                Return
            End If
        End If
        ' ============================================================

        ' After a valid local token check the UI still shows the normal title.
        ' The visible indicator starts only after the server confirms the 120h trial session.

        If licenseOK Then
            UpdateFormTitle()
            WriteLog("[LICENSE] Valid license - Full version")
            'Trial beenden
            tmrTrial.Stop()
        Else

            WriteLog("Trial HardwareID: " & HardwareFingerprint.GetHardwareID())

            Dim trialResult As TrialResult = Await TrialManager.StartTrialAsync()

            WriteLog($"Trial Server: Allowed={trialResult.Allowed}, Remaining={trialResult.Remaining}, Message={trialResult.Message}")

            Using frm As New frmLicense()
                frm.TrialInfo = trialResult
                frm.StartPosition = FormStartPosition.CenterParent
                frm.TopMost = TopMost
                Dim dr As DialogResult = frm.ShowDialog(Me)

                ' Activating in the dialog overrides the trial path. The trial is ended, its
                ' timer stopped and the remaining trial checks skipped.
                If frm.LicenseActivated Then
                    licenseOK = True
                    TrialManager.EndTrial()
                    tmrTrial.Stop()
                    UpdateFormTitle()
                    ' License was activated in frmLicense and must not be checked again here.
                Else
                    ' A cancelled dialog quits even when the trial is still allowed. This
                    ' check runs before the Allowed check.
                    If dr <> DialogResult.OK Then
                        WriteLog("[LICENSE] License dialog cancelled")
                        TrialManager.EndTrial()
                        Application.Exit()
                        Return
                    End If

                    If Not trialResult.Allowed Then
                        WriteLog("[LICENSE] Trial period expired")
                        TrialManager.EndTrial()
                        Application.Exit()
                        Return
                    End If

                    If trialResult.IsTrial Then
                        Dim sessionStatus As String = Await TrialManager.StartTrialSessionAsync()
                        WriteLog("[TRIAL 120H] " & sessionStatus)

                        ' The session counts as started only when the reply begins with this
                        ' exact, case-sensitive text. Any other reply closes the application.
                        ' tmrTrial is started only after that success.
                        If Not sessionStatus.StartsWith("TRIAL SESSION STARTED", StringComparison.Ordinal) Then
                            MessageBox.Show(Me,
                        "Unable to start the trial session." & vbCrLf &
                        "Please check your internet connection and try again.",
                        "TelreVex License",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning)
                            Application.Exit()
                            Return
                        End If

                        tmrTrial.Start()
                    End If
                End If
            End Using

        End If

        Await StartBehindLicenseGateAsync(licenseOK)
    End Sub

    ''' <summary>
    ''' The program's start behind the licence gate, awaited by frmMain_Load once the licence or the
    ''' trial is accepted.
    ''' </summary>
    Friend Async Function StartBehindLicenseGateAsync(licenseOK As Boolean) As Task
        InitializeAircraftProvider()

        Select Case gstrAircraftProvider
            Case "GalbeRia"
                myCabinManager.StartGalbeRiaListener()
            Case "PMDG"
                ' A PMDG broadcast that is not enabled is only logged, and startup continues.
                If Not CheckPMDGDataBroadcast() Then
                    WriteLog("[PMDG SDK] WARNING: EnableDataBroadcast is not set to 1.")
                End If
            Case "iniBuilds"
        End Select

        ' ============================================================
        ' Start diagnostic heartbeat
        ' ============================================================
        StartDiagnosticHeartbeat()

        'Start of Turbulence Loop
        tmrUiHeartbeat.Start()


        Opacity = 1
        Try
            ' Cross-thread callbacks for UI updates
            UISyncContext = SynchronizationContext.Current

            'are we reading the position of our last shutdown?
            Dim savedX, savedY As Single
            ' The saved position is used only when both values parse and both are above 0. For
            ' example, X = -1200 on a monitor left of the primary one falls back to centering.
            If Single.TryParse(Convert.ToString(Config("WindowLocationX")), savedX) AndAlso
               Single.TryParse(Convert.ToString(Config("WindowLocationY")), savedY) _
               AndAlso savedX > 0 AndAlso savedY > 0 Then
                ' Yes, set to saved location.
                StartPosition = FormStartPosition.Manual
                Location = New Point(CInt(savedX), CInt(savedY))

            Else
                ' No, manually center using StartPosition = CenterScreen
                StartPosition = FormStartPosition.CenterScreen
            End If
            ' 15000 ms keeps long tips, such as the one on chkMCPPortReset, on screen long
            ' enough to read. ShowAlways shows tips even while the form is not the active
            ' window.
            ToolTip.AutoPopDelay = 15000
            ToolTip.InitialDelay = 500
            ToolTip.ReshowDelay = 200
            ToolTip.ShowAlways = True

            ToolTip.SetToolTip(chkCabinAnnouncement,
"Enable or disable automatic cabin announcements.")

            ToolTip.SetToolTip(chkGSXPro,
"Enable GSX Pro integration if the addon is installed. Requires Ctrl + Shift + F12.")

            ToolTip.SetToolTip(chkRaasPro,
"Enable RAAS Pro integration if the addon is installed.")

            ToolTip.SetToolTip(chkOnTop,
"Keep the TelreVex window on top of other applications.")

            ToolTip.SetToolTip(chkAITrafficMap,
"Enable the display of AI aircraft on the airport map.")
            ToolTip.SetToolTip(txtSetting_VSpeed_Descent,
"Set the target descent rate in feet per minute (ft/min). Default: -1400.")

            ToolTip.SetToolTip(txtSetting_VSpeed_Final,
"Set the target final approach descent rate in feet per minute (ft/min). Default: -700.")

            ToolTip.SetToolTip(cmdLogClear,
"Clear the application log entries.")

            ToolTip.SetToolTip(txtSimBriefID,
"Enter your SimBrief Pilot ID to load your flight plan.")

            ToolTip.SetToolTip(cmbComPort,
"Select the COM port used by your MCP hardware.")

            ToolTip.SetToolTip(chkGalbeRiaStart,
"Automatically start GalbeRia when TelreVex starts. MCP COM port initialization is performed if configured.")

            ToolTip.SetToolTip(chkBeyondATCStart,
"Automatically start BeyondATC after GalbeRia initialization.")

            ToolTip.SetToolTip(cmbGalbeRiaVersion,
"Select the installed GalbeRia aircraft version.")

            ToolTip.SetToolTip(chkAutoConnect,
"Automatically connect to the flight simulator using SimConnect at startup.")

            ToolTip.SetToolTip(chkAutoClose,
"Automatically close TelreVex when the SimConnect connection is lost.")

            ToolTip.SetToolTip(cmdSaveSettings_Vibration,
"Save the vibration settings.")

            ToolTip.SetToolTip(chkPlayResponse,
"Wait for user confirmation before playing the next announcement phrase.")

            ToolTip.SetToolTip(cmdSaveSettings_Input,
"Save the input button configuration.")

            ToolTip.SetToolTip(cmdCreateVoices,
"Generate AI voices for cabin announcements.")

            ToolTip.SetToolTip(cmbCaptainKIVoice,
"Select the AI voice used for captain announcements.")

            ToolTip.SetToolTip(cmbCabinSource,
"Select the audio source used for cabin announcements.")

            ToolTip.SetToolTip(cmdTestKIVoice,
"Play a test announcement using the selected captain AI voice.")

            ToolTip.SetToolTip(cmdSaveSettings_FlightPlan,
"Save the cabin announcement settings.")

            ToolTip.SetToolTip(cmbCabinKIVoice,
"Select the AI voice used for cabin crew announcements.")

            ToolTip.SetToolTip(chkPlayCaptainWelcome,
"Enable the captain's welcome announcement using the selected AI voice.")

            ToolTip.SetToolTip(cmdClose,
"Close TelreVex.")

            ToolTip.SetToolTip(cmdConnect,
"Connect TelreVex to the flight simulator using SimConnect.")

            ToolTip.SetToolTip(chkMCPPortReset,
"Enable only for CPFlight MCP EL hardware. Prepares the COM port before starting GalbeRia to help prevent display initialization issues. Leave disabled for other MCP models.")

            ToolTip.SetToolTip(cmbBATCRenderer,
"Select the graphics rendering engine used to launch BeyondATC. If BeyondATC fails to start or displays a blank window, try DirectX 11.")

            ToolTip.SetToolTip(cmdMap,
"Open the airport map to view your aircraft position, taxi routes, and AI traffic.")

            ToolTip.SetToolTip(cmbAircraftProvider,
"Select the aircraft provider used to connect TelreVex to your flight simulator.")

            ToolTip.SetToolTip(cmdTestBassShaker,
"Test the Bass Shaker to verify that vibration feedback is working correctly.")

            ToolTip.SetToolTip(cmdShakerWavTest,
"Play a test WAV file to verify Bass Shaker audio output and vibration feedback.")

            ToolTip.SetToolTip(cmbInputcards,
"Select the input card used to configure hardware buttons and switches.")

            ToolTip.SetToolTip(txtInputNr,
"Enter the input number of the selected hardware input card.")

            ToolTip.SetToolTip(cmdXMLLoad,
"Load a checklist from an XML file.")

            ToolTip.SetToolTip(cmdChecklistWavGenerator,
"Open the AI Checklist WAV Generator.")

            ToolTip.SetToolTip(chkGroundTraffic,
"Enable the display of ground service vehicles, including GSX vehicles, on the airport map.")
            'BackgroundWorker 

            bgWorker_Welcome.WorkerReportsProgress = True
            bgWorker_Welcome.WorkerSupportsCancellation = True

            bgWorker_SafetyBriefing.WorkerReportsProgress = True
            bgWorker_SafetyBriefing.WorkerSupportsCancellation = True

            bgWorker_Turbulence.WorkerReportsProgress = True
            bgWorker_Turbulence.WorkerSupportsCancellation = True

            bgWorker_CrewClimb.WorkerReportsProgress = True
            bgWorker_CrewClimb.WorkerSupportsCancellation = True

            bgWorker_Climb.WorkerReportsProgress = True
            bgWorker_Climb.WorkerSupportsCancellation = True

            bgWorker_Cruise.WorkerReportsProgress = True
            bgWorker_Cruise.WorkerSupportsCancellation = True

            bgWorker_Descent.WorkerReportsProgress = True
            bgWorker_Descent.WorkerSupportsCancellation = True

            bgWorker_Final.WorkerReportsProgress = True
            bgWorker_Final.WorkerSupportsCancellation = True

            bgWorker_TaxiLanding.WorkerReportsProgress = True
            bgWorker_TaxiLanding.WorkerSupportsCancellation = True

            bgWorker_DoorsOpen.WorkerReportsProgress = True
            bgWorker_DoorsOpen.WorkerSupportsCancellation = True

            ' These lines run after the first Turbulence settings, so they decide the values.
            ' Progress reporting is off for this worker, and calling ReportProgress on it
            ' would throw InvalidOperationException.
            bgWorker_Turbulence.WorkerReportsProgress = False
            bgWorker_Turbulence.WorkerSupportsCancellation = True

            bgWorker_Telemetry.WorkerReportsProgress = False
            bgWorker_Telemetry.WorkerSupportsCancellation = True

            WriteLog("[TELEMETRY] Start requested. " &
                     $"IsBusy={bgWorker_Telemetry.IsBusy}")

            ' RunWorkerAsync throws InvalidOperationException on a busy worker, so it is
            ' started only when idle.
            If Not bgWorker_Telemetry.IsBusy Then
                bgWorker_Telemetry.RunWorkerAsync()
            Else
                WriteLog("[TELEMETRY] Start skipped because worker is still busy.")
            End If

            fstrSoundFilePath = AppContext.BaseDirectory


            fdblSettings_VSpeed_Descent = CType(Config("Settings_VSpeed_Descent"), Single)
            ' A stored 0 counts as unset and becomes -1400 ft/min, so 0 itself cannot be kept
            ' as a descent rate.
            If fdblSettings_VSpeed_Descent = 0 Then
                fdblSettings_VSpeed_Descent = -1400
                txtSetting_VSpeed_Descent.Text = "-1400"
            Else
                fdblSettings_VSpeed_Descent = CType(Config("Settings_VSpeed_Descent"), Single)
                txtSetting_VSpeed_Descent.Text = CStr(fdblSettings_VSpeed_Descent)
            End If


            ' -------------------------------------------------
            ' 2. Final approach vertical speed
            ' -------------------------------------------------
            fdblSettings_VSpeed_Final = CType(Config("Settings_VSpeed_Final"), Single)
            ' A stored 0 counts as unset and becomes -700 ft/min.
            If fdblSettings_VSpeed_Final = 0 Then
                fdblSettings_VSpeed_Final = -700
                txtSetting_VSpeed_Final.Text = "-700"
            Else
                fdblSettings_VSpeed_Final = CType(Config("Settings_VSpeed_Final"), Single)
                txtSetting_VSpeed_Final.Text = CStr(fdblSettings_VSpeed_Final)
            End If

            Dim cstrTemp As String = Config("BATCStart")
            ' Only the exact, case-sensitive text "True" switches this on. "true", an empty
            ' value or a missing value all give False. The same rule applies to the other "=
            ' "True"" settings below.
            fbolBATCStart = (cstrTemp = "True")
            chkBeyondATCStart.Checked = fbolBATCStart

            cmbBATCRenderer.Items.Clear()
            cmbBATCRenderer.Items.Add("Automatic")
            cmbBATCRenderer.Items.Add("DirectX 11")
            cmbBATCRenderer.Items.Add("DirectX 12")
            cmbBATCRenderer.Items.Add("Vulkan")
            cmbBATCRenderer.Items.Add("OpenGL")
            cmbBATCRenderer.DropDownStyle = ComboBoxStyle.DropDownList

            fstrBATCRenderer = Config("BATCRenderer")

            ' The saved renderer must match one of the five items above exactly. Anything
            ' else, including an empty value, is replaced with "Automatic".
            If String.IsNullOrWhiteSpace(fstrBATCRenderer) OrElse
               Not cmbBATCRenderer.Items.Contains(fstrBATCRenderer) Then
                fstrBATCRenderer = "Automatic"
            End If

            cmbBATCRenderer.SelectedItem = fstrBATCRenderer

            fstrGalbeRiaVersion = Config("GalbeRiaVersion")

            Dim cstrGalbeRiaTemp As String = Config("GalbeRiaStart")
            fbolGalbeRiaStart = (cstrGalbeRiaTemp = "True")
            chkGalbeRiaStart.Checked = fbolGalbeRiaStart
            Dim cstrGalbeRiaPortReset As String = Config("GalbeRiaPortReset")
            fbolGalbeRiaPortReset = (cstrGalbeRiaPortReset = "True")
            chkMCPPortReset.Checked = fbolGalbeRiaPortReset
            cmbComPort.Enabled = fbolGalbeRiaPortReset


            Dim loadedVersion As String = Convert.ToString(Config("AircraftVersion"))
            If gstrAircraftProvider = "GalbeRia" Then
                ' Older saved names are mapped to one spelling, e.g. "GalbeRia737 MAX" or
                ' "GalbeRia738Max" becomes "GalbeRia737MAX". This happens only for the GalbeRia
                ' provider.
                Select Case fstrGalbeRiaVersion.Trim()
                    Case "GalbeRia737 NG"
                        ' Konfigurationswerte immer im Script genutzten Versionsnamen vereinheitlichen.
                        fstrGalbeRiaVersion = "GalbeRia737NG"
                    Case "GalbeRia737 MAX", "GalbeRia738Max"
                        fstrGalbeRiaVersion = "GalbeRia737MAX"
                End Select

            End If

            ' With no saved AircraftVersion, a GalbeRia setup falls back to the normalized
            ' version name from above.
            If String.IsNullOrWhiteSpace(loadedVersion) AndAlso gstrAircraftProvider = "GalbeRia" Then
                loadedVersion = fstrGalbeRiaVersion
            End If

            If cmbAircraftProvider.Items.Contains(gstrAircraftProvider) Then
                cmbAircraftProvider.SelectedItem = gstrAircraftProvider
            End If

            ' This runs before the lookup below, which searches cmbGalbeRiaVersion's items for
            ' loadedVersion.
            UpdateAircraftVersionSelection()

            ' An unknown version selects the first entry. An empty list leaves nothing
            ' selected, so gstrAircraftVersion takes the combobox's current text.
            If cmbGalbeRiaVersion.Items.Contains(loadedVersion) Then
                cmbGalbeRiaVersion.SelectedItem = loadedVersion
            ElseIf cmbGalbeRiaVersion.Items.Count > 0 Then
                cmbGalbeRiaVersion.SelectedIndex = 0
            End If

            gstrAircraftVersion = cmbGalbeRiaVersion.Text
            fstrMCPComPort = Config("MCPComPort")
            cmbComPort.Items.Clear()
            cmbComPort.Text = ""
            ' MCP COM port combobox..
            If chkMCPPortReset.Checked Then
                Get_ListAvailableComPorts()
                If Not String.IsNullOrWhiteSpace(fstrMCPComPort) Then
                    Dim c As Integer = cmbComPort.FindStringExact(fstrMCPComPort)
                    If c >= 0 Then
                        cmbComPort.SelectedIndex = c
                    End If
                End If
            End If
            ' GalbeRia version groupbox on the monitor control tab..
            Dim blnGalbeRia As Boolean = (gstrAircraftProvider = "GalbeRia")

            chkGalbeRiaStart.Enabled = blnGalbeRia
            cmbGalbeRiaVersion.Enabled = True
            ' This replaces the setting from 380. The port box is enabled only for GalbeRia with
            ' port reset checked.
            cmbComPort.Enabled = blnGalbeRia AndAlso chkMCPPortReset.Checked

            ' For other providers, auto-start is switched off in memory and in the checkbox.
            If Not blnGalbeRia Then
                fbolGalbeRiaStart = False
                chkGalbeRiaStart.Checked = False
            End If

            ' SimBrief Pilot ID:
            fstrSimBriefID = If(Config("SimBriefID"), String.Empty).Trim()

            If String.IsNullOrWhiteSpace(fstrSimBriefID) Then
                Do
                    Dim enteredPilotID As String = String.Empty

                    ' TopMost is turned off so the InputBox is not hidden behind this form.
                    ' Finally restores it even if the prompt throws.
                    Dim originalTopMost As Boolean = TopMost
                    Try
                        TopMost = False
                        enteredPilotID = InputBox(
                            "Please enter your SimBrief Pilot ID:" & vbCrLf & vbCrLf &
                            "You can find your Pilot ID in your SimBrief account.",
                            "TelreVex - SimBrief Configuration",
                            "").Trim()
                    Finally
                        TopMost = originalTopMost
                    End Try

                    ' An empty entry, which is also what InputBox returns on Cancel, ends the
                    ' application.
                    If String.IsNullOrEmpty(enteredPilotID) Then
                        MessageBox.Show(Me,
                            "A SimBrief Pilot ID is required to use TelreVex." & vbCrLf & vbCrLf &
                            "A free SimBrief account is sufficient." & vbCrLf & vbCrLf &
                            "TelreVex will now close.",
                            "TelreVex - SimBrief Required",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
                        ' BeginInvoke defers Exit until Load has returned. Exit Function stops the
                        ' rest of startup in the meantime.
                        Me.BeginInvoke(
                            CType(Sub()
                                      Application.Exit()
                                  End Sub, Action))
                        Exit Function
                    End If

                    ' Only digits are accepted, e.g. "123456" is saved while "12a" shows a
                    ' warning and prompts again. The loop ends only on a valid ID or an empty
                    ' entry.
                    If Regex.IsMatch(enteredPilotID, "^[0-9]+$") Then
                        fstrSimBriefID = enteredPilotID
                        txtSimBriefID.Text = fstrSimBriefID
                        UpdateAppSetting("SimBriefID", fstrSimBriefID)
                        WriteLog("[SIMBRIEF] Pilot ID configured: " & fstrSimBriefID)
                        Exit Do
                    End If

                    MessageBox.Show(
                        "Please enter a valid numeric SimBrief Pilot ID.",
                        "TelreVex",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning)
                Loop
            Else

                txtSimBriefID.Text = fstrSimBriefID
            End If

            LoadSupertonicVoices()

            ' CabinSource setup: populate the combobox.
            cmbCabinSource.Items.Clear()
            cmbCabinSource.Items.Add("TelreVex AI")
            cmbCabinSource.Items.Add("Fenix / Custom")

            ' A missing value, a value that will not parse, or an index outside the two
            ' entries all select index 0.
            Dim savedCabinSource As Integer = 0
            If Config("CabinSource") IsNot Nothing Then
                Integer.TryParse(Config("CabinSource").ToString(), savedCabinSource)
            End If

            If savedCabinSource >= 0 AndAlso savedCabinSource < cmbCabinSource.Items.Count Then
                cmbCabinSource.SelectedIndex = savedCabinSource
            Else
                cmbCabinSource.SelectedIndex = 0
            End If
            ' Start the audio vibration bass shaker. Output Card, Devices will be queried.
            InitializeVibration()

            'Load Raaspro
            Dim cstrRaasTemp As String = Config("RaasPro")
            fbolRaasProChecked = (cstrRaasTemp = "True")
            chkRaasPro.Checked = fbolRaasProChecked
            'RAASPro is Enbabled.
            lblRaasMaster.Visible = fbolRaasProChecked
            lblRAASPro_Master.Visible = fbolRaasProChecked

            'Populate combobox...
            cmbAircraftProvider.Items.Clear()
            ' Clear drops the current selection, so the provider is selected again after the
            ' list is refilled. That selection resets the version list to its first entry, so the
            ' version is selected again after it.
            cmbAircraftProvider.Items.AddRange(New Object() {
                "GalbeRia",
                "PMDG", 'in development
                "iniBuilds"
            })
            cmbAircraftProvider.SelectedItem = gstrAircraftProvider
            cmbGalbeRiaVersion.SelectedItem = gstrAircraftVersion

            'Cabin Announcement Checkbox dev mode only activated..Cabin Announcement..
            Dim cstrCabinAnnouncement As String = Config("CabinAnnouncement")
            fbolCabinAnnouncementChecked = (cstrCabinAnnouncement = "True")
            chkCabinAnnouncement.Checked = fbolCabinAnnouncementChecked

            lblCabinAnnouncement.Text = If(fbolCabinAnnouncementChecked, "YES", "NO")

            ' Local startup values are fully initialized here. No button-click event is needed on startup.
            Dim blnCockpitEnabled As Boolean = False
            ' Boolean.TryParse accepts "True" or "false" in any case. A missing or unreadable
            ' value leaves the option off.
            Boolean.TryParse(Config("PlayCabinAnnouncementsCockpit"), blnCockpitEnabled)
            chkPlayCabinAnnouncementsCockpit.Checked = blnCockpitEnabled
            fbolPlayCabinAnnouncementsCockpit = blnCockpitEnabled

            Dim intVolume As Integer = 20
            Integer.TryParse(Config("CabinCockpitVolume"), intVolume)

            ' The saved volume is clamped to 0..100, e.g. 150 becomes 100 and -5 becomes 0.
            If intVolume < 0 Then
                intVolume = 0
            End If
            If intVolume > 100 Then
                intVolume = 100
            End If

            trkCabinVolume.Value = intVolume
            lblCabinVolumeValue.Text = intVolume.ToString() & " %"
            ' The volume is kept as a fraction, e.g. 20 % gives 0.2.
            fsngCabinCockpitVolume = trkCabinVolume.Value / 100.0F

            ' Global startup value for Captain Welcome Checkbox
            Dim cstrCaptainKITemp As String = Config("PlayCaptainWelcome")
            Dim fbolPlayCaptainWelcome As Boolean = True
            ' A missing or empty setting leaves the captain welcome enabled.
            If Not String.IsNullOrWhiteSpace(cstrCaptainKITemp) Then
                Boolean.TryParse(cstrCaptainKITemp, fbolPlayCaptainWelcome)
            End If
            chkPlayCaptainWelcome.Checked = fbolPlayCaptainWelcome

            gbolGSXProChecked = (Config("GSXPro") = "True")
            chkGSXPro.Checked = gbolGSXProChecked
            lblGSXPro.Visible = gbolGSXProChecked

            gbolAITrafficMap = (Config("AITrafficMap") = "True")
            chkAITrafficMap.Checked = gbolAITrafficMap

            gbolGroundTrafficMap = (Config("GroundTrafficMap") = "True")
            chkGroundTraffic.Checked = gbolGroundTrafficMap

            fstrCabinPilotName = Config("PilotName")
            ' An empty name shows placeholder text in the box, while the stored name field
            ' stays empty.
            If Not String.IsNullOrEmpty(fstrCabinPilotName) Then
                txtPilotName.Text = fstrCabinPilotName
            Else
                txtPilotName.Text = "Alex Sample"
            End If
            fstrCabinCoPilotName = Config("CoPilotName")
            If Not String.IsNullOrEmpty(fstrCabinCoPilotName) Then
                txtCoPilotName.Text = fstrCabinCoPilotName
            Else
                txtCoPilotName.Text = "Alex Sample"
            End If

            'checklist im supierten zustand aufgeben...
            myChecklist = New Checklist()
            'digest all the ressources for the form. XML Parser in Checklist.vb
            myChecklist.SetControls(txtInputNr, cmbInputcards, lstCheckList, lstCheckPhrase, chkPlayResponse)

            'Welche Inputcard ist beim letzten Entwicklerstart angeklickt gewesen...
            fstrInterfaceCard = Config("InterfaceCard")
            'Welche Input Button ist angeklickt worden...
            fintButtonIndex = CInt(Config("Inputnumber"))
            'Get all Device Names from DirectInput()
            If myChecklist.Get_InputDevices() Then

                'no input devices..
                If cmbInputcards.Items.Count = 0 Then
                    'Nope, but is device specified in SkysimAvionics.cfg..
                    If String.IsNullOrEmpty(fstrInterfaceCard) Then
                        'No input device no json...gotoscanloop
                        cmbInputcards.Text = "No Inputcard / HID-Controller found"
                        ' With no devices and no saved card, a placeholder text and input 0
                        ' are shown.
                        txtInputNr.Text = "0"
                    End If
                ElseIf cmbInputcards.Items.Count > 0 Then

                    Dim i As Integer
                    'search for the last input device, the input device name is loaded as a phrase
                    i = cmbInputcards.FindStringExact(fstrInterfaceCard)
                    ' FindStringExact returns -1 when the saved card is not in the list, and
                    ' SelectedIndex = -1 just clears the selection.
                    cmbInputcards.SelectedIndex = i
                    txtInputNr.Text = fintButtonIndex.ToString()
                End If
            End If
            'do we play "Yes/No"
            Dim cstrPlayResponse As String = Config("PlayResponse")
            If Not String.IsNullOrEmpty(cstrPlayResponse) Then

                ' CBool accepts "True"/"False" and numeric text. Any other text throws, and
                ' the Catch below then skips the rest of startup.
                chkPlayResponse.Checked = If(CBool(cstrPlayResponse), True, False)
            Else
                chkPlayResponse.Checked = False
            End If

            lstCheckList.Font = New System.Drawing.Font("Consolas", 10)
            lstCheckPhrase.Font = New System.Drawing.Font("Consolas", 10)

            lstCheckList.CheckOnClick = True
            lstCheckPhrase.CheckOnClick = False
            ' load from .\Checklists\checklistdata.xml...
            Dim xmlPath As String = Path.Combine(Application.StartupPath, "Checklists", "checklistdata.xml")
            ' A missing checklist file is skipped silently and leaves the lists empty.
            If File.Exists(xmlPath) Then
                myChecklist.LoadXml(xmlPath)
                myChecklist.PopulateComboBox()
            End If

            ' Mainform Call to level main value..
            MainForm = Me

            ' Load WebServer /webapp /callsite.
            myWebServer = New WebServer(lstCheckList, lstCheckPhrase, lblOnGround, lblNAVLights, lblVerticalSpeed, lblAltitude, lblPushbackStatus, lblParkingBrakes, lblGroundSpeed, lblRAASPro_Master, lblSmokingSign, lblSeatbeltSign, lblTurbulence, ToolStripFPSLabel)

            ' The server starts here, before the flight plan is known. Its CSV paths and
            ' current airport are set further down, once the plan has valid ICAO codes.
            myWebServer.Start()

            ' 2. CFG suchen
            fstrCFGPath = FindActiveUserCfg()

            If Not String.IsNullOrEmpty(fstrCFGPath) Then
                ' 1. Text anzeigen
                fstrFrameGeneration = GetFrameGenerationText(fstrCFGPath)
                WriteLog(fstrFrameGeneration)

                ' 2. Multiplikator auslesen (Mathe erledigt vorne)
                fintFrameGenMultiplier = GetFrameGenerationMultiplier(fstrCFGPath)

                ' Zum Testen:
                WriteLog("Multiplier: " & fintFrameGenMultiplier)

                ' Watcher Setup
                watcher = New FileSystemWatcher()
                ' The watcher covers only the found file, on its size and last-write time.
                watcher.Path = Path.GetDirectoryName(fstrCFGPath)
                watcher.Filter = Path.GetFileName(fstrCFGPath)
                watcher.NotifyFilter = NotifyFilters.LastWrite Or NotifyFilters.Size
                ' Wir rufen unsere Logik auf, wenn sich was ändert
                AddHandler watcher.Changed, AddressOf OnCfgChanged

                ' Without a SynchronizingObject, FileSystemWatcher raises Changed on a
                ' thread-pool thread. A single save can also raise it more than once.
                watcher.EnableRaisingEvents = True
            ElseIf fstrCFGPath Is Nothing Then
                ' Only a Nothing path is logged. An empty string path skips both branches
                ' without a log entry.
                WriteLog("UserCfg.opt not found")
            End If

            Dim strTopMostValue As String = Config("WindowOnTop")
            Dim isTopMostChecked As Boolean = False

            If Not String.IsNullOrWhiteSpace(strTopMostValue) Then
                Boolean.TryParse(strTopMostValue, isTopMostChecked)
            End If

            chkOnTop.Checked = isTopMostChecked
            ' The saved on-top state is applied only now, after the SimBrief prompt has
            ' finished changing TopMost.
            Me.TopMost = isTopMostChecked

            ' Open Database.
            Dim cTempAirportDB As New AirportDatabase()
            ' The airport database is awaited before the SimBrief and IVAO loads that follow.
            Await cTempAirportDB.InitializeAsync()

            Me.ToolStripStatusLabel.Text = "Airport Database loaded.."


            AirlineDatabase.LoadAirlines("data\airlines.dat")

            ' Sequential loading via SimBrief: first the phase, then the aircraft data
            Await Get_SimBrief_FlightPlan()

            ' Then load the aircraft data from IVAO
            whazzupData = Await Get_Loading_IVAO_Data()

            'Some computers need the port for xpconnect so wia mobile app can receing data..
            GSXBridge.StartServer(7070)

            ' Start BeyondATC listener as early as possible
            ' TCP port 1912 must be ready before FlightPhaseEnum or state changes are published
            BeyondATC.StartListener()

            ' An Exit Function here or at 725 leaves the Try early. The update check,
            ' GalbeRia/BeyondATC start, auto-connect, the wait for cabin generation and the
            ' "Ready..." status are then all skipped, but the web server, GSX bridge and
            ' BeyondATC listener above are already running.
            If Plan Is Nothing Then
                TaxiLog.Info("SimBrief: Plan ist Nothing.")
                Exit Function
            End If

            If Not String.IsNullOrWhiteSpace(Plan.CallSign) Then
                ' Example: call sign "DLH" with flight number "123" gives "DLH 123". An empty
                ' flight number gives "DLH" once Trim removes the trailing space.
                gstrCallsign = $"{Plan.CallSign} {Plan.FlightNumber}".Trim()
            Else
                gstrCallsign = String.Empty
            End If

            ' Departure and Arrival ICAO are required for all further airport logic.
            ' Without a valid ICAO pair, no AI Taxi Start or arrival scanning should be started.
            If String.IsNullOrWhiteSpace(Plan.DepartureICAO) OrElse
               String.IsNullOrWhiteSpace(Plan.ArrivalICAO) Then

                TaxiLog.Info(
                    "SimBrief ICAO fehlt | " &
                    $"Departure={If(Plan.DepartureICAO, "NULL")} | " &
                    $"Arrival={If(Plan.ArrivalICAO, "NULL")}")

                Exit Function
            End If

            ' Codes are normalized, e.g. " eddf" becomes "EDDF", for the lookups and
            ' comparisons below.
            gstrSimBriefDepartureICAO = Plan.DepartureICAO.Trim().ToUpperInvariant()
            gstrSimBriefArrivalICAO = Plan.ArrivalICAO.Trim().ToUpperInvariant()

            ' Start the monitor with the departure airport, not with the first heading-based lookup result
            gstrCurrentICAO = gstrSimBriefDepartureICAO

            ' Set the CSV paths so the mobile app can load the airport map
            myWebServer.fstrAirportsCSVPath = gstrAirportsCSV
            myWebServer.fstrRunwaysCSVPath = gstrRunwaysCSV


            ' Set the current airport for the airport map and runway display
            myWebServer.SetCurrentAirport(gstrSimBriefDepartureICAO)

            ' Reset the automatic arrival loader so the new SimBrief flight can load its ILS pages
            fbolArrivalMapLoaded = False
            ' Clearing the flag and the retry count lets the arrival loader run again for this
            ' flight plan.
            fintArrivalRetryCount = 0

            ' Reset is required for the loader to be called again if the function call has already been executed
            myWebServer.ResetFlight()

            ' Start the TaxiStart function to automatically load the stand when taxiing
            tmrFlightLogic.Start()


            ' Update check via UpdateInfo.xml and AutoUpdater.NET
            If Get_Load_UpdateInfo() Then
                Dim bolUpdateCheckOK As Boolean = Await Get_Check_Update()

                ' A failed update check only changes the status text. Startup continues.
                If Not bolUpdateCheckOK Then
                    ToolStripStatusLabel.Text = "Error during the Update Process!"
                End If
            End If

            ' Start the taxi service

            TaxiLog.Clear()
            TaxiLog.Info("Taxi Router gestartet.")

            ' This is awaited, so the WCF test below starts only after the GalbeRia/BeyondATC
            ' start has completed.
            Await StartGalbeRiaAndBatcAsync()


            ' If flight data is displayed in the frmMain console output, call it here..
            ' If SimConnect is started..
            If modFunction.gstrAircraftProvider.Equals("GalbeRia", StringComparison.OrdinalIgnoreCase) Then
                Me.RunWcfTest("efis")
            End If

            ' ----------------------------------------------------------
            ' Normalize the airport data loaded from SimBrief.
            ' According to the flight plan, FlightPhaseEnum.Preflight is the current phase
            ' and FlightPhaseEnum.PreDeparture is the next defined phase.
            ' Therefore, both departure and arrival airport facilities are prepared in advance.
            Dim cstrDeparture As String =
                If(gstrSimBriefDepartureICAO, "").Trim().ToUpperInvariant()

            ' If(..., "") keeps a Nothing value from throwing on Trim.
            Dim cstrArrival As String =
                If(gstrSimBriefArrivalICAO, "").Trim().ToUpperInvariant()

            ' Log the prepared airport pair.
            Await WriteLogAsync(
                "[FACILITY] Airport preparation: " &
                cstrDeparture &
                " -> " &
                cstrArrival)

            ' Preserve the established startup sequence:
            ' SimBrief first, IVAO weather/wind second, then load wind via BeyondATC,
            ' start Simconnect, etc.
            If fbolSettingsAutoConnect Then
                UpdateStatus("Form ready, connecting in background...", Color.Orange)
                StartAutoConnect()
            End If


            ' Convert cabin voice files after all other startup steps have completed.
            ' From this point onward, the MCP reads the resulting state only.
            If fobjCabinGenerationTask IsNot Nothing Then
                ' Awaiting a faulted generation task rethrows its exception into the Catch
                ' below.
                Dim bolCabinGenerationOK As Boolean = Await fobjCabinGenerationTask

                If bolCabinGenerationOK Then
                    ToolStripStatusLabel.Text = "Ready..."
                Else
                    ToolStripStatusLabel.Text = "Cabin announcement generation failed."
                End If
            Else
                ToolStripStatusLabel.Text = "Ready..."
            End If
            ' The designer starts the button disabled; a loaded plan can now be replaced.
            cmdNewFlight.Enabled = True

            If fbolBATCStart Then
                ' This match ignores case, unlike the exact match at 125. For iniBuilds
                ' nothing is started here.
                Select Case modFunction.gstrAircraftProvider.Trim().ToUpperInvariant()
                    Case "GALBERIA"
                        ' GalbeRia EL starts BeyondATC via ancillary.
                    Case "PMDG"
                        StartBeyondATC()
                End Select
            End If

            ' The reminder appears only with a valid licence, never during a trial.
            If licenseOK Then
                ShowUpdateSubscriptionReminder()
            End If
        Catch ex As Exception
            ' Any exception ends the remaining startup steps after a log entry and a message,
            ' but the form stays open.
            WriteLog("Error... " + ex.Message)
            MessageBox.Show("Error: " & ex.Message, "Attention", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

End Class
