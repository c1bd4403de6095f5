' Declares the state of the main Windows Forms window: designer-created controls held in
' WithEvents fields, a Win32 import for DWM window attributes, Win32 and simulator message
' constants, and private fields for the simulator connection, flight-phase flags, vibration and
' shaker audio, cabin announcements, airport taxi data and cached display strings. The only
' executable parts are the field initializers (the New expressions, the shared client reference
' and the two -1 values), which run in the order written when a frmMain is constructed. MainForm,
' UISyncContext and the configuration are Shared, so one copy exists per process rather than per
' window.
Imports System.IO
Imports Microsoft.Extensions.Configuration
Imports NAudio.Wave
Imports Microsoft.FlightSimulator.SimConnect
Imports System.ComponentModel
Imports System.Threading
Imports Newtonsoft.Json.Linq

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Friend WithEvents lets any method declared with a Handles clause on these controls be wired
    ''' automatically, and assigning a different control to a field detaches those handlers from the
    ''' old one and attaches them to the new one.
    ''' </summary>
    Friend WithEvents cmdXMLLoad As System.Windows.Forms.Button
    Friend WithEvents chkPlayResponse As System.Windows.Forms.CheckBox
    Friend WithEvents txtInputNr As System.Windows.Forms.TextBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents txtCaptainWelcome As System.Windows.Forms.TextBox
    Friend WithEvents chkOnTop As System.Windows.Forms.CheckBox
    Friend WithEvents txtCoPilotName As System.Windows.Forms.TextBox
    Friend WithEvents txtPilotName As System.Windows.Forms.TextBox
    Friend WithEvents cmdSaveSettings_FlightPlan As System.Windows.Forms.Button
    Friend WithEvents radOneVoices As System.Windows.Forms.RadioButton
    Friend WithEvents cmbCabinSource As System.Windows.Forms.ComboBox
    Friend WithEvents TabPage6 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdSaveSettings_Vibration As System.Windows.Forms.Button
    Friend WithEvents txtSimBriefID As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Status strip labels for frame rate and frame generation sit next to fstrLastFpsText and
    ''' fstrLastFrameGenText further down, which can hold the last text written to them.
    ''' </summary>
    Friend WithEvents ToolStripFPSLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripFrameGenLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents cmdRoute As System.Windows.Forms.Button
    Friend WithEvents cmdMap As System.Windows.Forms.Button
    Friend WithEvents cmbGalbeRiaVersion As System.Windows.Forms.ComboBox
    Friend WithEvents chkGalbeRiaStart As System.Windows.Forms.CheckBox
    Friend WithEvents cmbComPort As System.Windows.Forms.ComboBox
    Friend WithEvents chkGSXPro As System.Windows.Forms.CheckBox
    Friend WithEvents cmdNewFlight As System.Windows.Forms.Button
    Friend WithEvents chkVibrationBassShaker As System.Windows.Forms.CheckBox
    Friend WithEvents chkVibration As System.Windows.Forms.CheckBox
    Friend WithEvents chkVibrationFlaps As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' TrackBar values are integers between the control's Minimum and Maximum, so any fractional
    ''' setting such as fdblVibrationCamera has to be scaled from or to this integer range.
    ''' </summary>
    Friend WithEvents trkVibrationCamera As System.Windows.Forms.TrackBar
    Friend WithEvents trkVibrationVolume As System.Windows.Forms.TrackBar
    Friend WithEvents lblVibrationVolume As System.Windows.Forms.Label
    Friend WithEvents lblVibrationCamera As System.Windows.Forms.Label
    Friend WithEvents lblVibrationHertz As System.Windows.Forms.Label
    Friend WithEvents trkVibrationHertz As System.Windows.Forms.TrackBar
    Friend WithEvents cmbSoundCard_Vibration As System.Windows.Forms.ComboBox
    Friend WithEvents Label36 As System.Windows.Forms.Label
    Friend WithEvents chkCabinAnnouncement As System.Windows.Forms.CheckBox
    Friend WithEvents chkAITrafficMap As System.Windows.Forms.CheckBox
    Friend WithEvents cmdTestBassShaker As System.Windows.Forms.Button
    Friend WithEvents lblVibrationShaker As System.Windows.Forms.Label
    Friend WithEvents trkVibrationShaker As System.Windows.Forms.TrackBar
    Friend WithEvents cmdShakerWavTest As System.Windows.Forms.Button
    Friend WithEvents radKiVoices As System.Windows.Forms.RadioButton
    Friend WithEvents cmbCaptainKIVoice As System.Windows.Forms.ComboBox
    Friend WithEvents chkVibrationTaxiBumps As System.Windows.Forms.CheckBox
    Friend WithEvents cmdTestKIVoice As System.Windows.Forms.Button
    Friend WithEvents TermsOfUseToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LicensesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutTelreVexToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' A ToolStripProgressBar clamps its Value to Minimum..Maximum and throws
    ''' ArgumentOutOfRangeException when the value is set outside that range.
    ''' </summary>
    Friend WithEvents tspCabinProgressBar As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents cmbCabinKIVoice As System.Windows.Forms.ComboBox
    Friend WithEvents cmdCreateVoices As System.Windows.Forms.Button
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents chkPlayCaptainWelcome As System.Windows.Forms.CheckBox
    Friend WithEvents chkPlayCabinAnnouncementsCockpit As System.Windows.Forms.CheckBox
    Friend WithEvents Label39 As System.Windows.Forms.Label
    Friend WithEvents lblCabinVolumeValue As System.Windows.Forms.Label
    Friend WithEvents trkCabinVolume As System.Windows.Forms.TrackBar
    Friend WithEvents cmbAircraftProvider As System.Windows.Forms.ComboBox
    Friend WithEvents chkBeyondATCStart As System.Windows.Forms.CheckBox
    Friend WithEvents RequirementsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents chkMCPPortReset As System.Windows.Forms.CheckBox
    Friend WithEvents cmbBATCRenderer As System.Windows.Forms.ComboBox
    Friend WithEvents ProgramUpdatesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ContactSupportToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmdChecklistWavGenerator As System.Windows.Forms.Button
    Friend WithEvents chkGroundTraffic As System.Windows.Forms.CheckBox

    '******************************************************************************************
    ' variables and constants - frmMain
    '******************************************************************************************

    Private Declare Function DwmSetWindowAttribute Lib "dwmapi.dll" (ByVal hwnd As IntPtr, ByVal dwAttribute As Integer, ByRef pvAttribute As Integer, ByVal cbAttribute As Integer) As Integer

    ''' <summary>
    ''' Shared, so every frmMain instance reads the same IConfiguration; it stays Nothing until
    ''' something assigns it.
    ''' </summary>
    Private Shared _Config As IConfiguration
    Private Const IS_BETA As Boolean = True 'true for beta versions
    ''' <summary>
    ''' Date fields start at DateTime.MinValue, so an elapsed time measured against Now before the
    ''' first assignment comes out very large.
    ''' </summary>
    Private fdatLastUpdate As Date
    Public fstrCabinPilotName As String 'frmMain textbox Pilotname.text
    Public fstrCabinCoPilotName As String 'frmMain textbox CoPilotname.text
    ''' <summary>
    ''' Public vibration settings readable from outside the form; Integer, Boolean and Double fields
    ''' start at 0, False and 0.0 until loaded.
    ''' </summary>
    Public fintVibrationSoundCardID As Integer
    Public fbolVibration As Boolean
    Public fbolVibrationBassShaker As Boolean
    Public fbolVibrationFlaps As Boolean
    Public fbolVibrationTaxiBumps As Boolean
    Public fbolVibrationTouchdown As Boolean
    Public fdblVibrationVolume As Double
    Public fdblVibrationCamera As Double
    Public fsngShakerFrequency As Single

    ''' <summary>
    ''' 1026 is WM_USER (0x0400, which is 1024) plus 2, a window message number inside the range
    ''' Windows leaves to applications; the managed SimConnect constructor takes such a number and
    ''' posts it to the given window when data is waiting.
    ''' </summary>
    Private Const WM_USER_SIMCONNECT As Integer = 1026
    ''' <summary>
    ''' &amp;H1989 is 6537 decimal, also inside the 0x0400 to 0x7FFF application message range, so
    ''' it cannot collide with system-defined messages.
    ''' </summary>
    Private Const WM_PILOTSDECK_SIMCONNECT As UInt32 = &H1989
    Private Const CAMERA_COCKPIT_ENUM As Integer = 2
    Private Const CAMERA_EXTERNAL_BIT As Integer = 4
    ''' <summary>
    ''' 5000 ms is five seconds; this constant is Long, matching the Long start-time field
    ''' flngAiTrafficRequestStarted.
    ''' </summary>
    Private Const AI_TRAFFIC_REQUEST_TIMEOUT_MS As Long = 5000
    ''' <summary>
    ''' Same five-second span as the AI timeout, but typed Integer next to the Long
    ''' flngGroundVehicleRequestStarted, so a comparison between them widens the Integer to Long.
    ''' </summary>
    Private Const GROUND_VEHICLE_REQUEST_TIMEOUT_MS As Integer = 5000
    Private Const TERMS_VERSION As String = "2026-08-29"

    ''' <summary>
    ''' A Shared reference holds one form for the whole process and keeps that form reachable for as
    ''' long as the field refers to it.
    ''' </summary>
    Public Shared MainForm As frmMain
    ''' <summary>
    ''' A captured SynchronizationContext lets code on another thread queue work with Post, or run
    ''' it and wait with Send, on the thread the context belongs to.
    ''' </summary>
    Public Shared UISyncContext As SynchronizationContext

    ''' <summary>
    ''' Holding the current and the previous DoorState side by side allows a change to be seen by
    ''' comparing the two values.
    ''' </summary>
    Private CurrentDoorState As DoorState
    Private PreviousDoorState As DoorState

    Private PilotEngine As PilotPAEngine

    Private fintFrameGenMultiplier As Integer

    Private fstrCFGPath As String

    Private fstrFrameGeneration As String

    Private fdatLastFpsUpdate As DateTime

    Private fstrLastFpsText As String

    Private fstrLastFrameGenText As String

    Private watcher As FileSystemWatcher

    Private GSX_GUI_DATA_AREA_ID As Integer

    ''' <summary>
    ''' Public Const values are copied into any referencing assembly at compile time, so changing
    ''' this string needs those callers rebuilt too.
    ''' </summary>
    Public Const CLIENT_NAME As String = "GSX_iPad_Bridge"

    Private fstrAssignedRunway As String

    ''' <summary>
    ''' Like other DateTime fields, this starts at DateTime.MinValue, so the first interval measured
    ''' from it is very large.
    ''' </summary>
    Private fdatLastTrafficRequest As DateTime

    Private fintAiRecorderRunning As Integer

    ''' <summary>
    ''' Integer fields named Pending and Running can be flipped atomically with Interlocked methods,
    ''' which work on Integer but not on Boolean.
    ''' </summary>
    Private fintAITrafficMax As Integer
    Private fintAiTrafficRequestPending As Integer
    Private flngAiTrafficRequestStarted As Long
    ''' <summary>
    ''' HashSet.Add returns False for an ID already present, so each AI aircraft ID is stored once;
    ''' ReadOnly fixes only the reference, and the set's contents can still change or be cleared.
    ''' </summary>
    Private ReadOnly fobjLoggedAiAircraft As New HashSet(Of UInteger)

    Private fintGroundVehicleRequestPending As Integer
    Private flngGroundVehicleRequestStarted As Long
    ''' <summary>
    ''' Same pattern as the AI set: one entry per ground vehicle ID, duplicates ignored by Add.
    ''' </summary>
    Private ReadOnly fobjLoggedGroundVehicles As New HashSet(Of UInteger)

    '******************************************************************************************
    ' Trial
    '******************************************************************************************

    Private fbolTrialExpired As Boolean
    Private fbolTrialShutdownCompleted As Boolean
    Private fbolTrialShutdownRunning As Boolean
    ''' <summary>
    ''' Five minutes, expressed in minutes rather than milliseconds, unlike the request timeouts
    ''' above.
    ''' </summary>
    Private Const TRIAL_NETWORK_GRACE_MINUTES As Integer = 5

    '******************************************************************************************
    ' EFIS
    '******************************************************************************************

    Private fobjEfisTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' A Windows.Forms.Timer raises Tick on the UI thread, so a Boolean reading flag like this one
    ''' is only changed from that one thread if Tick is its only writer.
    ''' </summary>
    Private fbolEfisReading As Boolean
    Private fintLastEfisRange As Integer

    Private fbolTaxiFacilityRegistered As Boolean

    Private fobjMSFSFacilityTaxiGraph As MSFSFacilityTaxiGraph

    ''' <summary>
    ''' Each ReadOnly dictionary is keyed by an Integer, and the indexer throws KeyNotFoundException
    ''' for an absent key, whereas TryGetValue does not.
    ''' </summary>
    Private ReadOnly fobjFacilityTaxiPoints As New Dictionary(Of Integer, TaxiPointFacilityData)

    Private ReadOnly fobjFacilityTaxiNames As New Dictionary(Of Integer, TaxiNameFacilityData)

    Private ReadOnly fobjFacilityTaxiPaths As New Dictionary(Of Integer, TaxiPathFacilityData)

    Private ReadOnly fobjFacilityTaxiParking As New Dictionary(Of Integer, TaxiParkingFacilityData)

    Private ReadOnly fobjFacilityRunways As New Dictionary(Of Integer, RunwayFacilityData)

    Private fstrFacilityICAO As String

    ''' <summary>
    ''' Latitude and longitude kept as Double in degrees give sub-metre resolution, which Single
    ''' would lose at larger coordinate values.
    ''' </summary>
    Private fdblAirportRefLatitude As Double
    Private fdblAirportRefLongitude As Double
    Private fbolFacilityPositionTestDone As Boolean

    Private fdblAircraftFacilityX As Double
    Private fdblAircraftFacilityZ As Double
    ''' <summary>
    ''' Flag that says whether fdblAircraftFacilityX and fdblAircraftFacilityZ hold a real value;
    ''' both Doubles default to 0.0, so without the flag zero cannot be told apart from unset.
    ''' </summary>
    Private fbolAircraftFacilityPositionValid As Boolean

    ''' <summary>
    ''' Three separate completion flags let taxi data, runway data and the reference point finish in
    ''' any order, with readiness being all three True.
    ''' </summary>
    Private fbolFacilityTaxiComplete As Boolean
    Private fbolFacilityRunwaysComplete As Boolean
    Private fbolFacilityReferenceComplete As Boolean

    Private fobjPendingTaxiClearance As TaxiClearanceInfo

    Private fbolPMDGRegistered As Boolean

    ''' <summary>
    ''' These two start at 0, the Integer default.
    ''' </summary>
    Private fintLastPMDGBelts As Integer
    Private fintLastPMDGSmoking As Integer
    ''' <summary>
    ''' Starting at -1 instead of the default 0 means a first reading of 0 still compares unequal to
    ''' the stored value.
    ''' </summary>
    Private fintIniBuildsSeatbelt As Integer = -1
    Private fintIniBuildsSmoking As Integer = -1

    ''' <summary>
    ''' Standard Win32 virtual-key codes: &amp;H10 is Shift and &amp;H43 is the C key, which equals
    ''' the ASCII code of "C" (67).
    ''' </summary>
    Private Const VK_SHIFT As UShort = &H10
    Private Const VK_C As UShort = &H43
    ''' <summary>
    ''' Win32 SendInput values: dwFlags 2 marks a key release, and INPUT type 1 selects the keyboard
    ''' member of the INPUT union.
    ''' </summary>
    Private Const KEYEVENTF_KEYUP As UInteger = 2
    Private Const INPUT_KEYBOARD As Integer = 1

    ''' <summary>
    ''' Cancel signals every token taken from this source; a source cannot be reset once cancelled,
    ''' so a new CancellationTokenSource is needed to start again.
    ''' </summary>
    Private fctsDiagnosticHeartbeat As CancellationTokenSource
    Private fdatLastUiHeartbeat As DateTime

    '*****************************************************
    '  BackgroundWorker for SoundManagement
    '*****************************************************

    Private fobjAircraftProvider As IAircraftProvider
    Private fdatLastAircraftProviderLog As Date

    Private fbolPrepareTakeoffPlayed As Boolean
    Private fbolPrepareTakeoffPlaying As Boolean

    ''' <summary>
    ''' Created together with the form, so _flightLogic is never Nothing unless it is reassigned.
    ''' </summary>
    Private _flightLogic As New FlightLogicProcessor
    Private fbolFlightLogicRunning As Boolean

    Private fbolWelcomeCondition As Boolean
    Private fbolSafetyCondition As Boolean
    Private fbolCrewClimbCondition As Boolean
    Private fbolClimbCondition As Boolean
    Private fbolCruiseCondition As Boolean
    Private fbolDescentCondition As Boolean
    Private fbolFinalCondition As Boolean
    Private fbolTaxiLandingCondition As Boolean
    Private fbolDoorsOpenCondition As Boolean

    '********************************************************************************
    '  BeyondATC
    '********************************************************************************

    Private TurbulenceDetector As New TurbulenceDetector

    ''' <summary>
    ''' Created with the form, like TurbulenceDetector above, while fobjBATCStartTask stays Nothing
    ''' until a Task is assigned.
    ''' </summary>
    Private BeyondATC As New BeyondATCService
    Private fbolBATCStart As Boolean
    Private fobjBATCStartTask As Task
    Private fstrBATCRenderer As String

    Private fbolDepartureMapLoaded As Boolean
    Private fbolArrivalMapLoaded As Boolean

    'webpage variables
    Private myWebServer As WebServer

    '********************************************************************************************
    '   SimBrief Client for the FlightPlan data.
    '********************************************************************************************

    Private SimBriefFlightPlan As SimBriefClient.SimBriefFlightPlan

    ' Vibration events

    Private vibManager As VibrationManager
    ''' <summary>
    ''' An Object carrying no data, suitable only as a SyncLock target; ReadOnly keeps the reference
    ''' fixed, so every SyncLock on it contends for the same monitor.
    ''' </summary>
    Private ReadOnly fobjTelemetryLock As New Object
    Private fintMintUserObjectID As UInteger
    Private fintTelemetryBusy As Integer
    Private frndTelemetryRand As Random
    Private myAudioProvider As VibrationWaveProvider
    ''' <summary>
    ''' NAudio's WaveOutEvent pulls samples from its wave provider on its own background thread, so
    ''' that provider's Read runs off the UI thread.
    ''' </summary>
    Private myAudioOutput As WaveOutEvent
    Private fbolTrackIRConnected As Boolean
    Private mTrackIRData As TrackIRBridge.TRACKIRDATA
    Private fobjLatestTelemetry As GroundTelemetry
    Private fbolTelemetryAvailable As Boolean
    Private fbolBassTestRunning As Boolean

    ' Bass shaker

    Private fdblShakerIntensity As Double

    ''' <summary>
    ''' An AudioFileReader feeding a WaveOutEvent is the usual NAudio pair for playing a file; both
    ''' implement IDisposable and hold a file handle and an audio device until disposed.
    ''' </summary>
    Private fobjShakerTestReader As AudioFileReader
    Private fobjShakerTestOutput As WaveOutEvent
    Private fbolShakerTestRunning As Boolean
    Private fbolTouchdownStateInitialized As Boolean

    Private mySupertonicTts As SupertonicTtsManager
    ''' <summary>
    ''' Created with the form, unlike mySupertonicTts, which stays Nothing until assigned.
    ''' </summary>
    Private myCabinManager As New CabinManager


    Private AirportMap As AirportMapLoader


    Private flngLastSimPacketTick As Long

    ''' <summary>
    ''' A Task(Of Boolean) keeps its result after completion, so awaiting it a second time returns
    ''' the same value without running the work again.
    ''' </summary>
    Private fobjCabinGenerationTask As Task(Of Boolean)

    Private fbolPlayCabinAnnouncementsCockpit As Boolean
    ''' <summary>
    ''' Single volume levels; NAudio volume properties such as WaveOutEvent.Volume take a Single
    ''' between 0.0 and 1.0.
    ''' </summary>
    Private fsngCabinCockpitVolume As Single

    Private fsngCabinBackgroundVolume As Single

    ' Voices

    Private voicesList As IReadOnlyList(Of Windows.Media.SpeechSynthesis.VoiceInformation)

    '******************************************************************************************
    ' Pushback
    '******************************************************************************************

    Private pushBackDataStruct As PushbackData

    '******************************************************************************************
    ' GalbeRia737
    '******************************************************************************************

    Private myGalbeRiaInstance As GalbeRia737
    ''' <summary>
    ''' Field initializers run in the order written, so wcfClient is created before efisClient is
    ''' set, and both fields then refer to the same GalbeRiaSdkClient instance rather than to two
    ''' clients.
    ''' </summary>
    Private ReadOnly wcfClient As New GalbeRiaSdkClient()
    Private ReadOnly efisClient As GalbeRiaSdkClient = wcfClient

    Private fstrGalbeRiaVersion As String 'GalbeRia installation path from Windws Registry

    Private fbolGalbeRiaStart As Boolean ' start GalbeRia at program startup

    Private fbolGalbeRiaPortReset As Boolean ' check MCP connection in GalbeRia

    Private fstrMCPComPort As String 'ComPort for MCP737 Bodgelabs

    '******************************************************************************************
    ' Checklist
    '******************************************************************************************

    Private myChecklist As Checklist

    '******************************************************************************************
    ' Turbulence and voices
    '******************************************************************************************

    Private fenuCurrentTurbulenceLevel As modFunction.TurbulenceLevel
    ''' <summary>
    ''' Keeping the last turbulence level and the last on-ground state beside the current level
    ''' allows a change in either to be detected.
    ''' </summary>
    Private fenuLastTurbulenceLevel As modFunction.TurbulenceLevel
    Private fbolLastTurbulenceOnGround As Boolean
    Private fintCaptainSpeakerID As Integer
    Private fstrMsfsVersion As String

    '******************************************************************************************
    ' Simconnect
    '******************************************************************************************

    Public my_SimConnect As SimConnect
    ''' <summary>
    ''' The SimConnect object type used when requesting data by type, for example the user aircraft
    ''' or all aircraft.
    ''' </summary>
    Private m_eSimObjectType As SIMCONNECT_SIMOBJECT_TYPE
    Private fbolConnectionOpen As Boolean

    ''' <summary>
    ''' A TaskCompletionSource completes only once: a second SetResult throws
    ''' InvalidOperationException, while TrySetResult returns False instead.
    ''' </summary>
    Private TcsConnect As TaskCompletionSource(Of Boolean)

    ''' <summary>
    ''' An Action(Of String, Color) callback taking a message and a colour; invoking it while it is
    ''' Nothing throws NullReferenceException, whereas the ?.Invoke form skips the call.
    ''' </summary>
    Private StatusCallback As Action(Of String, System.Drawing.Color)

    'Threading
    Private ReadOnly fobjLastRequestTicks As New Dictionary(Of DATA_REQUESTS, Long)

    'Physical Input Simconnect Constants
    Private Const LVAR_NAME_RAASPRO As String = "L:FS2Crew_RAASPro_Master_Switch"

    '********************************************************************************************
    '   Ground movement variables
    '********************************************************************************************

    Private Flow As New GroundFlow
    ''' <summary>
    ''' Flow is created with the form, while Taxi stays Nothing until a TaxiRoute is assigned.
    ''' </summary>
    Private Taxi As TaxiRoute

    '********************************************************************************************
    '   Declarations
    '********************************************************************************************

    Private fdblLastAirborneVerticalSpeed As Double
    Private fbolSettingsReload As Boolean
    Private fdatLastChecklistUpdate As DateTime
    Private fintLastChecklistIndex As Integer
    Private fbolGateInitDone As Boolean
    Private fdblLastValidHeading As Double
    Private fbolDescentScriptStarted As Boolean
    Private fbolFieldsRegistered As Boolean
    ''' <summary>
    ''' Protected makes these connection flags visible to classes derived from frmMain, unlike the
    ''' surrounding Private fields.
    ''' </summary>
    Protected isSimConnected As Boolean
    Protected fbolIsMobiConnected As Boolean
    Protected isReceiveRunning As Boolean
    Private whazzupData As JObject
    ''' <summary>
    ''' A retry counter paired with fdatNextRetryTime, which starts at DateTime.MinValue, so a check
    ''' against the current time is due at once until a later time is stored.
    ''' </summary>
    Private fintArrivalRetryCount As Integer
    Private fbolIsMapDownloading As Boolean
    Private fdatNextRetryTime As Date

    '******************************************************************************************
    ' GSX Pushback variables
    '******************************************************************************************

    Private fshtSpeedLowUP As Short
    ''' <summary>
    ''' Short speed limits in Up and Down pairs, with Double low and high speeds below them.
    ''' </summary>
    Private fshtSpeedHighUP As Short
    Private fshtSpeedLowDOWN As Short
    Private fshtSpeedHighDOWN As Short
    Private fintTrimValue As Integer
    Private fdblSpeedLow As Double
    Private fdblSpeedHigh As Double
    Private fstrPololuDevice As String
    Private fstrHardware As String
    Private fbolStart As Boolean
    Private fbolFileExist As Boolean
    Private fbolBrakingStrength As Boolean
    Private fbolCancel As Boolean

    '******************************************************************************************
    ' Settings
    '******************************************************************************************

    Public fstrInterfaceCard As String

    ''' <summary>
    ''' Settings flags all default to False until loaded.
    ''' </summary>
    Private fbolSettingsAutoConnect As Boolean
    Private fbolSettingsAutoClose As Boolean
    Private fbolRaasProChecked As Boolean
    Private fbolCabinAnnouncementChecked As Boolean

    'Scripts Flightsim Events
    Private fbolScript_Welcome As Boolean
    ''' <summary>
    ''' One flag per announcement script, matching the fbol...Condition fields above one for one,
    ''' with Turbulence added.
    ''' </summary>
    Private fbolScript_SafetyBriefing As Boolean
    Private fbolScript_Turbulence As Boolean
    Private fbolScript_CrewClimb As Boolean
    Private fbolScript_Climb As Boolean
    Private fbolScript_Cruise As Boolean
    Private fbolScript_Descent As Boolean
    Private fbolScript_Final As Boolean
    Private fbolScript_TaxiLanding As Boolean
    Private fbolScript_DoorsOpen As Boolean

    'Descent / Final flag
    Private fbolDescentFlag As Boolean

    'Hardware/Joystick Flightsim Events
    Public fintButtonIndex As Integer

    '*****************************************************
    ' Flightsim information
    '*****************************************************

    'settings
    Private fdblSettings_VSpeed_Descent As Double
    ''' <summary>
    ''' Vertical-speed thresholds held as Double; all three are 0.0 until settings are loaded.
    ''' </summary>
    Private fdblSettings_VSpeed_Final As Double
    Private fdblSettings_VSpeed_DescentTolerance As Double

    'SimConnect
    Private fintNavLights As Integer
    ''' <summary>
    ''' Light states kept as Integer here and as Boolean in fbolNavLights and fbolStrobeLights
    ''' further down.
    ''' </summary>
    Private fintStrobeLights As Integer
    Private fsngGroundAltitude As Single

    ''' <summary>
    ''' A nullable Boolean is Nothing until first set, so comparing it with a Boolean yields
    ''' Nothing, which an If treats as False.
    ''' </summary>
    Private fbolLastNavLights As Boolean?           'Lichtstatus-Tracking
    Private fbolLocalTimeChanged As Boolean
    Private fbolRAASReconnectRequested As Boolean
    Private fbolRAASReconnectLogged As Boolean
    Private fintLastLocalTimeMinute As Integer

    ''' <summary>
    ''' Cached display strings start as Nothing, so any comparison with a new text is unequal the
    ''' first time.
    ''' </summary>
    Private fstrLastOnGroundTxt As String
    Private fstrLastGroundSpeedTxt As String
    Private fstrLastPushbackStatusTxt As String
    Private fstrLastVerticalSpeedTxt As String
    Private fstrLastCruiseAltitudeTxt As String
    Private fstrLastRadioAltitudeTxt As String
    Private fstrLastAltitudeText As String
    Private fstrLastTargetAltitudeText As String
    Private fstrLastFlapsText As String
    Private fstrLastDisplayedAircraft As String
    Private fstrLastDisplayedSimVersion As String

    '*****************************************************
    '  Transponder and Parking Brakes
    '*****************************************************

    'in Use
    Private fstrLastOnGroundText As String
    ''' <summary>
    ''' A second set of last-text fields alongside fstrLastOnGroundTxt and fstrLastGroundSpeedTxt
    ''' above, all of them Nothing until first assigned.
    ''' </summary>
    Private fstrLastParkingBrakeText As String
    Private fstrLastGroundSpeedText As String
    Private fstrLastPushbackText As String

    Private fbolGsxRequestPending As Object
    Private fdblLastSentHeading As Double

    Private fbolTLOD As Boolean

    ''' <summary>
    ''' Live flight state; numeric fields start at 0 and Booleans at False before any simulator data
    ''' arrives.
    ''' </summary>
    Private fbolOnGround As Boolean 'ground status = 1 -> on ground
    Private fintFlapsPosition As Integer  'Flaps handle position 0.. 40 (degrees)
    Private fstrFlapsPosition As String
    Private fbolNavLights As Boolean
    Private fbolTaxiLights As Boolean
    Private fbolStrobeLights As Boolean
    Private fbolEngine1On As Boolean
    Private fbolEngine2On As Boolean
    Private fbolPushbackActive As Boolean
    Private fbolParkingBreaks As Boolean
    Private fsngGroundSpeed As Single
    Private fdblVerticalSpeed As Double        'Float to Double  (32-bit to 64-bit)
    ''' <summary>
    ''' Altitude, altitude above ground, target altitude and radio altitude are kept as Single,
    ''' while the cruise altitude below is Double.
    ''' </summary>
    Private fsngAltitude As Single
    Private fsngAltitudeAGL As Single
    Private fsngTargetAltitude As Single
    Private fdblCruiseAltitude As Double        'Float to Double  (32-bit to 64-bit)
    Private fsngRadioAltitude As Single
    Private fbolRAASProMasterSwitch As Boolean
    Private fstrSoundFilePath As String
    ''' <summary>
    ''' String settings are Nothing until loaded, and String.IsNullOrEmpty treats Nothing and an
    ''' empty string alike.
    ''' </summary>
    Private fstrSimBriefID As String
    Private fstrDepartureTowerFreqency As String

End Class
