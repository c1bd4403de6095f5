' Handles the SimConnect callbacks for this form: per-item facility data is sorted by request id
' (5001–5006) into indexed collections, and end-of-request notices chain the taxi requests
' strictly as points, names, paths, then parking before the taxi graph is built. Opening a
' connection resets the pending-request counters, picks the simulator version and GSX menu path,
' registers data requests and starts the polling timers. Quitting undoes this. AI add/remove
' events either request per-second traffic data or drop entries from the shared snapshot under
' trafficLock. PMDG client data is compared with the last seen selector values, which quit resets
' to -1.
Imports Microsoft.FlightSimulator.SimConnect
Imports System.Threading
Imports System.IO
Imports TelreVex.modFunction

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared, so one lock serves every form instance; the object-removal handler takes it before
    ''' touching CurrentTrafficSnapshot.
    ''' </summary>
    Public Shared trafficLock As New Object
    Public Shared tempTrafficList As New List(Of AiTrafficStruct)
    Public Shared finalTrafficList As New List(Of AiTrafficStruct)

    ''' <summary>
    ''' The removal handler looks entries up by the object id's decimal string (dwData.ToString()),
    ''' so whatever fills this dictionary must use the same key format.
    ''' </summary>
    Public Shared CurrentTrafficSnapshot As Dictionary(Of String, AiTrafficStruct)

    ''' <summary>
    ''' Each callback carries one item of a facility list. The pair of UserRequestId and Type
    ''' selects a branch, each branch stores the item at its ItemIndex and returns, and any pair
    ''' that matches no branch is ignored.
    ''' </summary>
    Private Sub SimConnect_OnRecvFacilityData(sender As SimConnect, data As SIMCONNECT_RECV_FACILITY_DATA)
        Try
            ' Prüfung auf leere oder ungültige Datensegmente
            If data.Data Is Nothing OrElse data.Data.Length = 0 Then Return

            ' ==================== Taxi Graph Track ====================
            If data.UserRequestId = 5001 AndAlso data.Type = SIMCONNECT_FACILITY_DATA_TYPE.TAXI_POINT Then
                ' Unlike the other branches, a wrong payload type here exits without a log entry.
                If Not TypeOf data.Data(0) Is TaxiPointFacilityData Then
                    Exit Sub
                End If
                Dim obj As TaxiPointFacilityData
                obj = CType(data.Data(0), TaxiPointFacilityData)
                ' Stored at the item's list position so the collection follows the simulator's
                ' ordering; a repeated index replaces the earlier entry.
                fobjFacilityTaxiPoints(CInt(data.ItemIndex)) = obj
                ' Every point is stored, but only these index windows are logged; for example
                ' index 70 is written to the log and index 100 is not.
                If (data.ItemIndex >= 60 AndAlso data.ItemIndex <= 85) OrElse
                   (data.ItemIndex >= 500 AndAlso data.ItemIndex <= 520) OrElse
                   (data.ItemIndex >= 750 AndAlso data.ItemIndex <= 765) OrElse
                   (data.ItemIndex >= 1390 AndAlso data.ItemIndex <= 1440) OrElse
                   (data.ItemIndex >= 1570 AndAlso data.ItemIndex <= 1580) Then
                    WriteLog("[TAXI POINT] Index=" & data.ItemIndex.ToString() & " / " & data.ListSize.ToString() & " | Type=" & obj.Type.ToString() & " | Orientation=" & obj.Orientation.ToString() & " | BiasX=" & obj.BiasX.ToString("F3") & " | BiasZ=" & obj.BiasZ.ToString("F3"))
                End If
                Return
            End If
            If data.UserRequestId = 5002 AndAlso data.Type = SIMCONNECT_FACILITY_DATA_TYPE.TAXI_NAME Then
                If TypeOf data.Data(0) Is TaxiNameFacilityData Then
                    Dim obj As TaxiNameFacilityData
                    obj = CType(data.Data(0), TaxiNameFacilityData)
                    fobjFacilityTaxiNames(CInt(data.ItemIndex)) = obj
                    WriteLog("[TAXI NAME] Index=" & data.ItemIndex.ToString() & " / " & data.ListSize.ToString() & " | Name=" & obj.Name)
                Else
                    WriteLog("[TAXI NAME] Unexpected datatype: " & data.Data(0).GetType().FullName)
                End If
                Return
            End If
            If data.UserRequestId = 5003 AndAlso data.Type = SIMCONNECT_FACILITY_DATA_TYPE.TAXI_PATH Then
                If TypeOf data.Data(0) Is frmMain.TaxiPathFacilityData Then
                    Dim obj As frmMain.TaxiPathFacilityData
                    obj = CType(data.Data(0), TaxiPathFacilityData)
                    fobjFacilityTaxiPaths(CInt(data.ItemIndex)) = obj
                    ' All paths are stored; only those whose NameIndex is one of these five values
                    ' get a log line.
                    If obj.NameIndex = 3 OrElse obj.NameIndex = 7 OrElse obj.NameIndex = 9 OrElse obj.NameIndex = 26 OrElse obj.NameIndex = 31 Then
                        WriteLog("[TAXI PATH TARGET] Index=" & data.ItemIndex.ToString() & " | Type=" & obj.Type.ToString() & " | Width=" & obj.Width.ToString("F2") & " | Start=" & obj.Start.ToString() & " | End=" & obj.End.ToString() & " | NameIndex=" & obj.NameIndex.ToString())
                    End If
                Else
                    WriteLog("[TAXI PATH] Unexpected datatype: " & data.Data(0).GetType().FullName)
                End If
                Return
            End If

            ' ==================== Airport Reference Track ====================
            If data.UserRequestId = 5005 AndAlso data.Type = SIMCONNECT_FACILITY_DATA_TYPE.AIRPORT Then
                ' These coordinates are only tested for being nonzero when request 5005 ends, so a
                ' payload of the wrong type leaves the previous values in place.
                If data.Data IsNot Nothing AndAlso data.Data.Length > 0 AndAlso TypeOf data.Data(0) Is AirportReferenceFacilityData Then
                    Dim objAirportRef As AirportReferenceFacilityData = CType(data.Data(0), AirportReferenceFacilityData)
                    fdblAirportRefLatitude = objAirportRef.Latitude
                    fdblAirportRefLongitude = objAirportRef.Longitude
                    WriteLog("[AIRPORT REF] " & fstrFacilityICAO & " | Lat=" & objAirportRef.Latitude.ToString("F8") & " | Lon=" & objAirportRef.Longitude.ToString("F8"))
                Else
                    WriteLog("[AIRPORT REF] Unexpected datatype.")
                End If
                Return
            End If

            ' ==================== Runway Track ====================
            If data.UserRequestId = 5006 AndAlso data.Type = SIMCONNECT_FACILITY_DATA_TYPE.RUNWAY Then
                If TypeOf data.Data(0) Is RunwayFacilityData Then
                    Dim objRunway As RunwayFacilityData = CType(data.Data(0), RunwayFacilityData)
                    ' The runway count after the list ends decides fbolFacilityRunwaysComplete.
                    fobjFacilityRunways(CInt(data.ItemIndex)) = objRunway
                    WriteLog("[RUNWAY] Index=" & data.ItemIndex.ToString() & " / " & data.ListSize.ToString() & " | Primary=" & objRunway.PrimaryNumber.ToString() & "/" & objRunway.PrimaryDesignator.ToString() & " | Secondary=" & objRunway.SecondaryNumber.ToString() & "/" & objRunway.SecondaryDesignator.ToString() & " | Lat=" & objRunway.Latitude.ToString("F8") & " | Lon=" & objRunway.Longitude.ToString("F8") & " | Heading=" & objRunway.Heading.ToString("F2") & " | Length=" & objRunway.Length.ToString("F1") & " | Width=" & objRunway.Width.ToString("F1"))
                Else
                    WriteLog("[RUNWAY] Unexpected datatype: " & data.Data(0).GetType().FullName)
                End If
                Return
            End If

            ' ==================== Taxi Parking Track ====================
            If data.UserRequestId = 5004 AndAlso data.Type = SIMCONNECT_FACILITY_DATA_TYPE.TAXI_PARKING Then
                If TypeOf data.Data(0) Is TaxiParkingFacilityData Then
                    Dim obj As TaxiParkingFacilityData
                    obj = CType(data.Data(0), TaxiParkingFacilityData)
                    ' Parking items are stored without a per-item log line; only the total is
                    ' logged when the request ends.
                    fobjFacilityTaxiParking(CInt(data.ItemIndex)) = obj
                Else
                    WriteLog("[TAXI PARKING] Unexpected datatype: " & data.Data(0).GetType().FullName)
                End If
                Return
            End If
        Catch ex As Exception
            ' An exception drops just this item; the rest of the list arrives in separate
            ' callbacks and is still stored.
            WriteLog("[FACILITY DATA] Error: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Each taxi case starts the next request only after the previous list has fully arrived, so
    ''' names never arrive before points and parking never before paths. Cases 5005 and 5006 only
    ''' set completion flags.
    ''' </summary>
    Private Sub SimConnect_OnRecvFacilityDataEnd(sender As SimConnect, data As SIMCONNECT_RECV_FACILITY_DATA_END)
        Try
            ' -----------------------------------------------------
            '            REQID FOR Taxi AND Parking
            ' -----------------------------------------------------

            Select Case data.RequestId

                ' ----------------------------------------------------------
                '  Facility Request 1 – Taxi Points completed
                ' ----------------------------------------------------------
                ' ================================================================================
                '                              Facility Requests
                ' ================================================================================

                ' ==================== Taxi Graph Track ====================
                Case 5001
                    TaxiLog.Info("[FACILITY] Taxi Points completed. Count=" & fobjFacilityTaxiPoints.Count.ToString())
                    ' The taxi-name definition is set up before its request is sent.
                    InitTaxiNameDefinition()
                    RequestTaxiNames(fstrFacilityICAO)

                Case 5002
                    TaxiLog.Info("[FACILITY] Taxi Names completed. Count=" & fobjFacilityTaxiNames.Count.ToString())
                    InitTaxiPathDefinition()
                    RequestTaxiPaths(fstrFacilityICAO)

                Case 5003
                    TaxiLog.Info("[FACILITY] Taxi Paths completed. Count=" & fobjFacilityTaxiPaths.Count.ToString())
                    InitTaxiParkingDefinition()
                    RequestTaxiParking(fstrFacilityICAO)

                Case 5004
                    TaxiLog.Info("[FACILITY] Taxi Parking completed. Count=" & fobjFacilityTaxiParking.Count.ToString())
                    TaxiLog.Info("[FACILITY] " & fstrFacilityICAO & " Taxi Graph data complete. Points=" & fobjFacilityTaxiPoints.Count.ToString() & " | Names=" & fobjFacilityTaxiNames.Count.ToString() & " | Paths=" & fobjFacilityTaxiPaths.Count.ToString() & " | Parking=" & fobjFacilityTaxiParking.Count.ToString())
                    ' The completion flag is set before the graph is built and the export is
                    ' attempted.
                    fbolFacilityTaxiComplete = True
                    ' Topological graph will now be built
                    BuildMSFSFacilityTaxiGraph()
                    ' This export attempt is made after the taxi, reference and runway requests
                    ' alike, so it runs again on each completion whatever order they finish in.
                    TryExportFacilityTaxiData()
                    If fobjMSFSFacilityTaxiGraph IsNot Nothing AndAlso fobjMSFSFacilityTaxiGraph.Nodes.Count > 0 Then
                        ' Only a case-insensitive match with the SimBrief arrival counts as
                        ' arrival; any other ICAO, including when no arrival is set, is logged as
                        ' departure.
                        If fstrFacilityICAO.Equals(gstrSimBriefArrivalICAO, StringComparison.OrdinalIgnoreCase) Then
                            TaxiLog.Info("[FACILITY] Arrival " & fstrFacilityICAO & " ready")
                        Else
                            TaxiLog.Info("[FACILITY] Departure " & fstrFacilityICAO & " ready")
                        End If
                    End If

                Case 5005
                    ' Both coordinates must be nonzero; an airport reporting latitude 0.0 (on the
                    ' equator) would be marked invalid.
                    fbolFacilityReferenceComplete = (fdblAirportRefLatitude <> 0 AndAlso fdblAirportRefLongitude <> 0)
                    TaxiLog.Info("[FACILITY] Airport Reference completed. Valid=" & fbolFacilityReferenceComplete.ToString())
                    TryExportFacilityTaxiData()

                Case 5006
                    ' An empty runway list leaves the runway flag false.
                    fbolFacilityRunwaysComplete = (fobjFacilityRunways.Count > 0)
                    TaxiLog.Info("[FACILITY] Runways completed. Count=" & fobjFacilityRunways.Count.ToString())
                    TryExportFacilityTaxiData()

            End Select

        Catch ex As Exception
            TaxiLog.Info("[FACILITY] OnRecvFacilityDataEnd ERROR: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the SimConnect message thread when the session opens.
    ''' </summary>
    Private Sub SimConnect_OnRecvOpen(sender As SimConnect, data As SIMCONNECT_RECV_OPEN)
        fbolConnectionOpen = True
        gbolSimConnect = True
        ' Interlocked resets of the pending and running counters make the values visible to other
        ' threads.
        Interlocked.Exchange(fintAiTrafficRequestPending, 0)
        Interlocked.Exchange(fintAiRecorderRunning, 0)
        Interlocked.Exchange(fintGroundVehicleRequestPending, 0)
        StatusCallback?.Invoke("✅ SimConnect connected", Color.DarkGreen)
        ' TrySetResult completes any awaiting connect task; if that task has already finished, the
        ' call has no effect.
        TcsConnect?.TrySetResult(True)
        cmdConnect.Enabled = False
        WriteLog("SimConnect connected")

        Try
            Dim detected As SimulatorType = DetectSimulator(data)
            If detected = SimulatorType.MSFS2024 Then
                fstrMsfsVersion = "MSFS2024"
                WriteLog("Detected Sim: MSFS2024")
            ElseIf detected = SimulatorType.MSFS2020 Then
                fstrMsfsVersion = "MSFS2020"
                WriteLog("Detected Sim: MSFS2020")
            Else
                ' Any unrecognised simulator falls back to the MSFS2024 folder layout.
                fstrMsfsVersion = "MSFS2024"
                WriteLog($"System: {detected} detected. Using MSFS2024 fallback paths.")
            End If

            ' The GSX menu path is built differently for each version, because the package folder
            ' structure differs between them.
            Dim communityBase As String = FindCommunityFolder(fstrMsfsVersion)

            If Not String.IsNullOrEmpty(communityBase) Then
                If fstrMsfsVersion = "MSFS2024" Then
                    gstrGSXMenuPath = Path.Combine(communityBase, "fsdreamteam-gsx-pro", "html_ui", "InGamePanels", "FSDT_GSX_Panel", "menu")
                Else
                    gstrGSXMenuPath = Path.Combine(communityBase, "fsdt-screen-panel", "FSDT_GSX_Panel", "menu")
                End If

            Else
                WriteLog($"[GSX Setup] WARNING: Community folder for {fstrMsfsVersion} not found!")
                ' An empty path keeps the GSX file watcher from starting below.
                gstrGSXMenuPath = ""
            End If

        Catch ex As Exception
            WriteLog("Error in automatic major ID detection: " & ex.Message)
            ' The catch does not touch gstrGSXMenuPath, so a path set earlier in the process can
            ' still start the watcher.
            fstrMsfsVersion = "MSFS2024"
        End Try
        If Not String.IsNullOrEmpty(gstrGSXMenuPath) Then
            StartGSXFileWatcher()
        End If
        ' The general data definitions are registered before any provider-specific request.
        InitDataRequest()

        ' Only PMDG registers a data request here; GalbeRia and iniBuilds add nothing on connect.
        Select Case gstrAircraftProvider
            Case "GalbeRia"

            Case "PMDG"
                InitPMDGRequest()
                WriteLog("[AIRCRAFT] Provider: " & gstrAircraftProvider)

            Case "iniBuilds"

            Case Else
                WriteLog("[AIRCRAFT] Unknown provider: " & gstrAircraftProvider)
        End Select
        ' Both timers are stopped first so a reconnect follows the current map settings rather
        ' than a timer left running from before.
        tmrTrafficUpdate.Stop()
        If gbolAITrafficMap Then
            tmrTrafficUpdate.Start()
            WriteLog("[AITRAFFIC] Polling started.")
        End If

        tmrGroundVehicleUpdate.Stop()
        If gbolGroundTrafficMap Then
            tmrGroundVehicleUpdate.Start()
            WriteLog("[GROUND VEHICLE] Polling started.")
        End If

    End Sub

    ''' <summary>
    ''' Reverses the open handler. Timers stop and counters reset before the connection is closed,
    ''' so no poll runs against a closed session.
    ''' </summary>
    Private Sub SimConnect_OnRecvQuit(sender As SimConnect, data As SIMCONNECT_RECV)
        tmrTrafficUpdate.Stop()
        Interlocked.Exchange(fintAiTrafficRequestPending, 0)
        Interlocked.Exchange(fintAiRecorderRunning, 0)

        tmrGroundVehicleUpdate.Stop()
        Interlocked.Exchange(fintGroundVehicleRequestPending, 0)
        ' The ground-vehicle lists are cleared under groundVehicleLock, so a concurrent reader
        ' sees them either full or empty.
        SyncLock groundVehicleLock
            tempGroundVehicleList.Clear()
            finalGroundVehicleList.Clear()
        End SyncLock
        WriteLog("[GROUND VEHICLE] Polling stopped.")

        fbolConnectionOpen = False
        gbolSimConnect = False
        gbolPushbackApproved = False

        vibManager.StopTaxiWavPlayer()
        WriteLog("[SIMCONNECT] Taxi WAV stopped - simulator closed.")

        StatusCallback?.Invoke("🔴 Simulator closed", Color.Red)

        ToolStripStatusLabel.Text = fstrMsfsVersion & " has exited"

        ' -1 lies outside every valid selector value, so the first PMDG sample after reconnecting
        ' always counts as a change and raises both callbacks.
        fbolPMDGRegistered = False
        fintLastPMDGBelts = -1
        fintLastPMDGSmoking = -1

        ' The connection is closed before the Connect button is enabled again.
        CloseConnection()
        ' Enable Connect button
        cmdConnect.Enabled = True
        WriteLog(fstrMsfsVersion & " has exited")

    End Sub

    ''' <summary>
    ''' Cases 3 and 7 take no action. The only effect is clearing the GSX pending flag when the
    ''' failing send id is 80 or below: send id 42 clears it, 81 leaves it set. Any error inside is
    ''' swallowed.
    ''' </summary>
    Private Sub SimConnect_OnRecvException(sender As Microsoft.FlightSimulator.SimConnect.SimConnect, data As Microsoft.FlightSimulator.SimConnect.SIMCONNECT_RECV_EXCEPTION)
        Try
            Dim dwException As UInteger = data.dwException
            Dim dwSendID As UInteger = data.dwSendID

            Select Case dwException
                Case 3

                Case 7

            End Select

            If dwSendID <= 80 Then
                GSXBridge.fbolGsxRequestPending = False
            End If

        Catch ex As Exception
        End Try
    End Sub

    Private Sub SimConnect_OnRecvAIEvent(sender As SimConnect, data As SIMCONNECT_RECV_EVENT_OBJECT_ADDREMOVE)

        Try
            If TypeOf data Is SIMCONNECT_RECV_EVENT_OBJECT_ADDREMOVE Then
                Dim evt As SIMCONNECT_RECV_EVENT_OBJECT_ADDREMOVE = CType(data, SIMCONNECT_RECV_EVENT_OBJECT_ADDREMOVE)
                ' The numeric event id is cast to EVENT_ID so it can be matched against the
                ' subscribed add and remove events.
                Dim eventId As EVENT_ID = CType(CInt(evt.uEventID), EVENT_ID)

                Select Case eventId
                    Case EVENT_ID.EVENT_OBJECT_ADDED
                        If evt.eObjType = SIMCONNECT_SIMOBJECT_TYPE.GROUND Then
                            WriteLog("[GROUND VEHICLE] Object added: " & evt.dwData.ToString())
                        End If
                        ' Aircraft, ground and ALL objects all receive the same AITRAFFIC
                        ' definition at one-second intervals on the new object's id.
                        If evt.eObjType = SIMCONNECT_SIMOBJECT_TYPE.AIRCRAFT OrElse
                            evt.eObjType = SIMCONNECT_SIMOBJECT_TYPE.ALL OrElse
                                evt.eObjType = SIMCONNECT_SIMOBJECT_TYPE.GROUND Then

                            my_SimConnect.RequestDataOnSimObject(
                                DATA_REQUESTS.REQUEST_AITRAFFIC,
                                DEFINITIONS.AITRAFFIC,
                                evt.dwData,
                                SIMCONNECT_PERIOD.SECOND,
                                SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT,
                                0, 0, 0
                            )
                        End If
                    ' Removal drops the snapshot entry by the object id's string form; unknown ids
                    ' are ignored.
                    Case EVENT_ID.EVENT_OBJECT_REMOVED
                        Dim id As String = evt.dwData.ToString()
                        SyncLock trafficLock
                            If CurrentTrafficSnapshot.ContainsKey(id) Then
                                CurrentTrafficSnapshot.Remove(id)
                            End If
                        End SyncLock

                End Select
            End If
        Catch ex As Exception
            WriteLog("Error in the universal MSFS2024 AI handler: " & ex.Message)
        End Try
    End Sub

    Private Sub SimConnect_OnRecvEvent(sender As SimConnect, data As SIMCONNECT_RECV_EVENT)
        ' Event 1040 stops the taxi audio; the null check covers a manager that has not been
        ' created yet.
        If data.uEventID = 1040 Then
            If vibManager IsNot Nothing Then vibManager.StopTaxiWavPlayer()
            WriteLog("[SIMCONNECT] Taxi WAV stopped - simulation stopped.")
        End If
    End Sub

    ''' <summary>
    ''' Client data for request ids other than 2001 is ignored.
    ''' </summary>
    Private Sub SimConnect_OnRecvPMDGData(sender As SimConnect, data As SIMCONNECT_RECV_CLIENT_DATA)
        If data.dwRequestID <> 2001 Then Exit Sub

        Try
            Dim raw As Object = data.dwData(0)
            ' A null payload becomes a default structure whose selectors are all zero, which
            ' passes the range check and reads as belts 0 and smoking 0.
            Dim ng3 As PMDG_NG3_Data = If(raw Is Nothing, New PMDG_NG3_Data(), CType(raw, PMDG_NG3_Data))

            ' Flaps

            Dim leftFlaps As Single = ng3.MAIN_TEFlapsNeedle_Left
            Dim rightFlaps As Single = ng3.MAIN_TEFlapsNeedle_Right

            WriteLog("[PMDG FLAPS SDK] Left=" & leftFlaps.ToString("F2") & " | Right=" & rightFlaps.ToString("F2"))
            Dim intBelts As Integer = ng3.COMM_FastenBeltsSelector
            Dim intSmoking As Integer = ng3.COMM_NoSmokingSelector

            ' Valid ranges are belts 0–2 and smoking 0–1. Any value outside them discards the
            ' whole sample without updating the last-seen values.
            If intBelts < 0 OrElse intBelts > 2 OrElse intSmoking < 0 OrElse intSmoking > 1 Then
                WriteLog($"[PMDG] Invalid selector values: Belts={intBelts}, Smoking={intSmoking}")
                Exit Sub
            End If


            If intBelts <> fintLastPMDGBelts Then
                fintLastPMDGBelts = intBelts
                WriteLog($"[PMDG] FastenBelts selector changed: {intBelts}")
                ' Only selector position 2 counts as belts on; positions 0 and 1 both pass False.
                OnSeatbeltChanged(intBelts = 2)
            End If

            If intSmoking <> fintLastPMDGSmoking Then
                fintLastPMDGSmoking = intSmoking
                WriteLog($"[PMDG] NoSmoking selector changed: {intSmoking}")
                ' Smoking position 1 passes True, and 0 passes False.
                OnSmokingChanged(intSmoking = 1)
            End If

        Catch ex As Exception
            WriteLog("[PMDG] Receive error: " & ex.Message)
        End Try
    End Sub

End Class
