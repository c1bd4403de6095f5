' Sets up the main window: it loads startup settings from appsettings.json, styles the form and
' its controls, and pumps SimConnect messages on the UI thread. The constructor runs the designer
' setup first, then theming, then settings and event wiring, and finally resolves the local IP.
' WndProc routes the custom SimConnect window message to ReceiveMessage and logs any call that
' takes 50 ms or more. Background workers and timers are declared here with fixed intervals, so
' their handlers run on the schedule given by these fields.
Imports System.ComponentModel
Imports System.IO
Imports Microsoft.Extensions.Configuration

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private WithEvents bgWorker_CrewClimb As New BackgroundWorker()
    Private WithEvents bgWorker_Climb As New BackgroundWorker()
    Private WithEvents bgWorker_Cruise As New BackgroundWorker()
    Private WithEvents bgWorker_Descent As New BackgroundWorker()
    Private WithEvents bgWorker_Final As New BackgroundWorker()
    Private WithEvents bgWorker_TaxiLanding As New BackgroundWorker()
    Private WithEvents bgWorker_DoorsOpen As New BackgroundWorker()
    Private WithEvents bgWorker_Telemetry As New BackgroundWorker()
    ''' <summary>
    ''' Forms timers tick on the UI thread, so their handlers may touch controls directly; the
    ''' intervals below are in milliseconds.
    ''' </summary>
    Private WithEvents tmrFlightLogic As New System.Windows.Forms.Timer() With {.Interval = 500}
    Private WithEvents gsxFileWatcher As FileSystemWatcher
    Private WithEvents tmrTrafficUpdate As New System.Windows.Forms.Timer() With {.Interval = 1000}
    Private WithEvents tmrGroundVehicleUpdate As New System.Windows.Forms.Timer() With {.Interval = 2000}
    Private WithEvents tmrTrial As New System.Windows.Forms.Timer() With {.Interval = 60000}
    ''' <summary>
    ''' DateTime.MinValue is the starting value before any network error time is recorded.
    ''' </summary>
    Private fdtTrialNetworkErrorStart As DateTime = DateTime.MinValue

    Protected Overrides Sub WndProc(ByRef m As Message)
        If m.Msg = WM_USER_SIMCONNECT Then
            ' Handling happens on the UI thread, so a slow ReceiveMessage blocks painting and
            ' input while it runs.
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Try
                If my_SimConnect IsNot Nothing Then
                    my_SimConnect.ReceiveMessage()
                End If
            Finally
                sw.Stop()
                ' Because this sits in the Finally block, a receive that throws is still timed and
                ' logged before the exception goes on.
                If sw.ElapsedMilliseconds >= 50 Then
                    WriteLog("[SIMCONNECT RECEIVE SLOW] " & $"{sw.ElapsedMilliseconds} ms")
                End If
            End Try
        Else
            ' Every message other than the SimConnect one must reach the base handler, or the form
            ' would stop painting and responding.
            MyBase.WndProc(m)
        End If
    End Sub

    Public Sub New()

        ' The handler is registered before any other setup, so exceptions thrown during the rest
        ' of construction still reach it.
        AddHandler System.AppDomain.CurrentDomain.UnhandledException, New UnhandledExceptionEventHandler(AddressOf modFunction.GlobalExceptionHandler)

        ' This call is required by the designer.
        InitializeComponent()
        TelreVexMainTheme.Apply(Me, MenuStrip, TabControl, StatusStrip)
        ApplyDarkTitleBar()
        ApplyCustomDesign(Me)

        For Each tabPage As TabPage In TabControl.TabPages
            tabPage.UseVisualStyleBackColor = False
            tabPage.BackColor = Color.White
        Next

        ' The form starts fully transparent.
        Opacity = 0
        UpdateFormTitle()

        ' The base path is the process working directory, not always the executable folder, and
        ' the JSON file is not marked optional, so a missing file fails construction.
        Config = New ConfigurationBuilder().SetBasePath(Directory.GetCurrentDirectory()).AddJsonFile("appsettings.json").Build()

        ' A missing key is replaced by an empty string, so Trim cannot hit Nothing.
        gstrAircraftProvider = If(Config("AircraftProvider"), String.Empty).Trim()

        ' The comparison is case-sensitive. Empty, unknown or differently cased values all fall
        ' back to GalbeRia.
        If gstrAircraftProvider <> "GalbeRia" AndAlso
            gstrAircraftProvider <> "PMDG" AndAlso
            gstrAircraftProvider <> "iniBuilds" Then

            gstrAircraftProvider = "GalbeRia"
        End If

        fbolSettingsAutoConnect = CType(Config("AutoConnect"), Boolean)
        fbolSettingsAutoClose = CType(Config("AutoClose"), Boolean)

        chkAutoConnect.Checked = fbolSettingsAutoConnect
        chkAutoClose.Checked = fbolSettingsAutoClose
        AddHandler myCabinManager.DoorStateChanged, AddressOf OnDoorStateChanged
        AddHandler myCabinManager.SeatbeltChanged, AddressOf OnSeatbeltChanged
        AddHandler myCabinManager.SmokingChanged, AddressOf OnSmokingChanged
        AddHandler myCabinManager.PhaseChanged, AddressOf OnPhaseChanged
        gstrServerIP = GetLocalIp()

    End Sub

    Private Sub ApplyDarkTitleBar()
        Dim captionColor As Integer = ColorTranslator.ToWin32(Color.FromArgb(22, 26, 33))
        ' The last argument is the byte size of the Integer colour value; Me.Handle here forces
        ' the window handle to be created.
        DwmSetWindowAttribute(Me.Handle, 35, captionColor, 4)

        Dim textColor As Integer = ColorTranslator.ToWin32(Color.White)
        DwmSetWindowAttribute(Me.Handle, 36, textColor, 4)
    End Sub

    ''' <summary>
    ''' Walks the control tree depth first, because Controls holds only direct children; nested
    ''' panels and tab pages are reached through the recursive call below.
    ''' </summary>
    Private Sub ApplyCustomDesign(parent As Control)

        Dim accentColor As Color = Color.FromArgb(77, 180, 255)
        Dim bgColor As Color = Color.White

        For Each ctrl As Control In parent.Controls

            If TypeOf ctrl Is Button Then
                Dim btn As Button = DirectCast(ctrl, Button)
                btn.FlatStyle = FlatStyle.Flat
                btn.BackColor = Color.FromArgb(39, 61, 86)
                btn.ForeColor = Color.White
                btn.FlatAppearance.BorderSize = 1
                btn.FlatAppearance.BorderColor = Color.FromArgb(55, 80, 108)
                btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(53, 79, 108)
                btn.FlatAppearance.MouseDownBackColor = Color.FromArgb(24, 40, 63)
                btn.Cursor = Cursors.Hand

            ElseIf TypeOf ctrl Is CheckBox Then
                Dim chk As CheckBox = DirectCast(ctrl, CheckBox)
                chk.FlatStyle = FlatStyle.Flat
                chk.FlatAppearance.BorderColor = Color.FromArgb(39, 61, 86)
                chk.FlatAppearance.CheckedBackColor = Color.FromArgb(39, 61, 86)
                chk.ForeColor = Color.FromArgb(39, 61, 86)
                chk.Cursor = Cursors.Hand

            ElseIf TypeOf ctrl Is TextBox Then
                Dim txt As TextBox = DirectCast(ctrl, TextBox)
                txt.BackColor = bgColor
                txt.ForeColor = Color.FromArgb(30, 35, 45)

            ElseIf TypeOf ctrl Is ComboBox Then
                Dim cmb As ComboBox = DirectCast(ctrl, ComboBox)
                cmb.BackColor = Color.White
                cmb.ForeColor = Color.FromArgb(39, 61, 86)
                cmb.FlatStyle = FlatStyle.Standard
                ' Each ComboBox gets its own new Font instance.
                cmb.Font = New Font("Segoe UI", 9)

            ElseIf TypeOf ctrl Is ListBox Then
                Dim lst As ListBox = DirectCast(ctrl, ListBox)
                lst.BackColor = bgColor
                lst.ForeColor = Color.FromArgb(30, 35, 45)
                lst.BorderStyle = BorderStyle.FixedSingle

            ElseIf TypeOf ctrl Is TrackBar Then
                Dim trk As TrackBar = DirectCast(ctrl, TrackBar)
                trk.BackColor = Color.White
                trk.TickStyle = TickStyle.None
            End If

            ' Styling is applied before recursing, so a container that is itself a matched type is
            ' styled before its children.
            If ctrl.HasChildren Then
                ApplyCustomDesign(ctrl)
            End If

        Next
    End Sub

    Private Sub UpdateFormTitle()
        Dim myVersion As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
        Me.Text = "TelreVex V" & myVersion.ToString

        Me.Text &= " BETA"

        Dim licensedName As String = "Trial Version"

        ' Blank or whitespace-only licence names fall back to "Trial Version" rather than showing
        ' "Licensed to " with nothing after it.
        If Not String.IsNullOrWhiteSpace(LicenseManager.LicensedTo) Then
            licensedName = "Licensed to " & LicenseManager.LicensedTo
        End If

        TelreVexMainTheme.UpdateHeader(Me, licensedName)

    End Sub

    ''' <summary>
    ''' Title-bar colours belong to the window handle, so they are set again whenever WinForms
    ''' recreates the handle; otherwise the default caption would come back.
    ''' </summary>
    Private Sub frmMain_HandleCreated(sender As Object, e As EventArgs) Handles Me.HandleCreated
        ApplyDarkTitleBar()
    End Sub

End Class
