' Prepares the SimConnect session so the simulator pushes aircraft, light, traffic and
' cockpit-variable values into this form. InitDataRequest first attaches the form's receive
' handlers. It then builds one data definition per group of simulation variables and binds each
' definition ID to a managed struct, subscribes to system events and maps a client event. Only
' after all of that does it start the requests that make the simulator send replies. Every
' definition and request ID comes from the DEFINITIONS and DATA_REQUESTS enums, so replies reach
' the handlers tagged with the request ID that produced them. The shared fbolFieldsRegistered flag
' keeps the setup from running twice on the same connection.
Imports System.Runtime.InteropServices
Imports Microsoft.FlightSimulator.SimConnect

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Expects my_SimConnect to be an open connection. Every call below goes through it, and the
    ''' replies only arrive later through the handlers attached here.
    ''' </summary>
    Public Sub InitDataRequest()

        ' avoid duplicating the register for FSUIPC etc
        If fbolFieldsRegistered = True Then
            ' A second pass would attach every handler again, so each message would be handled
            ' twice, and it would re-add variables to definitions that already hold them.
            Call WriteLog("[Setup] InitDataRequest was skipped because it was already registered.")
            ' Leaves early without touching the connection, so the earlier handlers and requests
            ' stay exactly as they were.
            Exit Sub
        End If

        ' Any COMException raised by a SimConnect call aborts every step after it, including
        ' setting the flag at the end of the block.
        Try
            ' listen to data, events and exceptions
            AddHandler my_SimConnect.OnRecvSimobjectData, AddressOf SimConnect_OnRecvSimobjectData
            ' Receives the replies to RequestDataOnSimObjectType (the AI traffic request near the
            ' end), which are kept apart from the per-object replies handled above.
            AddHandler my_SimConnect.OnRecvSimobjectDataBytype, AddressOf SimConnect_OnRecvSimobjectDataBytype
            ' Paired with the "Frame" subscription further down; that subscription tags its
            ' notifications with DATA_REQUESTS.REQUEST_FRAMERATES.
            AddHandler my_SimConnect.OnRecvEventFrame, AddressOf SimConnect_OnRecvEventFrame
            ' Reports SimConnect errors on earlier calls, such as an unknown variable name in
            ' AddToDataDefinition, because those calls do not throw for such errors here.
            AddHandler my_SimConnect.OnRecvException, AddressOf SimConnect_OnRecvException
            AddHandler my_SimConnect.OnRecvEvent, AddressOf SimConnect_OnRecvEvent
            AddHandler my_SimConnect.OnRecvFacilityData, AddressOf SimConnect_OnRecvFacilityData
            AddHandler my_SimConnect.OnRecvFacilityDataEnd, AddressOf SimConnect_OnRecvFacilityDataEnd

            ' listen to data structures

            ' general struct
            my_SimConnect.AddToDataDefinition(DEFINITIONS.STRUCT1, "Title", Nothing, SIMCONNECT_DATATYPE.STRING256, 0, SimConnect.SIMCONNECT_UNUSED)
            ' The order of AddToDataDefinition calls fixes the byte layout of the reply. Struct1
            ' must declare its fields in this same order: a 256-character Title followed by five
            ' doubles.
            my_SimConnect.AddToDataDefinition(DEFINITIONS.STRUCT1, "FLAPS HANDLE INDEX", "number", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.STRUCT1, "PLANE ALTITUDE", "Feet", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.STRUCT1, "PLANE ALT ABOVE GROUND", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.STRUCT1, "AUTOPILOT ALTITUDE LOCK VAR", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            ' With the DEFAULT flag used for REQUEST_1, epsilon values such as this 0.0 do not
            ' filter anything; they only matter for requests made with the CHANGED flag.
            my_SimConnect.AddToDataDefinition(DEFINITIONS.STRUCT1, "GPS WP DISTANCE", "nautical miles", SIMCONNECT_DATATYPE.FLOAT64, 0.0, SimConnect.SIMCONNECT_UNUSED)

            ' IMPORTANT: register it with the simconnect managed wrapper marshaller
            ' if you skip this step, you will only receive a uint in the .dwData field.
            my_SimConnect.RegisterDataDefineStruct(Of Struct1)(DEFINITIONS.STRUCT1)

            ' Request pushback state
            my_SimConnect.AddToDataDefinition(DEFINITIONS.PUSHBACK_STATE, "SIM ON GROUND", "Bool", SIMCONNECT_DATATYPE.INT32, 0, SimConnect.SIMCONNECT_UNUSED)
            ' Each Bool is sent as a 4-byte INT32, while GROUND VELOCITY is an 8-byte FLOAT64.
            ' PushbackData must therefore mirror this mix: Int32, Int32, Double, Int32, Int32.
            my_SimConnect.AddToDataDefinition(DEFINITIONS.PUSHBACK_STATE, "BRAKE PARKING POSITION", "Bool", SIMCONNECT_DATATYPE.INT32, 0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.PUSHBACK_STATE, "GROUND VELOCITY", "Knots", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.PUSHBACK_STATE, "ENG COMBUSTION: 1", "Bool", SIMCONNECT_DATATYPE.INT32, 0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.PUSHBACK_STATE, "ENG COMBUSTION: 2", "Bool", SIMCONNECT_DATATYPE.INT32, 0, SimConnect.SIMCONNECT_UNUSED)

            ' IMPORTANT: register it with the simconnect managed wrapper marshaller
            ' if you skip this step, you will only receive a uint in the .dwData field.
            my_SimConnect.RegisterDataDefineStruct(Of PushbackData)(DEFINITIONS.PUSHBACK_STATE)

            'nav light status
            my_SimConnect.AddToDataDefinition(DEFINITIONS.NAV_LIGHT_STATE, "LIGHT NAV", "Bool", SIMCONNECT_DATATYPE.INT32, 0.0, SimConnect.SIMCONNECT_UNUSED)
            ' A definition holding one INT32. The registered type decides how that value is read
            ' in the data handler.
            my_SimConnect.RegisterDataDefineStruct(Of AircraftLightStates)(DEFINITIONS.NAV_LIGHT_STATE)

            'taxi light status
            my_SimConnect.AddToDataDefinition(DEFINITIONS.TAXI_LIGHT_STATE, "LIGHT TAXI", "Bool", SIMCONNECT_DATATYPE.INT32, 0.0, SimConnect.SIMCONNECT_UNUSED)
            ' The taxi and strobe definitions share LightStruct because each definition ID is
            ' registered separately. Their replies are told apart by request ID, not by type.
            my_SimConnect.RegisterDataDefineStruct(Of LightStruct)(DEFINITIONS.TAXI_LIGHT_STATE)

            'strobe light status
            my_SimConnect.AddToDataDefinition(DEFINITIONS.STROBE_LIGHT_STATE, "LIGHT STROBE", "Bool", SIMCONNECT_DATATYPE.INT32, 0.0, SimConnect.SIMCONNECT_UNUSED)
            ' Same one-INT32 layout as the taxi light, under its own definition ID so it can be
            ' requested on its own.
            my_SimConnect.RegisterDataDefineStruct(Of LightStruct)(DEFINITIONS.STROBE_LIGHT_STATE)

            ' Returns the status of LVARS
            my_SimConnect.AddToDataDefinition(DEFINITIONS.MASTER_LVAR_SWITCH_STATE, LVAR_NAME_RAASPRO, "bool", SIMCONNECT_DATATYPE.INT32, 0.0, SimConnect.SIMCONNECT_UNUSED)
            ' The variable name comes from the LVAR_NAME_RAASPRO constant. This definition is
            ' requested only once, with PERIOD.ONCE further down.
            my_SimConnect.RegisterDataDefineStruct(Of MasterSwitchStruct)(DEFINITIONS.MASTER_LVAR_SWITCH_STATE)

            'Ground altitude
            my_SimConnect.AddToDataDefinition(DEFINITIONS.GROUND_ALTITUDE, "GROUND ALTITUDE", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            ' Holds a single FLOAT64 in feet, so StructGroundAltitude needs exactly one Double.
            my_SimConnect.RegisterDataDefineStruct(Of StructGroundAltitude)(DEFINITIONS.GROUND_ALTITUDE)

            ' Vertical Speed
            my_SimConnect.AddToDataDefinition(DEFINITIONS.VERTICAL_SPEED, "VERTICAL SPEED", "Feet per second", SIMCONNECT_DATATYPE.FLOAT64, 0.0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.VERTICAL_SPEED, "VERTICAL ACCELERATION", "feet per second squared", SIMCONNECT_DATATYPE.FLOAT64, 0.0, SimConnect.SIMCONNECT_UNUSED)
            ' Two doubles in this order: vertical speed in feet per second, then vertical
            ' acceleration in feet per second squared.
            my_SimConnect.RegisterDataDefineStruct(Of StructVerticalSpeed)(DEFINITIONS.VERTICAL_SPEED)

            ' Cruise Altitude
            my_SimConnect.AddToDataDefinition(DEFINITIONS.CRUISE_ALT, "CRUISE ALTITUDE", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0.0, SimConnect.SIMCONNECT_UNUSED)
            ' The cruise altitude value is refreshed every second by REQUEST_CRUISE_ALT.
            my_SimConnect.RegisterDataDefineStruct(Of StructCruiseAltitude)(DEFINITIONS.CRUISE_ALT)

            ' Local Zulu Time
            my_SimConnect.AddToDataDefinition(DEFINITIONS.LOCALTIME, "LOCAL TIME", "seconds", SIMCONNECT_DATATYPE.FLOAT64, 0.0, SimConnect.SIMCONNECT_UNUSED)
            ' A single FLOAT64 can be bound directly to Double, so the reply payload is the number
            ' of seconds itself with no wrapper struct.
            my_SimConnect.RegisterDataDefineStruct(Of Double)(DEFINITIONS.LOCALTIME)

            'do_gather_system_info
            my_SimConnect.SubscribeToSystemEvent(DATA_REQUESTS.REQUEST_FRAMERATES, "Frame")

            ' Request Return an array of structure data
            my_SimConnect.AddToDataDefinition(DEFINITIONS.AIRCRAFTPOSITION, "PLANE LATITUDE", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.0000001, SimConnect.SIMCONNECT_UNUSED)
            ' The epsilons of 0.0000001 degrees on latitude and longitude and 0.01 on heading
            ' would only suppress small changes under the CHANGED flag. REQUEST_AIRCRAFTPOSITION
            ' uses DEFAULT, so every second delivers a full set.
            my_SimConnect.AddToDataDefinition(DEFINITIONS.AIRCRAFTPOSITION, "PLANE LONGITUDE", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.0000001, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.AIRCRAFTPOSITION, "GROUND VELOCITY", "Knots", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.AIRCRAFTPOSITION, "PLANE HEADING DEGREES TRUE", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0.01, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.AIRCRAFTPOSITION, "SIM ON GROUND", "Bool", SIMCONNECT_DATATYPE.INT32, 0.0, SimConnect.SIMCONNECT_UNUSED)


            ' IMPORTANT: register it with the simconnect managed wrapper marshaller
            ' if you skip this step, you will only receive a uint in the .dwData field.
            my_SimConnect.RegisterDataDefineStruct(Of AircraftPositionStruct)(DEFINITIONS.AIRCRAFTPOSITION)

            'aitraffic definition
            my_SimConnect.AddToDataDefinition(DEFINITIONS.AITRAFFIC, "PLANE LATITUDE", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            ' Each AI aircraft reply follows this order: six doubles, one INT32, then three
            ' fixed-width strings of 64, 32 and 128 characters. AiTrafficStruct must reserve the
            ' same widths for the marshaller to line up.
            my_SimConnect.AddToDataDefinition(DEFINITIONS.AITRAFFIC, "PLANE LONGITUDE", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.AITRAFFIC, "PLANE ALTITUDE", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.AITRAFFIC, "PLANE HEADING DEGREES TRUE", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.AITRAFFIC, "GROUND VELOCITY", "knots", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.AITRAFFIC, "PLANE ALT ABOVE GROUND", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            ' Sent as INT32 here, so the matching AiTrafficStruct field is a 4-byte integer.
            my_SimConnect.AddToDataDefinition(DEFINITIONS.AITRAFFIC, "SIM ON GROUND", "number", SIMCONNECT_DATATYPE.INT32, 0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.AITRAFFIC, "ATC AIRLINE", Nothing, SIMCONNECT_DATATYPE.STRING64, 0, SimConnect.SIMCONNECT_UNUSED) ' If not included airline name is empty
            my_SimConnect.AddToDataDefinition(DEFINITIONS.AITRAFFIC, "ATC ID", Nothing, SIMCONNECT_DATATYPE.STRING32, 0, SimConnect.SIMCONNECT_UNUSED) 'Not used just to force Struc size
            my_SimConnect.AddToDataDefinition(DEFINITIONS.AITRAFFIC, "TITLE", Nothing, SIMCONNECT_DATATYPE.STRING128, 0, SimConnect.SIMCONNECT_UNUSED) ' Has to be last element otherwise .net marshaller won't work properly.
            ' IMPORTANT: register it with the simconnect managed wrapper marshaller
            ' if you skip this step, you will only receive a uint in the .dwData field.
            my_SimConnect.RegisterDataDefineStruct(Of AiTrafficStruct)(DEFINITIONS.AITRAFFIC)

            'groundvehicles definition
            my_SimConnect.AddToDataDefinition(DEFINITIONS.GROUNDVEHICLES, "PLANE LATITUDE", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.GROUNDVEHICLES, "PLANE LONGITUDE", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.GROUNDVEHICLES, "PLANE HEADING DEGREES TRUE", "degrees", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.GROUNDVEHICLES, "GROUND VELOCITY", "knots", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.GROUNDVEHICLES, "PLANE ALTITUDE", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.GROUNDVEHICLES, "PLANE ALT ABOVE GROUND", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            ' Unlike the other definitions, SIM ON GROUND is sent as FLOAT64 here, so
            ' GroundVehicleStruct must hold a Double in this slot.
            my_SimConnect.AddToDataDefinition(DEFINITIONS.GROUNDVEHICLES, "SIM ON GROUND", "Bool", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED) ' Represent SimOnGround in that object from the Simconnect perspective
            my_SimConnect.AddToDataDefinition(DEFINITIONS.GROUNDVEHICLES, "TITLE", Nothing, SIMCONNECT_DATATYPE.STRING128, 0, SimConnect.SIMCONNECT_UNUSED) ' Has to be last element otherwise .net marshaller won't work properly.
            ' This definition is only bound to its struct here; no request in this method uses it.
            my_SimConnect.RegisterDataDefineStruct(Of GroundVehicleStruct)(DEFINITIONS.GROUNDVEHICLES)

            'Ground telemetry
            my_SimConnect.AddToDataDefinition(DEFINITIONS.TELEMETRY, "ACCELERATION BODY Y", "Feet per second squared", SIMCONNECT_DATATYPE.FLOAT64, 0.0, SimConnect.SIMCONNECT_UNUSED)
            ' The telemetry definition sends five doubles, with ACCELERATION BODY Y both first and
            ' last. GroundTelemetry must have five Double fields in that order.
            my_SimConnect.AddToDataDefinition(DEFINITIONS.TELEMETRY, "GEAR STEER ANGLE:1", "Radians", SIMCONNECT_DATATYPE.FLOAT64, 0.0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.TELEMETRY, "AIRSPEED INDICATED", "Knots", SIMCONNECT_DATATYPE.FLOAT64, 0.0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.TELEMETRY, "GEAR TOTAL PCT EXTENDED:1", "Percent", SIMCONNECT_DATATYPE.FLOAT64, 0.0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.AddToDataDefinition(DEFINITIONS.TELEMETRY, "ACCELERATION BODY Y", "Feet per second squared", SIMCONNECT_DATATYPE.FLOAT64, 0.0, SimConnect.SIMCONNECT_UNUSED)
            ' Requested below with the CHANGED flag, so epsilon 0.0 means any movement in any of
            ' the five values triggers a new reply.
            my_SimConnect.RegisterDataDefineStruct(Of GroundTelemetry)(DEFINITIONS.TELEMETRY)

            'GSX
            my_SimConnect.AddToDataDefinition(DEFINITIONS.GSX_LVAR_MENU_OPEN, "L:FSDT_GSX_MENU_OPEN", "Number", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            ' Each GSX L: variable gets its own definition ID, so each is a separate one-value
            ' FLOAT64 definition.
            my_SimConnect.AddToDataDefinition(DEFINITIONS.GSX_LVAR_MENU_CHOICE, "L:FSDT_GSX_MENU_CHOICE", "Number", SIMCONNECT_DATATYPE.FLOAT64, 0, SimConnect.SIMCONNECT_UNUSED)
            ' GSX_STRUCT is bound to the menu-open definition.
            my_SimConnect.RegisterDataDefineStruct(Of GSX_STRUCT)(DEFINITIONS.GSX_LVAR_MENU_OPEN)

            'plugin ps1 aircraft
            my_SimConnect.MapClientEventToSimEvent(EVENT_ID.EXTERNAL_SYSTEM_TOGGLE, "EXTERNAL_SYSTEM_TOGGLE")

            ' Inibuilds security checks
            my_SimConnect.AddToDataDefinition(DEFINITIONS.INIBUILDS_CABIN_SIGNS, "L:INI_SEATBELTS_SWITCH", "Number", SIMCONNECT_DATATYPE.INT32, 0.0, SimConnect.SIMCONNECT_UNUSED)
            ' Two INT32 cockpit variables in this order, seatbelts then no smoking.
            ' IniBuildsCabinSignsData must match that order.
            my_SimConnect.AddToDataDefinition(DEFINITIONS.INIBUILDS_CABIN_SIGNS, "L:INI_NO_SMOKING_SWITCH", "Number", SIMCONNECT_DATATYPE.INT32, 0.0, SimConnect.SIMCONNECT_UNUSED)
            my_SimConnect.RegisterDataDefineStruct(Of IniBuildsCabinSignsData)(DEFINITIONS.INIBUILDS_CABIN_SIGNS)

            ' request the data
            my_SimConnect.RequestDataOnSimObject(DATA_REQUESTS.REQUEST_1, DEFINITIONS.STRUCT1, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SECOND, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 0, 0)
            ' PERIOD.SECOND together with the DEFAULT flag sends the whole pushback block about
            ' once per second, whether or not any value changed.
            my_SimConnect.RequestDataOnSimObject(DATA_REQUESTS.REQUEST_PUSHBACK_STATE, DEFINITIONS.PUSHBACK_STATE, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SECOND, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 0, 0)
            ' SIMCONNECT_OBJECT_ID_USER points every request in this block at the user's own
            ' aircraft.
            my_SimConnect.RequestDataOnSimObject(DATA_REQUESTS.REQUEST_NAV_LIGHT_STATE, DEFINITIONS.NAV_LIGHT_STATE, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SECOND, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 0, 0) 'Get nav light = radio fourty
            ' PERIOD.ONCE returns a single snapshot of the master switch; later changes are not
            ' reported unless another request is made.
            my_SimConnect.RequestDataOnSimObject(DATA_REQUESTS.REQUEST_RAASPROMASTER_SWITCH_STATE, DEFINITIONS.MASTER_LVAR_SWITCH_STATE, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.ONCE, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 0, 0) 'Get master switch
            my_SimConnect.RequestDataOnSimObject(DATA_REQUESTS.REQUEST_GROUND_ALTITUDE, DEFINITIONS.GROUND_ALTITUDE, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SECOND, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 0, 0)
            my_SimConnect.RequestDataOnSimObject(DATA_REQUESTS.REQUEST_VERTICAL_SPEED, DEFINITIONS.VERTICAL_SPEED, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SECOND, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 0, 0)
            my_SimConnect.RequestDataOnSimObject(DATA_REQUESTS.REQUEST_CRUISE_ALT, DEFINITIONS.CRUISE_ALT, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SECOND, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 0, 0)
            ' Local time is also read only once, so any running clock has to be kept from this
            ' single reply.
            my_SimConnect.RequestDataOnSimObject(DATA_REQUESTS.REQUEST_LOCALTIME, DEFINITIONS.LOCALTIME, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.ONCE, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 0, 0)
            my_SimConnect.RequestDataOnSimObject(DATA_REQUESTS.REQUEST_TAXI_LIGHT_STATE, DEFINITIONS.TAXI_LIGHT_STATE, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SECOND, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 0, 0)
            my_SimConnect.RequestDataOnSimObject(DATA_REQUESTS.REQUEST_STROBE_LIGHT_STATE, DEFINITIONS.STROBE_LIGHT_STATE, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SECOND, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 0, 0)
            ' Delivers latitude, longitude, ground speed, heading and on-ground state every second
            ' for the user aircraft.
            my_SimConnect.RequestDataOnSimObject(DATA_REQUESTS.REQUEST_AIRCRAFTPOSITION, DEFINITIONS.AIRCRAFTPOSITION, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SECOND, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 0, 0)
            ' The CHANGED flag suppresses a second's reply when no value has moved beyond its
            ' epsilon. Since all epsilons are 0.0, any difference at all sends a new reply.
            my_SimConnect.RequestDataOnSimObject(DATA_REQUESTS.REQUEST_TELEMETRY, DEFINITIONS.TELEMETRY, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SECOND, SIMCONNECT_DATA_REQUEST_FLAG.CHANGED, 0, 0, 0)
            ' Cabin sign values arrive only when a switch position changes, at most once per
            ' second.
            my_SimConnect.RequestDataOnSimObject(DATA_REQUESTS.REQUEST_INIBUILDS_CABIN_SIGNS, DEFINITIONS.INIBUILDS_CABIN_SIGNS, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SECOND, SIMCONNECT_DATA_REQUEST_FLAG.CHANGED, 0, 0, 0)
            ' A one-time sweep of every AI aircraft within a 10000-meter radius of the user. Each
            ' aircraft arrives as a separate reply through OnRecvSimobjectDataBytype, and the
            ' sweep is not repeated automatically.
            my_SimConnect.RequestDataOnSimObjectType(DATA_REQUESTS.REQUEST_AITRAFFIC, DEFINITIONS.AITRAFFIC, 10000, SIMCONNECT_SIMOBJECT_TYPE.AIRCRAFT)

            'get notification when simulator stops
            my_SimConnect.SubscribeToSystemEvent(SIM_SYSTEM_EVENT.SIM_STOP, "SimStop")

            ' Set only after every call above returned without an exception, so the guard at the
            ' top blocks only a setup that fully completed.
            fbolFieldsRegistered = True


        Catch ex As COMException ' see FSX documentation about SimConnect_AddToDataDefinition for the reason why some user may receive an exception here.
            ' Only COMException is caught; any other exception type passes to the caller. When
            ' this branch runs, the flag stays False, so a later call runs the whole setup again.
            Call WriteLog("InitDataRequest Error... " & ex.Message)
            ' Puts the same message in the status bar so the failure is visible without opening
            ' the log.
            ToolStripStatusLabel.Text = ex.Message
        End Try
    End Sub

End Class
