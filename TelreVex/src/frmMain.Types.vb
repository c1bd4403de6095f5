' Declares the numeric IDs and data layouts that the rest of the partial frmMain class uses to
' exchange data with the simulator through SimConnect and its add-on channels. The enums give
' event, group, definition, request and facility IDs, kept in separate numeric ranges. The
' structures are the byte layouts that received data is marshaled into, or that commands are
' marshaled from. Most of them are sequential and packed to one byte, so each field's offset is
' the sum of the sizes before it. Any change in field order or size shifts every later field.
Imports System.Runtime.InteropServices

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Unknown is the first member, so it takes the value 0 and is what an unset SimulatorType
    ''' variable holds.
    ''' </summary>
    Public Enum SimulatorType
        Unknown
        FSX
        P3D
        MSFS2020
        MSFS2024
    End Enum

    ''' <summary>
    ''' SELECT_0 to SELECT_9 take the implicit values 0 to 9. GSX_CHOICE_SET increments from 1000 to
    ''' 1001. The later members jump in steps of ten so the groups never overlap.
    ''' </summary>
    Public Enum EVENT_ID
        SELECT_0
        SELECT_1
        SELECT_2
        SELECT_3
        SELECT_4
        SELECT_5
        SELECT_6
        SELECT_7
        SELECT_8
        SELECT_9
        GSX_MENU_OPEN_SET = 1000
        GSX_CHOICE_SET
        EVENT_OBJECT_ADDED = 1010
        EVENT_OBJECT_REMOVED = 1020
        EXTERNAL_SYSTEM_TOGGLE = 1030
    End Enum

    ''' <summary>
    ''' SIM_STOP is 1040, which continues past EXTERNAL_SYSTEM_TOGGLE (1030), so it never shares a
    ''' number with an EVENT_ID member.
    ''' </summary>
    Private Enum SIM_SYSTEM_EVENT
        SIM_STOP = 1040
    End Enum

    Public Enum GROUP_ID
        PRIORITY_STANDARD = 1
    End Enum

    ''' <summary>
    ''' Members count up from STRUCT1 = 1, so TELEMETRY is 14. The LVar block runs 101 to 103, and
    ''' the last two members are pinned at 120 and 130. Inserting a member mid-block renumbers
    ''' everything after it.
    ''' </summary>
    Public Enum DEFINITIONS
        STRUCT1 = 1
        PUSHBACK_STATE
        NAV_LIGHT_STATE
        MASTER_LVAR_SWITCH_STATE
        GROUND_ALTITUDE
        VERTICAL_SPEED
        CRUISE_ALT
        LOCALTIME
        FRAMERATES
        TAXI_LIGHT_STATE
        STROBE_LIGHT_STATE
        AIRCRAFTPOSITION
        AITRAFFIC
        TELEMETRY

        ' GSX-Addon LVars
        GSX_LVAR_MENU_OPEN = 101
        GSX_LVAR_MENU_CHOICE
        GSX_LVAR_STATE

        ' 3rd Party addons
        INIBUILDS_CABIN_SIGNS = 120
        GROUNDVEHICLES = 130
    End Enum

    ''' <summary>
    ''' The first block follows the same order as DEFINITIONS, shifted by 100. For example,
    ''' REQUEST_AITRAFFIC is 113, while AITRAFFIC is 13, and REQUEST_TELEMETRY is 114.
    ''' </summary>
    Public Enum DATA_REQUESTS
        REQUEST_1 = 101
        REQUEST_PUSHBACK_STATE
        REQUEST_NAV_LIGHT_STATE
        REQUEST_RAASPROMASTER_SWITCH_STATE
        REQUEST_GROUND_ALTITUDE
        REQUEST_VERTICAL_SPEED
        REQUEST_CRUISE_ALT
        REQUEST_LOCALTIME
        REQUEST_FRAMERATES
        REQUEST_TAXI_LIGHT_STATE
        REQUEST_STROBE_LIGHT_STATE
        REQUEST_AIRCRAFTPOSITION
        REQUEST_AITRAFFIC
        REQUEST_TELEMETRY

        ' 3rd Party addons
        REQUEST_INIBUILDS_CABIN_SIGNS = 120
        REQUEST_GROUNDVEHICLES = 130
    End Enum

    ''' <summary>
    ''' The three NG3_DATA enums are declared As UInteger, so their members widen to unsigned ID
    ''' parameters without a cast.
    ''' </summary>
    Private Enum PMDG_CLIENT_DATA_ID As UInteger
        NG3_DATA = 1313289009UI
    End Enum

    Private Enum PMDG_CLIENT_REQUEST As UInteger
        NG3_DATA = 2001
    End Enum

    Private Enum PMDG_CLIENT_DEFINITION As UInteger
        NG3_DATA = 1313289010UI
    End Enum

    ''' <summary>
    ''' The values run 5000 to 5006, parallel to FACILITY_DEFINITIONS. FACILITY_TAXI_RUNWAY and
    ''' TAXI_RUNWAY are both 5006.
    ''' </summary>
    Private Enum FACILITY_REQUESTS
        FACILITY_TAXI_AIRPORT = 5000
        FACILITY_TAXI_POINTS
        FACILITY_TAXI_NAMES
        FACILITY_TAXI_PATHS
        FACILITY_TAXI_PARKING
        FACILITY_TAXI_REFERENCE
        FACILITY_TAXI_RUNWAY
    End Enum

    Private Enum FACILITY_DEFINITIONS
        TAXI_AIRPORT = 5000
        TAXI_POINTS
        TAXI_NAMES
        TAXI_PATHS
        TAXI_PARKING
        TAXI_REFERENCE
        TAXI_RUNWAY
    End Enum

    ''' <summary>
    ''' Values are explicit, and Unknown is 2, not the zero default.
    ''' </summary>
    Private Enum DoorState As Integer
        Closed = 0
        Open = 1
        Unknown = 2
    End Enum

    ''' <summary>
    ''' The values rise in the order of a flight's phases, from ColdAndDark 0 to Arrival 9, so a
    ''' numeric comparison also compares phase order.
    ''' </summary>
    Public Enum FlightState As Integer
        ColdAndDark = 0
        AtGate = 1
        Pushback = 2
        Taxi = 3
        HoldShort = 4
        LineUp = 5
        TakeoffRoll = 6
        Airborne = 7
        Descent = 8
        Arrival = 9
    End Enum

    ''' <summary>
    ''' With ANSI and Pack 1, Aircraft is an inline 256-byte character buffer followed by five
    ''' doubles: 256 + 5 × 8 = 296 bytes.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1, CharSet:=System.Runtime.InteropServices.CharSet.Ansi)>
    Public Structure Struct1
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=256)>
        Public Aircraft As String
        ' this is how you declare a fixed size string
        Public FlapsPosition As Double
        Public Altitude As Double
        Public AltitudeAGL As Double
        Public TargetAltitude As Double
        Public WpDistance As Double
    End Structure

    ''' <summary>
    ''' There is no layout attribute, so the structure uses the default sequential layout. Natural
    ''' alignment leaves no gaps: the offsets are 0, 4, 8, 16 and 20, for 24 bytes in total.
    ''' </summary>
    Public Structure PushbackData
        Public OnGround As Integer ' SimConnect uses 32-bit boolean integers (0 or 1)
        Public ParkingBrake As Integer ' SimConnect uses 32-bit boolean integers (0 or 1)
        Public GroundSpeed As Double
        Public Engine_1_Running As Integer ' ENG COMBUSTION:1
        Public Engine_2_Running As Integer ' ENG COMBUSTION:2
    End Structure

    Public Structure LightStruct
        Public TaxiLightOn As Integer
        Public StrobeLightOn As Integer
    End Structure

    Public Structure MasterSwitchStruct
        Public Value As Integer
    End Structure

    Public Structure StructGroundAltitude
        Public GroundAltitude As Double
    End Structure

    ''' <summary>
    ''' Two doubles, 16 bytes.
    ''' </summary>
    Public Structure StructVerticalSpeed
        Public VerticalSpeed As Double
        Public VerticalAccel As Double
    End Structure

    Public Structure StructCruiseAltitude
        Public CruiseAltitude As Double
    End Structure

    ''' <summary>
    ''' Two doubles at offsets 0 and 8, 16 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure AirportReferenceFacilityData
        Public Latitude As Double
        Public Longitude As Double
    End Structure

    ''' <summary>
    ''' The offsets are 0 and 8 for the doubles, 16, 20 and 24 for the singles, then 28, 32, 36 and
    ''' 40 for the integers, for 44 bytes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure RunwayFacilityData
        Public Latitude As Double    ' Index 0
        Public Longitude As Double   ' Index 1
        Public Heading As Single     ' Index 2
        Public Length As Single      ' Index 3
        Public Width As Single       ' Index 4
        Public PrimaryNumber As Integer ' Index 5
        Public PrimaryDesignator As Integer ' Index 6
        Public SecondaryNumber As Integer   ' Index 7
        Public SecondaryDesignator As Integer ' Index 8

    End Structure

    ''' <summary>
    ''' Six 4-byte unsigned fields (24 bytes) followed by four singles (16 bytes) make 40 bytes.
    ''' Name is a number here, not text.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure TaxiParkingFacilityData
        Public Type As UInteger
        Public TaxiPointType As UInteger
        Public Name As UInteger
        Public Suffix As UInteger
        Public Number As UInteger
        Public Orientation As UInteger
        Public Heading As Single
        Public Radius As Single
        Public BiasX As Single
        Public BiasZ As Single

    End Structure

    ''' <summary>
    ''' Five 4-byte fields, 20 bytes. The brackets around End let the keyword serve as a field name.
    ''' </summary>
    Private Structure TaxiPathFacilityData
        Public Type As UInteger
        Public Width As Single
        Public Start As UInteger
        Public [End] As UInteger
        Public NameIndex As UInteger
    End Structure

    ''' <summary>
    ''' Without a CharSet the default ANSI marshaling applies, so Name occupies a 32-byte inline
    ''' buffer.
    ''' </summary>
    Private Structure TaxiNameFacilityData
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
        Public Name As String
    End Structure

    ' AI Traffic Structure that MUST match the C++ Wrapper DLL's definition
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi, Pack:=1)>
    Public Structure AiTrafficStruct
        <MarshalAs(UnmanagedType.R8)> Public Latitude As Double
        <MarshalAs(UnmanagedType.R8)> Public Longitude As Double
        <MarshalAs(UnmanagedType.R8)> Public Altitude As Double
        <MarshalAs(UnmanagedType.R8)> Public Heading As Double
        <MarshalAs(UnmanagedType.R8)> Public GroundSpeed As Double
        <MarshalAs(UnmanagedType.R8)> Public AltitudeAGL As Double
        Public OnGround As Integer

        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)>
        Public AtcAirline As String

        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
        Public AtcId As String

        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)>
        Public AircraftTitle As String
    End Structure

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)>
    Public Structure MF_WASM_CMD_STRUCT
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=1024)>
        Public Command As String ' We set SizeConst to 1024
    End Structure

    <StructLayout(LayoutKind.Sequential, Pack:=1, CharSet:=CharSet.Ansi)>
    Public Structure MobiFlight_Response_Struct
        ' The WASM output buffer is named Data. It must match the definition here.
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=1024)>
        Public Data As String
    End Structure

    ''' <summary>
    ''' Four doubles and one integer, 36 bytes, with OnGround at offset 32.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure AircraftPositionStruct
        Public Latitude As Double
        Public Longitude As Double
        Public GroundSpeed As Double
        Public TrueHeading As Double
        Public OnGround As Integer
    End Structure

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)>
    Public Structure IniBuildsCabinSignsData
        Public Seatbelt As Integer
        Public NoSmoking As Integer
    End Structure

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)>
    Public Structure GroundVehicleStruct
        <MarshalAs(UnmanagedType.R8)> Public Latitude As Double
        <MarshalAs(UnmanagedType.R8)> Public Longitude As Double
        <MarshalAs(UnmanagedType.R8)> Public Heading As Double
        <MarshalAs(UnmanagedType.R8)> Public GroundSpeed As Double
        <MarshalAs(UnmanagedType.R8)> Public Altitude As Double
        <MarshalAs(UnmanagedType.R8)> Public AltitudeAGL As Double
        <MarshalAs(UnmanagedType.R8)> Public OnGround As Double
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128)>
        Public VehicleTitle As String
    End Structure

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)>
    Public Structure GroundTelemetry
        Public AccelVert As Double
        Public NoseGearAngle As Double
        Public IndicatedAirspeed As Double
        Public NoseGearOnGround As Double
        Public AccelerationBodyY As Double
    End Structure

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)>
    Public Structure GSX_STRUCT
        Public Value As Double

    End Structure

    ''' <summary>
    ''' Aircraft Position Information 
    ''' </summary>
    Public Structure AircraftLightStates
        ''' <summary>
        ''' The only field is one unsigned 32-bit value, so the structure is 4 bytes.
        ''' </summary>
        Public LightStates As UInteger
    End Structure

    <StructLayout(LayoutKind.Explicit, Size:=916)>
    Public Structure PMDG_NG3_Data
        <FieldOffset(492)> Public MAIN_TEFlapsNeedle_Left As Single
        <FieldOffset(496)> Public MAIN_TEFlapsNeedle_Right As Single
        <FieldOffset(218)> Public COMM_NoSmokingSelector As Byte
        <FieldOffset(219)> Public COMM_FastenBeltsSelector As Byte
    End Structure

End Class
