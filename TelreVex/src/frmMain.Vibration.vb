' Derives cabin-announcement trigger flags from the current flight state, logs timing gaps on a
' background heartbeat, the UI timer and flight-logic steps, and sets up, stops and tests the
' bass-shaker vibration output. All of it works through fields of the form: the cabin flags are
' written here for other code to read, and the vibration code shares vibManager, myAudioOutput,
' the sound-card combo box and the settings fields. InitializeVibration fixes the start order:
' ensure a VibrationManager exists, fill the device list, load settings (which selects a saved
' device and pushes multipliers to the manager), and only then open audio. The two test buttons
' toggle their own running flags and also set the manager's fbolBassTestRunning flag.
Imports System.Threading

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "General Events"

#End Region

#Region "Smartcars Cabin Condition Logic"

    ''' <summary>
    ''' Recomputes each cabin condition flag from scratch on every call, so a flag is True only
    ''' while all of its terms hold at that moment. Every flag also requires
    ''' fbolCabinAnnouncementChecked, so clearing that one field turns all of them off. The flags
    ''' can overlap: at 30000 ft with both engines on and 400 kt over ground, crew-climb and climb
    ''' are both True, and cruise is too when the planned cruise altitude is 31000 or less.
    ''' </summary>
    Private Sub UpdateCabinConditions_V1()

        Dim lbolSeatbeltSign As Boolean = fobjAircraftProvider.SeatbeltSign
        Dim lbolCabinSmoking As Boolean = myCabinManager.cabinState.SmokingOn

        ' The door state is evaluated once here and reused by the welcome flag (needs Closed) and
        ' the doors-open flag (needs Open). The flaps term passes True only for the exact text
        ' "UP".
        Dim lenuDoorState As CabinManager.DoorState = myCabinManager.EvaluateDoorState(fbolParkingBreaks,
                                                                                       fbolNavLights,
                                                                                       lbolCabinSmoking,
                                                                                       fbolPushbackActive,
                                                                                       (fstrFlapsPosition = "UP"),
                                                                                       fsngGroundSpeed,
                                                                                       fbolDescentFlag)

        ' Floor for the cruise flag: one thousand feet below the planned cruise altitude, never
        ' below 5000. For example, cruise 35000 gives 34000, while cruise 4000 gives 3000, which
        ' is raised to 5000.
        Dim lsngMinCruiseHeight As Single = CSng(Math.Max(5000.0R, Plan.CruiseAltitude - 1000R))

        ' Boarding phase: brakes set, nav lights or cabin smoking on, no pushback, flaps UP,
        ' ground speed exactly 0, descent flag not yet set, and doors reported Closed.
        fbolWelcomeCondition = fbolParkingBreaks AndAlso
                                (fbolNavLights OrElse lbolCabinSmoking) AndAlso
                                (Not fbolPushbackActive AndAlso
                                 fstrFlapsPosition = "UP" AndAlso
                                 fsngGroundSpeed = 0 AndAlso
                                 Not fbolDescentFlag AndAlso
                                 lenuDoorState = CabinManager.DoorState.Closed) AndAlso
                                fbolCabinAnnouncementChecked

        ' Pushback phase: on the ground with pushback active and at least one engine running,
        ' before the descent flag is set.
        fbolSafetyCondition = fbolOnGround AndAlso
                              fbolPushbackActive AndAlso
                              (fbolEngine1On OrElse fbolEngine2On) AndAlso
                              Not fbolDescentFlag AndAlso
                              fbolCabinAnnouncementChecked

        ' Airborne above 7000 ft with both engines on and ground speed over 100. Nothing here
        ' limits altitude from above, so this stays True in climb and cruise as well.
        fbolCrewClimbCondition = Not fbolOnGround AndAlso
                                 fsngAltitude > 7000 AndAlso
                                 fbolEngine1On AndAlso
                                 fbolEngine2On AndAlso
                                 fsngGroundSpeed > 100 AndAlso
                                 fbolCabinAnnouncementChecked

        ' Same as the crew-climb test but above 25000 ft, and with no ground-speed term.
        fbolClimbCondition = Not fbolOnGround AndAlso
                             fsngAltitude > 25000 AndAlso
                             fbolEngine1On AndAlso
                             fbolEngine2On AndAlso
                             fbolCabinAnnouncementChecked

        ' Uses the floor from lsngMinCruiseHeight. The comparison is >= here, while the climb
        ' tests use >.
        fbolCruiseCondition = Not fbolOnGround AndAlso
                              fsngAltitude >= lsngMinCruiseHeight AndAlso
                              fbolEngine1On AndAlso
                              fbolEngine2On AndAlso
                              fbolCabinAnnouncementChecked

        ' Seatbelt sign on while airborne and before the descent flag is set. The descent flag
        ' splits the flight: welcome, safety and descent need it clear; final, taxi-landing and
        ' doors-open need it set.
        fbolDescentCondition = Not fbolOnGround AndAlso
                               lbolSeatbeltSign AndAlso
                               Not fbolDescentFlag AndAlso
                               fbolCabinAnnouncementChecked


        ' Approach: radio altitude under 5000, flaps reported exactly as "15", and descent flag
        ' set.
        fbolFinalCondition = Not fbolOnGround AndAlso
                             lbolSeatbeltSign AndAlso
                             fsngRadioAltitude < 5000 AndAlso
                             fstrFlapsPosition = "15" AndAlso
                             fbolDescentFlag AndAlso
                             fbolCabinAnnouncementChecked

        ' After landing: still rolling faster than 5 over ground with flaps back UP and the
        ' descent flag set.
        fbolTaxiLandingCondition = fbolOnGround AndAlso
                                   lbolSeatbeltSign AndAlso
                                   fstrFlapsPosition = "UP" AndAlso
                                   fsngGroundSpeed > 5 AndAlso
                                   fbolDescentFlag AndAlso
                                   fbolCabinAnnouncementChecked

        ' Arrival at the gate: at least one engine off, stopped, brakes set, flaps UP, and doors
        ' reported Open.
        fbolDoorsOpenCondition = fbolOnGround AndAlso
                                 (Not fbolEngine1On OrElse Not fbolEngine2On) AndAlso
                                 (fstrFlapsPosition = "UP" AndAlso
                                  fsngGroundSpeed = 0 AndAlso
                                  fbolParkingBreaks AndAlso
                                  fbolDescentFlag AndAlso
                                  lenuDoorState = CabinManager.DoorState.Open) AndAlso
                                 fbolCabinAnnouncementChecked

    End Sub

#End Region

#Region "Flight Logic Diagnostics"

    ''' <summary>
    ''' Starts a thread-pool loop that wakes about every 5 s and logs when the real interval exceeds
    ''' 7 s, which shows that the process stalled. A second call while a token source exists does
    ''' nothing, so only one loop runs until StopDiagnosticHeartbeat clears the field.
    ''' </summary>
    Private Sub StartDiagnosticHeartbeat()
        If fctsDiagnosticHeartbeat IsNot Nothing Then Exit Sub

        fctsDiagnosticHeartbeat = New CancellationTokenSource()
        Dim token = fctsDiagnosticHeartbeat.Token

        Task.Run(Async Function()
                     ' The first interval is measured from loop start, so the first check compares
                     ' against roughly 5000 ms.
                     Dim ldatLastHeartbeat As DateTime = DateTime.UtcNow

                     While Not token.IsCancellationRequested
                         ' Passing the token makes the delay end early with a cancellation
                         ' exception once Cancel is called; that exception, not the While test,
                         ' normally ends the loop.
                         Await Task.Delay(5000, token)

                         Dim ldatNow As DateTime = DateTime.UtcNow
                         Dim ldblMs As Double = (ldatNow - ldatLastHeartbeat).TotalMilliseconds

                         ' The threshold leaves 2000 ms of slack over the 5000 ms delay. For
                         ' example, a wake-up after 7350 ms logs "7350 ms", while one after 6900
                         ' ms logs nothing.
                         If ldblMs > 7000 Then
                             ' This runs on a thread-pool thread, not the UI thread.
                             WriteLog($"[HEARTBEAT GAP] {ldblMs:F0} ms")
                         End If

                         ldatLastHeartbeat = ldatNow
                     End While
                 End Function, token)
    End Sub

    ''' <summary>
    ''' Cancels the loop and releases the token source. Any exception from Cancel or Dispose is
    ''' swallowed. The Finally block always clears the field, so StartDiagnosticHeartbeat can start
    ''' a new loop afterwards.
    ''' </summary>
    Private Sub StopDiagnosticHeartbeat()
        If fctsDiagnosticHeartbeat IsNot Nothing Then
            Try
                fctsDiagnosticHeartbeat.Cancel()
                fctsDiagnosticHeartbeat.Dispose()
            Catch
            Finally
                fctsDiagnosticHeartbeat = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Measures the real time between two ticks of the UI timer. Ticks run on the UI thread, so a
    ''' long interval means that thread was blocked.
    ''' </summary>
    Private Sub tmrUiHeartbeat_Tick(sender As Object, e As EventArgs) Handles tmrUiHeartbeat.Tick
        Dim ldatNow As DateTime = DateTime.UtcNow
        Dim ldblMs As Double = (ldatNow - fdatLastUiHeartbeat).TotalMilliseconds
        ' The timestamp is updated before logging, so each tick's gap covers only the interval
        ' since the previous tick.
        fdatLastUiHeartbeat = ldatNow

        ' For example, ticks 620 ms apart log "620 ms"; gaps under 500 ms are ignored.
        If ldblMs >= 500R Then
            WriteLog($"[UI THREAD GAP] {ldblMs:F0} ms")
        End If

    End Sub

    ''' <summary>
    ''' Times one step of flight logic and logs it under the given name when it takes 20 ms or more,
    ''' e.g. "[FLIGHT PART SLOW] name | 35 ms". If the action throws, the exception passes to the
    ''' caller and nothing is logged.
    ''' </summary>
    Private Sub MeasureFlightLogicPart(name As String, action As Action)
        Dim sw As Stopwatch = Stopwatch.StartNew()
        action.Invoke()
        sw.Stop()

        If sw.ElapsedMilliseconds >= 20 Then
            WriteLog("[FLIGHT PART SLOW] " & $"{name} | " &
                     $"{sw.ElapsedMilliseconds} ms")
        End If

    End Sub

#End Region

#Region "Vibration and Bass Shaker Settings"

    ''' <summary>
    ''' Fills the device combo box with one SoundCardItem per WaveOut device index, so a list
    ''' position and the item's fintDeviceNumber are both that WaveOut index. The display name is
    ''' upgraded to a matching Core Audio endpoint name when one is found. Any failure is logged,
    ''' leaving whatever items were added so far.
    ''' </summary>
    Private Sub LoadSoundCards()
        Try
            cmbSoundCard_Vibration.Items.Clear()

            Using loEnumerator As New NAudio.CoreAudioApi.MMDeviceEnumerator()

                ' Only active render (playback) endpoints are listed; they serve only as a source
                ' of display names.
                Dim loDevices As NAudio.CoreAudioApi.MMDeviceCollection =
            loEnumerator.EnumerateAudioEndPoints(NAudio.CoreAudioApi.DataFlow.Render,
                                                 NAudio.CoreAudioApi.DeviceState.Active)

                For i As Integer = 0 To NAudio.Wave.WaveOut.DeviceCount - 1

                    Dim lobjCapabilities As NAudio.Wave.WaveOutCapabilities = NAudio.Wave.WaveOut.GetCapabilities(i)

                    Dim lstrFriendlyName As String = lobjCapabilities.ProductName

                    For Each lobjDevice As NAudio.CoreAudioApi.MMDevice In loDevices
                        ' Prefix match: a WaveOut product name that is the start of an endpoint's
                        ' friendly name takes that longer name. The first endpoint that matches
                        ' wins; with no match the WaveOut product name stays.
                        If lobjDevice.FriendlyName.StartsWith(lobjCapabilities.ProductName,
                                                              StringComparison.OrdinalIgnoreCase) Then

                            lstrFriendlyName = lobjDevice.FriendlyName
                            Exit For
                        End If
                    Next

                    ' The item keeps the WaveOut index i. InitializeVibrationAudio and the WAV
                    ' test pass that index to WaveOutEvent.DeviceNumber, and LoadVibrationSettings
                    ' matches it against the saved ID.
                    Dim lobjItem As New SoundCardItem With {
                    .fintDeviceNumber = i,
                    .fstrDisplayName = lstrFriendlyName
                }

                    cmbSoundCard_Vibration.Items.Add(lobjItem)

                    WriteLog("[WAVEOUT DEVICE] " & $"ID={i} | " &
                         $"Name={lstrFriendlyName}")

                Next

            End Using

            If cmbSoundCard_Vibration.Items.Count = 0 Then
                WriteLog("[VIBRATION] No WaveOut devices found.")
            Else
                WriteLog("[VIBRATION] " & $"{cmbSoundCard_Vibration.Items.Count} " &
                     $"WaveOut devices found.")
            End If

        Catch ex As Exception
            WriteLog("[VIBRATION] Error loading WaveOut devices: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Lists WaveOut devices as plain strings of the form "ID n: name" instead of SoundCardItem
    ''' objects. The TryCast lookups in LoadVibrationSettings, InitializeVibrationAudio and the WAV
    ''' test return Nothing for these entries.
    ''' </summary>
    Private Sub LoadSoundCards_V2()
        Try
            cmbSoundCard_Vibration.Items.Clear()

            For i As Integer = 0 To NAudio.Wave.WaveOut.DeviceCount - 1

                Dim lobjCapabilities As NAudio.Wave.WaveOutCapabilities = NAudio.Wave.WaveOut.GetCapabilities(i)

                cmbSoundCard_Vibration.Items.Add($"ID {i}: {lobjCapabilities.ProductName}")

                WriteLog("[WAVEOUT DEVICE] " & $"ID={i} | Name={lobjCapabilities.ProductName}")

            Next

            If cmbSoundCard_Vibration.Items.Count = 0 Then
                WriteLog("[VIBRATION] No WaveOut devices found.")
            End If

        Catch ex As Exception
            WriteLog("[VIBRATION] Error loading WaveOut devices: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Pairs WaveOut index i with the i-th active render endpoint by position and lists only its
    ''' friendly name as a string. The count is the smaller of the two device counts, e.g. 4 WaveOut
    ''' devices and 3 endpoints give 3 entries.
    ''' </summary>
    Private Sub LoadSoundCards_V1()

        Try
            cmbSoundCard_Vibration.Items.Clear()

            Using enumerator As New NAudio.CoreAudioApi.MMDeviceEnumerator()
                Dim devices = enumerator.EnumerateAudioEndPoints(
                NAudio.CoreAudioApi.DataFlow.Render,
                NAudio.CoreAudioApi.DeviceState.Active
            )

                For i = 0 To Math.Min(NAudio.Wave.WaveOut.DeviceCount, devices.Count) - 1
                    cmbSoundCard_Vibration.Items.Add(devices(i).FriendlyName)
                Next
            End Using

            If cmbSoundCard_Vibration.Items.Count = 0 Then
                WriteLog("[VIBRATION] No sound cards found.")
            Else
                WriteLog($"[VIBRATION] {cmbSoundCard_Vibration.Items.Count} sound cards found.")
            End If

        Catch ex As Exception
            WriteLog("[VIBRATION] Error loading sound cards: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the vibration settings from configuration into fields, mirrors them onto the
    ''' checkboxes, trackbars and labels, and pushes the multipliers to an existing manager. The
    ''' device list must already be filled so the saved device can be selected. On any exception the
    ''' rest is skipped and only a log line is written.
    ''' </summary>
    Private Sub LoadVibrationSettings()
        Try
            fbolVibration = GetConfigBoolean("Vibration", False)
            fbolVibrationBassShaker = GetConfigBoolean("VibrationBassShaker", False)
            fbolVibrationFlaps = GetConfigBoolean("VibrationFlaps", False)
            fbolVibrationTaxiBumps = GetConfigBoolean("VibrationTaxiBumps", True)
            ' Volume, camera and shaker intensity are stored as fractions from 0 to 1; frequency
            ' is stored in hertz; the device ID is stored as a number and truncated to Integer
            ' below.
            fdblVibrationVolume = GetConfigDouble("VibrationVolume", 0.8)
            fdblVibrationCamera = GetConfigDouble("VibrationCamera", 0.5)
            fdblShakerIntensity = GetConfigDouble("VibrationShakerIntensity", 0.25)
            fsngShakerFrequency = CSng(GetConfigDouble("VibrationShakerHertz", 24))
            fintVibrationSoundCardID = CInt(GetConfigDouble("VibrationSoundCard", 0))

            ' UI
            chkVibration.Checked = fbolVibration
            chkVibrationFlaps.Checked = fbolVibrationFlaps
            chkVibrationBassShaker.Checked = fbolVibrationBassShaker
            chkVibrationTaxiBumps.Checked = fbolVibrationTaxiBumps

            ' Fractions become trackbar percentages, clamped to the trackbar range. For example,
            ' 0.8 gives 80, while a stored 1.7 gives 170 and is cut to Maximum.
            trkVibrationVolume.Value = ClampValue(CInt(fdblVibrationVolume * 100),
                                              trkVibrationVolume.Minimum,
                                              trkVibrationVolume.Maximum)

            trkVibrationCamera.Value = ClampValue(CInt(fdblVibrationCamera * 100),
                                                  trkVibrationCamera.Minimum,
                                                  trkVibrationCamera.Maximum)

            trkVibrationShaker.Value = ClampValue(CInt(fdblShakerIntensity * 100),
                                                  trkVibrationShaker.Minimum,
                                                  trkVibrationShaker.Maximum)

            ' Hertz is used unscaled, so 24 places the trackbar at 24 if that is within its range.
            trkVibrationHertz.Value = ClampValue(CInt(fsngShakerFrequency),
                                                 trkVibrationHertz.Minimum,
                                                 trkVibrationHertz.Maximum)

            ' The multipliers reach the manager only if one already exists; InitializeVibration
            ' creates it before calling here.
            If vibManager IsNot Nothing Then
                vibManager.fdblCameraIntensityMultiplier = fdblVibrationCamera
                vibManager.fsngShakerIntensityMultiplier = CSng(fdblShakerIntensity)
                vibManager.fsngTaxiAudioMultiplier = CSng(fdblVibrationVolume)
            End If

            If cmbSoundCard_Vibration.Items.Count > 0 Then
                ' Clearing the selection first means the fallback below applies when no item
                ' carries the saved ID.
                cmbSoundCard_Vibration.SelectedIndex = -1

                For i As Integer = 0 To cmbSoundCard_Vibration.Items.Count - 1
                    Dim loItem As SoundCardItem = TryCast(cmbSoundCard_Vibration.Items(i), SoundCardItem)

                    If (loItem IsNot Nothing) AndAlso
                        (loItem.fintDeviceNumber = fintVibrationSoundCardID) Then
                        cmbSoundCard_Vibration.SelectedIndex = i
                        Exit For
                    End If
                Next

                ' No item matched the saved ID (or the items are not SoundCardItem), so the first
                ' device is selected.
                If cmbSoundCard_Vibration.SelectedIndex < 0 Then
                    cmbSoundCard_Vibration.SelectedIndex = 0
                End If
            Else
                cmbSoundCard_Vibration.SelectedIndex = -1
            End If

            lblVibrationVolume.Text = $"Audio Volume: {trkVibrationVolume.Value} %"
            lblVibrationCamera.Text = $"Camera Intensity: {trkVibrationCamera.Value} %"
            lblVibrationShaker.Text = $"Shaker Intensity: {trkVibrationShaker.Value} %"
            lblVibrationHertz.Text = $"Shaker Hertz: {trkVibrationHertz.Value} Hz"

            ' The manager intensity is logged as -1 when no manager exists.
            WriteLog("[VIBRATION SETTINGS] " &
                 $"Vibration={fbolVibration} | " &
                 $"Flaps={fbolVibrationFlaps} | " &
                 $"BassShaker={fbolVibrationBassShaker} | " &
                 $"ShakerIntensity={fdblShakerIntensity:F2} | " &
                 $"ManagerIntensity={If(vibManager IsNot Nothing, vibManager.fsngShakerIntensityMultiplier, -1):F2} | " &
                 $"Hertz={fsngShakerFrequency:F0} | " &
                 $"SoundCardID={fintVibrationSoundCardID}")

        Catch ex As Exception
            WriteLog("[VIBRATION SETTINGS] Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Any configuration text that Boolean.TryParse rejects gives the default. It accepts "True" or
    ''' "False" in any letter case, e.g. "true" gives True and "yes" gives the default.
    ''' </summary>
    Private Function GetConfigBoolean(ByVal lstrKey As String, ByVal lbolDefault As Boolean) As Boolean

        Dim lbolValue As Boolean

        If Boolean.TryParse(Config(lstrKey), lbolValue) Then
            Return lbolValue
        End If

        Return lbolDefault

    End Function

    ''' <summary>
    ''' Parses with the invariant culture, so "0.8" reads as 0.8 on any system locale, while "0,8"
    ''' fails and returns the default. NumberStyles.Float also accepts a sign, surrounding spaces
    ''' and an exponent such as "2.4E1".
    ''' </summary>
    Private Function GetConfigDouble(key As String, defaultValue As Double) As Double
        Dim value As Double
        If Double.TryParse(Config(key),
                       Globalization.NumberStyles.Float,
                       Globalization.CultureInfo.InvariantCulture,
                       value) Then

            Return value
        End If

        Return defaultValue
    End Function

    ''' <summary>
    ''' Caps value at maximum and then raises it to minimum. For example, with range 0 to 100, 150
    ''' gives 100 and -5 gives 0. If minimum exceeds maximum, minimum is returned.
    ''' </summary>
    Private Function ClampValue(value As Integer, minimum As Integer, maximum As Integer) As Integer
        Return Math.Max(minimum, Math.Min(value, maximum))
    End Function

    ''' <summary>
    ''' Stops and disposes the current output device and clears the manager's references to it and
    ''' to its provider. The test button then treats the shaker as not initialized. Calling it again
    ''' with nothing open only writes the log line.
    ''' </summary>
    Private Sub StopVibrationAudio()

        Try
            If myAudioOutput IsNot Nothing Then
                myAudioOutput.Stop()
                myAudioOutput.Dispose()
                myAudioOutput = Nothing
            End If

            If vibManager IsNot Nothing Then
                vibManager.waveProvider = Nothing
                vibManager.outputDevice = Nothing
            End If

            WriteLog("[VIBRATION] Bass Shaker audio stopped.")

        Catch ex As Exception
            WriteLog("[VIBRATION] Error stopping audio: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the bass-shaker output on the selected device and hands it to the manager. It returns
    ''' early, changing nothing, unless both the vibration and bass-shaker settings are on and the
    ''' selection is a SoundCardItem.
    ''' </summary>
    Private Sub InitializeVibrationAudio()

        Try

            If Not fbolVibration OrElse
               Not fbolVibrationBassShaker Then

                WriteLog("[VIBRATION] Bass Shaker initialization skipped - disabled.")

                Return
            End If

            Dim loSoundCard As SoundCardItem =
                TryCast(cmbSoundCard_Vibration.SelectedItem, SoundCardItem)

            If loSoundCard Is Nothing Then
                WriteLog("[VIBRATION] No sound card selected.")
                Return
            End If

            Dim lintAudioDevice As Integer =
                loSoundCard.fintDeviceNumber

            ' Any previous output is released before the new one opens, so two WaveOutEvent
            ' instances are not held for the shaker at the same time.
            StopVibrationAudio()

            If vibManager Is Nothing Then
                vibManager = New VibrationManager(Me)

                WriteLog("[VIBRATION] VibrationManager created.")
            End If

            Dim loWaveProvider As New VibrationWaveProvider()

            ' The new output is stored in the field before Init, so if Init or a later step
            ' throws, the catch's call to StopVibrationAudio disposes it.
            myAudioOutput = New NAudio.Wave.WaveOutEvent() With {
                    .DeviceNumber = lintAudioDevice
                }

            myAudioOutput.Init(loWaveProvider)

            ' The manager receives the provider and the output before playback starts.
            vibManager.Start(
                loWaveProvider,
                myAudioOutput
            )

            myAudioOutput.Play()

            ' The device that actually opened becomes the current device ID.
            fintVibrationSoundCardID = lintAudioDevice

            WriteLog("[VIBRATION] Bass Shaker initialized. " &
                 $"Device={lintAudioDevice} | " &
                 $"Name={loSoundCard.fstrDisplayName}")

        Catch ex As Exception
            WriteLog("[VIBRATION] Error initializing Bass Shaker: " & ex.ToString())
            StopVibrationAudio()
        End Try

    End Sub

    ''' <summary>
    ''' Always builds a new VibrationManager when vibration is on, then opens the shaker output only
    ''' when the bass-shaker setting is on and a device is selected. The combo-box index is used as
    ''' the WaveOut device number, which lines up because every loader adds devices in WaveOut index
    ''' order starting at 0.
    ''' </summary>
    Private Sub InitializeVibrationAudio_V2()

        Try
            If Not fbolVibration Then
                WriteLog("[VIBRATION] Disabled.")
                Return
            End If

            vibManager = New VibrationManager(Me)

            If fbolVibrationBassShaker Then
                If cmbSoundCard_Vibration.SelectedIndex < 0 Then
                    WriteLog("[VIBRATION] No sound card selected for Bass Shaker.")
                Else
                    ' The provider starts silent at the configured frequency; amplitude is raised
                    ' later through the provider.
                    myAudioProvider = New VibrationWaveProvider() With {
                        .Frequency = fsngShakerFrequency,
                        .Amplitude = 0 ' 0 initially 
                    }

                    myAudioOutput = New NAudio.Wave.WaveOutEvent() With {
                        .DeviceNumber = cmbSoundCard_Vibration.SelectedIndex
                    }

                    myAudioOutput.Init(myAudioProvider)
                    ' Here playback starts before the manager is given the provider and output.
                    myAudioOutput.Play()

                    vibManager.Start(myAudioProvider, myAudioOutput)

                    WriteLog("[VIBRATION] Bass Shaker initialized. " &
                         $"Device={cmbSoundCard_Vibration.SelectedIndex} | " &
                         $"Frequency={fsngShakerFrequency:F0} Hz")

                End If
            Else
                ' With the shaker off, both audio fields are cleared.
                myAudioProvider = Nothing
                myAudioOutput = Nothing
                WriteLog("[VIBRATION] Bass Shaker disabled.")
            End If

            ' Updating VibrationManager
            vibManager.fsngTaxiAudioMultiplier = CSng(fdblVibrationVolume)
            vibManager.fdblCameraIntensityMultiplier = fdblVibrationCamera

            ' UI Sync
            lblVibrationVolume.Text = $"Audio Volume: {trkVibrationVolume.Value} %"
            lblVibrationCamera.Text = $"Camera Intensity: {trkVibrationCamera.Value} %"
            lblVibrationHertz.Text = $"Shaker Hertz: {trkVibrationHertz.Value} Hz"

            WriteLog("[VIBRATION] Initialized. " &
                 $"Volume={fdblVibrationVolume:F2} | " &
                 $"Camera={fdblVibrationCamera:F2} | " &
                 $"BassShaker={fbolVibrationBassShaker}")

        Catch ex As Exception
            ' Cleanup failures are ignored so the fields are still cleared afterwards.
            WriteLog("[VIBRATION] Initialization error: " & ex.ToString())
            Try
                myAudioOutput?.Stop()
                myAudioOutput?.Dispose()
            Catch
            End Try
            myAudioOutput = Nothing
            myAudioProvider = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Replaces any existing manager by calling StopManager on it, then opens a silent provider on
    ''' the selected device and starts a new manager with it. If no device is selected it returns
    ''' after the old manager is dropped, which leaves vibManager as Nothing.
    ''' </summary>
    Private Sub InitializeVibrationAudio_V1()

        If Not fbolVibration Then
            WriteLog("[VIBRATION] Disabled.")
            Return
        End If

        Try
            ' Stopping old objects
            If vibManager IsNot Nothing Then
                vibManager.StopManager()
                vibManager = Nothing
            End If

            ' The disabled check above runs outside the Try, so only the steps from here on are
            ' covered by the error handler.
            If cmbSoundCard_Vibration.SelectedIndex < 0 Then
                WriteLog("[VIBRATION] No sound card selected.")
                Return
            End If

            myAudioProvider = New VibrationWaveProvider() With {
                .Frequency = fsngShakerFrequency,
                .Amplitude = 0 ' 0 initially 
            }

            myAudioOutput = New NAudio.Wave.WaveOutEvent() With {
                .DeviceNumber = cmbSoundCard_Vibration.SelectedIndex
            }

            myAudioOutput.Init(myAudioProvider)
            myAudioOutput.Play()

            vibManager = New VibrationManager(Me)

            ' Setting up VibrationManager
            vibManager.fsngTaxiAudioMultiplier = CSng(fdblVibrationVolume)
            vibManager.fdblCameraIntensityMultiplier = fdblVibrationCamera

            ' Starting the manager with provider (so manager holds a reference to audio provider)
            vibManager.Start(myAudioProvider, myAudioOutput)

            ' UI Sync
            lblVibrationVolume.Text = $"Audio Volume: {trkVibrationVolume.Value} %"
            lblVibrationCamera.Text = $"Camera Intensity: {trkVibrationCamera.Value} %"
            lblVibrationHertz.Text = $"Shaker Hertz: {trkVibrationHertz.Value} Hz"

            WriteLog("[VIBRATION] Initialized. " &
                 $"Device={cmbSoundCard_Vibration.SelectedIndex} | " &
                 $"Volume={fdblVibrationVolume:F2} | " &
                 $"Camera={fdblVibrationCamera:F2} | " &
                 $"Frequency={fsngShakerFrequency:F0} Hz")

        Catch ex As Exception
            WriteLog("[VIBRATION] Initialization failed: " & ex.Message)

            ' On failure the manager is stopped and dropped and both audio fields are cleared; the
            ' output is not stopped or disposed here.
            If vibManager IsNot Nothing Then
                vibManager.StopManager()
                vibManager = Nothing
            End If

            myAudioOutput = Nothing
            myAudioProvider = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Entry point for vibration setup. The order matters: the manager must exist before
    ''' LoadVibrationSettings pushes multipliers to it, and the device list must be filled before
    ''' settings select the saved device. Audio opens last.
    ''' </summary>
    Private Sub InitializeVibration()
        Try
            If vibManager Is Nothing Then
                vibManager = New VibrationManager(Me)
                WriteLog("[VIBRATION] VibrationManager created.")
            End If

            LoadSoundCards()
            LoadVibrationSettings()

            If Not fbolVibration Then
                ' With vibration off, the TrackIR link is marked disconnected and no audio is
                ' opened.
                fbolTrackIRConnected = False
                WriteLog("[VIBRATION] Disabled by user settings.")
                Return
            End If

            ' The flaps setting gates InitializeTrackIR.
            If fbolVibrationFlaps Then
                InitializeTrackIR()
            End If

            ' The bass-shaker setting is checked inside this call, not here.
            InitializeVibrationAudio()

        Catch ex As Exception
            WriteLog("[VIBRATION] Initialization error: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Toggles a steady test tone on the shaker through the manager's provider. It needs vibration
    ''' on and a manager holding both a provider and an output device. The form flag decides whether
    ''' this click starts or stops the test, and the manager's flag is kept in step with it.
    ''' </summary>
    Private Sub cmdTestBassShaker_Click(sender As Object, e As EventArgs) Handles cmdTestBassShaker.Click

        Try
            If Not fbolVibration Then
                MessageBox.Show(Me,
                            "Please enable Vibration in Settings before testing the Bass Shaker.",
                            "TelreVex - Bass Shaker",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
                Return
            End If

            If (vibManager Is Nothing) OrElse
           (vibManager.waveProvider Is Nothing) OrElse
           (vibManager.outputDevice Is Nothing) Then
                MessageBox.Show(Me,
                            "Bass shaker is not initialized.",
                            "TelreVex - Bass Shaker",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
                Return
            End If

            ' Starting test 

            If Not fbolBassTestRunning Then
                ' Trackbar percent to amplitude, e.g. 25 gives 0.25, which is logged as "25 %"
                ' through the P0 format.
                Dim lsngIntensity As Single = trkVibrationShaker.Value / 100.0F

                vibManager.fbolBassTestRunning = True

                vibManager.waveProvider.Frequency = fsngShakerFrequency
                vibManager.waveProvider.Amplitude = lsngIntensity

                ' Play is called only if the output is not already playing, e.g. after it was
                ' stopped.
                If vibManager.outputDevice.PlaybackState <>
                    NAudio.Wave.PlaybackState.Playing Then
                    vibManager.outputDevice.Play()
                End If

                cmdTestBassShaker.Text = "Stop"
                fbolBassTestRunning = True

                WriteLog("[BASS TEST] START | " &
                     $"DeviceID={vibManager.outputDevice.DeviceNumber} | " &
                     $"Frequency={fsngShakerFrequency:F0} Hz | " &
                     $"Intensity={lsngIntensity:P0}")

                Exit Sub
            End If

            ' Stopping test
            vibManager.fbolBassTestRunning = False

            ' Stopping only silences the tone by setting amplitude to 0; the output device keeps
            ' playing.
            If vibManager.waveProvider IsNot Nothing Then
                vibManager.waveProvider.Amplitude = 0
            End If

            cmdTestBassShaker.Text = "T&est"
            fbolBassTestRunning = False

            WriteLog("[BASS TEST] STOP")

        Catch ex As Exception
            ' Any error also ends the test state, so the next click starts a new test instead of
            ' stopping one.
            If vibManager IsNot Nothing Then
                vibManager.fbolBassTestRunning = False
                If vibManager.waveProvider IsNot Nothing Then
                    vibManager.waveProvider.Amplitude = 0
                End If
            End If

            cmdTestBassShaker.Text = "T&est"
            fbolBassTestRunning = False
            WriteLog("[BASS TEST] Error: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Toggles playback of a test WAV file through its own WaveOutEvent on the selected device,
    ''' separate from the manager's output. A first click validates the device and the file and
    ''' starts playback; a second click stops it and frees the reader and output.
    ''' </summary>
    Private Sub cmdShakerWavTest_Click(sender As Object, e As EventArgs) Handles cmdShakerWavTest.Click

        Try

            If fbolShakerTestRunning Then
                If fobjShakerTestOutput IsNot Nothing Then
                    fobjShakerTestOutput.Stop()
                    fobjShakerTestOutput.Dispose()
                    fobjShakerTestOutput = Nothing
                End If

                If fobjShakerTestReader IsNot Nothing Then
                    fobjShakerTestReader.Dispose()
                    fobjShakerTestReader = Nothing
                End If

                If vibManager IsNot Nothing Then
                    vibManager.fbolBassTestRunning = False
                End If

                fbolShakerTestRunning = False
                cmdShakerWavTest.Text = "W&av"

                WriteLog("[SHAKER WAV TEST] Stopped.")

                Exit Sub
            End If

            Dim loSelected As SoundCardItem = TryCast(cmbSoundCard_Vibration.SelectedItem, SoundCardItem)

            If loSelected Is Nothing Then
                MessageBox.Show("Please select a sound card.",
                            "Bass Shaker",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
                Exit Sub
            End If

            Dim lintAudioDevice As Integer = loSelected.fintDeviceNumber

            ' The device number must be a current WaveOut index; the device list could be out of
            ' date.
            If (lintAudioDevice < 0) OrElse
           (lintAudioDevice >= NAudio.Wave.WaveOut.DeviceCount) Then
                MessageBox.Show("Invalid WaveOut device number.",
                            "Bass Shaker",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
                Exit Sub
            End If

            Dim lstrFile As String =
                IO.Path.Combine(Application.StartupPath,
                            "Sounds", "Noise",
                            "ButtKicker_Test_24Hz.wav")

            If Not IO.File.Exists(lstrFile) Then
                MessageBox.Show("Testfile not found:" & Environment.NewLine & lstrFile,
                            "Error",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
                Exit Sub
            End If

            fobjShakerTestReader = New NAudio.Wave.AudioFileReader(lstrFile)
            ' Trackbar percent becomes reader volume, e.g. 40 gives 0.4.
            fobjShakerTestReader.Volume = trkVibrationShaker.Value / 100.0F

            ' While the file plays, the manager's tone is silenced and its test flag is set.
            If vibManager IsNot Nothing Then
                vibManager.fbolBassTestRunning = True
                If vibManager.waveProvider IsNot Nothing Then
                    vibManager.waveProvider.Amplitude = 0
                End If
            End If

            fobjShakerTestOutput = New NAudio.Wave.WaveOutEvent()
            fobjShakerTestOutput.DeviceNumber = lintAudioDevice

            fobjShakerTestOutput.Init(fobjShakerTestReader)
            fobjShakerTestOutput.Play()

            fbolShakerTestRunning = True
            cmdShakerWavTest.Text = "Stop"

            WriteLog("[SHAKER WAV TEST] Started | " &
                 $"DeviceID={lintAudioDevice} | " &
                 $"Device={loSelected.fstrDisplayName} | " &
                 $"Volume={fobjShakerTestReader.Volume:F2} | " &
                 $"PlaybackState={fobjShakerTestOutput.PlaybackState}")

        Catch ex As Exception
            ' Cleanup errors are swallowed so the flags and the button text are still reset below.
            Try
                If fobjShakerTestOutput IsNot Nothing Then
                    fobjShakerTestOutput.Stop()
                    fobjShakerTestOutput.Dispose()
                    fobjShakerTestOutput = Nothing
                End If

                If fobjShakerTestReader IsNot Nothing Then
                    fobjShakerTestReader.Dispose()
                    fobjShakerTestReader = Nothing
                End If
            Catch
            End Try

            If vibManager IsNot Nothing Then
                vibManager.fbolBassTestRunning = False
            End If

            fbolShakerTestRunning = False
            cmdShakerWavTest.Text = "W&av"

            WriteLog("[SHAKER WAV TEST] Error: " & ex.Message)
            MessageBox.Show(ex.Message,
                        "Bass Shaker Test",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

End Class
