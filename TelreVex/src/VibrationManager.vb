' Turns simulator state into three outputs: camera shake offsets written to the shared
' gdblCurrentShakeX/gdblCurrentShakeY values, bass-shaker vibration set through the Frequency and
' Amplitude of a VibrationWaveProvider, and a looping taxi sound file whose volume follows ground
' speed. Start must hand over the provider and output device first, because every audio path exits
' while waveProvider is Nothing. Touchdowns and taxi bumps are stored as a frequency, an amplitude
' and an expiry time. ApplyAudioVibration and UpdateTaxiWavPlayer replay them on each update until
' that time passes, so they take priority over the continuous effects. User toggles and the shaker
' base frequency are read from the frmMain reference on every call.
Imports System.IO
Imports NAudio.Wave

Public Class VibrationManager

    ''' <summary>
    ''' Scales every camera offset these methods produce. The setter has no range check; only the
    ''' touchdown and shake formulas multiply by it, with no cap afterwards.
    ''' </summary>
    Private _fdblCameraIntensityMultiplier As Double = 1.0
    Public Property fdblCameraIntensityMultiplier As Double
        Get
            Return _fdblCameraIntensityMultiplier
        End Get
        Set(value As Double)
            _fdblCameraIntensityMultiplier = value
        End Set
    End Property

    ''' <summary>
    ''' Scales bass-shaker amplitudes in ApplyAudioVibration, UpdateTaxiWavPlayer, the touchdown
    ''' triggers and the taxi bumps. Most uses cap the product afterwards, so raising it past a
    ''' point stops changing the output.
    ''' </summary>
    Private _fsngShakerIntensityMultiplier As Single = 1.0F
    Public Property fsngShakerIntensityMultiplier As Single
        Get
            Return _fsngShakerIntensityMultiplier
        End Get
        Set(value As Single)
            _fsngShakerIntensityMultiplier = value
        End Set
    End Property

    ''' <summary>
    ''' Scales the taxi WAV volume, and the amplitude in the _V1 to _V3 audio methods,
    ''' ApplyAirAudioVibration and TriggerTouchdownEffect_V1.
    ''' </summary>
    Private _fsngTaxiAudioMultiplier As Single = 1.0F
    Public Property fsngTaxiAudioMultiplier As Single
        Get
            Return _fsngTaxiAudioMultiplier
        End Get
        Set(value As Single)
            _fsngTaxiAudioMultiplier = value
        End Set
    End Property

    Public fintCameraShakeIntensity As Integer = 14000
    ''' <summary>
    ''' While True, ApplyAudioVibration and UpdateTaxiWavPlayer leave the provider untouched, so an
    ''' outside test signal is not overwritten.
    ''' </summary>
    Public fbolBassTestRunning As Boolean = False
    ''' <summary>
    ''' Taxi-bump state written by TriggerTaxiBump. The effect counts as active while DateTime.Now
    ''' is before fdatTaxiBumpUntil, and fdatLastTaxiBump enforces the minimum gap between bumps.
    ''' </summary>
    Private fdatTaxiBumpUntil As DateTime = DateTime.MinValue
    Private fsngTaxiBumpAmplitude As Single = 0.0F
    Private fsngTaxiBumpFrequency As Single = 22.0F
    Private fdatLastTaxiBump As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Touchdown state written by TriggerTouchdownEffect(_V2). Until fdatTouchdownUntil passes, it
    ''' outranks every other shaker setting in ApplyAudioVibration and UpdateTaxiWavPlayer.
    ''' </summary>
    Private fdatTouchdownUntil As DateTime = DateTime.MinValue
    Private fsngTouchdownAmplitude As Single = 0.0F
    Private fsngTouchdownFrequency As Single = 20.0F

    ''' <summary>
    ''' Set by Start. StopManager stops and disposes it, so the manager owns the device after Start.
    ''' </summary>
    Public outputDevice As WaveOutEvent = Nothing
    Public waveProvider As VibrationWaveProvider = Nothing
    Private rand As New Random()
    Public fbolWasOnGround As Boolean = False
    Public fbolWasNoseGearOnGround As Boolean = False

    Private fdatLastCameraUpdateTime As DateTime = DateTime.MinValue ' Für FPS-unabhängige Berechnung
    Private _mainForm As frmMain ' Referenz auf frmMain

    ''' <summary>
    ''' The form reference must not be Nothing, because nearly every method reads its vibration
    ''' flags and shaker frequency without a check.
    ''' </summary>
    Public Sub New(mainForm As frmMain)
        _mainForm = mainForm ' Speichert die Referenz
    End Sub

    ''' <summary>
    ''' Only stores the two references; it opens no device and starts no playback. On an exception,
    ''' the output is released and the error is rethrown with its message wrapped.
    ''' </summary>
    Public Sub Start(externalProvider As VibrationWaveProvider, externalOutput As WaveOutEvent)
        Try
            waveProvider = externalProvider
            outputDevice = externalOutput
        Catch ex As Exception
            StopManager()
            Throw New Exception("Fehler beim Starten des Vibration Managers: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Releases only the output device. waveProvider keeps its reference, so the audio methods
    ''' still write Frequency and Amplitude to it afterwards.
    ''' </summary>
    Public Sub StopManager()
        If outputDevice IsNot Nothing Then
            outputDevice.Stop()
            outputDevice.Dispose()
            outputDevice = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Ground camera shake: random jitter that grows with speed, plus the flaps offsets, steering
    ''' and vertical-load terms. It assigns rather than adds to the globals, so it replaces any
    ''' touchdown offset added earlier in the same frame.
    ''' </summary>
    Public Sub ApplyCameraShake(groundSpeed As Double, accelVert As Double, noseGearAngle As Double, flapsX As Double, flapsY As Double)
        ' Below 1 kt the camera is held still, which also discards the flaps offsets passed in.
        If groundSpeed < 1.0 Then
            gdblCurrentShakeX = 0.0
            gdblCurrentShakeY = 0.0
            Exit Sub
        End If

        ' Reaches the 1.5 cap at 120 kt. At 40 kt it is 0.5, so the random part of each axis lies
        ' within ±0.0025 before flaps are added.
        Dim baseIntensity As Double = Math.Min(groundSpeed / 80.0, 1.5)
        Dim shakeX As Double = (rand.NextDouble() * 2 - 1) * 0.005 * baseIntensity + flapsX
        Dim shakeY As Double = (rand.NextDouble() * 2 - 1) * 0.005 * baseIntensity + flapsY

        ' Lenkwinkelvibration
        If groundSpeed > 10.0 AndAlso Math.Abs(noseGearAngle) > 0.1 Then
            ' Example: a 5-unit nose-gear angle at 30 kt gives 5 × 1 = 5, so X gains up to ±0.06.
            ' That is far larger than the base jitter, so steering dominates X while turning.
            Dim steeringIntensity As Double = Math.Abs(noseGearAngle) * (groundSpeed / 30.0)
            shakeX += (rand.NextDouble() * 2 - 1) * 0.012 * steeringIntensity
        End If

        ' Vertikale Vibration
        If Math.Abs(accelVert) > 12 Then
            ' Signed, not random: accelVert 15 shifts Y by +0.012 and −15 by −0.012, and anything
            ' within ±12 adds nothing.
            shakeY += accelVert * 0.0008
        End If

        gdblCurrentShakeX = shakeX * fdblCameraIntensityMultiplier
        gdblCurrentShakeY = shakeY * fdblCameraIntensityMultiplier
    End Sub


    ''' <summary>
    ''' Continuous shaker update. Priority runs touchdown window, then taxi-bump window (ground
    ''' only), then shaker toggle, then the air, taxi or rollout formula. Each branch ends with Exit
    ''' Sub, so exactly one setting wins per call.
    ''' </summary>
    Public Sub ApplyAudioVibration(ldblGroundSpeed As Double, accelVert As Double, engineThrust As Double, flapsAmp As Single, flapsFreq As Single, lbolOnGround As Boolean)
        If waveProvider Is Nothing OrElse fbolBassTestRunning Then Exit Sub

        ' Touchdown Effekt hat Priorität
        If DateTime.Now < fdatTouchdownUntil Then
            ' Replays the stored touchdown values on every call until the window expires, so the
            ' continuous formulas below cannot cut the pulse short.
            waveProvider.Frequency = fsngTouchdownFrequency
            waveProvider.Amplitude = fsngTouchdownAmplitude
            Exit Sub
        End If


        ' Taxi Bump hat Priorität (nur am Boden)
        If lbolOnGround AndAlso DateTime.Now < fdatTaxiBumpUntil Then
            waveProvider.Frequency = fsngTaxiBumpFrequency
            waveProvider.Amplitude = fsngTaxiBumpAmplitude
            Exit Sub
        End If

        ' Safety
        If Not lbolOnGround Then
            ' Clears any pending bump once airborne, so a bump triggered just before lift-off
            ' cannot replay after landing.
            fdatTaxiBumpUntil = DateTime.MinValue
            fsngTaxiBumpAmplitude = 0.0F
        End If

        ' Wenn Shaker deaktiviert -> gar nicht vibrieren
        If Not _mainForm.fbolVibrationBassShaker Then
            waveProvider.Amplitude = 0.0F
            Exit Sub
        End If


        ' The flaps toggle zeroes the flaps contribution here, so the branches below need no
        ' separate check, apart from the air branch, which repeats it.
        Dim lsngEffectiveFlapsAmp As Single = If(_mainForm.fbolVibrationFlaps, flapsAmp, 0.0F)

        ' Divides by 100, so engineThrust is expected on a 0–100 scale here, unlike the 25000
        ' divisor in the _V methods. Thrust 50 gives 0.5, and negative thrust counts as 0.
        Dim thrustNormalized As Single = CSng(Math.Max(engineThrust, 0.0) / 100.0)
        Dim verticalVibeEffect As Double = Math.Abs(accelVert)

        ' Default frequency for every branch; the air branch may replace it with the flaps
        ' frequency.
        waveProvider.Frequency = _mainForm.fsngShakerFrequency

        ' -- Option A: Wenn die Maschine in der Luft ist --
        If Not lbolOnGround Then
            ' In der Luft: prüfen, ob irgendeine Flap-Bewegung (tatsächliches Ausfahren) vorliegt.
            Dim airVibeAmp As Single = 0.0F

            ' Example: flaps amplitude 0.03 becomes 0.09, while 0.05 or more saturates at 0.12.
            ' The final amplitude is therefore at most 0.12 × the shaker multiplier, capped at
            ' 0.3.
            If _mainForm.fbolVibrationFlaps AndAlso lsngEffectiveFlapsAmp > 0.001F Then
                ' Verstärken (aber nicht in die Sättigung)
                airVibeAmp = Math.Min(lsngEffectiveFlapsAmp * 3.0F, 0.12F)

                ' Frequenz vom Xplane-Flaps (statt fixem 22 Hz)
                If flapsFreq >= 15.0F AndAlso flapsFreq <= 40.0F Then
                    ' The flaps frequency is used only inside 15–40 Hz; anything outside,
                    ' including the 0 Hz that CalculateFlapsBuffeting returns, falls back to the
                    ' form's frequency.
                    waveProvider.Frequency = flapsFreq
                Else
                    waveProvider.Frequency = _mainForm.fsngShakerFrequency
                End If
            Else
                ' Keine Klappenbewegung -> neutrale Frequenz oder keine Vibration
                waveProvider.Frequency = _mainForm.fsngShakerFrequency ' Oder irgendein neutraler Wert
            End If

            waveProvider.Amplitude = Math.Min(airVibeAmp * fsngShakerIntensityMultiplier, 0.3F)
            ' Audit-Log mit korrektem Intervall
            Static fdatLastAuditTime As DateTime = DateTime.MinValue
            ' The Static timestamp keeps its value between calls, so this logs at most once every
            ' 2 seconds, and only while flaps contribute.
            If DateTime.Now >= fdatLastAuditTime AndAlso lsngEffectiveFlapsAmp > 0.001F Then
                WriteLog("[FLAPS SHAKER NEW] " &
                            $"RawAmp={lsngEffectiveFlapsAmp:F3} | " &
                            $"AirAmp={airVibeAmp:F3} | " &
                            $"Multiplier={fsngShakerIntensityMultiplier:F3} | " &
                            $"FinalAmp={waveProvider.Amplitude:F3} | " &
                            $"Hz={waveProvider.Frequency:F1}")
                fdatLastAuditTime = DateTime.Now.AddSeconds(2)
            End If

            Exit Sub
        Else
            ' --- Am Boden: Taxi vs. Rollout ---

            ' Taxi (aktuell ohne komplettes Wegfallen der Flap-Vibration)
            If ldblGroundSpeed < 2.0 Then
                ' Taxi below 2 kt: deployed flaps above 0.05 add in full, and thrust above 10 %
                ' adds up to 0.2. Example: thrust 50 and no flaps gives 0.1 × multiplier.
                Dim taxiVibeAmp As Single = 0.0F

                If lsngEffectiveFlapsAmp > 0.05F Then
                    ' Leichte Flap-Vorhersehung am Boden (nur wenn wirklich ausgefahren)
                    taxiVibeAmp += lsngEffectiveFlapsAmp
                End If

                If thrustNormalized > 0.1F Then
                    taxiVibeAmp += (thrustNormalized * 0.2F)
                End If

                waveProvider.Frequency = _mainForm.fsngShakerFrequency  ' 15–35 Hz, typisch 24 für Flaps
                waveProvider.Amplitude = Math.Min(taxiVibeAmp * fsngShakerIntensityMultiplier, 0.3F)
                Exit Sub

                ' Rollout
            Else
                ' Kein Shaker oberhalb von 60 Knoten → keine Vibration
                If ldblGroundSpeed > 60 Then
                    ' Between 2 and 60 kt the rollout rumble runs; above 60 kt the shaker is
                    ' silent until the aircraft slows or a timed effect fires.
                    waveProvider.Amplitude = 0.0F
                    Exit Sub
                End If

                ' Basisamp ~0.40F @ 60 kts
                Dim rolloutVibeAmp As Single = CSng(Math.Min(ldblGroundSpeed / 150.0, 0.45))

                ' Example at 30 kt, thrust 50, no flaps and accelVert 2: 0.2 + 0.05 + min(0.05,
                ' 0.08) = 0.3, then × multiplier with a 0.6 cap. Because speed is at most 60 here,
                ' the 0.45 cap above is never reached.
                rolloutVibeAmp += (thrustNormalized * 0.1F)
                rolloutVibeAmp += lsngEffectiveFlapsAmp
                ' Uses the magnitude only, so upward and downward load add the same rumble,
                ' limited to 0.08 from an accelVert of 3.2.
                If verticalVibeEffect > 0.15 Then
                    Dim lsngVerticalVibeDamp As Single = CSng(Math.Min(verticalVibeEffect * 0.025, 0.08))
                    rolloutVibeAmp += lsngVerticalVibeDamp
                End If

                waveProvider.Frequency = _mainForm.fsngShakerFrequency  ' oder dynamisch angepasst
                waveProvider.Amplitude = Math.Min(rolloutVibeAmp * fsngShakerIntensityMultiplier, 0.6F)
                Exit Sub
            End If
        End If
    End Sub


    ''' <summary>
    ''' Shaker setting without timed effects or an air branch. Speed alone selects taxi (below 2 kt)
    ''' or rollout, and thrust is normalized against 25000.
    ''' </summary>
    Public Sub ApplyAudioVibration_V3(groundSpeed As Double, accelVert As Double, engineThrust As Double, flapsAmp As Single, flapsFreq As Single)
        If waveProvider Is Nothing Then Exit Sub

        If Not _mainForm.fbolVibrationBassShaker Then
            waveProvider.Amplitude = 0.0F
            Exit Sub
        End If

        ' Shaker-Teil (bleibt gleich)
        Dim effectiveFlapsAmp As Single = flapsAmp
        If Not _mainForm.fbolVibrationFlaps Then
            effectiveFlapsAmp = 0.0F
        End If
        Dim thrustNormalized As Single = CSng(Math.Max(engineThrust, 0.0) / 25000.0)
        Dim verticalVibeEffect As Double = Math.Abs(accelVert)

        ' Taxi und Rollout
        If groundSpeed < 2.0 Then
            If effectiveFlapsAmp > 0.05F Then
                ' Clamps the flaps frequency into 15–35 Hz. This also turns a 0 Hz input into 15
                ' Hz.
                waveProvider.Frequency = Math.Max(15.0F, Math.Min(flapsFreq, 35.0F))
                waveProvider.Amplitude = Math.Min(effectiveFlapsAmp * fsngTaxiAudioMultiplier, 0.3F)
            ElseIf thrustNormalized > 0.1F Then
                waveProvider.Frequency = 14.0F
                waveProvider.Amplitude = Math.Min(thrustNormalized * 0.2F * fsngTaxiAudioMultiplier, 0.3F)
            Else
                waveProvider.Amplitude = 0.0F
            End If
        Else
            ' Frequency rises with speed: 12 Hz at standstill, 22 Hz at 50 kt, 32 Hz at 100 kt,
            ' with no upper clamp.
            waveProvider.Frequency = CSng(12.0 + (groundSpeed * 0.2F))
            Dim resultingVibeAmp As Single = (CSng(groundSpeed / 150.0) + (thrustNormalized * 0.15F) + effectiveFlapsAmp)
            ' The 0.5 cap applies before the vertical term, so a hard jolt can still lift the
            ' total above 0.5. Example: accelVert 20 adds 0.5, and the final cap is 1.0.
            resultingVibeAmp = Math.Min(resultingVibeAmp, 0.5F)
            If Math.Abs(verticalVibeEffect) > 12.0F Then
                resultingVibeAmp += CSng(Math.Abs(verticalVibeEffect) * 0.025F)
            End If
            ' Deployed flaps replace the speed-based frequency with the form's shaker frequency.
            If effectiveFlapsAmp > 0.05F Then
                waveProvider.Frequency = _mainForm.fsngShakerFrequency
            End If
            waveProvider.Amplitude = Math.Min(resultingVibeAmp * fsngTaxiAudioMultiplier, 1.0F)
        End If
    End Sub


    ''' <summary>
    ''' Same structure as ApplyAudioVibration_V3, except that the flaps toggle is not consulted and
    ''' deployed flaps force a fixed 24 Hz during rollout.
    ''' </summary>
    Public Sub ApplyAudioVibration_V2(groundSpeed As Double, accelVert As Double, engineThrust As Double, flapsAmp As Single, flapsFreq As Single)
        If waveProvider Is Nothing Then Exit Sub

        If Not _mainForm.fbolVibrationBassShaker Then
            waveProvider.Amplitude = 0.0F
            Exit Sub
        End If

        Dim thrustNormalized As Single = CSng(Math.Max(engineThrust, 0.0) / 25000.0)
        Dim verticalVibeEffect As Double = Math.Abs(accelVert)

        ' Taxi und Rollout
        If groundSpeed < 2.0 Then
            If flapsAmp > 0.05F Then
                waveProvider.Frequency = Math.Max(15.0F, Math.Min(flapsFreq, 35.0F))
                waveProvider.Amplitude = Math.Min(flapsAmp * fsngTaxiAudioMultiplier, 0.3F)
            ElseIf thrustNormalized > 0.1F Then
                waveProvider.Frequency = 14.0F
                waveProvider.Amplitude = Math.Min(thrustNormalized * 0.2F * fsngTaxiAudioMultiplier, 0.3F)
            Else
                waveProvider.Amplitude = 0.0F
            End If
        Else
            waveProvider.Frequency = CSng(12.0 + (groundSpeed * 0.2F))
            Dim resultingVibeAmp As Single = (CSng(groundSpeed / 150.0) + (thrustNormalized * 0.15F) + flapsAmp)
            resultingVibeAmp = Math.Min(resultingVibeAmp, 0.5F)
            If Math.Abs(verticalVibeEffect) > 12.0F Then
                resultingVibeAmp += CSng(Math.Abs(verticalVibeEffect) * 0.025F)
            End If
            If flapsAmp > 0.05F Then
                waveProvider.Frequency = 24.0F
            End If
            waveProvider.Amplitude = Math.Min(resultingVibeAmp * fsngTaxiAudioMultiplier, 1.0F)
        End If
    End Sub

    ''' <summary>
    ''' Here the shaker flag is checked per branch. The flaps branch in taxi runs even when the
    ''' shaker is off, and with the shaker off the rollout vibrates only on a vertical load above
    ''' 12, at 38 Hz.
    ''' </summary>
    Public Sub ApplyAudioVibration_V1(groundSpeed As Double, accelVert As Double, engineThrust As Double, flapsAmp As Single, flapsFreq As Single)
        If waveProvider Is Nothing Then Exit Sub

        Dim thrustNormalized As Single = CSng(Math.Max(engineThrust, 0.0) / 25000.0)
        Dim verticalVibeEffect As Double = Math.Abs(accelVert)

        ' Taxi und Rollout
        If groundSpeed < 2.0 Then
            If flapsAmp > 0.05F Then
                ' Wenn Flaps nicht null sind, verwende die ursprüngliche Frequenz.
                waveProvider.Frequency = flapsFreq
                waveProvider.Amplitude = Math.Min(flapsAmp * fsngTaxiAudioMultiplier, 0.3F)
            ElseIf thrustNormalized > 0.1F AndAlso _mainForm.fbolVibrationBassShaker Then
                ' Wenn Flaps null sind und nur Schub vorhanden ist, verwende die Basisfrequenz 14Hz.
                waveProvider.Frequency = 14.0F
                waveProvider.Amplitude = Math.Min(thrustNormalized * 0.2F * fsngTaxiAudioMultiplier, 0.3F)
            Else
                ' Wenn alles null ist, keine Vibration.
                waveProvider.Amplitude = 0.0F
            End If
        Else
            If _mainForm.fbolVibrationBassShaker Then
                waveProvider.Frequency = CSng(12.0 + (groundSpeed * 0.2F))
                Dim resultingVibeAmp As Single = (CSng(groundSpeed / 150.0) + (thrustNormalized * 0.15F) + flapsAmp)
                resultingVibeAmp = Math.Min(resultingVibeAmp, 0.5F)

                If Math.Abs(verticalVibeEffect) > 12.0F Then
                    resultingVibeAmp += CSng(Math.Abs(verticalVibeEffect) * 0.025F)
                End If
                waveProvider.Amplitude = Math.Min(resultingVibeAmp * fsngTaxiAudioMultiplier, 1.0F)
            Else
                ' Wenn der Shaker AUS ist, nur bei starker Vertikalbeschleunigung vibrieren.
                If Math.Abs(verticalVibeEffect) > 12.0F Then
                    waveProvider.Frequency = 38.0F
                    ' Example: accelVert 30 gives 0.75 × multiplier, capped at 1.0.
                    waveProvider.Amplitude = CSng(Math.Min(Math.Abs(verticalVibeEffect) * 0.025F * fsngTaxiAudioMultiplier, 1.0))
                Else
                    waveProvider.Amplitude = 0.0F
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Flaps buffet as a pair of camera offsets and a shaker amplitude returned ByRef. audioFreq is
    ''' always returned as 0, so the caller's frequency selection decides the pitch.
    ''' </summary>
    Public Sub CalculateFlapsBuffeting(ldblFlapsIndex As Double, ldblIas As Double, ByRef camX As Double, ByRef camY As Double, ByRef audioAmp As Single, ByRef audioFreq As Single)
        ' The outputs are zeroed before the guard, so an early exit leaves the caller with silence
        ' and no shake rather than stale values.
        camX = 0.0 : camY = 0.0 : audioAmp = 0.0F : audioFreq = 0.0F
        ' Exits when flaps are retracted (index ≤ 0) or IAS is below 100 kt.
        If ldblFlapsIndex <= 0 OrElse ldblIas < 100 Then Exit Sub

        ' 1. Geschwindigkeits-Faktor (nur ab 100 Knoten)
        Dim speedFactor As Double = Math.Min(Math.Pow((ldblIas / 200.0), 2.0), 1.5)

        ' 2. Klappen-Faktor (erst ab höheren Stufen wird es richtig bumpy)
        Dim xpFlapsFactor As Double = Math.Pow((ldblFlapsIndex / 8.0), 1.5)

        ' 3. Kombinierter Shake-Wert
        Dim finalShake As Double = 0.012 * speedFactor * xpFlapsFactor

        ' Zufällige chaotische Basis-Bewegung
        camX = ((rand.NextDouble() * 2 - 1) * finalShake)
        ' Example: IAS 200 and index 8 give speedFactor 1 and flapsFactor 1, so each axis lies
        ' within ±0.012. Index 2 at the same speed gives a flapsFactor of 0.125 and ±0.0015.
        ' speedFactor reaches its 1.5 cap near 245 kt.
        camY = ((rand.NextDouble() * 2 - 1) * finalShake)

        ' Zeigt genau, welche Stufe getroffen wurde (1-8)
        WriteLog("[FLAPS RESULT] " &
                $"Index={ldblFlapsIndex:F0} | " &
                $"IAS={ldblIas:F1} | " &
                $"X={camX:F6} | Y={camY:F6}")


        ' Audio nur für Bass Shaker betreiben.
        If _mainForm.fbolVibrationBassShaker Then
            ' Same factors as the camera: IAS 200 with index 8 gives 0.08. The 0.25 cap is reached
            ' only when speedFactor × flapsFactor exceeds 3.125, which the caps of 1.5 and 1 for
            ' index 8 never allow.
            audioAmp = CSng(Math.Min((0.08 * speedFactor * xpFlapsFactor), 0.25))
        End If
    End Sub


    ''' <summary>
    ''' Unlike CalculateFlapsBuffeting, the ByRef outputs are not reset on early exit, and the speed
    ''' factor has no cap. Example: IAS 300 and index 4 give 2.25 × 1.2, for a shake of ±0.0081 and
    ''' an audio amplitude of 0.27.
    ''' </summary>
    Public Sub CalculateFlapsBuffeting_V1(flapsIndex As Double, ias As Double, ByRef camX As Double, ByRef camY As Double, ByRef audioAmp As Single, ByRef audioFreq As Single)
        If flapsIndex = 0 OrElse ias < 100 Then Exit Sub
        Dim speedFactor As Double = (ias / 200.0) ^ 2
        Dim flapsFactor As Double = flapsIndex * 0.3
        Dim shakeAmount As Double = 0.003 * speedFactor * flapsFactor
        camX = ((rand.NextDouble() * 2 - 1) * shakeAmount)
        camY = ((rand.NextDouble() * 2 - 1) * shakeAmount)
        ' Frequenz-Offset abhängig vom Shaker-Modus
        If _mainForm.fbolVibrationBassShaker Then
            ' Index 4 gives 22 Hz for the shaker, or 75 Hz on the headphone path below.
            audioFreq = CSng(16.0 + (flapsIndex * 1.5))
        Else
            ' Für normale Kopfhörer höher in den Hörbereich verschieben
            audioFreq = CSng(55.0 + (flapsIndex * 5.0))
        End If
        audioAmp = CSng(0.1F * speedFactor * flapsFactor)
    End Sub

    ''' <summary>
    ''' Assigns rather than adds, so it replaces whatever shake an earlier method put into the
    ''' globals for this frame.
    ''' </summary>
    Public Sub ApplyAirCameraShake(flapsX As Double, flapsY As Double)
        ' Spezialfall: Wenn alles Null ist, ist Stille -> Kamera auf 0 setzen
        If flapsX = 0.0 AndAlso flapsY = 0.0 Then
            ' The multiplier would also give 0 here; the early exit just skips the multiplication.
            gdblCurrentShakeX = 0.0
            gdblCurrentShakeY = 0.0
            Exit Sub
        End If
        ' Berechnete Werte mit der Slider-Einstellung skalieren
        gdblCurrentShakeX = flapsX * fdblCameraIntensityMultiplier
        gdblCurrentShakeY = flapsY * fdblCameraIntensityMultiplier
    End Sub

    ''' <summary>
    ''' Airborne shaker from the flaps values alone. Amplitudes up to 0.01 silence it, and the
    ''' result is capped at 0.8 after the taxi audio multiplier.
    ''' </summary>
    Public Sub ApplyAirAudioVibration(flapsAmp As Single, flapsFreq As Single)
        If waveProvider Is Nothing Then Exit Sub

        If flapsAmp > 0.01F Then
            ' Unterscheidung nach dem Shaker-Modus
            If _mainForm.fbolVibrationBassShaker Then
                ' Modus AN: Tiefe, Bass-Vibrationen
                waveProvider.Frequency = flapsFreq
            Else
                ' Modus AUS: Höhere, Kopfhörer-freundliche Frequenz (+40Hz)
                waveProvider.Frequency = flapsFreq + 40.0F
            End If

            waveProvider.Amplitude = Math.Min(flapsAmp * fsngTaxiAudioMultiplier, 0.8F)
        Else
            waveProvider.Amplitude = 0.0F
        End If
    End Sub

    ''' <summary>
    ''' Landing impulse. It starts a timed shaker pulse that ApplyAudioVibration and
    ''' UpdateTaxiWavPlayer keep replaying, and adds a downward camera kick to the current shake
    ''' values.
    ''' </summary>
    Public Sub TriggerTouchdownEffect(ldblTouchdownVS As Double, isNoseGear As Boolean)
        ' The sign of the vertical speed is dropped, so −250 and 250 fpm give the same effect.
        ldblTouchdownVS = Math.Abs(ldblTouchdownVS)


        If waveProvider IsNot Nothing AndAlso _mainForm.fbolVibrationBassShaker Then

            Dim ampIntensity As Single

            If isNoseGear Then
                fsngTouchdownFrequency = 26.0F
                ' Nose-gear amplitude does not depend on vertical speed and is not capped, unlike
                ' the main-gear branch.
                ampIntensity = 0.35F * fsngShakerIntensityMultiplier  ' konstant schwach
                fdatTouchdownUntil = DateTime.Now.AddMilliseconds(250)
            Else
                fsngTouchdownFrequency = 22.0F

                Dim lsngBaseIntensity As Single
                ' Cases are tested top-down, so the first bound the value is below wins. Example:
                ' 250 fpm lands in "< 300" and gives 0.6; 500 fpm gives 0.9.
                Select Case ldblTouchdownVS
                    Case Is < 100.0R : lsngBaseIntensity = 0.3F
                    Case Is < 200.0R : lsngBaseIntensity = 0.45F
                    Case Is < 300.0R : lsngBaseIntensity = 0.6F
                    Case Is < 450.0R : lsngBaseIntensity = 0.75F
                    Case Else : lsngBaseIntensity = 0.9F
                End Select

                ampIntensity = Math.Min(lsngBaseIntensity * fsngShakerIntensityMultiplier, 0.9F)
                ' The main-gear pulse lasts 400 ms, against 250 ms for the nose gear.
                fdatTouchdownUntil = DateTime.Now.AddMilliseconds(400)
            End If

            fsngTouchdownAmplitude = ampIntensity

            ' Unmittelbar überschreiben
            waveProvider.Frequency = fsngTouchdownFrequency
            ' Writing the values immediately makes the pulse start now instead of at the next
            ' update call.
            waveProvider.Amplitude = fsngTouchdownAmplitude

            WriteLog("[TOUCHDOWN EFFECT] " &
                    $"NoseGear={isNoseGear} | " &
                    $"VS={ldblTouchdownVS:F0} | " &
                    $"Amp={fsngTouchdownAmplitude:F3} | " &
                    $"Hz={fsngTouchdownFrequency:F0}")
        End If



        ' Force proportional zur Vertical Speed berechnen (300 FPM als Referenz) und limitieren
        Dim lsngForce As Double = Math.Min(Math.Max(ldblTouchdownVS / 300, 0.3), 1.5)

        ' Kamera X Schaukeln
        Dim camX As Double = (rand.NextDouble() * 2 - 1) * 0.008 * lsngForce * fdblCameraIntensityMultiplier
        Dim camY As Double
        ' Bugrad: konstanter Ausschlag, unabhängig von der Vertical Speed
        If isNoseGear Then
            ' Example with multiplier 1: the nose gear always drops Y by 0.025, while a 250 fpm
            ' main-gear touchdown drops it by 0.025 × 0.833 ≈ 0.021.
            camY = -0.025 * fdblCameraIntensityMultiplier
        Else
            camY = -0.025 * lsngForce * fdblCameraIntensityMultiplier
        End If

        ' Auf aktuelle Kamerawerte addieren
        gdblCurrentShakeX += camX
        ' Added, not assigned, so the kick stacks on the current shake. The next ApplyCameraShake
        ' or ApplyAirCameraShake call assigns new values and removes it.
        gdblCurrentShakeY += camY
    End Sub


    ''' <summary>
    ''' Variant driven by vertical acceleration instead of vertical speed, with shorter pulses (140
    ''' or 220 ms) and lower frequencies.
    ''' </summary>
    Public Sub TriggerTouchdownEffect_V2(accelVert As Double, isNoseGear As Boolean)
        Dim lsngForce As Double = Math.Abs(accelVert)
        ' Magnitudes below 5 are replaced by 15, so a missing or tiny reading still gives a
        ' noticeable impact.
        If lsngForce < 5.0 Then lsngForce = 15.0

        If waveProvider IsNot Nothing AndAlso _mainForm.fbolVibrationBassShaker Then
            If isNoseGear Then
                fsngTouchdownFrequency = 24.0F
                fsngTouchdownAmplitude = 0.3F * fsngShakerIntensityMultiplier
                fdatTouchdownUntil = DateTime.Now.AddMilliseconds(140)
            Else
                fsngTouchdownFrequency = 18.0F
                ' Example: force 30 gives 0.3 + 0.25 = 0.55. The 0.7 cap applies before the
                ' multiplier and the 0.8 cap after it.
                Dim dynamicAmp As Single = CSng(0.3 + (lsngForce / 120.0))
                dynamicAmp = Math.Min(dynamicAmp, 0.7F) * fsngShakerIntensityMultiplier
                fsngTouchdownAmplitude = Math.Min(dynamicAmp, 0.8F)
                fdatTouchdownUntil = DateTime.Now.AddMilliseconds(220)
            End If

            ' Unmittelbar überschreiben
            waveProvider.Frequency = fsngTouchdownFrequency
            waveProvider.Amplitude = fsngTouchdownAmplitude

            WriteLog("[TOUCHDOWN EFFECT] " &
                    $"NoseGear={isNoseGear} | " &
                    $"Force={lsngForce:F1} | " &
                    $"Amp={fsngTouchdownAmplitude:F3} | " &
                    $"Hz={fsngTouchdownFrequency:F0}")
        End If

        '--> Camera Einstellungen :
        Dim camX As Double = (rand.NextDouble() * 2 - 1) * 0.008 * fdblCameraIntensityMultiplier
        Dim camY As Double = 0
        If isNoseGear Then
            camY = -0.04 * fdblCameraIntensityMultiplier
        Else
            ' Force 30 gives a camera drop of 0.045 × multiplier. The floor of 15 guarantees at
            ' least 0.0225.
            camY = -(lsngForce * 0.0015) * fdblCameraIntensityMultiplier
        End If

        gdblCurrentShakeX += camX
        gdblCurrentShakeY += camY
    End Sub

    ''' <summary>
    ''' Sets the provider directly without a touchdown window, so the next ApplyAudioVibration call
    ''' overwrites it. The pitch depends on the shaker flag, and this runs even when the shaker is
    ''' off.
    ''' </summary>
    Public Sub TriggerTouchdownEffect_V1(accelVert As Double, isNoseGear As Boolean)
        Dim lsngForce As Double = Math.Abs(accelVert)
        If lsngForce < 5.0 Then lsngForce = 15.0

        '--> Audio Einstellungen je nach Haupt- oder Bugfahrwerk
        If waveProvider IsNot Nothing Then
            If isNoseGear Then
                waveProvider.Frequency = If(_mainForm.fbolVibrationBassShaker, 18.0F, 48.0F)
                waveProvider.Amplitude = CSng(Math.Min(0.5 * fsngTaxiAudioMultiplier, 1.0))
            Else
                waveProvider.Frequency = If(_mainForm.fbolVibrationBassShaker, 10.0F, 35.0F)
                ' Force 20 gives 0.5 × taxi multiplier, with a cap of 1.0.
                waveProvider.Amplitude = CSng(Math.Min(lsngForce / 40.0 * fsngTaxiAudioMultiplier, 1.0))
            End If
        End If

        '--> Camera Einstellungen :
        Dim camX As Double = (rand.NextDouble() * 2 - 1) * 0.008 * fdblCameraIntensityMultiplier
        Dim camY As Double = 0
        If isNoseGear Then
            camY = -0.04 * fdblCameraIntensityMultiplier
        Else
            camY = -(lsngForce * 0.0015) * fdblCameraIntensityMultiplier
        End If

        gdblCurrentShakeX += camX
        gdblCurrentShakeY += camY
    End Sub

    ' Variablen für den Taxi-Player
    Private taxiWaveReader As AudioFileReader = Nothing
    ''' <summary>
    ''' The taxi player chain is reader → LoopStream → WaveOutEvent. All three are created by
    ''' StartTaxiWavPlayer and released by StopTaxiWavPlayer, and the reader's Volume is what
    ''' UpdateTaxiWavPlayer adjusts.
    ''' </summary>
    Private taxiLoopStream As LoopStream = Nothing
    Private taxiAudioOutput As WaveOutEvent = Nothing

    ' LoopStream-Klasse (als verschachtelte Klasse)
    Public Class LoopStream
        Inherits WaveStream

        ''' <summary>
        ''' Wraps a source stream and rewinds it to 0 whenever it runs dry, so playback never
        ''' reaches an end. Format, length and position pass through to the source.
        ''' </summary>
        Private sourceStream As WaveStream

        Public Sub New(sourceStream As WaveStream)
            Me.sourceStream = sourceStream
        End Sub

        Public Overrides ReadOnly Property WaveFormat As WaveFormat
            Get
                Return Me.sourceStream.WaveFormat
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return Me.sourceStream.Length
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return Me.sourceStream.Position
            End Get
            Set(value As Long)
                Me.sourceStream.Position = value
            End Set
        End Property

        ''' <summary>
        ''' Fills the whole requested count by wrapping around. Example: a request of 4096 with 1000
        ''' bytes left reads 1000, gets 0, rewinds, then reads the remaining 3096 from the start.
        ''' </summary>
        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            Dim totalBytesRead As Integer = 0

            While totalBytesRead < count
                Dim bytesRead As Integer = Me.sourceStream.Read(buffer, offset + totalBytesRead, count - totalBytesRead)
                If bytesRead = 0 Then
                    ' A zero-byte read at position 0 means the source holds no data. Rewinding
                    ' would loop forever, so the method returns what it has, possibly 0, which
                    ' ends playback.
                    If sourceStream.Position = 0 Then
                        ' Leerer Stream, nicht zurücksetzen zur Vermeidung von Endlosschleife
                        Exit While
                    End If
                    sourceStream.Position = 0
                End If
                ' Adding 0 after a rewind is harmless, because the next pass reads from the start.
                totalBytesRead += bytesRead
            End While

            Return totalBytesRead
        End Function
    End Class


    ''' <summary>
    ''' Any previous player is released first, so repeated calls never leave two outputs playing. A
    ''' missing file or an exception is only logged, not thrown, and leaves the player stopped.
    ''' </summary>
    Public Sub StartTaxiWavPlayer(lstrFilePath As String)
        Try
            StopTaxiWavPlayer()

            If Not File.Exists(lstrFilePath) Then
                WriteLog("[VIBRATION] Taxi-WAV nicht gefunden: " & lstrFilePath)
                Exit Sub
            End If

            ' Starts at volume 0, so nothing is heard until UpdateTaxiWavPlayer fades it up with
            ' ground speed.
            taxiWaveReader = New AudioFileReader(lstrFilePath) With {
                .Volume = 0.0F ' Start leise
            }

            taxiLoopStream = New LoopStream(taxiWaveReader)

            taxiAudioOutput = New WaveOutEvent()
            ' WaveOutEvent with no device set plays on the default output device, separate from
            ' the outputDevice passed to Start.
            taxiAudioOutput.Init(taxiLoopStream)
            taxiAudioOutput.Play()

            WriteLog("[VIBRATION] Taxi-WAV über Windows-Standardgerät gestartet.")
        Catch ex As Exception
            StopTaxiWavPlayer()
            WriteLog("[VIBRATION] Fehler beim Starten des Taxi-WAV: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Disposes consumer before source: output, then loop wrapper, then reader. Fields are cleared
    ''' so IsTaxiWavRunning turns False. Exceptions are swallowed without logging.
    ''' </summary>
    Public Sub StopTaxiWavPlayer()
        Try
            If taxiAudioOutput IsNot Nothing Then
                taxiAudioOutput.Stop()
                taxiAudioOutput.Dispose()
                taxiAudioOutput = Nothing
            End If

            If taxiLoopStream IsNot Nothing Then
                taxiLoopStream.Dispose()
                taxiLoopStream = Nothing
            End If

            If taxiWaveReader IsNot Nothing Then
                taxiWaveReader.Dispose()
                taxiWaveReader = Nothing
            End If
        Catch ex As Exception
            ' Kein WriteLog hier, da bei Kartentausch laufend aufgerufen wird.
        End Try
    End Sub

    Public ReadOnly Property IsTaxiWavRunning As Boolean
        Get
            ' Reports only whether the objects exist, not whether the output device is actually
            ' playing.
            Return taxiAudioOutput IsNot Nothing AndAlso taxiWaveReader IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Per-update taxi handler. It fades the WAV volume toward a speed-based target and, following
    ''' the same timed-effect priority as ApplyAudioVibration, sets the shaker. It does nothing
    ''' until StartTaxiWavPlayer has created a reader.
    ''' </summary>
    Public Sub UpdateTaxiWavPlayer(ldblGroundSpeed As Double)
        If taxiWaveReader Is Nothing Then Exit Sub


        ' Static, so it survives between calls and throttles the status log to once every 2
        ' seconds.
        Static ldatLastLogTime As DateTime = DateTime.MinValue


        Try
            ' Lineare Lautstärkekurve ab 2 Knoten
            ' Bei 0 bis 1.9 Knoten: Volume = 0
            ' Ab 2 Knoten: Volume steigt linear bis 30 Knoten auf 1.0 (das reicht für Boden T-Speed)
            Dim lsngNormalizedSpeed As Double = Math.Min(Math.Max((ldblGroundSpeed - 2.0) / 28.0, 0.0), 1.0)

            ' Example at 16 kt: normalized (16 − 2) / 28 = 0.5, so the volume is 0.2 + 0.4 = 0.6.
            ' It jumps from 0 to 0.2 at 2 kt, reaches 1.0 at 30 kt, and drops to 0 above 60 kt.
            Dim lsngReaderVolume As Single = 0.0F
            If ldblGroundSpeed >= 2.0 AndAlso ldblGroundSpeed <= 60 Then
                lsngReaderVolume = CSng(0.2 + (lsngNormalizedSpeed * 0.8))
            End If

            ' The multiplier applies after the speed curve, and the card volume never exceeds 0.8.
            Dim lsngMaxCardVolume As Single = Math.Min(lsngReaderVolume * fsngTaxiAudioMultiplier, 0.8F)

            ' Volume weich angleichen
            If taxiWaveReader.Volume < lsngMaxCardVolume Then
                ' Moves at most 0.02 per call, so going from 0 to 0.6 takes 30 calls. The call
                ' rate therefore sets the fade time.
                taxiWaveReader.Volume = Math.Min(taxiWaveReader.Volume + 0.02F, lsngMaxCardVolume)
            ElseIf taxiWaveReader.Volume > lsngMaxCardVolume Then
                taxiWaveReader.Volume = Math.Max(taxiWaveReader.Volume - 0.02F, lsngMaxCardVolume)
            End If


            ' Bass Shaker für Taxiing nur wenn shaker=true und gs ist >=2 und <=60 Kt
            ' GroundEffects dürfen niemals überschrieben werden
            If fbolBassTestRunning OrElse Not (waveProvider IsNot Nothing) Then
            ElseIf DateTime.Now < fdatTouchdownUntil Then
                ' Touchdown outranks a taxi bump. Unlike ApplyAudioVibration, the bump branch here
                ' is not limited to on-ground.
                waveProvider.Frequency = fsngTouchdownFrequency
                waveProvider.Amplitude = fsngTouchdownAmplitude
            ElseIf DateTime.Now < fdatTaxiBumpUntil Then
                waveProvider.Frequency = fsngTaxiBumpFrequency
                waveProvider.Amplitude = fsngTaxiBumpAmplitude

            ElseIf _mainForm.fbolVibrationBassShaker AndAlso ldblGroundSpeed >= 2.0 AndAlso ldblGroundSpeed <= 60 Then
                waveProvider.Frequency = _mainForm.fsngShakerFrequency

                Dim ampBasis As Single = 0.0F
                ' Stepped rather than continuous: 3 kt gives 0.04, 15 kt 0.11, and 30–60 kt 0.2,
                ' before the shaker multiplier and the 0.6 cap.
                Select Case ldblGroundSpeed
                    Case Is < 5.0
                        ampBasis = 0.04F
                    Case Is < 10.0
                        ampBasis = 0.07F
                    Case Is < 20.0
                        ampBasis = 0.11F
                    Case Is < 30.0
                        ampBasis = 0.16F
                    Case Else
                        ampBasis = 0.2F
                End Select
                waveProvider.Amplitude = Math.Min(ampBasis * fsngShakerIntensityMultiplier, 0.6F)
            Else
                waveProvider.Amplitude = 0.0F

            End If

            If DateTime.Now >= ldatLastLogTime Then
                Dim lsngShakerRelevantAmplitude As Single = 0.0F
                Dim lsngShakerRelevantFrequency As Single = 0.0F

                If waveProvider IsNot Nothing Then
                    lsngShakerRelevantAmplitude = waveProvider.Amplitude
                    lsngShakerRelevantFrequency = waveProvider.Frequency
                End If

                ' Logs the provider's values after they are set, so it shows the setting that won,
                ' including replayed touchdown or bump values.
                WriteLog($"[TAXI WAV] GS={ldblGroundSpeed:F1} | Target={lsngReaderVolume:F2} | Final={taxiWaveReader.Volume:F2} | Shaker={_mainForm.fbolVibrationBassShaker} | ShakerAmp={lsngShakerRelevantAmplitude:F3} | ShakerHz={lsngShakerRelevantFrequency:F1} | Device={If(outputDevice IsNot Nothing, outputDevice.DeviceNumber, -1)}")
                ldatLastLogTime = DateTime.Now.AddSeconds(2)
            End If

        Catch ex As Exception
            ' On any error both the WAV and the shaker are silenced, so a failure cannot leave the
            ' last amplitude playing.
            If taxiWaveReader IsNot Nothing Then
                taxiWaveReader.Volume = 0.0F
            End If
            If waveProvider IsNot Nothing Then
                waveProvider.Amplitude = 0.0F
            End If
            WriteLog("[TAXI WAV] Error: " & ex.Message)
        End Try
    End Sub


    ' Lautstärke für Taxi WAV sauber getrennt von der Vibration updaten
    Public Sub UpdateTaxiWavPlayer_V3(groundSpeed As Double)
        ' Alternate taxi handler. Volume is gs/60 × multiplier, capped at 0.6 and faded by 0.02
        ' per call, and the shaker is fixed at 25 Hz and 0.2 whenever enabled. Below 2 kt both are
        ' cut at once.
        If taxiWaveReader Is Nothing Then Exit Sub

        Static lastTime As DateTime = DateTime.MinValue
        Static lastShakerLog As DateTime = DateTime.MinValue

        If groundSpeed < 2.0 Then
            taxiWaveReader.Volume = 0.0F
            If waveProvider IsNot Nothing Then
                waveProvider.Amplitude = 0.0F
            End If
            Exit Sub
        End If

        ' Lineare Lautstärke proportional zur Geschwindigkeit
        Dim targetVol As Single = CSng(groundSpeed / 60.0) * fsngTaxiAudioMultiplier
        ' Example: 30 kt with multiplier 1 gives a target of 0.5; 36 kt or more reaches the 0.6
        ' cap.
        Dim finalVol As Single = Math.Max(0.0F, Math.Min(targetVol, 0.6F))

        ' Fade to target volume
        If taxiWaveReader.Volume < finalVol Then
            taxiWaveReader.Volume = Math.Min(taxiWaveReader.Volume + 0.02F, finalVol)
        ElseIf taxiWaveReader.Volume > finalVol Then
            taxiWaveReader.Volume = Math.Max(taxiWaveReader.Volume - 0.02F, finalVol)
        End If

        ' Beispiel Shaker-Vibration
        If _mainForm.fbolVibrationBassShaker Then
            If waveProvider IsNot Nothing Then
                waveProvider.Frequency = 25.0F
                waveProvider.Amplitude = 0.2F
            End If
            If DateTime.Now > lastShakerLog Then
                lastShakerLog = DateTime.Now.AddSeconds(2)
            End If
        Else
            If waveProvider IsNot Nothing Then
                waveProvider.Amplitude = 0.0F
            End If
            If DateTime.Now > lastShakerLog Then
                lastShakerLog = DateTime.Now.AddSeconds(2)
            End If
        End If
    End Sub

    ' Parallel-Option Lautstärke für Taxi Wav unabhängig spielend zur Bass Shaker Vibration
    Public Sub UpdateTaxiWavPlayer_V2(groundSpeed As Double)
        ' Alternate taxi handler that sets only the WAV volume, assigned without fading, and
        ' leaves the shaker provider untouched.
        If taxiWaveReader Is Nothing Then Exit Sub

        Static lastTime As DateTime = DateTime.MinValue
        Static lastShakerLog As DateTime = DateTime.MinValue

        If groundSpeed < 2.0 Then
            taxiWaveReader.Volume = 0.0F
            Exit Sub
        End If

        ' Lineare Lautstärke proportional zur Geschwindigkeit
        Dim targetVol As Single = CSng(groundSpeed / 60.0) * fsngTaxiAudioMultiplier
        Dim finalVol As Single = Math.Max(0.0F, Math.Min(targetVol, 0.6F))

        ' Lautstärke direkt zuweisen (Fade wäre hier übertrieben)
        taxiWaveReader.Volume = finalVol

        If _mainForm.fbolVibrationBassShaker Then
            ' Loggen aller 2 Sekunden
            If DateTime.Now > lastShakerLog Then
                ' Throttled to once every 2 seconds by the Static timestamp.
                WriteLog(String.Format("[SINGLE-CARD DUAL] WAV-Vol: {0:F2} | Shaker-Synth AKTIV | Speed: {1:F1} kts", finalVol, groundSpeed))
                lastShakerLog = DateTime.Now.AddSeconds(2)
            End If
        Else
            If DateTime.Now > lastShakerLog Then
                lastShakerLog = DateTime.Now.AddSeconds(2)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Alternate taxi handler: volume proportional to speed, capped at 0.7 and assigned
    ''' immediately. At 42 kt or more it reaches the cap with multiplier 1.
    ''' </summary>
    Public Sub UpdateTaxiWavPlayer_V1(groundSpeed As Double)
        If taxiWaveReader Is Nothing Then Exit Sub

        Static lastTime As DateTime = DateTime.MinValue
        Static lastShakerLog As DateTime = DateTime.MinValue

        If groundSpeed < 2.0 Then
            taxiWaveReader.Volume = 0.0F
            If (DateTime.Now - lastTime).TotalSeconds > 2 Then
                lastTime = DateTime.Now
            End If

            Exit Sub
        End If

        ' Lineare Lautstärke exakt proportional zur Geschwindigkeit
        Dim ldblVolumeLevel As Single = CSng(groundSpeed / 60.0) * fsngTaxiAudioMultiplier
        Dim ldblNormalizedVolume As Single = Math.Max(0.0F, Math.Min(ldblVolumeLevel, 0.7F))

        ' Lautstärke direkt gesetzt – sofortige Wirkung
        taxiWaveReader.Volume = ldblNormalizedVolume

        If DateTime.Now > lastShakerLog Then
            lastShakerLog = DateTime.Now.AddSeconds(2)
        End If
    End Sub

    ' Unwichtige Altlasten (brauchts dann nicht mehr)
    Public Sub StopTaxiWav()
        ' Only mutes the reader; the output keeps running and IsTaxiWavRunning stays True.
        If taxiWaveReader Is Nothing Then Exit Sub
        taxiWaveReader.Volume = 0.0F
    End Sub

    ''' <summary>
    ''' Starts a short 20 Hz shaker pulse for a ground deviation. It needs the shaker and taxi-bump
    ''' toggles, a provider and at least 5 kt, and it is ignored within 300 ms of the previous bump.
    ''' </summary>
    Public Sub TriggerTaxiBump(ldblDeviation As Double, ldblGroundSpeed As Double)
        If waveProvider Is Nothing OrElse
            Not _mainForm.fbolVibrationBassShaker OrElse
            Not _mainForm.fbolVibrationTaxiBumps OrElse
            ldblGroundSpeed < 5 Then Exit Sub

        ' With fdatLastTaxiBump at MinValue, the first bump always passes this gap check.
        If (DateTime.Now - fdatLastTaxiBump).TotalMilliseconds < 300 Then Exit Sub

        ' === AMPLITUDEN-STUFEN je nach Deviation ===
        Dim lsngBaseAmp As Single

        ' Cases are tested in order, so a negative deviation falls into the first tier.
        Select Case ldblDeviation
            Case Is < 0.75 : lsngBaseAmp = 0.25F
            Case Is < 1.5 : lsngBaseAmp = 0.32F
            Case Is < 3.0 : lsngBaseAmp = 0.4F
            Case Else : lsngBaseAmp = 0.5F
        End Select

        ' === INTENSITÄT JETZT INTEGRIERT ===
        fsngTaxiBumpAmplitude = Math.Min(lsngBaseAmp * fsngShakerIntensityMultiplier * 2.5F, 0.6F)

        ' Frequenz (kein Multiplier nötig, typisch stabil)
        fsngTaxiBumpFrequency = 20.0F

        ' Zeitdauer kurz für sauberes Einzelching
        fdatTaxiBumpUntil = DateTime.Now.AddMilliseconds(180)
        ' The pulse lasts 180 ms and is replayed by ApplyAudioVibration and UpdateTaxiWavPlayer.
        ' Example: deviation 2.0 gives 0.4 × 2.5 = 1.0, capped at 0.6. With multiplier 1 every
        ' tier reaches the cap; the tiers only differ once the multiplier is below 0.96.
        fdatLastTaxiBump = DateTime.Now

        WriteLog("[TAXI BUMP] " &
                $"GS={ldblGroundSpeed:F1} | " &
                $"Deviation={ldblDeviation:F2} | " &
                $"BaseAmp={lsngBaseAmp:F3} | " &
                $"FinalAmp={fsngTaxiBumpAmplitude:F3}")
    End Sub


    ''' <summary>
    ''' Alternate bump trigger: 250 ms minimum gap, 22 Hz, and a linear amplitude. Example:
    ''' deviation 3 gives 0.2, and deviation 6.75 or more hits the 0.35 cap before the multiplier,
    ''' with no cap after it.
    ''' </summary>
    Public Sub TriggerTaxiBump_V1(ldblDeviation As Double, ldblGroundSpeed As Double)
        If waveProvider Is Nothing OrElse
        Not _mainForm.fbolVibrationBassShaker OrElse
        Not _mainForm.fbolVibrationTaxiBumps OrElse
        ldblGroundSpeed < 5 Then Exit Sub

        If (DateTime.Now - fdatLastTaxiBump).TotalMilliseconds < 250 Then Exit Sub

        ' Lineare Bump-Kurve mit harter Obergrenze
        Dim lsngAdjustedAmp As Single = CSng(0.08 + (ldblDeviation * 0.04))
        lsngAdjustedAmp = Math.Min(lsngAdjustedAmp, 0.35F)

        ' === Bass Shaker anwenden
        lsngAdjustedAmp *= fsngShakerIntensityMultiplier

        fsngTaxiBumpAmplitude = lsngAdjustedAmp
        fsngTaxiBumpFrequency = 22.0F
        fdatTaxiBumpUntil = DateTime.Now.AddMilliseconds(180)
        fdatLastTaxiBump = DateTime.Now

        ' === LOGGEN ===
        WriteLog("[TAXI BUMP] " &
                    $"GS={ldblGroundSpeed:F1} | " &
                    $"Deviation={ldblDeviation:F2} | " &
                    $"Amp={lsngAdjustedAmp:F3}")
    End Sub

    Public Sub StopGroundEffects()
        Try
            ' Taxi-Wav stoppen
            If IsTaxiWavRunning Then StopTaxiWavPlayer()

            ' Taxi-Bump-Effekte löschen
            fdatTaxiBumpUntil = DateTime.MinValue
            ' Clears the bump window and amplitude so the per-update methods stop replaying it.
            ' The touchdown window is left as is.
            fsngTaxiBumpAmplitude = 0.0F

            ' Silences the shaker now instead of waiting for the next update call.
            If waveProvider IsNot Nothing Then
                waveProvider.Amplitude = 0.0F
            End If

        Catch ex As Exception
            WriteLog("[VIBRATION] StopGroundEffects Error: " & ex.Message)
        End Try
    End Sub


End Class
