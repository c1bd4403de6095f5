' Handles data pushed by SimConnect for the main form and writes a few values back. Per-request
' data about the user aircraft is cast by request ID into form fields, the embedded web server's
' aircraft model and the facility/taxi logic. AI traffic and ground vehicles arrive one object per
' message; each batch is built under a lock in a temp list and published as a fresh final list on
' its last entry, then the matching pending counter is reset. Frame events drive a throttled FPS
' label through the UI thread, and the RAAS branch can call the master-switch setter to turn the
' switch back on.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.FlightSimulator.SimConnect

Partial Public Class frmMain
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Every request is timed end to end. The Finally block logs handlers that take 50 ms or more,
	''' and a gap of 1200 ms or more between two deliveries of the same request is logged too.
	''' Exceptions are logged here and never passed back to SimConnect.
	''' </summary>
	Private Sub SimConnect_OnRecvSimobjectData(sender As Microsoft.FlightSimulator.SimConnect.SimConnect, data As SIMCONNECT_RECV_SIMOBJECT_DATA)
		Dim requestId As DATA_REQUESTS = CType(CType(data.dwRequestID, Integer), DATA_REQUESTS)
		Dim handlerStopwatch As Stopwatch = Stopwatch.StartNew()

		Try
			Dim currentTicks As Long = Stopwatch.GetTimestamp()
			Dim lastTicks As Long
			Dim gapMs As Double
			' The first delivery of a request has no stored timestamp, so no gap is checked for
			' it. Example: with a frequency of 10,000,000 ticks per second, a difference of
			' 15,000,000 ticks gives 1500 ms, which is logged.
			If fobjLastRequestTicks.TryGetValue(requestId, lastTicks) Then
				gapMs = (currentTicks - lastTicks) * 1000.0 / Stopwatch.Frequency
				If gapMs >= 1200 Then
					WriteLog($"[SIMCONNECT GAP] {gapMs:F0} ms for {requestId}")
				End If
			End If
			fobjLastRequestTicks(requestId) = currentTicks

			Dim eRequest As DATA_REQUESTS = CType(CType(data.dwRequestID, Integer), DATA_REQUESTS)
			Select Case eRequest
				Case DATA_REQUESTS.REQUEST_1
					' dwData(0) must hold the struct registered for this request. A mismatched
					' cast throws and is caught by the outer handler, so the rest of this case is
					' skipped.
					Dim _Struct1 As Struct1 = CType(data.dwData(0), Struct1)
					Dim strAircraftName As String

					strAircraftName = _Struct1.Aircraft.ToString.Trim

					If Not gstrAircraftName = strAircraftName Then gstrAircraftName = strAircraftName

					' Flaps
					fintFlapsPosition = CInt(_Struct1.FlapsPosition)

					Dim strFlapsPosition As String
					' Any provider other than exactly "iniBuilds", including an empty one, gets
					' the Boeing flap labels.
					Select Case gstrAircraftProvider
						Case "iniBuilds"
							strFlapsPosition = Get_Airbus_Flaps_Position(fintFlapsPosition)
						Case Else
							strFlapsPosition = Get_Boeing_Flaps_Position(fintFlapsPosition)
					End Select

					If Not fstrFlapsPosition = strFlapsPosition Then
						fstrFlapsPosition = strFlapsPosition
						If gstrAircraftProvider = "iniBuilds" Then
							WriteLog($"[INIBUILDS FLAPS] Index={fintFlapsPosition} | Position={fstrFlapsPosition}")
						End If
					End If

					Dim newAltitude As Single = _Struct1.Altitude 'Altitude in feet
					' The 0.5 ft deadband is measured against the stored value, not the previous
					' sample, so slow drift still gets through once it adds up. Example: stored
					' 1000.0, then 1000.3 is ignored and 1000.6 is stored.
					If Math.Abs(fsngAltitude - newAltitude) > 0.5 Then
						fsngAltitude = newAltitude
					End If

					Dim newAltitudeAGL As Single = _Struct1.AltitudeAGL 'Altitude in feet
					If Math.Abs(fsngAltitudeAGL - newAltitudeAGL) > 0.5 Then
						fsngAltitudeAGL = newAltitudeAGL
					End If

					Dim newTargetAltitude As Single = _Struct1.TargetAltitude 'Next Altitude control in feet
					If Not fsngTargetAltitude = newTargetAltitude Then fsngTargetAltitude = newTargetAltitude

				Case DATA_REQUESTS.REQUEST_INIBUILDS_CABIN_SIGNS
					' Cabin-sign data is ignored unless the provider is iniBuilds. The change
					' callbacks get True when the raw sign value is 0 and fire only when that
					' value changes.
					If gstrAircraftProvider = "iniBuilds" Then
						Dim inibuildsCabinSignsData As IniBuildsCabinSignsData = CType(data.dwData(0), IniBuildsCabinSignsData)
						If fintIniBuildsSeatbelt <> inibuildsCabinSignsData.Seatbelt Then
							fintIniBuildsSeatbelt = inibuildsCabinSignsData.Seatbelt
							WriteLog($"[INIBUILDS CABIN] Seatbelt={fintIniBuildsSeatbelt}")
							OnSeatbeltChanged(fintIniBuildsSeatbelt = 0)
						End If
						If fintIniBuildsSmoking <> inibuildsCabinSignsData.NoSmoking Then
							fintIniBuildsSmoking = inibuildsCabinSignsData.NoSmoking
							WriteLog($"[INIBUILDS CABIN] NoSmoking={fintIniBuildsSmoking}")
							OnSmokingChanged(fintIniBuildsSmoking = 0)
						End If
					End If

				Case DATA_REQUESTS.REQUEST_PUSHBACK_STATE
					Dim _PushbackData As PushbackData = CType(data.dwData(0), PushbackData)
					pushBackDataStruct = _PushbackData
					' Any non-zero OnGround counts as on the ground, but the parking brake counts
					' as set only when the value is exactly 1.
					fbolOnGround = (_PushbackData.OnGround <> 0)
					fbolParkingBreaks = (_PushbackData.ParkingBrake = 1)
					fsngGroundSpeed = CSng(Math.Round(_PushbackData.GroundSpeed))
					fbolEngine1On = (_PushbackData.Engine_1_Running <> 0)
					fbolEngine2On = (_PushbackData.Engine_2_Running <> 0)

					'--- PUSHBACK DETECTION ----------------------------------------
					'Set Pushback ON:
					If Not fbolPushbackActive Then
						' Detection runs only while pushback is inactive, so this block never
						' clears the flag once it is set. It uses the raw, unrounded ground speed,
						' strictly between 1 and 6. Example: 5.7 qualifies even though the rounded
						' field stores 6.
						If fbolOnGround AndAlso Not fbolParkingBreaks AndAlso
						   _PushbackData.GroundSpeed > 1 AndAlso _PushbackData.GroundSpeed < 6 AndAlso
						   (fbolEngine1On OrElse fbolEngine2On) Then
							fbolPushbackActive = True
						Else
							fbolPushbackActive = False
						End If
					End If

				Case DATA_REQUESTS.REQUEST_NAV_LIGHT_STATE
					Dim aircraftLightData As AircraftLightStates = CType(data.dwData(0), AircraftLightStates)
					' Only a value of exactly 1 counts as lights on, and the integer field mirrors
					' the Boolean as 1 or 0.
					fbolNavLights = (aircraftLightData.LightStates = 1)
					fintNavLights = If(fbolNavLights, 1, 0)

				Case DATA_REQUESTS.REQUEST_TAXI_LIGHT_STATE
					Dim taxilight As LightStruct = CType(data.dwData(0), LightStruct)
					fbolTaxiLights = (taxilight.TaxiLightOn = 1)

				Case DATA_REQUESTS.REQUEST_STROBE_LIGHT_STATE
					Dim strobeLight As LightStruct = CType(data.dwData(0), LightStruct)
					fintStrobeLights = (strobeLight.StrobeLightOn = 1)
					fbolStrobeLights = (strobeLight.StrobeLightOn = 1)

				Case DATA_REQUESTS.REQUEST_RAASPROMASTER_SWITCH_STATE
					' The inner Try keeps a cast failure inside this case and logs it with the
					' RAAS prefix. While the feature is checked and the switch reads 0, the log
					' line and the switch-on request each happen once. A non-zero reading, or the
					' feature being unchecked, clears both flags so that a later drop to 0
					' triggers them again.
					Try
						Dim raasProMasterData As MasterSwitchStruct = CType(data.dwData(0), MasterSwitchStruct)
						Dim raasValue = raasProMasterData.Value
						If fbolRaasProChecked AndAlso raasValue = 0 Then
							If Not fbolRAASReconnectLogged Then
								WriteLog("[RAAS] Automatic reconnect switch (ON)")
								fbolRAASReconnectLogged = True
							End If
							If Not fbolRAASReconnectRequested Then
								fbolRAASReconnectRequested = True
								SetMasterSwitch(True)
							End If
						Else
							fbolRAASReconnectLogged = False
							fbolRAASReconnectRequested = False
						End If
					Catch ex As Exception
						WriteLog("[RAAS] Errors in structure casting: " & ex.Message)
					End Try


				Case DATA_REQUESTS.REQUEST_TELEMETRY
					Dim telemetry As GroundTelemetry = CType(data.dwData(0), GroundTelemetry)
					' The struct and its availability flag are set together under the lock, so a
					' reader holding the same lock never sees the flag without the data.
					SyncLock fobjTelemetryLock
						fobjLatestTelemetry = telemetry
						fbolTelemetryAvailable = True
					End SyncLock

				Case DATA_REQUESTS.REQUEST_GROUND_ALTITUDE
					Dim structGroundAltitude As StructGroundAltitude = CType(data.dwData(0), StructGroundAltitude)
					fsngGroundAltitude = structGroundAltitude.GroundAltitude

				Case DATA_REQUESTS.REQUEST_VERTICAL_SPEED
					Dim structVerticalSpeed As StructVerticalSpeed = CType(data.dwData(0), StructVerticalSpeed)
					' The raw vertical speed is scaled by 60 (10 becomes 600), while the vertical
					' acceleration goes to the turbulence detector unscaled.
					Dim dblVerticalSpeed As Double = structVerticalSpeed.VerticalSpeed * 60
					fdblVerticalSpeed = dblVerticalSpeed
					TurbulenceDetector.Update(structVerticalSpeed.VerticalAccel)

				Case DATA_REQUESTS.REQUEST_CRUISE_ALT
					Dim structCruiseAltitude As StructCruiseAltitude = CType(data.dwData(0), StructCruiseAltitude)
					fdblCruiseAltitude = structCruiseAltitude.CruiseAltitude

				Case DATA_REQUESTS.REQUEST_LOCALTIME
					' The value is added to today's date, so it is treated as seconds after
					' midnight. The derived time fields are rebuilt only when the whole minute
					' changes. Example: 45030.7 gives minute 750, hour Round(45030.7) = 45031, and
					' 45031 \ 3600 = 12, with a time of 12:30:30.7.
					Dim rawLocalTime = CDbl(data.dwData(0))
					Dim currentMinute As Integer = CInt(Math.Floor(rawLocalTime / 60))

					If currentMinute <> fintLastLocalTimeMinute Then
						fintLastLocalTimeMinute = currentMinute
						' The hour comes from the rounded seconds and the minute from the floored
						' ones, so 3599.6 gives hour 1 while the minute is still 59.
						Dim timeHr As Integer = CInt(Math.Round(rawLocalTime) \ 3600)
						Dim timeDate As DateTime = DateTime.Today.AddSeconds(rawLocalTime)
						Dim flightTimeSpan As TimeSpan = TimeSpan.FromSeconds(gdblFlightTime)

						gdatLocalTime = timeDate
						gintLocalTime_Hour = timeHr
						' The arrival time is the sim local time plus gdblFlightTime read as
						' seconds, and it is recomputed only on minute changes.
						gdatArrivalTime = timeDate.Add(flightTimeSpan)
						fbolLocalTimeChanged = True
					End If

				Case DATA_REQUESTS.REQUEST_AIRCRAFTPOSITION
					Dim aircraftPosition As AircraftPositionStruct = CType(data.dwData(0), AircraftPositionStruct)
					Dim headingValue = aircraftPosition.TrueHeading
					' A NaN or infinite heading falls back to the last valid one. Otherwise the
					' heading is folded into 0 to under 360, so -10 becomes 350 and 725 becomes 5.
					If Double.IsNaN(headingValue) OrElse Double.IsInfinity(headingValue) Then
						headingValue = fdblLastValidHeading
					Else
						headingValue = ((headingValue Mod 360) + 360) Mod 360
						fdblLastValidHeading = headingValue
					End If

					' This takes the shorter way around the circle: from 359 to 1 the difference
					' is 358, which becomes 2.
					Dim headingDiff = Math.Abs(headingValue - fdblLastSentHeading)
					If headingDiff > 180 Then headingDiff = 360 - headingDiff

					' The published heading stays fixed while the aircraft is slow and turning by
					' 0.5° or less, which filters jitter when parked. While the last sent heading
					' is exactly 0 it updates on every sample.
					If headingDiff > 0.5 OrElse aircraftPosition.GroundSpeed > 1 OrElse fdblLastSentHeading = 0 Then
						fdblLastSentHeading = headingValue
					End If

					myWebServer.Aircraft.Latitude = aircraftPosition.Latitude
					myWebServer.Aircraft.Longitude = aircraftPosition.Longitude
					' Already in knots. Negative speeds are clamped to 0.
					myWebServer.Aircraft.GroundSpeed = CSng(Math.Max(0, Math.Round(aircraftPosition.GroundSpeed, 1)))
					myWebServer.Aircraft.TrueHeading = fdblLastSentHeading
					myWebServer.Aircraft.OnGround = aircraftPosition.OnGround <> 0
					myWebServer.Aircraft.SimBriefID = fstrSimBriefID

					' A reference coordinate of exactly 0 counts as unset, so the facility
					' position is not updated if either reference coordinate is 0 or no taxi graph
					' is loaded.
					If fdblAirportRefLatitude <> 0 AndAlso fdblAirportRefLongitude <> 0 AndAlso fobjMSFSFacilityTaxiGraph IsNot Nothing Then
						UpdateAircraftFacilityPosition(aircraftPosition.Latitude, aircraftPosition.Longitude)
					End If

					' While the phase is DESCENT, every position message logs a check. The
					' facility switches when the arrival ICAO is not blank, is not "---", and
					' differs from the current facility regardless of case.
					Dim isDescending As Boolean = (myWebServer.CurrentFlightPhase = "DESCENT")
					If isDescending Then
						TaxiLog.Info("[FACILITY ARRIVAL CHECK] Phase=" & myWebServer.CurrentFlightPhase & " | IsDescending=" & isDescending & " | AircraftPhase=" & myWebServer.Aircraft.Phase & " | CurrentFacility=" & fstrFacilityICAO & " | Arrival=" & gstrSimBriefArrivalICAO)
						Dim targetArrivalICAO As String = (If(gstrSimBriefArrivalICAO, "")).Trim().ToUpperInvariant()
						If targetArrivalICAO <> "" AndAlso targetArrivalICAO <> "---" AndAlso Not String.Equals(fstrFacilityICAO, targetArrivalICAO, StringComparison.OrdinalIgnoreCase) Then
							TaxiLog.Info("[FACILITY ARRIVAL SWITCH] Switching to " & targetArrivalICAO)
							StartFacilityTaxiData(targetArrivalICAO)
							myWebServer.SetCurrentAirport(targetArrivalICAO)
							myWebServer.fstrDetectedAirportICAO = targetArrivalICAO
							TaxiLog.Info("[FACILITY ARRIVAL SWITCH] Airport=" & targetArrivalICAO & " | Phase=" & myWebServer.CurrentFlightPhase & " | AircraftPhase=" & myWebServer.Aircraft.Phase)
						End If
					End If

			End Select
		Catch sqlex As COMException
			' COM errors from the SimConnect interop are logged with their message only, while
			' other exceptions also log their type name.
			WriteLog("Error: " + sqlex.Message.ToString)
		Catch ex As Exception
			WriteLog("[SIMCONNECT HANDLER ERROR] " & ex.GetType().Name & ": " & ex.Message)
		Finally
			handlerStopwatch.Stop()
			If handlerStopwatch.ElapsedMilliseconds >= 50 Then
				WriteLog($"[SIMCONNECT HANDLER SLOW] {requestId} | " & $"{handlerStopwatch.ElapsedMilliseconds} ms")
			End If
		End Try
	End Sub

	''' <summary>
	''' FPS updates run at most every 500 ms and only when the shown text changes. The labels are
	''' then updated on the UI thread, with an asynchronous BeginInvoke when called from another
	''' thread. All exceptions are swallowed silently.
	''' </summary>
	Private Sub SimConnect_OnRecvEventFrame(sender As Microsoft.FlightSimulator.SimConnect.SimConnect, data As Microsoft.FlightSimulator.SimConnect.SIMCONNECT_RECV_EVENT_FRAME)
		Try
			Dim uiText As New FrameRateLabelUpdate()
			uiText.Owner = Me

			Dim now As Date = Date.UtcNow
			' Throttle overlay updates to avoid spamming invokes.
			If (now - fdatLastFpsUpdate).TotalMilliseconds < 500 Then Exit Sub
			' The timestamp is set before the text is compared, so an unchanged reading still uses
			' up the 500 ms window.
			fdatLastFpsUpdate = now

			Dim fpsValue = data.fFrameRate
			Dim displayFps As Double
			' Frame generation multiplies the measured rate before rounding, so 42.4 × 2 = 84.8 is
			' shown as 85.
			If fintFrameGenMultiplier > 0 Then
				displayFps = Math.Round(CDbl(fpsValue) * fintFrameGenMultiplier, 0)
			Else
				displayFps = Math.Round(fpsValue, 0)
			End If
			uiText.FpsText = displayFps.ToString("F0")
			uiText.FrameGenText = If(fstrFrameGeneration, "")

			If uiText.FpsText = fstrLastFpsText AndAlso uiText.FrameGenText = fstrLastFrameGenText Then Exit Sub
			fstrLastFpsText = uiText.FpsText
			fstrLastFrameGenText = uiText.FrameGenText

			' Form state is checked just before dispatch, because the form may be closing after
			' SimConnect has queued a frame event.
			If Me.IsDisposed OrElse Me.Disposing OrElse Not Me.IsHandleCreated Then Exit Sub

			Dim uiAction As New System.Action(AddressOf uiText.UpdateLabels)
			If Me.InvokeRequired Then
				Me.BeginInvoke(uiAction)
			Else
				uiAction()
			End If
		Catch iex As InvalidOperationException
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Each message carries one object. dwentrynumber counts from 1 up to dwoutof, and the fields
	''' are read through the base SIMCONNECT_RECV_SIMOBJECT_DATA type.
	''' </summary>
	Private Sub SimConnect_OnRecvSimobjectDataBytype(sender As Microsoft.FlightSimulator.SimConnect.SimConnect, data As Microsoft.FlightSimulator.SimConnect.SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE)
		Try
			Dim enumRequest As DATA_REQUESTS = CType(CInt(CType(data, SIMCONNECT_RECV_SIMOBJECT_DATA).dwRequestID), DATA_REQUESTS)
			Select Case enumRequest
				Case DATA_REQUESTS.REQUEST_AITRAFFIC
					Dim _AiTraffic As AiTrafficStruct = CType(CType(data, SIMCONNECT_RECV_SIMOBJECT_DATA).dwData(0), AiTrafficStruct)
					SyncLock trafficLock
						If CType(data, SIMCONNECT_RECV_SIMOBJECT_DATA).dwentrynumber = 1 Then tempTrafficList.Clear()
						Dim aiTitle As String = If(_AiTraffic.AircraftTitle, String.Empty)
						' Jetway helper objects are left out of the traffic list but are still
						' logged, once per object ID, by the check below.
						If Not aiTitle.StartsWith("ApronLife_JetwayHelper_", StringComparison.OrdinalIgnoreCase) Then
							tempTrafficList.Add(_AiTraffic)
						End If
						If fobjLoggedAiAircraft.Add(CType(data, SIMCONNECT_RECV_SIMOBJECT_DATA).dwObjectID) Then
							WriteLog("[AI AIRCRAFT] " &
									 "ObjectID=" & CType(data, SIMCONNECT_RECV_SIMOBJECT_DATA).dwObjectID &
									 " | Title=" & _AiTraffic.AircraftTitle &
									 " | Airline=" & _AiTraffic.AtcAirline &
									 " | AtcId=" & _AiTraffic.AtcId &
									 " | Lat=" & _AiTraffic.Latitude.ToString("F7", CultureInfo.InvariantCulture) &
									 " | Lon=" & _AiTraffic.Longitude.ToString("F7", CultureInfo.InvariantCulture) &
									 " | Heading=" & _AiTraffic.Heading.ToString("F1") &
									 " | GroundSpeed=" & _AiTraffic.GroundSpeed.ToString("F1") &
									 " | Altitude=" & _AiTraffic.Altitude.ToString("F2") &
									 " | AGL=" & _AiTraffic.AltitudeAGL.ToString("F2") &
									 " | OnGround=" & _AiTraffic.OnGround.ToString())
						End If
						If CType(data, SIMCONNECT_RECV_SIMOBJECT_DATA).dwentrynumber = CType(data, SIMCONNECT_RECV_SIMOBJECT_DATA).dwoutof Then
							' A new list is published instead of the temp list itself, so readers
							' holding the previous final list are not affected when the temp list
							' is cleared. Resetting the pending counter allows the next request.
							finalTrafficList = New List(Of AiTrafficStruct)(tempTrafficList)
							tempTrafficList.Clear()
							Interlocked.Exchange(fintAiTrafficRequestPending, 0)
						End If
					End SyncLock
				Case DATA_REQUESTS.REQUEST_GROUNDVEHICLES
					Try
						SyncLock groundVehicleLock
							If CType(data, SIMCONNECT_RECV_SIMOBJECT_DATA).dwentrynumber = 1 Then tempGroundVehicleList.Clear()
							' When no vehicles match, dwoutof is 0 and there is no object to read.
							' The >= check below then still publishes an empty list and clears the
							' pending counter.
							If CType(data, SIMCONNECT_RECV_SIMOBJECT_DATA).dwoutof > 0 Then
								Dim _GroundVehicle As GroundVehicleStruct = CType(CType(data, SIMCONNECT_RECV_SIMOBJECT_DATA).dwData(0), GroundVehicleStruct)
								Dim vehicleType As String = GetGroundVehicleType(_GroundVehicle.VehicleTitle)
								' A vehicle is kept only if its title maps to a known type and it
								' is no more than 10 ft below the ground.
								If Not String.IsNullOrEmpty(vehicleType) AndAlso _GroundVehicle.AltitudeAGL >= -10.0 Then
									Dim vehicleInfo As New GroundVehicleInfo With {
										.ObjectID = CType(data, SIMCONNECT_RECV_SIMOBJECT_DATA).dwObjectID,
										.Latitude = _GroundVehicle.Latitude,
										.Longitude = _GroundVehicle.Longitude,
										.Heading = _GroundVehicle.Heading,
										.GroundSpeed = _GroundVehicle.GroundSpeed,
										.VehicleTitle = _GroundVehicle.VehicleTitle,
										.VehicleType = vehicleType
									}
									tempGroundVehicleList.Add(vehicleInfo)
									If fobjLoggedGroundVehicles.Add(CType(data, SIMCONNECT_RECV_SIMOBJECT_DATA).dwObjectID) Then
										WriteLog("[GROUND VEHICLE] " &
												 "ObjectID=" & vehicleInfo.ObjectID &
												 " | Type=" & vehicleInfo.VehicleType &
												 " | Title=" & vehicleInfo.VehicleTitle &
												 " | Lat=" & vehicleInfo.Latitude.ToString("F7", CultureInfo.InvariantCulture) &
												 " | Lon=" & vehicleInfo.Longitude.ToString("F7", CultureInfo.InvariantCulture) &
												 " | Heading=" & vehicleInfo.Heading.ToString("F1") &
												 " | GroundSpeed=" & vehicleInfo.GroundSpeed.ToString("F1") &
												 " | Altitude=" & _GroundVehicle.Altitude.ToString("F2") &
												 " | AGL=" & _GroundVehicle.AltitudeAGL.ToString("F2") &
												 " | OnGround=" & _GroundVehicle.OnGround.ToString())
									End If
								End If
							End If
							If CType(data, SIMCONNECT_RECV_SIMOBJECT_DATA).dwentrynumber >= CType(data, SIMCONNECT_RECV_SIMOBJECT_DATA).dwoutof Then
								finalGroundVehicleList = New List(Of GroundVehicleInfo)(tempGroundVehicleList)
								tempGroundVehicleList.Clear()
								Interlocked.Exchange(fintGroundVehicleRequestPending, 0)
							End If
						End SyncLock
					Catch ex As Exception
						' A failure drops the partial batch and resets the pending counter so the
						' next request can start clean. The last final list stays as it was.
						SyncLock groundVehicleLock
							tempGroundVehicleList.Clear()
						End SyncLock
						Interlocked.Exchange(fintGroundVehicleRequestPending, 0)
						WriteLog("[GROUND VEHICLE] Receive error: " & ex.ToString())
					End Try
			End Select
		Catch ex As Exception
			' The outer handler resets only the AI traffic counter; ground-vehicle errors are
			' handled by their own Try.
			Interlocked.Exchange(fintAiTrafficRequestPending, 0)
			WriteLog("Error in SimConnect_OnRecvSimobjectDataBytype: " & ex.ToString)
			Exit Sub
		End Try
	End Sub

	' Master Switch für MSFS2020 setzen
	Private Sub SetMasterSwitch(ByVal onOff As Boolean)
		' With no connection nothing is written. Otherwise 1 or 0 goes to the master switch
		' definition on the user aircraft, and the label changes only after the write succeeds.
		If my_SimConnect Is Nothing Then
			Console.WriteLine("SimConnect not connected.")
			WriteLog("SimConnect not connected.")
			Return
		End If
		Dim setDataStruct As New MasterSwitchStruct()
		setDataStruct.Value = If(onOff, 1, 0)

		Try
			my_SimConnect.SetDataOnSimObject(
				DEFINITIONS.MASTER_LVAR_SWITCH_STATE,
				SimConnect.SIMCONNECT_OBJECT_ID_USER,
				SIMCONNECT_DATA_SET_FLAG.DEFAULT,
				setDataStruct
			)
			Console.WriteLine("MasterSwitch gesetzt auf " & If(onOff, "ON", "OFF"))
			lblRAASPro_Master.Text = If(onOff, "ON", "OFF")
			lblRAASPro_Master.ForeColor = If(onOff, Drawing.Color.Green, Drawing.Color.Red)
		Catch ex As Exception
			Console.WriteLine("Fehler beim Setzen der LVAR: " & ex.Message.ToString)
			WriteLog("Error setting LVAR: " & ex.Message.ToString)
		End Try

	End Sub

	Public Sub SetGsxLVar(ByVal definitionID As DEFINITIONS, ByVal value As Double)
		' Unlike the master switch, a missing connection here returns without a log entry.
		If my_SimConnect Is Nothing Then Exit Sub

		Try
			' The menu-open definition is sent wrapped in GSX_STRUCT, while every other definition
			' sends the Double directly.
			If definitionID = DEFINITIONS.GSX_LVAR_MENU_OPEN Then
				Dim structData As New GSX_STRUCT()
				structData.Value = value
				my_SimConnect.SetDataOnSimObject(
				definitionID,
				SimConnect.SIMCONNECT_OBJECT_ID_USER,
				SIMCONNECT_DATA_SET_FLAG.DEFAULT,
				structData
				)
			Else
				my_SimConnect.SetDataOnSimObject(
				definitionID,
				SimConnect.SIMCONNECT_OBJECT_ID_USER,
				SIMCONNECT_DATA_SET_FLAG.DEFAULT,
				value
				)
			End If
			WriteLog($"[SimConnect-LVar] {definitionID} successfully set to: {value}")
		Catch ex As Exception
			WriteLog($"[SimConnect-LVar] Error writing {definitionID}: " & ex.Message)
		End Try
	End Sub

End Class
