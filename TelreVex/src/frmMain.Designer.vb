Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(frmMain))
        FlightInfoBox = New GroupBox()
        lblSeatbeltSign = New Label()
        Label33 = New Label()
        Label31 = New Label()
        lblSmokingSign = New Label()
        lblTargetAltitude = New Label()
        Label9 = New Label()
        lblParkingBrakes = New Label()
        Label3 = New Label()
        lblRadioAltitude = New Label()
        Label7 = New Label()
        Label6 = New Label()
        lblRaasMaster = New Label()
        Label2 = New Label()
        lblOnGround = New Label()
        lblNAVLights = New Label()
        lblGroundSpeed = New Label()
        lblAltitude = New Label()
        lblRAASPro_Master = New Label()
        lblPushbackStatus = New Label()
        Label5 = New Label()
        lblVerticalSpeed = New Label()
        Label1 = New Label()
        Label22 = New Label()
        label8 = New Label()
        TabControl = New TabControl()
        TabPage1 = New TabPage()
        cmdNewFlight = New Button()
        cmdMap = New Button()
        cmdRoute = New Button()
        cmdConnect = New Button()
        SimConnectBehaveBox = New GroupBox()
        chkAutoConnect = New CheckBox()
        chkAutoClose = New CheckBox()
        cmdClose = New Button()
        SimConnectStatusBox = New GroupBox()
        lblTurbulence = New Label()
        Label29 = New Label()
        lblAircraft_Flightsim = New Label()
        Label10 = New Label()
        lblFlapsPosition = New Label()
        Label15 = New Label()
        lblStatus_FlightSim = New Label()
        Label4 = New Label()
        TabPage5 = New TabPage()
        cmdCreateVoices = New Button()
        GroupBox4 = New GroupBox()
        Label32 = New Label()
        Label16 = New Label()
        cmbCabinKIVoice = New ComboBox()
        cmbCaptainKIVoice = New ComboBox()
        Label37 = New Label()
        txtCoPilotName = New TextBox()
        txtPilotName = New TextBox()
        Label42 = New Label()
        cmbCabinSource = New ComboBox()
        Label44 = New Label()
        GroupBox3 = New GroupBox()
        Label30 = New Label()
        Label28 = New Label()
        Label26 = New Label()
        lblSimBriefAirline = New Label()
        Label25 = New Label()
        Label24 = New Label()
        Label23 = New Label()
        Label21 = New Label()
        Label19 = New Label()
        lblSimBriefDepartureName = New Label()
        lblSimBriefFlightTime = New Label()
        lblSimBriefFlight = New Label()
        lblSimBriefArrivalTime = New Label()
        lblSimBriefDestination = New Label()
        txtCaptainWelcome = New TextBox()
        lblSimBriefDestinationName = New Label()
        lblSimBriefCruiseAltitude = New Label()
        lblSimBriefOrigin = New Label()
        Label40 = New Label()
        cmdSaveSettings_FlightPlan = New Button()
        cmdTestKIVoice = New Button()
        TabPage3 = New TabPage()
        txtInputNr = New TextBox()
        Label20 = New Label()
        lblStatus_Checklist = New Label()
        Label18 = New Label()
        cmdSaveSettings_Input = New Button()
        cmbInputcards = New ComboBox()
        Checkphrase_Infobox = New GroupBox()
        lstCheckPhrase = New CheckedListBox()
        Checklist_Infobox = New GroupBox()
        cmdChecklistWavGenerator = New Button()
        cmdXMLLoad = New Button()
        chkPlayResponse = New CheckBox()
        lstCheckList = New CheckedListBox()
        TabPage6 = New TabPage()
        chkVibrationTaxiBumps = New CheckBox()
        cmdShakerWavTest = New Button()
        lblVibrationShaker = New Label()
        trkVibrationShaker = New TrackBar()
        cmdTestBassShaker = New Button()
        cmbSoundCard_Vibration = New ComboBox()
        Label36 = New Label()
        lblVibrationHertz = New Label()
        trkVibrationHertz = New TrackBar()
        lblVibrationCamera = New Label()
        lblVibrationVolume = New Label()
        trkVibrationCamera = New TrackBar()
        trkVibrationVolume = New TrackBar()
        chkVibrationBassShaker = New CheckBox()
        chkVibration = New CheckBox()
        chkVibrationFlaps = New CheckBox()
        cmdSaveSettings_Vibration = New Button()
        TabPage4 = New TabPage()
        GroupBox2 = New GroupBox()
        chkGroundTraffic = New CheckBox()
        cmbBATCRenderer = New ComboBox()
        chkMCPPortReset = New CheckBox()
        chkBeyondATCStart = New CheckBox()
        cmbAircraftProvider = New ComboBox()
        Label38 = New Label()
        GroupBox6 = New GroupBox()
        Label39 = New Label()
        lblCabinVolumeValue = New Label()
        trkCabinVolume = New TrackBar()
        chkPlayCabinAnnouncementsCockpit = New CheckBox()
        chkCabinAnnouncement = New CheckBox()
        chkPlayCaptainWelcome = New CheckBox()
        lblCabinAnnouncement = New Label()
        chkAITrafficMap = New CheckBox()
        lblGSXPro = New Label()
        chkGSXPro = New CheckBox()
        cmbComPort = New ComboBox()
        cmbGalbeRiaVersion = New ComboBox()
        lblAircraftVersion = New Label()
        chkGalbeRiaStart = New CheckBox()
        txtSimBriefID = New TextBox()
        Label27 = New Label()
        chkOnTop = New CheckBox()
        Label14 = New Label()
        Label13 = New Label()
        txtSetting_VSpeed_Final = New TextBox()
        Label12 = New Label()
        txtSetting_VSpeed_Descent = New TextBox()
        Label11 = New Label()
        chkRaasPro = New CheckBox()
        lblRaasPro = New Label()
        cmdSaveSettings_Settings = New Button()
        TabPage2 = New TabPage()
        cmdLogClear = New Button()
        GroupBox1 = New GroupBox()
        txtLogEntrys = New TextBox()
        StatusStrip = New StatusStrip()
        ToolStripStatusLabel = New ToolStripStatusLabel()
        tspCabinProgressBar = New ToolStripProgressBar()
        ToolStripFrameGenLabel = New ToolStripStatusLabel()
        ToolStripFPSLabel = New ToolStripStatusLabel()
        Label17 = New Label()
        ToolTip = New ToolTip(components)
        MenuStrip = New MenuStrip()
        FileToolStripMenuItem = New ToolStripMenuItem()
        ExitToolStripMenuItem = New ToolStripMenuItem()
        AboutToolStripMenuItem = New ToolStripMenuItem()
        TermsOfUseToolStripMenuItem = New ToolStripMenuItem()
        LicensesToolStripMenuItem = New ToolStripMenuItem()
        RequirementsToolStripMenuItem = New ToolStripMenuItem()
        ProgramUpdatesToolStripMenuItem = New ToolStripMenuItem()
        ContactSupportToolStripMenuItem = New ToolStripMenuItem()
        AboutTelreVexToolStripMenuItem = New ToolStripMenuItem()
        FlightInfoBox.SuspendLayout()
        TabControl.SuspendLayout()
        TabPage1.SuspendLayout()
        SimConnectBehaveBox.SuspendLayout()
        SimConnectStatusBox.SuspendLayout()
        TabPage5.SuspendLayout()
        GroupBox4.SuspendLayout()
        GroupBox3.SuspendLayout()
        TabPage3.SuspendLayout()
        Checkphrase_Infobox.SuspendLayout()
        Checklist_Infobox.SuspendLayout()
        TabPage6.SuspendLayout()
        CType(trkVibrationShaker, ComponentModel.ISupportInitialize).BeginInit()
        CType(trkVibrationHertz, ComponentModel.ISupportInitialize).BeginInit()
        CType(trkVibrationCamera, ComponentModel.ISupportInitialize).BeginInit()
        CType(trkVibrationVolume, ComponentModel.ISupportInitialize).BeginInit()
        TabPage4.SuspendLayout()
        GroupBox2.SuspendLayout()
        GroupBox6.SuspendLayout()
        CType(trkCabinVolume, ComponentModel.ISupportInitialize).BeginInit()
        TabPage2.SuspendLayout()
        GroupBox1.SuspendLayout()
        StatusStrip.SuspendLayout()
        MenuStrip.SuspendLayout()
        SuspendLayout()
        ' 
        ' FlightInfoBox
        ' 
        FlightInfoBox.Controls.Add(lblSeatbeltSign)
        FlightInfoBox.Controls.Add(Label33)
        FlightInfoBox.Controls.Add(Label31)
        FlightInfoBox.Controls.Add(lblSmokingSign)
        FlightInfoBox.Controls.Add(lblTargetAltitude)
        FlightInfoBox.Controls.Add(Label9)
        FlightInfoBox.Controls.Add(lblParkingBrakes)
        FlightInfoBox.Controls.Add(Label3)
        FlightInfoBox.Controls.Add(lblRadioAltitude)
        FlightInfoBox.Controls.Add(Label7)
        FlightInfoBox.Controls.Add(Label6)
        FlightInfoBox.Controls.Add(lblRaasMaster)
        FlightInfoBox.Controls.Add(Label2)
        FlightInfoBox.Controls.Add(lblOnGround)
        FlightInfoBox.Controls.Add(lblNAVLights)
        FlightInfoBox.Controls.Add(lblGroundSpeed)
        FlightInfoBox.Controls.Add(lblAltitude)
        FlightInfoBox.Controls.Add(lblRAASPro_Master)
        FlightInfoBox.Controls.Add(lblPushbackStatus)
        FlightInfoBox.Controls.Add(Label5)
        FlightInfoBox.Controls.Add(lblVerticalSpeed)
        FlightInfoBox.Controls.Add(Label1)
        FlightInfoBox.Controls.Add(Label22)
        FlightInfoBox.Controls.Add(label8)
        FlightInfoBox.Location = New Point(20, 18)
        FlightInfoBox.Margin = New Padding(4, 3, 4, 3)
        FlightInfoBox.Name = "FlightInfoBox"
        FlightInfoBox.Padding = New Padding(4, 3, 4, 3)
        FlightInfoBox.Size = New Size(440, 228)
        FlightInfoBox.TabIndex = 1
        FlightInfoBox.TabStop = False
        FlightInfoBox.Text = "Announcement Info"
        ' 
        ' lblSeatbeltSign
        ' 
        lblSeatbeltSign.AutoSize = True
        lblSeatbeltSign.Location = New Point(375, 187)
        lblSeatbeltSign.Margin = New Padding(4, 0, 4, 0)
        lblSeatbeltSign.Name = "lblSeatbeltSign"
        lblSeatbeltSign.Size = New Size(28, 15)
        lblSeatbeltSign.TabIndex = 197
        lblSeatbeltSign.Text = "OFF"
        ' 
        ' Label33
        ' 
        Label33.AutoSize = True
        Label33.Location = New Point(260, 187)
        Label33.Margin = New Padding(4, 0, 4, 0)
        Label33.Name = "Label33"
        Label33.Size = New Size(78, 15)
        Label33.TabIndex = 196
        Label33.Text = "Seatbelt Sign:"
        ' 
        ' Label31
        ' 
        Label31.AutoSize = True
        Label31.Location = New Point(15, 187)
        Label31.Margin = New Padding(4, 0, 4, 0)
        Label31.Name = "Label31"
        Label31.Size = New Size(83, 15)
        Label31.TabIndex = 195
        Label31.Text = "Smoking Sign:"
        ' 
        ' lblSmokingSign
        ' 
        lblSmokingSign.AutoSize = True
        lblSmokingSign.Location = New Point(127, 187)
        lblSmokingSign.Margin = New Padding(4, 0, 4, 0)
        lblSmokingSign.Name = "lblSmokingSign"
        lblSmokingSign.Size = New Size(28, 15)
        lblSmokingSign.TabIndex = 194
        lblSmokingSign.Text = "OFF"
        ' 
        ' lblTargetAltitude
        ' 
        lblTargetAltitude.AutoSize = True
        lblTargetAltitude.Location = New Point(127, 125)
        lblTargetAltitude.Margin = New Padding(4, 0, 4, 0)
        lblTargetAltitude.Name = "lblTargetAltitude"
        lblTargetAltitude.Size = New Size(13, 15)
        lblTargetAltitude.TabIndex = 193
        lblTargetAltitude.Text = "0"
        ' 
        ' Label9
        ' 
        Label9.AutoSize = True
        Label9.Location = New Point(13, 125)
        Label9.Margin = New Padding(4, 0, 4, 0)
        Label9.Name = "Label9"
        Label9.Size = New Size(88, 15)
        Label9.TabIndex = 192
        Label9.Text = "Target Altitude:"
        ' 
        ' lblParkingBrakes
        ' 
        lblParkingBrakes.AutoSize = True
        lblParkingBrakes.Location = New Point(375, 125)
        lblParkingBrakes.Margin = New Padding(4, 0, 4, 0)
        lblParkingBrakes.Name = "lblParkingBrakes"
        lblParkingBrakes.Size = New Size(28, 15)
        lblParkingBrakes.TabIndex = 191
        lblParkingBrakes.Text = "OFF"
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Location = New Point(258, 125)
        Label3.Margin = New Padding(4, 0, 4, 0)
        Label3.Name = "Label3"
        Label3.Size = New Size(87, 15)
        Label3.TabIndex = 190
        Label3.Text = "Parking Brakes:"
        ' 
        ' lblRadioAltitude
        ' 
        lblRadioAltitude.AutoSize = True
        lblRadioAltitude.Location = New Point(375, 94)
        lblRadioAltitude.Margin = New Padding(4, 0, 4, 0)
        lblRadioAltitude.Name = "lblRadioAltitude"
        lblRadioAltitude.Size = New Size(13, 15)
        lblRadioAltitude.TabIndex = 189
        lblRadioAltitude.Text = "0"
        ' 
        ' Label7
        ' 
        Label7.AutoSize = True
        Label7.Location = New Point(258, 94)
        Label7.Margin = New Padding(4, 0, 4, 0)
        Label7.Name = "Label7"
        Label7.Size = New Size(85, 15)
        Label7.TabIndex = 188
        Label7.Text = "Radio Altitude:"
        ' 
        ' Label6
        ' 
        Label6.AutoSize = True
        Label6.Location = New Point(13, 94)
        Label6.Margin = New Padding(4, 0, 4, 0)
        Label6.Name = "Label6"
        Label6.Size = New Size(52, 15)
        Label6.TabIndex = 187
        Label6.Text = "Altitude:"
        ' 
        ' lblRaasMaster
        ' 
        lblRaasMaster.AutoSize = True
        lblRaasMaster.Location = New Point(258, 156)
        lblRaasMaster.Margin = New Padding(4, 0, 4, 0)
        lblRaasMaster.Name = "lblRaasMaster"
        lblRaasMaster.Size = New Size(91, 15)
        lblRaasMaster.TabIndex = 186
        lblRaasMaster.Text = "RaasPro Master:"
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Location = New Point(13, 156)
        Label2.Margin = New Padding(4, 0, 4, 0)
        Label2.Name = "Label2"
        Label2.Size = New Size(85, 15)
        Label2.TabIndex = 185
        Label2.Text = "Ground Speed:"
        ' 
        ' lblOnGround
        ' 
        lblOnGround.AutoSize = True
        lblOnGround.Location = New Point(127, 33)
        lblOnGround.Margin = New Padding(4, 0, 4, 0)
        lblOnGround.Name = "lblOnGround"
        lblOnGround.Size = New Size(25, 15)
        lblOnGround.TabIndex = 184
        lblOnGround.Text = "NO"
        ' 
        ' lblNAVLights
        ' 
        lblNAVLights.AutoSize = True
        lblNAVLights.Location = New Point(375, 33)
        lblNAVLights.Margin = New Padding(4, 0, 4, 0)
        lblNAVLights.Name = "lblNAVLights"
        lblNAVLights.Size = New Size(28, 15)
        lblNAVLights.TabIndex = 183
        lblNAVLights.Text = "OFF"
        ' 
        ' lblGroundSpeed
        ' 
        lblGroundSpeed.AutoSize = True
        lblGroundSpeed.Location = New Point(128, 156)
        lblGroundSpeed.Margin = New Padding(4, 0, 4, 0)
        lblGroundSpeed.Name = "lblGroundSpeed"
        lblGroundSpeed.Size = New Size(22, 15)
        lblGroundSpeed.TabIndex = 182
        lblGroundSpeed.Text = "0.0"
        ' 
        ' lblAltitude
        ' 
        lblAltitude.AutoSize = True
        lblAltitude.Location = New Point(127, 94)
        lblAltitude.Margin = New Padding(4, 0, 4, 0)
        lblAltitude.Name = "lblAltitude"
        lblAltitude.Size = New Size(13, 15)
        lblAltitude.TabIndex = 181
        lblAltitude.Text = "0"
        ' 
        ' lblRAASPro_Master
        ' 
        lblRAASPro_Master.AutoSize = True
        lblRAASPro_Master.Location = New Point(375, 156)
        lblRAASPro_Master.Margin = New Padding(4, 0, 4, 0)
        lblRAASPro_Master.Name = "lblRAASPro_Master"
        lblRAASPro_Master.Size = New Size(25, 15)
        lblRAASPro_Master.TabIndex = 180
        lblRAASPro_Master.Text = "NO"
        ' 
        ' lblPushbackStatus
        ' 
        lblPushbackStatus.AutoSize = True
        lblPushbackStatus.Location = New Point(375, 63)
        lblPushbackStatus.Margin = New Padding(4, 0, 4, 0)
        lblPushbackStatus.Name = "lblPushbackStatus"
        lblPushbackStatus.Size = New Size(25, 15)
        lblPushbackStatus.TabIndex = 179
        lblPushbackStatus.Text = "NO"
        ' 
        ' Label5
        ' 
        Label5.AutoSize = True
        Label5.Location = New Point(258, 63)
        Label5.Margin = New Padding(4, 0, 4, 0)
        Label5.Name = "Label5"
        Label5.Size = New Size(96, 15)
        Label5.TabIndex = 178
        Label5.Text = "Pushback Status:"
        ' 
        ' lblVerticalSpeed
        ' 
        lblVerticalSpeed.AutoSize = True
        lblVerticalSpeed.Location = New Point(127, 63)
        lblVerticalSpeed.Margin = New Padding(4, 0, 4, 0)
        lblVerticalSpeed.Name = "lblVerticalSpeed"
        lblVerticalSpeed.Size = New Size(13, 15)
        lblVerticalSpeed.TabIndex = 177
        lblVerticalSpeed.Text = "0"
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(13, 63)
        Label1.Margin = New Padding(4, 0, 4, 0)
        Label1.Name = "Label1"
        Label1.Size = New Size(83, 15)
        Label1.TabIndex = 176
        Label1.Text = "Vertical Speed:"
        ' 
        ' Label22
        ' 
        Label22.AutoSize = True
        Label22.Location = New Point(258, 32)
        Label22.Margin = New Padding(4, 0, 4, 0)
        Label22.Name = "Label22"
        Label22.Size = New Size(68, 15)
        Label22.TabIndex = 175
        Label22.Text = "NAV Lights:"
        ' 
        ' label8
        ' 
        label8.AutoSize = True
        label8.Location = New Point(12, 32)
        label8.Margin = New Padding(4, 0, 4, 0)
        label8.Name = "label8"
        label8.Size = New Size(69, 15)
        label8.TabIndex = 174
        label8.Text = "On Ground:"
        ' 
        ' TabControl
        ' 
        TabControl.Controls.Add(TabPage1)
        TabControl.Controls.Add(TabPage5)
        TabControl.Controls.Add(TabPage3)
        TabControl.Controls.Add(TabPage6)
        TabControl.Controls.Add(TabPage4)
        TabControl.Controls.Add(TabPage2)
        TabControl.Location = New Point(14, 36)
        TabControl.Margin = New Padding(4, 3, 4, 3)
        TabControl.Name = "TabControl"
        TabControl.SelectedIndex = 0
        TabControl.Size = New Size(489, 583)
        TabControl.TabIndex = 0
        ' 
        ' TabPage1
        ' 
        TabPage1.BackColor = Color.White
        TabPage1.Controls.Add(cmdNewFlight)
        TabPage1.Controls.Add(cmdMap)
        TabPage1.Controls.Add(cmdRoute)
        TabPage1.Controls.Add(cmdConnect)
        TabPage1.Controls.Add(SimConnectBehaveBox)
        TabPage1.Controls.Add(cmdClose)
        TabPage1.Controls.Add(SimConnectStatusBox)
        TabPage1.Controls.Add(FlightInfoBox)
        TabPage1.Location = New Point(4, 24)
        TabPage1.Margin = New Padding(4, 3, 4, 3)
        TabPage1.Name = "TabPage1"
        TabPage1.Padding = New Padding(4, 3, 4, 3)
        TabPage1.Size = New Size(481, 555)
        TabPage1.TabIndex = 0
        TabPage1.Text = "OverView"
        ' 
        ' cmdNewFlight
        ' 
        cmdNewFlight.Enabled = False
        cmdNewFlight.Location = New Point(112, 509)
        cmdNewFlight.Name = "cmdNewFlight"
        cmdNewFlight.Size = New Size(85, 28)
        cmdNewFlight.TabIndex = 7
        cmdNewFlight.Text = "&New Flight"
        cmdNewFlight.UseVisualStyleBackColor = True
        ' 
        ' cmdMap
        ' 
        cmdMap.Location = New Point(19, 509)
        cmdMap.Name = "cmdMap"
        cmdMap.Size = New Size(85, 28)
        cmdMap.TabIndex = 6
        cmdMap.Text = "&Map"
        cmdMap.UseVisualStyleBackColor = True
        ' 
        ' cmdRoute
        ' 
        cmdRoute.Location = New Point(203, 509)
        cmdRoute.Name = "cmdRoute"
        cmdRoute.Size = New Size(75, 28)
        cmdRoute.TabIndex = 8
        cmdRoute.Text = "&Route"
        cmdRoute.UseVisualStyleBackColor = True
        cmdRoute.Visible = False
        ' 
        ' cmdConnect
        ' 
        cmdConnect.Font = New Font("Segoe UI", 9F)
        cmdConnect.Location = New Point(282, 509)
        cmdConnect.Margin = New Padding(4, 3, 4, 3)
        cmdConnect.Name = "cmdConnect"
        cmdConnect.Size = New Size(85, 28)
        cmdConnect.TabIndex = 9
        cmdConnect.Text = "Connect"
        cmdConnect.UseVisualStyleBackColor = True
        ' 
        ' SimConnectBehaveBox
        ' 
        SimConnectBehaveBox.Controls.Add(chkAutoConnect)
        SimConnectBehaveBox.Controls.Add(chkAutoClose)
        SimConnectBehaveBox.Location = New Point(20, 412)
        SimConnectBehaveBox.Margin = New Padding(4, 3, 4, 3)
        SimConnectBehaveBox.Name = "SimConnectBehaveBox"
        SimConnectBehaveBox.Padding = New Padding(4, 3, 4, 3)
        SimConnectBehaveBox.Size = New Size(440, 77)
        SimConnectBehaveBox.TabIndex = 3
        SimConnectBehaveBox.TabStop = False
        SimConnectBehaveBox.Text = "SimConnect Behave"
        ' 
        ' chkAutoConnect
        ' 
        chkAutoConnect.AutoSize = True
        chkAutoConnect.Location = New Point(7, 36)
        chkAutoConnect.Margin = New Padding(4, 3, 4, 3)
        chkAutoConnect.Name = "chkAutoConnect"
        chkAutoConnect.Size = New Size(143, 19)
        chkAutoConnect.TabIndex = 4
        chkAutoConnect.Text = "SimConnect Autostart"
        chkAutoConnect.UseVisualStyleBackColor = True
        ' 
        ' chkAutoClose
        ' 
        chkAutoClose.AutoSize = True
        chkAutoClose.Location = New Point(204, 36)
        chkAutoClose.Margin = New Padding(4, 3, 4, 3)
        chkAutoClose.Name = "chkAutoClose"
        chkAutoClose.Size = New Size(196, 19)
        chkAutoClose.TabIndex = 5
        chkAutoClose.Text = "SimConnect Program Autoclose"
        chkAutoClose.UseVisualStyleBackColor = True
        ' 
        ' cmdClose
        ' 
        cmdClose.Font = New Font("Segoe UI", 9F)
        cmdClose.Location = New Point(375, 509)
        cmdClose.Margin = New Padding(4, 3, 4, 3)
        cmdClose.Name = "cmdClose"
        cmdClose.Size = New Size(85, 28)
        cmdClose.TabIndex = 10
        cmdClose.Text = "Close"
        cmdClose.UseVisualStyleBackColor = True
        ' 
        ' SimConnectStatusBox
        ' 
        SimConnectStatusBox.Controls.Add(lblTurbulence)
        SimConnectStatusBox.Controls.Add(Label29)
        SimConnectStatusBox.Controls.Add(lblAircraft_Flightsim)
        SimConnectStatusBox.Controls.Add(Label10)
        SimConnectStatusBox.Controls.Add(lblFlapsPosition)
        SimConnectStatusBox.Controls.Add(Label15)
        SimConnectStatusBox.Controls.Add(lblStatus_FlightSim)
        SimConnectStatusBox.Controls.Add(Label4)
        SimConnectStatusBox.Location = New Point(20, 265)
        SimConnectStatusBox.Margin = New Padding(4, 3, 4, 3)
        SimConnectStatusBox.Name = "SimConnectStatusBox"
        SimConnectStatusBox.Padding = New Padding(4, 3, 4, 3)
        SimConnectStatusBox.Size = New Size(440, 130)
        SimConnectStatusBox.TabIndex = 2
        SimConnectStatusBox.TabStop = False
        SimConnectStatusBox.Text = "SimConnect Status"
        ' 
        ' lblTurbulence
        ' 
        lblTurbulence.AutoSize = True
        lblTurbulence.Location = New Point(375, 92)
        lblTurbulence.Margin = New Padding(4, 0, 4, 0)
        lblTurbulence.Name = "lblTurbulence"
        lblTurbulence.Size = New Size(28, 15)
        lblTurbulence.TabIndex = 207
        lblTurbulence.Text = "OFF"
        ' 
        ' Label29
        ' 
        Label29.AutoSize = True
        Label29.Location = New Point(258, 92)
        Label29.Margin = New Padding(4, 0, 4, 0)
        Label29.Name = "Label29"
        Label29.Size = New Size(70, 15)
        Label29.TabIndex = 197
        Label29.Text = "Turbulence:"
        ' 
        ' lblAircraft_Flightsim
        ' 
        lblAircraft_Flightsim.AutoSize = True
        lblAircraft_Flightsim.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lblAircraft_Flightsim.Location = New Point(128, 64)
        lblAircraft_Flightsim.Margin = New Padding(4, 0, 4, 0)
        lblAircraft_Flightsim.Name = "lblAircraft_Flightsim"
        lblAircraft_Flightsim.Size = New Size(33, 13)
        lblAircraft_Flightsim.TabIndex = 192
        lblAircraft_Flightsim.Text = "None"
        ' 
        ' Label10
        ' 
        Label10.AutoSize = True
        Label10.Location = New Point(13, 63)
        Label10.Margin = New Padding(4, 0, 4, 0)
        Label10.Name = "Label10"
        Label10.Size = New Size(49, 15)
        Label10.TabIndex = 191
        Label10.Text = "Aircraft:"
        ' 
        ' lblFlapsPosition
        ' 
        lblFlapsPosition.AutoSize = True
        lblFlapsPosition.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lblFlapsPosition.Location = New Point(127, 94)
        lblFlapsPosition.Margin = New Padding(4, 0, 4, 0)
        lblFlapsPosition.Name = "lblFlapsPosition"
        lblFlapsPosition.Size = New Size(22, 13)
        lblFlapsPosition.TabIndex = 189
        lblFlapsPosition.Text = "UP"
        ' 
        ' Label15
        ' 
        Label15.AutoSize = True
        Label15.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label15.Location = New Point(13, 94)
        Label15.Margin = New Padding(4, 0, 4, 0)
        Label15.Name = "Label15"
        Label15.Size = New Size(75, 13)
        Label15.TabIndex = 183
        Label15.Text = "Flaps Position:"
        ' 
        ' lblStatus_FlightSim
        ' 
        lblStatus_FlightSim.AutoSize = True
        lblStatus_FlightSim.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        lblStatus_FlightSim.ForeColor = Color.Red
        lblStatus_FlightSim.Location = New Point(127, 34)
        lblStatus_FlightSim.Margin = New Padding(4, 0, 4, 0)
        lblStatus_FlightSim.Name = "lblStatus_FlightSim"
        lblStatus_FlightSim.Size = New Size(260, 13)
        lblStatus_FlightSim.TabIndex = 177
        lblStatus_FlightSim.Text = "Disconnected. Looking for Flight Simulator..."
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Location = New Point(13, 32)
        Label4.Margin = New Padding(4, 0, 4, 0)
        Label4.Name = "Label4"
        Label4.Size = New Size(60, 15)
        Label4.TabIndex = 174
        Label4.Text = "FlightSim:"
        ' 
        ' TabPage5
        ' 
        TabPage5.Controls.Add(cmdCreateVoices)
        TabPage5.Controls.Add(GroupBox4)
        TabPage5.Controls.Add(GroupBox3)
        TabPage5.Controls.Add(cmdSaveSettings_FlightPlan)
        TabPage5.Controls.Add(cmdTestKIVoice)
        TabPage5.Location = New Point(4, 24)
        TabPage5.Name = "TabPage5"
        TabPage5.Size = New Size(481, 555)
        TabPage5.TabIndex = 6
        TabPage5.Text = "Cabin"
        TabPage5.UseVisualStyleBackColor = True
        ' 
        ' cmdCreateVoices
        ' 
        cmdCreateVoices.Font = New Font("Segoe UI", 9F)
        cmdCreateVoices.Location = New Point(18, 516)
        cmdCreateVoices.Margin = New Padding(4, 3, 4, 3)
        cmdCreateVoices.Name = "cmdCreateVoices"
        cmdCreateVoices.Size = New Size(85, 28)
        cmdCreateVoices.TabIndex = 185
        cmdCreateVoices.Text = "&CreateVoices"
        cmdCreateVoices.UseVisualStyleBackColor = True
        ' 
        ' GroupBox4
        ' 
        GroupBox4.Controls.Add(Label32)
        GroupBox4.Controls.Add(Label16)
        GroupBox4.Controls.Add(cmbCabinKIVoice)
        GroupBox4.Controls.Add(cmbCaptainKIVoice)
        GroupBox4.Controls.Add(Label37)
        GroupBox4.Controls.Add(txtCoPilotName)
        GroupBox4.Controls.Add(txtPilotName)
        GroupBox4.Controls.Add(Label42)
        GroupBox4.Controls.Add(cmbCabinSource)
        GroupBox4.Controls.Add(Label44)
        GroupBox4.Location = New Point(20, 347)
        GroupBox4.Margin = New Padding(4, 3, 4, 3)
        GroupBox4.Name = "GroupBox4"
        GroupBox4.Padding = New Padding(4, 3, 4, 3)
        GroupBox4.Size = New Size(440, 161)
        GroupBox4.TabIndex = 3
        GroupBox4.TabStop = False
        GroupBox4.Text = "Crew Names / Voices"
        ' 
        ' Label32
        ' 
        Label32.AutoSize = True
        Label32.Location = New Point(233, 133)
        Label32.Margin = New Padding(4, 0, 4, 0)
        Label32.Name = "Label32"
        Label32.Size = New Size(95, 15)
        Label32.TabIndex = 199
        Label32.Text = "Captain Ki Voice:"
        ' 
        ' Label16
        ' 
        Label16.AutoSize = True
        Label16.Location = New Point(14, 133)
        Label16.Margin = New Padding(4, 0, 4, 0)
        Label16.Name = "Label16"
        Label16.Size = New Size(85, 15)
        Label16.TabIndex = 198
        Label16.Text = "Cabin Ki Voice:"
        ' 
        ' cmbCabinKIVoice
        ' 
        cmbCabinKIVoice.DropDownStyle = ComboBoxStyle.DropDownList
        cmbCabinKIVoice.FormattingEnabled = True
        cmbCabinKIVoice.Location = New Point(116, 130)
        cmbCabinKIVoice.Name = "cmbCabinKIVoice"
        cmbCabinKIVoice.Size = New Size(88, 23)
        cmbCabinKIVoice.TabIndex = 182
        ' 
        ' cmbCaptainKIVoice
        ' 
        cmbCaptainKIVoice.DropDownStyle = ComboBoxStyle.DropDownList
        cmbCaptainKIVoice.FormattingEnabled = True
        cmbCaptainKIVoice.Location = New Point(335, 130)
        cmbCaptainKIVoice.Name = "cmbCaptainKIVoice"
        cmbCaptainKIVoice.Size = New Size(88, 23)
        cmbCaptainKIVoice.TabIndex = 184
        ' 
        ' Label37
        ' 
        Label37.AutoSize = True
        Label37.Location = New Point(13, 100)
        Label37.Margin = New Padding(4, 0, 4, 0)
        Label37.Name = "Label37"
        Label37.Size = New Size(80, 15)
        Label37.TabIndex = 195
        Label37.Text = "Cabin Source:"
        ' 
        ' txtCoPilotName
        ' 
        txtCoPilotName.Location = New Point(116, 61)
        txtCoPilotName.Name = "txtCoPilotName"
        txtCoPilotName.Size = New Size(201, 23)
        txtCoPilotName.TabIndex = 180
        txtCoPilotName.Text = "Sam Miller"
        ' 
        ' txtPilotName
        ' 
        txtPilotName.Location = New Point(116, 26)
        txtPilotName.Name = "txtPilotName"
        txtPilotName.Size = New Size(201, 23)
        txtPilotName.TabIndex = 179
        txtPilotName.Text = "Alex Carter"
        ' 
        ' Label42
        ' 
        Label42.AutoSize = True
        Label42.Location = New Point(14, 64)
        Label42.Margin = New Padding(4, 0, 4, 0)
        Label42.Name = "Label42"
        Label42.Size = New Size(84, 15)
        Label42.TabIndex = 176
        Label42.Text = "Copilot Name:"
        ' 
        ' cmbCabinSource
        ' 
        cmbCabinSource.DropDownStyle = ComboBoxStyle.DropDownList
        cmbCabinSource.FormattingEnabled = True
        cmbCabinSource.Location = New Point(116, 97)
        cmbCabinSource.Name = "cmbCabinSource"
        cmbCabinSource.Size = New Size(120, 23)
        cmbCabinSource.TabIndex = 181
        ' 
        ' Label44
        ' 
        Label44.AutoSize = True
        Label44.Location = New Point(13, 29)
        Label44.Margin = New Padding(4, 0, 4, 0)
        Label44.Name = "Label44"
        Label44.Size = New Size(86, 15)
        Label44.TabIndex = 174
        Label44.Text = "Captain Name:"
        ' 
        ' GroupBox3
        ' 
        GroupBox3.Controls.Add(Label30)
        GroupBox3.Controls.Add(Label28)
        GroupBox3.Controls.Add(Label26)
        GroupBox3.Controls.Add(lblSimBriefAirline)
        GroupBox3.Controls.Add(Label25)
        GroupBox3.Controls.Add(Label24)
        GroupBox3.Controls.Add(Label23)
        GroupBox3.Controls.Add(Label21)
        GroupBox3.Controls.Add(Label19)
        GroupBox3.Controls.Add(lblSimBriefDepartureName)
        GroupBox3.Controls.Add(lblSimBriefFlightTime)
        GroupBox3.Controls.Add(lblSimBriefFlight)
        GroupBox3.Controls.Add(lblSimBriefArrivalTime)
        GroupBox3.Controls.Add(lblSimBriefDestination)
        GroupBox3.Controls.Add(txtCaptainWelcome)
        GroupBox3.Controls.Add(lblSimBriefDestinationName)
        GroupBox3.Controls.Add(lblSimBriefCruiseAltitude)
        GroupBox3.Controls.Add(lblSimBriefOrigin)
        GroupBox3.Controls.Add(Label40)
        GroupBox3.Location = New Point(20, 18)
        GroupBox3.Margin = New Padding(4, 3, 4, 3)
        GroupBox3.Name = "GroupBox3"
        GroupBox3.Padding = New Padding(4, 3, 4, 3)
        GroupBox3.Size = New Size(440, 311)
        GroupBox3.TabIndex = 2
        GroupBox3.TabStop = False
        GroupBox3.Text = "Pilot Welcome"
        ' 
        ' Label30
        ' 
        Label30.AutoSize = True
        Label30.Location = New Point(238, 227)
        Label30.Margin = New Padding(4, 0, 4, 0)
        Label30.Name = "Label30"
        Label30.Size = New Size(32, 15)
        Label30.TabIndex = 207
        Label30.Text = "Feed"
        ' 
        ' Label28
        ' 
        Label28.AutoSize = True
        Label28.Location = New Point(13, 285)
        Label28.Margin = New Padding(4, 0, 4, 0)
        Label28.Name = "Label28"
        Label28.Size = New Size(74, 15)
        Label28.TabIndex = 205
        Label28.Text = "Arrival Time:"
        ' 
        ' Label26
        ' 
        Label26.AutoSize = True
        Label26.Location = New Point(13, 256)
        Label26.Margin = New Padding(4, 0, 4, 0)
        Label26.Name = "Label26"
        Label26.Size = New Size(70, 15)
        Label26.TabIndex = 204
        Label26.Text = "Flight Time:"
        ' 
        ' lblSimBriefAirline
        ' 
        lblSimBriefAirline.AutoSize = True
        lblSimBriefAirline.Location = New Point(238, 140)
        lblSimBriefAirline.Margin = New Padding(4, 0, 4, 0)
        lblSimBriefAirline.Name = "lblSimBriefAirline"
        lblSimBriefAirline.Size = New Size(41, 15)
        lblSimBriefAirline.TabIndex = 203
        lblSimBriefAirline.Text = "Airline"
        ' 
        ' Label25
        ' 
        Label25.AutoSize = True
        Label25.Location = New Point(238, 256)
        Label25.Margin = New Padding(4, 0, 4, 0)
        Label25.Name = "Label25"
        Label25.Size = New Size(57, 15)
        Label25.TabIndex = 202
        Label25.Text = "Hrs / Min"
        ' 
        ' Label24
        ' 
        Label24.AutoSize = True
        Label24.Location = New Point(13, 227)
        Label24.Margin = New Padding(4, 0, 4, 0)
        Label24.Name = "Label24"
        Label24.Size = New Size(70, 15)
        Label24.TabIndex = 201
        Label24.Text = "CruiseLevel:"
        ' 
        ' Label23
        ' 
        Label23.AutoSize = True
        Label23.Location = New Point(14, 198)
        Label23.Margin = New Padding(4, 0, 4, 0)
        Label23.Name = "Label23"
        Label23.Size = New Size(70, 15)
        Label23.TabIndex = 200
        Label23.Text = "Destination:"
        ' 
        ' Label21
        ' 
        Label21.AutoSize = True
        Label21.Location = New Point(13, 169)
        Label21.Margin = New Padding(4, 0, 4, 0)
        Label21.Name = "Label21"
        Label21.Size = New Size(62, 15)
        Label21.TabIndex = 199
        Label21.Text = "Departure:"
        ' 
        ' Label19
        ' 
        Label19.AutoSize = True
        Label19.Location = New Point(13, 140)
        Label19.Margin = New Padding(4, 0, 4, 0)
        Label19.Name = "Label19"
        Label19.Size = New Size(40, 15)
        Label19.TabIndex = 198
        Label19.Text = "Flight:"
        ' 
        ' lblSimBriefDepartureName
        ' 
        lblSimBriefDepartureName.AutoSize = True
        lblSimBriefDepartureName.Location = New Point(238, 169)
        lblSimBriefDepartureName.Margin = New Padding(4, 0, 4, 0)
        lblSimBriefDepartureName.Name = "lblSimBriefDepartureName"
        lblSimBriefDepartureName.Size = New Size(91, 15)
        lblSimBriefDepartureName.TabIndex = 197
        lblSimBriefDepartureName.Text = "DepartureName"
        ' 
        ' lblSimBriefFlightTime
        ' 
        lblSimBriefFlightTime.AutoSize = True
        lblSimBriefFlightTime.Location = New Point(105, 256)
        lblSimBriefFlightTime.Margin = New Padding(4, 0, 4, 0)
        lblSimBriefFlightTime.Name = "lblSimBriefFlightTime"
        lblSimBriefFlightTime.Size = New Size(70, 15)
        lblSimBriefFlightTime.TabIndex = 196
        lblSimBriefFlightTime.Text = "Flight Time:"
        ' 
        ' lblSimBriefFlight
        ' 
        lblSimBriefFlight.AutoSize = True
        lblSimBriefFlight.Location = New Point(105, 140)
        lblSimBriefFlight.Margin = New Padding(4, 0, 4, 0)
        lblSimBriefFlight.Name = "lblSimBriefFlight"
        lblSimBriefFlight.Size = New Size(37, 15)
        lblSimBriefFlight.TabIndex = 195
        lblSimBriefFlight.Text = "Flight"
        ' 
        ' lblSimBriefArrivalTime
        ' 
        lblSimBriefArrivalTime.AutoSize = True
        lblSimBriefArrivalTime.Location = New Point(105, 285)
        lblSimBriefArrivalTime.Margin = New Padding(4, 0, 4, 0)
        lblSimBriefArrivalTime.Name = "lblSimBriefArrivalTime"
        lblSimBriefArrivalTime.Size = New Size(74, 15)
        lblSimBriefArrivalTime.TabIndex = 194
        lblSimBriefArrivalTime.Text = "Arrival Time:"
        ' 
        ' lblSimBriefDestination
        ' 
        lblSimBriefDestination.AutoSize = True
        lblSimBriefDestination.Location = New Point(105, 198)
        lblSimBriefDestination.Margin = New Padding(4, 0, 4, 0)
        lblSimBriefDestination.Name = "lblSimBriefDestination"
        lblSimBriefDestination.Size = New Size(67, 15)
        lblSimBriefDestination.TabIndex = 193
        lblSimBriefDestination.Text = "Destination"
        ' 
        ' txtCaptainWelcome
        ' 
        txtCaptainWelcome.BackColor = Color.White
        txtCaptainWelcome.Font = New Font("Segoe UI", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        txtCaptainWelcome.Location = New Point(105, 22)
        txtCaptainWelcome.Multiline = True
        txtCaptainWelcome.Name = "txtCaptainWelcome"
        txtCaptainWelcome.ReadOnly = True
        txtCaptainWelcome.ScrollBars = ScrollBars.Vertical
        txtCaptainWelcome.Size = New Size(318, 106)
        txtCaptainWelcome.TabIndex = 178
        ' 
        ' lblSimBriefDestinationName
        ' 
        lblSimBriefDestinationName.AutoSize = True
        lblSimBriefDestinationName.Location = New Point(238, 198)
        lblSimBriefDestinationName.Margin = New Padding(4, 0, 4, 0)
        lblSimBriefDestinationName.Name = "lblSimBriefDestinationName"
        lblSimBriefDestinationName.Size = New Size(99, 15)
        lblSimBriefDestinationName.TabIndex = 187
        lblSimBriefDestinationName.Text = "DestinationName"
        ' 
        ' lblSimBriefCruiseAltitude
        ' 
        lblSimBriefCruiseAltitude.AutoSize = True
        lblSimBriefCruiseAltitude.Location = New Point(105, 227)
        lblSimBriefCruiseAltitude.Margin = New Padding(4, 0, 4, 0)
        lblSimBriefCruiseAltitude.Name = "lblSimBriefCruiseAltitude"
        lblSimBriefCruiseAltitude.Size = New Size(67, 15)
        lblSimBriefCruiseAltitude.TabIndex = 185
        lblSimBriefCruiseAltitude.Text = "CruiseLevel"
        ' 
        ' lblSimBriefOrigin
        ' 
        lblSimBriefOrigin.AutoSize = True
        lblSimBriefOrigin.Location = New Point(105, 169)
        lblSimBriefOrigin.Margin = New Padding(4, 0, 4, 0)
        lblSimBriefOrigin.Name = "lblSimBriefOrigin"
        lblSimBriefOrigin.Size = New Size(59, 15)
        lblSimBriefOrigin.TabIndex = 176
        lblSimBriefOrigin.Text = "Departure"
        ' 
        ' Label40
        ' 
        Label40.AutoSize = True
        Label40.Location = New Point(13, 25)
        Label40.Margin = New Padding(4, 0, 4, 0)
        Label40.Name = "Label40"
        Label40.Size = New Size(60, 15)
        Label40.TabIndex = 174
        Label40.Text = "Welcome:"
        ' 
        ' cmdSaveSettings_FlightPlan
        ' 
        cmdSaveSettings_FlightPlan.Font = New Font("Segoe UI", 9F)
        cmdSaveSettings_FlightPlan.Location = New Point(375, 516)
        cmdSaveSettings_FlightPlan.Margin = New Padding(4, 3, 4, 3)
        cmdSaveSettings_FlightPlan.Name = "cmdSaveSettings_FlightPlan"
        cmdSaveSettings_FlightPlan.Size = New Size(85, 28)
        cmdSaveSettings_FlightPlan.TabIndex = 187
        cmdSaveSettings_FlightPlan.Text = "Save"
        cmdSaveSettings_FlightPlan.UseVisualStyleBackColor = True
        ' 
        ' cmdTestKIVoice
        ' 
        cmdTestKIVoice.Font = New Font("Segoe UI", 9F)
        cmdTestKIVoice.Location = New Point(282, 516)
        cmdTestKIVoice.Margin = New Padding(4, 3, 4, 3)
        cmdTestKIVoice.Name = "cmdTestKIVoice"
        cmdTestKIVoice.Size = New Size(85, 28)
        cmdTestKIVoice.TabIndex = 186
        cmdTestKIVoice.Text = "&Test"
        cmdTestKIVoice.UseVisualStyleBackColor = True
        ' 
        ' TabPage3
        ' 
        TabPage3.Controls.Add(txtInputNr)
        TabPage3.Controls.Add(Label20)
        TabPage3.Controls.Add(lblStatus_Checklist)
        TabPage3.Controls.Add(Label18)
        TabPage3.Controls.Add(cmdSaveSettings_Input)
        TabPage3.Controls.Add(cmbInputcards)
        TabPage3.Controls.Add(Checkphrase_Infobox)
        TabPage3.Controls.Add(Checklist_Infobox)
        TabPage3.Location = New Point(4, 24)
        TabPage3.Name = "TabPage3"
        TabPage3.Size = New Size(481, 555)
        TabPage3.TabIndex = 5
        TabPage3.Text = "Checklist"
        TabPage3.UseVisualStyleBackColor = True
        ' 
        ' txtInputNr
        ' 
        txtInputNr.Location = New Point(313, 487)
        txtInputNr.Name = "txtInputNr"
        txtInputNr.Size = New Size(40, 23)
        txtInputNr.TabIndex = 8
        ' 
        ' Label20
        ' 
        Label20.AutoSize = True
        Label20.Location = New Point(21, 490)
        Label20.Name = "Label20"
        Label20.Size = New Size(68, 15)
        Label20.TabIndex = 7
        Label20.Text = "InputCards:"
        ' 
        ' lblStatus_Checklist
        ' 
        lblStatus_Checklist.AutoSize = True
        lblStatus_Checklist.Location = New Point(95, 524)
        lblStatus_Checklist.Name = "lblStatus_Checklist"
        lblStatus_Checklist.Size = New Size(36, 15)
        lblStatus_Checklist.TabIndex = 6
        lblStatus_Checklist.Text = "NULL"
        ' 
        ' Label18
        ' 
        Label18.AutoSize = True
        Label18.Location = New Point(21, 524)
        Label18.Name = "Label18"
        Label18.Size = New Size(42, 15)
        Label18.TabIndex = 5
        Label18.Text = "Status:"
        ' 
        ' cmdSaveSettings_Input
        ' 
        cmdSaveSettings_Input.Location = New Point(375, 486)
        cmdSaveSettings_Input.Name = "cmdSaveSettings_Input"
        cmdSaveSettings_Input.Size = New Size(85, 28)
        cmdSaveSettings_Input.TabIndex = 4
        cmdSaveSettings_Input.Text = "Save"
        cmdSaveSettings_Input.UseVisualStyleBackColor = True
        ' 
        ' cmbInputcards
        ' 
        cmbInputcards.DropDownStyle = ComboBoxStyle.DropDownList
        cmbInputcards.FormattingEnabled = True
        cmbInputcards.Location = New Point(95, 487)
        cmbInputcards.Name = "cmbInputcards"
        cmbInputcards.Size = New Size(202, 23)
        cmbInputcards.TabIndex = 3
        ' 
        ' Checkphrase_Infobox
        ' 
        Checkphrase_Infobox.Controls.Add(lstCheckPhrase)
        Checkphrase_Infobox.Location = New Point(21, 195)
        Checkphrase_Infobox.Name = "Checkphrase_Infobox"
        Checkphrase_Infobox.Size = New Size(439, 271)
        Checkphrase_Infobox.TabIndex = 2
        Checkphrase_Infobox.TabStop = False
        Checkphrase_Infobox.Text = "Checkphrase"
        ' 
        ' lstCheckPhrase
        ' 
        lstCheckPhrase.FormattingEnabled = True
        lstCheckPhrase.Location = New Point(17, 31)
        lstCheckPhrase.Name = "lstCheckPhrase"
        lstCheckPhrase.Size = New Size(402, 220)
        lstCheckPhrase.TabIndex = 2
        ' 
        ' Checklist_Infobox
        ' 
        Checklist_Infobox.Controls.Add(cmdChecklistWavGenerator)
        Checklist_Infobox.Controls.Add(cmdXMLLoad)
        Checklist_Infobox.Controls.Add(chkPlayResponse)
        Checklist_Infobox.Controls.Add(lstCheckList)
        Checklist_Infobox.Location = New Point(21, 22)
        Checklist_Infobox.Name = "Checklist_Infobox"
        Checklist_Infobox.Size = New Size(439, 149)
        Checklist_Infobox.TabIndex = 1
        Checklist_Infobox.TabStop = False
        Checklist_Infobox.Text = "Checklist"
        ' 
        ' cmdChecklistWavGenerator
        ' 
        cmdChecklistWavGenerator.Location = New Point(321, 97)
        cmdChecklistWavGenerator.Name = "cmdChecklistWavGenerator"
        cmdChecklistWavGenerator.Size = New Size(98, 28)
        cmdChecklistWavGenerator.TabIndex = 4
        cmdChecklistWavGenerator.Text = "&WAV Generator"
        cmdChecklistWavGenerator.UseVisualStyleBackColor = True
        ' 
        ' cmdXMLLoad
        ' 
        cmdXMLLoad.Location = New Point(273, 97)
        cmdXMLLoad.Name = "cmdXMLLoad"
        cmdXMLLoad.Size = New Size(28, 28)
        cmdXMLLoad.TabIndex = 3
        cmdXMLLoad.Text = "..."
        cmdXMLLoad.UseVisualStyleBackColor = True
        ' 
        ' chkPlayResponse
        ' 
        chkPlayResponse.AutoSize = True
        chkPlayResponse.Location = New Point(273, 31)
        chkPlayResponse.Name = "chkPlayResponse"
        chkPlayResponse.Size = New Size(126, 19)
        chkPlayResponse.TabIndex = 2
        chkPlayResponse.Text = "Play wait Response"
        chkPlayResponse.UseVisualStyleBackColor = True
        ' 
        ' lstCheckList
        ' 
        lstCheckList.FormattingEnabled = True
        lstCheckList.Location = New Point(17, 31)
        lstCheckList.Name = "lstCheckList"
        lstCheckList.Size = New Size(240, 94)
        lstCheckList.TabIndex = 1
        ' 
        ' TabPage6
        ' 
        TabPage6.Controls.Add(chkVibrationTaxiBumps)
        TabPage6.Controls.Add(cmdShakerWavTest)
        TabPage6.Controls.Add(lblVibrationShaker)
        TabPage6.Controls.Add(trkVibrationShaker)
        TabPage6.Controls.Add(cmdTestBassShaker)
        TabPage6.Controls.Add(cmbSoundCard_Vibration)
        TabPage6.Controls.Add(Label36)
        TabPage6.Controls.Add(lblVibrationHertz)
        TabPage6.Controls.Add(trkVibrationHertz)
        TabPage6.Controls.Add(lblVibrationCamera)
        TabPage6.Controls.Add(lblVibrationVolume)
        TabPage6.Controls.Add(trkVibrationCamera)
        TabPage6.Controls.Add(trkVibrationVolume)
        TabPage6.Controls.Add(chkVibrationBassShaker)
        TabPage6.Controls.Add(chkVibration)
        TabPage6.Controls.Add(chkVibrationFlaps)
        TabPage6.Controls.Add(cmdSaveSettings_Vibration)
        TabPage6.Location = New Point(4, 24)
        TabPage6.Name = "TabPage6"
        TabPage6.Size = New Size(481, 555)
        TabPage6.TabIndex = 7
        TabPage6.Text = "Realistic"
        TabPage6.UseVisualStyleBackColor = True
        ' 
        ' chkVibrationTaxiBumps
        ' 
        chkVibrationTaxiBumps.AutoSize = True
        chkVibrationTaxiBumps.Location = New Point(259, 48)
        chkVibrationTaxiBumps.Margin = New Padding(4, 3, 4, 3)
        chkVibrationTaxiBumps.Name = "chkVibrationTaxiBumps"
        chkVibrationTaxiBumps.Size = New Size(86, 19)
        chkVibrationTaxiBumps.TabIndex = 209
        chkVibrationTaxiBumps.Text = "Taxi Bumps"
        chkVibrationTaxiBumps.UseVisualStyleBackColor = True
        ' 
        ' cmdShakerWavTest
        ' 
        cmdShakerWavTest.Location = New Point(127, 509)
        cmdShakerWavTest.Name = "cmdShakerWavTest"
        cmdShakerWavTest.Size = New Size(85, 28)
        cmdShakerWavTest.TabIndex = 215
        cmdShakerWavTest.Text = "W&av"
        cmdShakerWavTest.UseVisualStyleBackColor = True
        ' 
        ' lblVibrationShaker
        ' 
        lblVibrationShaker.AutoSize = True
        lblVibrationShaker.Location = New Point(259, 307)
        lblVibrationShaker.Name = "lblVibrationShaker"
        lblVibrationShaker.Size = New Size(51, 15)
        lblVibrationShaker.TabIndex = 221
        lblVibrationShaker.Text = "Itensity: "
        ' 
        ' trkVibrationShaker
        ' 
        trkVibrationShaker.BackColor = Color.White
        trkVibrationShaker.Location = New Point(36, 296)
        trkVibrationShaker.Maximum = 100
        trkVibrationShaker.Name = "trkVibrationShaker"
        trkVibrationShaker.Size = New Size(170, 45)
        trkVibrationShaker.TabIndex = 212
        trkVibrationShaker.Value = 28
        ' 
        ' cmdTestBassShaker
        ' 
        cmdTestBassShaker.Location = New Point(36, 509)
        cmdTestBassShaker.Name = "cmdTestBassShaker"
        cmdTestBassShaker.Size = New Size(85, 28)
        cmdTestBassShaker.TabIndex = 214
        cmdTestBassShaker.Text = "T&est"
        cmdTestBassShaker.UseVisualStyleBackColor = True
        ' 
        ' cmbSoundCard_Vibration
        ' 
        cmbSoundCard_Vibration.DropDownStyle = ComboBoxStyle.DropDownList
        cmbSoundCard_Vibration.FormattingEnabled = True
        cmbSoundCard_Vibration.Location = New Point(123, 116)
        cmbSoundCard_Vibration.Name = "cmbSoundCard_Vibration"
        cmbSoundCard_Vibration.Size = New Size(337, 23)
        cmbSoundCard_Vibration.TabIndex = 219
        ' 
        ' Label36
        ' 
        Label36.AutoSize = True
        Label36.Location = New Point(36, 119)
        Label36.Name = "Label36"
        Label36.Size = New Size(67, 15)
        Label36.TabIndex = 218
        Label36.Text = "Soundcard:"
        ' 
        ' lblVibrationHertz
        ' 
        lblVibrationHertz.AutoSize = True
        lblVibrationHertz.Location = New Point(259, 375)
        lblVibrationHertz.Name = "lblVibrationHertz"
        lblVibrationHertz.Size = New Size(51, 15)
        lblVibrationHertz.TabIndex = 217
        lblVibrationHertz.Text = "Itensity: "
        ' 
        ' trkVibrationHertz
        ' 
        trkVibrationHertz.BackColor = Color.White
        trkVibrationHertz.Location = New Point(36, 364)
        trkVibrationHertz.Maximum = 45
        trkVibrationHertz.Minimum = 15
        trkVibrationHertz.Name = "trkVibrationHertz"
        trkVibrationHertz.Size = New Size(170, 45)
        trkVibrationHertz.TabIndex = 213
        trkVibrationHertz.Value = 24
        ' 
        ' lblVibrationCamera
        ' 
        lblVibrationCamera.AutoSize = True
        lblVibrationCamera.Location = New Point(259, 242)
        lblVibrationCamera.Name = "lblVibrationCamera"
        lblVibrationCamera.Size = New Size(51, 15)
        lblVibrationCamera.TabIndex = 213
        lblVibrationCamera.Text = "Itensity: "
        ' 
        ' lblVibrationVolume
        ' 
        lblVibrationVolume.AutoSize = True
        lblVibrationVolume.Location = New Point(259, 173)
        lblVibrationVolume.Name = "lblVibrationVolume"
        lblVibrationVolume.Size = New Size(53, 15)
        lblVibrationVolume.TabIndex = 212
        lblVibrationVolume.Text = "Volume: "
        ' 
        ' trkVibrationCamera
        ' 
        trkVibrationCamera.BackColor = Color.White
        trkVibrationCamera.Location = New Point(36, 229)
        trkVibrationCamera.Maximum = 100
        trkVibrationCamera.Name = "trkVibrationCamera"
        trkVibrationCamera.Size = New Size(170, 45)
        trkVibrationCamera.TabIndex = 211
        trkVibrationCamera.Value = 50
        ' 
        ' trkVibrationVolume
        ' 
        trkVibrationVolume.BackColor = Color.White
        trkVibrationVolume.Location = New Point(36, 163)
        trkVibrationVolume.Maximum = 100
        trkVibrationVolume.Name = "trkVibrationVolume"
        trkVibrationVolume.Size = New Size(170, 45)
        trkVibrationVolume.TabIndex = 210
        trkVibrationVolume.Value = 50
        ' 
        ' chkVibrationBassShaker
        ' 
        chkVibrationBassShaker.AutoSize = True
        chkVibrationBassShaker.Location = New Point(259, 73)
        chkVibrationBassShaker.Margin = New Padding(4, 3, 4, 3)
        chkVibrationBassShaker.Name = "chkVibrationBassShaker"
        chkVibrationBassShaker.Size = New Size(89, 19)
        chkVibrationBassShaker.TabIndex = 211
        chkVibrationBassShaker.Text = "Bass-Shaker"
        chkVibrationBassShaker.UseVisualStyleBackColor = True
        ' 
        ' chkVibration
        ' 
        chkVibration.AutoSize = True
        chkVibration.Location = New Point(36, 48)
        chkVibration.Margin = New Padding(4, 3, 4, 3)
        chkVibration.Name = "chkVibration"
        chkVibration.Size = New Size(74, 19)
        chkVibration.TabIndex = 208
        chkVibration.Text = "Vibration"
        chkVibration.UseVisualStyleBackColor = True
        ' 
        ' chkVibrationFlaps
        ' 
        chkVibrationFlaps.AutoSize = True
        chkVibrationFlaps.Location = New Point(36, 73)
        chkVibrationFlaps.Margin = New Padding(4, 3, 4, 3)
        chkVibrationFlaps.Name = "chkVibrationFlaps"
        chkVibrationFlaps.Size = New Size(56, 19)
        chkVibrationFlaps.TabIndex = 210
        chkVibrationFlaps.Text = "Flaps:"
        chkVibrationFlaps.UseVisualStyleBackColor = True
        ' 
        ' cmdSaveSettings_Vibration
        ' 
        cmdSaveSettings_Vibration.Location = New Point(375, 509)
        cmdSaveSettings_Vibration.Name = "cmdSaveSettings_Vibration"
        cmdSaveSettings_Vibration.Size = New Size(85, 28)
        cmdSaveSettings_Vibration.TabIndex = 216
        cmdSaveSettings_Vibration.Text = "S&ave"
        cmdSaveSettings_Vibration.UseVisualStyleBackColor = True
        ' 
        ' TabPage4
        ' 
        TabPage4.Controls.Add(GroupBox2)
        TabPage4.Controls.Add(cmdSaveSettings_Settings)
        TabPage4.Location = New Point(4, 24)
        TabPage4.Margin = New Padding(4, 3, 4, 3)
        TabPage4.Name = "TabPage4"
        TabPage4.Size = New Size(481, 555)
        TabPage4.TabIndex = 3
        TabPage4.Text = "Settings"
        TabPage4.UseVisualStyleBackColor = True
        ' 
        ' GroupBox2
        ' 
        GroupBox2.Controls.Add(chkGroundTraffic)
        GroupBox2.Controls.Add(cmbBATCRenderer)
        GroupBox2.Controls.Add(chkMCPPortReset)
        GroupBox2.Controls.Add(chkBeyondATCStart)
        GroupBox2.Controls.Add(cmbAircraftProvider)
        GroupBox2.Controls.Add(Label38)
        GroupBox2.Controls.Add(GroupBox6)
        GroupBox2.Controls.Add(chkAITrafficMap)
        GroupBox2.Controls.Add(lblGSXPro)
        GroupBox2.Controls.Add(chkGSXPro)
        GroupBox2.Controls.Add(cmbComPort)
        GroupBox2.Controls.Add(cmbGalbeRiaVersion)
        GroupBox2.Controls.Add(lblAircraftVersion)
        GroupBox2.Controls.Add(chkGalbeRiaStart)
        GroupBox2.Controls.Add(txtSimBriefID)
        GroupBox2.Controls.Add(Label27)
        GroupBox2.Controls.Add(chkOnTop)
        GroupBox2.Controls.Add(Label14)
        GroupBox2.Controls.Add(Label13)
        GroupBox2.Controls.Add(txtSetting_VSpeed_Final)
        GroupBox2.Controls.Add(Label12)
        GroupBox2.Controls.Add(txtSetting_VSpeed_Descent)
        GroupBox2.Controls.Add(Label11)
        GroupBox2.Controls.Add(chkRaasPro)
        GroupBox2.Controls.Add(lblRaasPro)
        GroupBox2.Location = New Point(20, 18)
        GroupBox2.Margin = New Padding(4, 3, 4, 3)
        GroupBox2.Name = "GroupBox2"
        GroupBox2.Padding = New Padding(4, 3, 4, 3)
        GroupBox2.Size = New Size(440, 474)
        GroupBox2.TabIndex = 159
        GroupBox2.TabStop = False
        GroupBox2.Text = "Settings"
        ' 
        ' chkGroundTraffic
        ' 
        chkGroundTraffic.AutoSize = True
        chkGroundTraffic.Location = New Point(252, 225)
        chkGroundTraffic.Name = "chkGroundTraffic"
        chkGroundTraffic.Size = New Size(102, 19)
        chkGroundTraffic.TabIndex = 195
        chkGroundTraffic.Text = "Ground Traffic"
        chkGroundTraffic.UseVisualStyleBackColor = True
        ' 
        ' cmbBATCRenderer
        ' 
        cmbBATCRenderer.DropDownStyle = ComboBoxStyle.DropDownList
        cmbBATCRenderer.FormattingEnabled = True
        cmbBATCRenderer.Location = New Point(330, 250)
        cmbBATCRenderer.Name = "cmbBATCRenderer"
        cmbBATCRenderer.Size = New Size(91, 23)
        cmbBATCRenderer.Sorted = True
        cmbBATCRenderer.TabIndex = 198
        ' 
        ' chkMCPPortReset
        ' 
        chkMCPPortReset.AutoSize = True
        chkMCPPortReset.Location = New Point(14, 167)
        chkMCPPortReset.Margin = New Padding(4, 3, 4, 3)
        chkMCPPortReset.Name = "chkMCPPortReset"
        chkMCPPortReset.Size = New Size(165, 19)
        chkMCPPortReset.TabIndex = 191
        chkMCPPortReset.TabStop = False
        chkMCPPortReset.Text = "CPFlight MCP COM Reset:"
        chkMCPPortReset.UseVisualStyleBackColor = True
        ' 
        ' chkBeyondATCStart
        ' 
        chkBeyondATCStart.AutoSize = True
        chkBeyondATCStart.Location = New Point(252, 250)
        chkBeyondATCStart.Margin = New Padding(4, 3, 4, 3)
        chkBeyondATCStart.Name = "chkBeyondATCStart"
        chkBeyondATCStart.Size = New Size(76, 19)
        chkBeyondATCStart.TabIndex = 197
        chkBeyondATCStart.TabStop = False
        chkBeyondATCStart.Text = "Batc Start"
        chkBeyondATCStart.UseVisualStyleBackColor = True
        ' 
        ' cmbAircraftProvider
        ' 
        cmbAircraftProvider.DropDownStyle = ComboBoxStyle.DropDownList
        cmbAircraftProvider.FormattingEnabled = True
        cmbAircraftProvider.Items.AddRange(New Object() {"GalbeRia", "PMDG", "iniBuilds"})
        cmbAircraftProvider.Location = New Point(144, 96)
        cmbAircraftProvider.Name = "cmbAircraftProvider"
        cmbAircraftProvider.Size = New Size(170, 23)
        cmbAircraftProvider.TabIndex = 182
        ' 
        ' Label38
        ' 
        Label38.AutoSize = True
        Label38.Location = New Point(14, 99)
        Label38.Margin = New Padding(4, 0, 4, 0)
        Label38.Name = "Label38"
        Label38.Size = New Size(96, 15)
        Label38.TabIndex = 207
        Label38.Text = "Aircraft Provider:"
        ' 
        ' GroupBox6
        ' 
        GroupBox6.Controls.Add(Label39)
        GroupBox6.Controls.Add(lblCabinVolumeValue)
        GroupBox6.Controls.Add(trkCabinVolume)
        GroupBox6.Controls.Add(chkPlayCabinAnnouncementsCockpit)
        GroupBox6.Controls.Add(chkCabinAnnouncement)
        GroupBox6.Controls.Add(chkPlayCaptainWelcome)
        GroupBox6.Controls.Add(lblCabinAnnouncement)
        GroupBox6.Location = New Point(13, 294)
        GroupBox6.Name = "GroupBox6"
        GroupBox6.Size = New Size(408, 163)
        GroupBox6.TabIndex = 206
        GroupBox6.TabStop = False
        GroupBox6.Text = "Cabin Announcement"
        ' 
        ' Label39
        ' 
        Label39.AutoSize = True
        Label39.Location = New Point(13, 98)
        Label39.Name = "Label39"
        Label39.Size = New Size(84, 15)
        Label39.TabIndex = 220
        Label39.Text = "Cabin Volume:"
        ' 
        ' lblCabinVolumeValue
        ' 
        lblCabinVolumeValue.AutoSize = True
        lblCabinVolumeValue.Location = New Point(317, 98)
        lblCabinVolumeValue.Name = "lblCabinVolumeValue"
        lblCabinVolumeValue.Size = New Size(51, 15)
        lblCabinVolumeValue.TabIndex = 219
        lblCabinVolumeValue.Text = "Itensity: "
        ' 
        ' trkCabinVolume
        ' 
        trkCabinVolume.BackColor = Color.White
        trkCabinVolume.Enabled = False
        trkCabinVolume.Location = New Point(115, 98)
        trkCabinVolume.Maximum = 100
        trkCabinVolume.Name = "trkCabinVolume"
        trkCabinVolume.Size = New Size(176, 45)
        trkCabinVolume.TabIndex = 218
        trkCabinVolume.TickFrequency = 10
        trkCabinVolume.Value = 20
        ' 
        ' chkPlayCabinAnnouncementsCockpit
        ' 
        chkPlayCabinAnnouncementsCockpit.AutoSize = True
        chkPlayCabinAnnouncementsCockpit.Location = New Point(13, 56)
        chkPlayCabinAnnouncementsCockpit.Margin = New Padding(4, 3, 4, 3)
        chkPlayCabinAnnouncementsCockpit.Name = "chkPlayCabinAnnouncementsCockpit"
        chkPlayCabinAnnouncementsCockpit.Size = New Size(217, 19)
        chkPlayCabinAnnouncementsCockpit.TabIndex = 206
        chkPlayCabinAnnouncementsCockpit.Text = "Play Cabin Announcements Cockpit"
        chkPlayCabinAnnouncementsCockpit.UseVisualStyleBackColor = True
        ' 
        ' chkCabinAnnouncement
        ' 
        chkCabinAnnouncement.AutoSize = True
        chkCabinAnnouncement.Location = New Point(13, 31)
        chkCabinAnnouncement.Margin = New Padding(4, 3, 4, 3)
        chkCabinAnnouncement.Name = "chkCabinAnnouncement"
        chkCabinAnnouncement.Size = New Size(146, 19)
        chkCabinAnnouncement.TabIndex = 201
        chkCabinAnnouncement.Text = "Cabin Announcement:"
        chkCabinAnnouncement.UseVisualStyleBackColor = True
        ' 
        ' chkPlayCaptainWelcome
        ' 
        chkPlayCaptainWelcome.AutoSize = True
        chkPlayCaptainWelcome.Location = New Point(239, 31)
        chkPlayCaptainWelcome.Name = "chkPlayCaptainWelcome"
        chkPlayCaptainWelcome.Size = New Size(126, 19)
        chkPlayCaptainWelcome.TabIndex = 205
        chkPlayCaptainWelcome.Text = "Play Captain Voice:"
        chkPlayCaptainWelcome.UseVisualStyleBackColor = True
        ' 
        ' lblCabinAnnouncement
        ' 
        lblCabinAnnouncement.Location = New Point(161, 31)
        lblCabinAnnouncement.Margin = New Padding(4, 0, 4, 0)
        lblCabinAnnouncement.Name = "lblCabinAnnouncement"
        lblCabinAnnouncement.Size = New Size(28, 19)
        lblCabinAnnouncement.TabIndex = 202
        lblCabinAnnouncement.Text = "OFF"
        lblCabinAnnouncement.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' chkAITrafficMap
        ' 
        chkAITrafficMap.AutoSize = True
        chkAITrafficMap.Location = New Point(147, 225)
        chkAITrafficMap.Name = "chkAITrafficMap"
        chkAITrafficMap.Size = New Size(70, 19)
        chkAITrafficMap.TabIndex = 194
        chkAITrafficMap.Text = "AITraffic"
        chkAITrafficMap.UseVisualStyleBackColor = True
        ' 
        ' lblGSXPro
        ' 
        lblGSXPro.Location = New Point(328, 199)
        lblGSXPro.Margin = New Padding(4, 0, 4, 0)
        lblGSXPro.Name = "lblGSXPro"
        lblGSXPro.Size = New Size(100, 19)
        lblGSXPro.TabIndex = 200
        lblGSXPro.Text = "AddOn installed ?"
        lblGSXPro.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' chkGSXPro
        ' 
        chkGSXPro.AutoSize = True
        chkGSXPro.Location = New Point(252, 200)
        chkGSXPro.Margin = New Padding(4, 3, 4, 3)
        chkGSXPro.Name = "chkGSXPro"
        chkGSXPro.Size = New Size(68, 19)
        chkGSXPro.TabIndex = 192
        chkGSXPro.Text = "GSXPro:"
        chkGSXPro.UseVisualStyleBackColor = True
        ' 
        ' cmbComPort
        ' 
        cmbComPort.DropDownStyle = ComboBoxStyle.DropDownList
        cmbComPort.Enabled = False
        cmbComPort.FormattingEnabled = True
        cmbComPort.Location = New Point(186, 165)
        cmbComPort.Name = "cmbComPort"
        cmbComPort.Size = New Size(128, 23)
        cmbComPort.Sorted = True
        cmbComPort.TabIndex = 191
        ' 
        ' cmbGalbeRiaVersion
        ' 
        cmbGalbeRiaVersion.DropDownStyle = ComboBoxStyle.DropDownList
        cmbGalbeRiaVersion.FormattingEnabled = True
        cmbGalbeRiaVersion.Items.AddRange(New Object() {"GalbeRia737NG", "GalbeRia737Max", "GalbeRiaA320"})
        cmbGalbeRiaVersion.Location = New Point(144, 131)
        cmbGalbeRiaVersion.Name = "cmbGalbeRiaVersion"
        cmbGalbeRiaVersion.Size = New Size(170, 23)
        cmbGalbeRiaVersion.TabIndex = 189
        ' 
        ' lblAircraftVersion
        ' 
        lblAircraftVersion.AutoSize = True
        lblAircraftVersion.Location = New Point(13, 135)
        lblAircraftVersion.Margin = New Padding(4, 0, 4, 0)
        lblAircraftVersion.Name = "lblAircraftVersion"
        lblAircraftVersion.Size = New Size(89, 15)
        lblAircraftVersion.TabIndex = 197
        lblAircraftVersion.Text = "GalbeRia Version:"
        ' 
        ' chkGalbeRiaStart
        ' 
        chkGalbeRiaStart.AutoSize = True
        chkGalbeRiaStart.Location = New Point(330, 135)
        chkGalbeRiaStart.Margin = New Padding(4, 3, 4, 3)
        chkGalbeRiaStart.Name = "chkGalbeRiaStart"
        chkGalbeRiaStart.Size = New Size(91, 19)
        chkGalbeRiaStart.TabIndex = 190
        chkGalbeRiaStart.TabStop = False
        chkGalbeRiaStart.Text = "GalbeRia Start"
        chkGalbeRiaStart.UseVisualStyleBackColor = True
        ' 
        ' txtSimBriefID
        ' 
        txtSimBriefID.Location = New Point(147, 248)
        txtSimBriefID.Name = "txtSimBriefID"
        txtSimBriefID.Size = New Size(66, 23)
        txtSimBriefID.TabIndex = 196
        txtSimBriefID.Text = "0"
        ' 
        ' Label27
        ' 
        Label27.AutoSize = True
        Label27.Location = New Point(14, 253)
        Label27.Margin = New Padding(4, 0, 4, 0)
        Label27.Name = "Label27"
        Label27.Size = New Size(68, 15)
        Label27.TabIndex = 191
        Label27.Text = "SimBrief ID:"
        ' 
        ' chkOnTop
        ' 
        chkOnTop.AutoSize = True
        chkOnTop.Location = New Point(13, 225)
        chkOnTop.Name = "chkOnTop"
        chkOnTop.Size = New Size(105, 19)
        chkOnTop.TabIndex = 193
        chkOnTop.Text = "Always On Top"
        chkOnTop.UseVisualStyleBackColor = True
        ' 
        ' Label14
        ' 
        Label14.AutoSize = True
        Label14.Location = New Point(242, 67)
        Label14.Margin = New Padding(4, 0, 4, 0)
        Label14.Name = "Label14"
        Label14.Size = New Size(90, 15)
        Label14.TabIndex = 183
        Label14.Text = "Feet per Minute"
        ' 
        ' Label13
        ' 
        Label13.AutoSize = True
        Label13.Location = New Point(242, 32)
        Label13.Margin = New Padding(4, 0, 4, 0)
        Label13.Name = "Label13"
        Label13.Size = New Size(90, 15)
        Label13.TabIndex = 182
        Label13.Text = "Feet per Minute"
        ' 
        ' txtSetting_VSpeed_Final
        ' 
        txtSetting_VSpeed_Final.Location = New Point(147, 64)
        txtSetting_VSpeed_Final.Name = "txtSetting_VSpeed_Final"
        txtSetting_VSpeed_Final.Size = New Size(66, 23)
        txtSetting_VSpeed_Final.TabIndex = 181
        txtSetting_VSpeed_Final.Text = "-700"
        ' 
        ' Label12
        ' 
        Label12.AutoSize = True
        Label12.Location = New Point(13, 67)
        Label12.Margin = New Padding(4, 0, 4, 0)
        Label12.Name = "Label12"
        Label12.Size = New Size(111, 15)
        Label12.TabIndex = 180
        Label12.Text = "Vertical Speed Final:"
        ' 
        ' txtSetting_VSpeed_Descent
        ' 
        txtSetting_VSpeed_Descent.Location = New Point(147, 29)
        txtSetting_VSpeed_Descent.Name = "txtSetting_VSpeed_Descent"
        txtSetting_VSpeed_Descent.Size = New Size(66, 23)
        txtSetting_VSpeed_Descent.TabIndex = 179
        txtSetting_VSpeed_Descent.Text = "-1400"
        ' 
        ' Label11
        ' 
        Label11.AutoSize = True
        Label11.Location = New Point(12, 32)
        Label11.Margin = New Padding(4, 0, 4, 0)
        Label11.Name = "Label11"
        Label11.Size = New Size(128, 15)
        Label11.TabIndex = 178
        Label11.Text = "Vertical Speed Descent:"
        ' 
        ' chkRaasPro
        ' 
        chkRaasPro.AutoSize = True
        chkRaasPro.Location = New Point(13, 200)
        chkRaasPro.Margin = New Padding(4, 3, 4, 3)
        chkRaasPro.Name = "chkRaasPro"
        chkRaasPro.Size = New Size(115, 19)
        chkRaasPro.TabIndex = 191
        chkRaasPro.Text = "RAASPro Master:"
        chkRaasPro.UseVisualStyleBackColor = True
        ' 
        ' lblRaasPro
        ' 
        lblRaasPro.Location = New Point(144, 199)
        lblRaasPro.Margin = New Padding(4, 0, 4, 0)
        lblRaasPro.Name = "lblRaasPro"
        lblRaasPro.Size = New Size(100, 19)
        lblRaasPro.TabIndex = 175
        lblRaasPro.Text = "AddOn installed ?"
        lblRaasPro.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' cmdSaveSettings_Settings
        ' 
        cmdSaveSettings_Settings.Font = New Font("Tahoma", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        cmdSaveSettings_Settings.Location = New Point(375, 509)
        cmdSaveSettings_Settings.Margin = New Padding(4, 3, 4, 3)
        cmdSaveSettings_Settings.Name = "cmdSaveSettings_Settings"
        cmdSaveSettings_Settings.Size = New Size(85, 28)
        cmdSaveSettings_Settings.TabIndex = 196
        cmdSaveSettings_Settings.Text = "&Save"
        cmdSaveSettings_Settings.UseVisualStyleBackColor = True
        ' 
        ' TabPage2
        ' 
        TabPage2.Controls.Add(cmdLogClear)
        TabPage2.Controls.Add(GroupBox1)
        TabPage2.Location = New Point(4, 24)
        TabPage2.Name = "TabPage2"
        TabPage2.Size = New Size(481, 555)
        TabPage2.TabIndex = 4
        TabPage2.Text = "Log"
        TabPage2.UseVisualStyleBackColor = True
        ' 
        ' cmdLogClear
        ' 
        cmdLogClear.Font = New Font("Tahoma", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        cmdLogClear.Location = New Point(375, 509)
        cmdLogClear.Margin = New Padding(4, 3, 4, 3)
        cmdLogClear.Name = "cmdLogClear"
        cmdLogClear.Size = New Size(85, 29)
        cmdLogClear.TabIndex = 176
        cmdLogClear.Text = "Clear"
        cmdLogClear.UseVisualStyleBackColor = True
        ' 
        ' GroupBox1
        ' 
        GroupBox1.Controls.Add(txtLogEntrys)
        GroupBox1.Location = New Point(20, 18)
        GroupBox1.Margin = New Padding(4, 3, 4, 3)
        GroupBox1.Name = "GroupBox1"
        GroupBox1.Padding = New Padding(4, 3, 4, 3)
        GroupBox1.Size = New Size(440, 474)
        GroupBox1.TabIndex = 160
        GroupBox1.TabStop = False
        GroupBox1.Text = "Log Entrys"
        ' 
        ' txtLogEntrys
        ' 
        txtLogEntrys.BackColor = Color.White
        txtLogEntrys.Location = New Point(16, 29)
        txtLogEntrys.Multiline = True
        txtLogEntrys.Name = "txtLogEntrys"
        txtLogEntrys.ReadOnly = True
        txtLogEntrys.ScrollBars = ScrollBars.Vertical
        txtLogEntrys.Size = New Size(409, 426)
        txtLogEntrys.TabIndex = 180
        ' 
        ' StatusStrip
        ' 
        StatusStrip.Items.AddRange(New ToolStripItem() {ToolStripStatusLabel, tspCabinProgressBar, ToolStripFrameGenLabel, ToolStripFPSLabel})
        StatusStrip.Location = New Point(0, 628)
        StatusStrip.Name = "StatusStrip"
        StatusStrip.Padding = New Padding(1, 0, 16, 0)
        StatusStrip.Size = New Size(516, 22)
        StatusStrip.TabIndex = 159
        StatusStrip.Text = "StatusStrip"
        ' 
        ' ToolStripStatusLabel
        ' 
        ToolStripStatusLabel.BackColor = SystemColors.Control
        ToolStripStatusLabel.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        ToolStripStatusLabel.Name = "ToolStripStatusLabel"
        ToolStripStatusLabel.Size = New Size(372, 17)
        ToolStripStatusLabel.Spring = True
        ToolStripStatusLabel.Text = "Ready..."
        ToolStripStatusLabel.TextAlign = ContentAlignment.MiddleLeft
        ' 
        ' tspCabinProgressBar
        ' 
        tspCabinProgressBar.Maximum = 8
        tspCabinProgressBar.Name = "tspCabinProgressBar"
        tspCabinProgressBar.Size = New Size(100, 16)
        tspCabinProgressBar.Visible = False
        ' 
        ' ToolStripFrameGenLabel
        ' 
        ToolStripFrameGenLabel.BackColor = SystemColors.Control
        ToolStripFrameGenLabel.Name = "ToolStripFrameGenLabel"
        ToolStripFrameGenLabel.Size = New Size(101, 17)
        ToolStripFrameGenLabel.Text = "Frame Generation"
        ' 
        ' ToolStripFPSLabel
        ' 
        ToolStripFPSLabel.AutoSize = False
        ToolStripFPSLabel.BackColor = SystemColors.Control
        ToolStripFPSLabel.Name = "ToolStripFPSLabel"
        ToolStripFPSLabel.Size = New Size(26, 17)
        ToolStripFPSLabel.Text = "0"
        ToolStripFPSLabel.TextAlign = ContentAlignment.MiddleRight
        ' 
        ' Label17
        ' 
        Label17.AutoSize = True
        Label17.Font = New Font("Microsoft Sans Serif", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label17.Location = New Point(322, 87)
        Label17.Name = "Label17"
        Label17.Size = New Size(33, 13)
        Label17.TabIndex = 190
        Label17.Text = "N / A"
        ' 
        ' ToolTip
        ' 
        ToolTip.ToolTipIcon = ToolTipIcon.Info
        ToolTip.ToolTipTitle = "Settings"
        ' 
        ' MenuStrip
        ' 
        MenuStrip.Items.AddRange(New ToolStripItem() {FileToolStripMenuItem, AboutToolStripMenuItem})
        MenuStrip.Location = New Point(0, 0)
        MenuStrip.Name = "MenuStrip"
        MenuStrip.Padding = New Padding(7, 2, 0, 2)
        MenuStrip.Size = New Size(516, 24)
        MenuStrip.TabIndex = 160
        MenuStrip.Text = "MenuStrip1"
        ' 
        ' FileToolStripMenuItem
        ' 
        FileToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {ExitToolStripMenuItem})
        FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        FileToolStripMenuItem.Size = New Size(37, 20)
        FileToolStripMenuItem.Text = "&File"
        ' 
        ' ExitToolStripMenuItem
        ' 
        ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        ExitToolStripMenuItem.Size = New Size(92, 22)
        ExitToolStripMenuItem.Text = "&Exit"
        ' 
        ' AboutToolStripMenuItem
        ' 
        AboutToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {TermsOfUseToolStripMenuItem, LicensesToolStripMenuItem, RequirementsToolStripMenuItem, ProgramUpdatesToolStripMenuItem, ContactSupportToolStripMenuItem, AboutTelreVexToolStripMenuItem})
        AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        AboutToolStripMenuItem.Size = New Size(44, 20)
        AboutToolStripMenuItem.Text = "&Help"
        ' 
        ' TermsOfUseToolStripMenuItem
        ' 
        TermsOfUseToolStripMenuItem.Name = "TermsOfUseToolStripMenuItem"
        TermsOfUseToolStripMenuItem.Size = New Size(188, 22)
        TermsOfUseToolStripMenuItem.Text = "Terms of Use"
        ' 
        ' LicensesToolStripMenuItem
        ' 
        LicensesToolStripMenuItem.Name = "LicensesToolStripMenuItem"
        LicensesToolStripMenuItem.Size = New Size(188, 22)
        LicensesToolStripMenuItem.Text = "Licenses"
        ' 
        ' RequirementsToolStripMenuItem
        ' 
        RequirementsToolStripMenuItem.Name = "RequirementsToolStripMenuItem"
        RequirementsToolStripMenuItem.Size = New Size(188, 22)
        RequirementsToolStripMenuItem.Text = "System Requirements"
        ' 
        ' ProgramUpdatesToolStripMenuItem
        ' 
        ProgramUpdatesToolStripMenuItem.Name = "ProgramUpdatesToolStripMenuItem"
        ProgramUpdatesToolStripMenuItem.Size = New Size(188, 22)
        ProgramUpdatesToolStripMenuItem.Text = "Program &Updates"
        ProgramUpdatesToolStripMenuItem.ToolTipText = "View the latest TelreVex updates and improvements."
        ' 
        ' ContactSupportToolStripMenuItem
        ' 
        ContactSupportToolStripMenuItem.Name = "ContactSupportToolStripMenuItem"
        ContactSupportToolStripMenuItem.Size = New Size(188, 22)
        ContactSupportToolStripMenuItem.Text = "Contact &Support"
        ContactSupportToolStripMenuItem.ToolTipText = "Contact TelreVex technical support by email."
        ' 
        ' AboutTelreVexToolStripMenuItem
        ' 
        AboutTelreVexToolStripMenuItem.Name = "AboutTelreVexToolStripMenuItem"
        AboutTelreVexToolStripMenuItem.Size = New Size(188, 22)
        AboutTelreVexToolStripMenuItem.Text = "About TelreVex"
        ' 
        ' frmMain
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.White
        ClientSize = New Size(516, 650)
        Controls.Add(StatusStrip)
        Controls.Add(MenuStrip)
        Controls.Add(TabControl)
        FormBorderStyle = FormBorderStyle.FixedSingle
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        MainMenuStrip = MenuStrip
        Margin = New Padding(4, 3, 4, 3)
        MaximizeBox = False
        Name = "frmMain"
        StartPosition = FormStartPosition.CenterScreen
        Text = "TelreVex BETA"
        FlightInfoBox.ResumeLayout(False)
        FlightInfoBox.PerformLayout()
        TabControl.ResumeLayout(False)
        TabPage1.ResumeLayout(False)
        SimConnectBehaveBox.ResumeLayout(False)
        SimConnectBehaveBox.PerformLayout()
        SimConnectStatusBox.ResumeLayout(False)
        SimConnectStatusBox.PerformLayout()
        TabPage5.ResumeLayout(False)
        GroupBox4.ResumeLayout(False)
        GroupBox4.PerformLayout()
        GroupBox3.ResumeLayout(False)
        GroupBox3.PerformLayout()
        TabPage3.ResumeLayout(False)
        TabPage3.PerformLayout()
        Checkphrase_Infobox.ResumeLayout(False)
        Checklist_Infobox.ResumeLayout(False)
        Checklist_Infobox.PerformLayout()
        TabPage6.ResumeLayout(False)
        TabPage6.PerformLayout()
        CType(trkVibrationShaker, ComponentModel.ISupportInitialize).EndInit()
        CType(trkVibrationHertz, ComponentModel.ISupportInitialize).EndInit()
        CType(trkVibrationCamera, ComponentModel.ISupportInitialize).EndInit()
        CType(trkVibrationVolume, ComponentModel.ISupportInitialize).EndInit()
        TabPage4.ResumeLayout(False)
        GroupBox2.ResumeLayout(False)
        GroupBox2.PerformLayout()
        GroupBox6.ResumeLayout(False)
        GroupBox6.PerformLayout()
        CType(trkCabinVolume, ComponentModel.ISupportInitialize).EndInit()
        TabPage2.ResumeLayout(False)
        GroupBox1.ResumeLayout(False)
        GroupBox1.PerformLayout()
        StatusStrip.ResumeLayout(False)
        StatusStrip.PerformLayout()
        MenuStrip.ResumeLayout(False)
        MenuStrip.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class
