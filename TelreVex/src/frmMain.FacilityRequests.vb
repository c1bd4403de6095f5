' Registers SimConnect facility definitions and sends the asynchronous requests that fetch airport
' ground data for an ICAO code: taxi points, names, paths, parking, runways and the airport
' reference position. It also subscribes to the PMDG NG3 client data block. Each Init method adds
' an OPEN/CLOSE bracketed field list under a definition ID and binds a structure to the returned
' data type. It records the SimConnect object it registered on, so registration is skipped on that
' same object and redone on a new one. Each Request method only queues a RequestFacilityData call
' tagged with a request ID, and replies arrive later through SimConnect receive callbacks.
' StartFacilityTaxiData is the entry point: it resets the completion flags, tries a JSON cache,
' and otherwise clears the dictionaries and sends the point, reference and runway requests.
Imports TelreVex.frmMain
Imports System.ComponentModel
Imports System.Diagnostics.Eventing
Imports System.IO
Imports System.Runtime.ConstrainedExecution
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports Microsoft.FlightSimulator.SimConnect

Partial Public Class frmMain
    Inherits Form

    ' SimConnect instance on which each facility definition below was last registered.
    Private fobjTaxiPointDefinedFor As SimConnect
    ''' <summary>
    ''' Each of these fields is compared with my_SimConnect using Is. A reconnect produces a new
    ''' client object that fails the comparison, so the definition is added again on it. Repeat
    ''' calls on the same object are skipped, and a definition ID is never extended twice on one
    ''' client.
    ''' </summary>
    Private fobjAirportReferenceDefinedFor As SimConnect
    Private fobjRunwayDefinedFor As SimConnect
    Private fobjTaxiNameDefinedFor As SimConnect
    Private fobjTaxiPathDefinedFor As SimConnect
    Private fobjTaxiParkingDefinedFor As SimConnect

    ' Runtime cache for parsed Taxi Points.

    ' Runtime cache for parsed Taxi Names.

    ' Runtime cache for parsed Taxi Paths.

    ' Runtime cache for parsed Taxi Parking.

    ' Runtime cache for parsed Runways.

    ' ICAO identifier for which the current Facility data is being built.

    ' True once the aircraft position test has been completed.

    ' True if the aircraft is close enough to the facility airport.

    ' SimConnect client

    ' #########################################################
    ' PMDG
    ' #########################################################

    Private Sub InitPMDGRequest()

        ' If no SimConnect instance is available, abort (PMDG cannot be requested without SimConnect).
        If my_SimConnect Is Nothing Then

            Exit Sub

        End If

        ' Do not register PMDG data again if registration has already been completed.
        If fbolPMDGRegistered = True Then

            ' This guard is a plain Boolean, not the client instance, so once it is True it blocks
            ' registration even on a SimConnect object created later.
            Exit Sub

        End If

        ' The name-to-ID mapping has to exist before the definition and the request refer to
        ' NG3_DATA. The handler is attached first so it is in place when data starts arriving.
        Try

            ' Subscribe to incoming SimConnect client data messages for PMDG.
            AddHandler my_SimConnect.OnRecvClientData, AddressOf SimConnect_OnRecvPMDGData

            ' Register the name string at which PMDG broadcasts the data structure (NG3).
            my_SimConnect.MapClientDataNameToID("PMDG_NG3_Data", PMDG_CLIENT_DATA_ID.NG3_DATA)

            ' Add a data area definition to be able to register the external PMDG data structure with this size.
            my_SimConnect.AddToClientDataDefinition(PMDG_CLIENT_DEFINITION.NG3_DATA, 0, CUInt(Marshal.SizeOf(GetType(PMDG_NG3_Data))), 0, 0)

            ' Register the Client Data structure in the SimConnect interface.
            my_SimConnect.RegisterStruct(Of SIMCONNECT_RECV_CLIENT_DATA, PMDG_NG3_Data)(PMDG_CLIENT_DEFINITION.NG3_DATA)

            ' Request the data structure each time it is set and has changed.
            my_SimConnect.RequestClientData(PMDG_CLIENT_DATA_ID.NG3_DATA, PMDG_CLIENT_REQUEST.NG3_DATA, PMDG_CLIENT_DEFINITION.NG3_DATA, SIMCONNECT_CLIENT_DATA_PERIOD.ON_SET, SIMCONNECT_CLIENT_DATA_REQUEST_FLAG.CHANGED, 0, 0, 0)

            ' Mark PMDG registration as completed.
            fbolPMDGRegistered = True
            ' The flag is set only after every call above has succeeded. An exception at any step
            ' leaves it False, so the next call tries the whole sequence again.
            WriteLog("[PMDG] NG3 Client Data registered.")

            ' If an exception occurs while registering PMDG data, log the error message.
        Catch ex As Exception
            ' The error is logged and swallowed, so the caller gets no return value or exception.
            ' The only trace is the flag staying False.
            WriteLog("[PMDG] Registration failed: " & ex.Message)

        End Try

    End Sub

    ' #########################################################
    ' #########################################################
    ' #########################################################

    Private Sub InitTaxiPointDefinition()
        ' Registers the facility definition required to request
        ' Taxi Point facility data.

        Try

            ' This test is also True when both sides are Nothing, so with no client and no earlier
            ' registration the method returns without doing anything.
            If fobjTaxiPointDefinedFor Is my_SimConnect Then

                Exit Sub

            End If

            ' Add Facility Data definition structure.
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_POINTS, "OPEN AIRPORT")
            ' Fields between OPEN TAXI_POINT and CLOSE TAXI_POINT are returned once per taxi
            ' point, in the order they are added. TaxiPointFacilityData must declare matching
            ' fields in this same order.
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_POINTS, "OPEN TAXI_POINT")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_POINTS, "TYPE")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_POINTS, "ORIENTATION")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_POINTS, "BIAS_X")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_POINTS, "BIAS_Z")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_POINTS, "CLOSE TAXI_POINT")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_POINTS, "CLOSE AIRPORT")

            ' Binds TAXI_POINT results to TaxiPointFacilityData so each received entry can be read
            ' as that structure.
            my_SimConnect.RegisterFacilityDataDefineStruct(Of TaxiPointFacilityData)(SIMCONNECT_FACILITY_DATA_TYPE.TAXI_POINT)

            ' The instance is recorded only after registration succeeds. A failure leaves the old
            ' value, so the next call retries on the current client.
            fobjTaxiPointDefinedFor = my_SimConnect
            WriteLog("[FACILITY] Taxi Point definition registered.")

        Catch ex As Exception
            ' The exception is not rethrown, so RequestTaxiPoints still sends its request after
            ' this returns.
            WriteLog("[FACILITY] Taxi Point definition error: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Follows the same instance-guarded pattern for taxiway names, one NAME per TAXI_NAME entry.
    ''' RequestTaxiNames does not call this method, so it must already have run on the current
    ''' client before that request is sent.
    ''' </summary>
    Private Sub InitTaxiNameDefinition()
        Try

            If fobjTaxiNameDefinedFor Is my_SimConnect Then

                Exit Sub

            End If

            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_NAMES, "OPEN AIRPORT")
            ' A path's NAME_INDEX refers to entries of this list by position, so the order of
            ' names as received matters.
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_NAMES, "OPEN TAXI_NAME")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_NAMES, "NAME")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_NAMES, "CLOSE TAXI_NAME")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_NAMES, "CLOSE AIRPORT")

            my_SimConnect.RegisterFacilityDataDefineStruct(Of TaxiNameFacilityData)(SIMCONNECT_FACILITY_DATA_TYPE.TAXI_NAME)

            fobjTaxiNameDefinedFor = my_SimConnect
            WriteLog("[FACILITY] Taxi Name definition registered.")

        Catch ex As Exception
            WriteLog("[FACILITY] Taxi Name definition ERROR: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Combines names, points and paths in one airport definition, added once while the flag
    ''' stays True.
    ''' </summary>
    Private Sub InitTaxiFacilityDefinition()
        ' Initializes the Taxi Facility definition if not already registered.
        If my_SimConnect Is Nothing Then

            Exit Sub

        End If

        ' This guard is a Boolean rather than the client instance, and the method adds fields
        ' without registering a structure for this definition.
        If fbolTaxiFacilityRegistered = True Then

            Exit Sub

        End If

        Try

            ' Add Facility Data definition structure.
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_AIRPORT, "OPEN AIRPORT")
            ' LATITUDE and LONGITUDE sit directly inside the airport block, so they are returned
            ' once per airport rather than per child entry.
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_AIRPORT, "LATITUDE")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_AIRPORT, "LONGITUDE")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_AIRPORT, "OPEN TAXI_NAME")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_AIRPORT, "NAME")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_AIRPORT, "CLOSE TAXI_NAME")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_AIRPORT, "OPEN TAXI_POINT")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_AIRPORT, "TYPE")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_AIRPORT, "ORIENTATION")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_AIRPORT, "BIAS_X")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_AIRPORT, "BIAS_Z")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_AIRPORT, "CLOSE TAXI_POINT")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_AIRPORT, "OPEN TAXI_PATH")
            ' TYPE is added twice, once inside TAXI_POINT and once inside TAXI_PATH. Each belongs
            ' to the block that is open at the time it is added.
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_AIRPORT, "TYPE")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_AIRPORT, "WIDTH")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_AIRPORT, "START")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_AIRPORT, "END")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_AIRPORT, "NAME_INDEX")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_AIRPORT, "CLOSE TAXI_PATH")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_AIRPORT, "CLOSE AIRPORT")

            ' Set only when all the additions above succeeded. A failed addition leaves the flag
            ' False, and the next call adds the fields again.
            fbolTaxiFacilityRegistered = True
            WriteLog("[FACILITY] Taxi facility definition registered.")

        Catch ex As System.Exception
            WriteLog("[FACILITY] InitTaxiFacilityDefinition ERROR: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Registers the taxi path definition with the same instance guard. RequestTaxiPaths does not
    ''' call it, so it has to run on the current client before that request.
    ''' </summary>
    Private Sub InitTaxiPathDefinition()
        ' Registers the facility definition required to request
        ' Taxi Paths facility data.
        Try

            If fobjTaxiPathDefinedFor Is my_SimConnect Then

                Exit Sub

            End If

            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PATHS, "OPEN AIRPORT")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PATHS, "OPEN TAXI_PATH")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PATHS, "TYPE")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PATHS, "WIDTH")
            ' START and END are indices into the airport's taxi point list, and NAME_INDEX is an
            ' index into its taxi name list. A path can only be resolved against points and names
            ' loaded for the same ICAO.
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PATHS, "START")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PATHS, "END")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PATHS, "NAME_INDEX")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PATHS, "CLOSE TAXI_PATH")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PATHS, "CLOSE AIRPORT")
            my_SimConnect.RegisterFacilityDataDefineStruct(Of TaxiPathFacilityData)(SIMCONNECT_FACILITY_DATA_TYPE.TAXI_PATH)

            fobjTaxiPathDefinedFor = my_SimConnect
            WriteLog("[FACILITY] Taxi Path definition registered.")

        Catch ex As Exception
            WriteLog("[FACILITY] Taxi Path definition ERROR: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Registers the parking definition with the same instance guard. RequestTaxiParking does not
    ''' call it, so it must already have run on the current client.
    ''' </summary>
    Private Sub InitTaxiParkingDefinition()

        Try

            If fobjTaxiParkingDefinedFor Is my_SimConnect Then

                Exit Sub

            End If

            ' Add Facility Data definition structure.
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PARKING, "OPEN AIRPORT")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PARKING, "OPEN TAXI_PARKING")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PARKING, "TYPE")
            ' TAXI_POINT_TYPE, NAME, SUFFIX and NUMBER together identify a parking spot. Every
            ' field here must line up in order with TaxiParkingFacilityData.
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PARKING, "TAXI_POINT_TYPE")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PARKING, "NAME")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PARKING, "SUFFIX")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PARKING, "NUMBER")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PARKING, "ORIENTATION")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PARKING, "HEADING")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PARKING, "RADIUS")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PARKING, "BIAS_X")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PARKING, "BIAS_Z")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PARKING, "CLOSE TAXI_PARKING")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_PARKING, "CLOSE AIRPORT")

            my_SimConnect.RegisterFacilityDataDefineStruct(Of TaxiParkingFacilityData)(SIMCONNECT_FACILITY_DATA_TYPE.TAXI_PARKING)

            fobjTaxiParkingDefinedFor = my_SimConnect
            WriteLog("[FACILITY] Taxi Parking definition registered.")

        Catch ex As Exception
            WriteLog("[FACILITY] Taxi Parking definition ERROR: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Registers the smallest definition, which holds only the airport's latitude and longitude and
    ''' is bound to the AIRPORT data type.
    ''' </summary>
    Private Sub InitAirportReferenceDefinition()

        Try

            If fobjAirportReferenceDefinedFor Is my_SimConnect Then

                Exit Sub

            End If

            ' Open airport request definition
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_REFERENCE, "OPEN AIRPORT")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_REFERENCE, "LATITUDE")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_REFERENCE, "LONGITUDE")

            ' Close airport facility definition block
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_REFERENCE, "CLOSE AIRPORT")
            ' Because no child block is opened, one AirportReferenceFacilityData arrives per
            ' requested airport.
            my_SimConnect.RegisterFacilityDataDefineStruct(Of AirportReferenceFacilityData)(SIMCONNECT_FACILITY_DATA_TYPE.AIRPORT)

            fobjAirportReferenceDefinedFor = my_SimConnect
            WriteLog("[AIRPORT REF] Definition registered.")

        Catch ex As Exception
            WriteLog("[AIRPORT REF] Definition ERROR: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Registers the runway definition with the same instance guard. Both runway ends come from a
    ''' single RUNWAY entry.
    ''' </summary>
    Private Sub InitRunwayDefinition()

        Try

            If fobjRunwayDefinedFor Is my_SimConnect Then

                Exit Sub

            End If

            ' Open airport request definition
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_RUNWAY, "OPEN AIRPORT")

            ' Open runway request definition
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_RUNWAY, "OPEN RUNWAY")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_RUNWAY, "LATITUDE")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_RUNWAY, "LONGITUDE")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_RUNWAY, "HEADING")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_RUNWAY, "LENGTH")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_RUNWAY, "WIDTH")

            ' The number and designator are requested separately for the primary and secondary
            ' ends, so the received runway carries both directions in one entry.
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_RUNWAY, "PRIMARY_NUMBER")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_RUNWAY, "PRIMARY_DESIGNATOR")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_RUNWAY, "SECONDARY_NUMBER")
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_RUNWAY, "SECONDARY_DESIGNATOR")

            ' Close runway request definition
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_RUNWAY, "CLOSE RUNWAY")

            ' Close airport request definition
            my_SimConnect.AddToFacilityDefinition(FACILITY_DEFINITIONS.TAXI_RUNWAY, "CLOSE AIRPORT")
            ' Fields between OPEN RUNWAY and CLOSE RUNWAY arrive once per runway, and
            ' RunwayFacilityData must declare them in the order added above.
            my_SimConnect.RegisterFacilityDataDefineStruct(Of RunwayFacilityData)(SIMCONNECT_FACILITY_DATA_TYPE.RUNWAY)

            fobjRunwayDefinedFor = my_SimConnect
            WriteLog("[RUNWAY] Definition registered.")

        Catch ex As Exception
            WriteLog("[RUNWAY] Definition ERROR: " & ex.Message)

        End Try

    End Sub

    ' #########################################################
    ' #########################################################
    ' #########################################################

    Private Sub RequestTaxiPoints(icao As String)
        ' Requests Taxi Point facility data for the specified airport.
        Try
            If my_SimConnect Is Nothing Then

                WriteLog("[FACILITY] SimConnect is not connected.")
                Exit Sub

            End If

            ' Catches Nothing, an empty string and strings of only spaces before anything is sent
            ' to SimConnect.
            If String.IsNullOrWhiteSpace(icao) Then

                WriteLog("[FACILITY] ICAO missing.")
                Exit Sub

            End If

            ' For example, " eddf " becomes "EDDF", so the same airport is always requested under
            ' one spelling.
            Dim lstrICAO As String = icao.Trim().ToUpperInvariant()
            ' Ensures the definition exists on the current client before the request that uses it.
            ' Without it, the request would name an undefined definition ID.
            InitTaxiPointDefinition()
            WriteLog("[FACILITY] Requesting " & lstrICAO & " Taxi Points...")

            ' This call only queues the request. FACILITY_TAXI_POINTS is the request ID that lets
            ' the reply be told apart from the other facility requests.
            my_SimConnect.RequestFacilityData(
                FACILITY_DEFINITIONS.TAXI_POINTS,
                FACILITY_REQUESTS.FACILITY_TAXI_POINTS,
                lstrICAO,
                ""
            )

        Catch ex As Exception
            WriteLog("[FACILITY] Taxi Point request error: " & ex.Message)

        End Try

    End Sub

    Private Sub RequestTaxiNames(icao As String)
        ' Requests Taxi Name facility data for the specified airport.
        Try

            If my_SimConnect Is Nothing Then

                WriteLog("[FACILITY] SimConnect is not connected.")
                Exit Sub

            End If

            If String.IsNullOrWhiteSpace(icao) Then

                WriteLog("[FACILITY] ICAO missing.")
                Exit Sub

            End If

            ' The ICAO is normalized here, but the name definition is not registered.
            ' InitTaxiNameDefinition must have run first.
            Dim lstrICAO As String = icao.Trim().ToUpperInvariant()

            WriteLog("[FACILITY] Requesting " & lstrICAO & " Taxi Names...")

            my_SimConnect.RequestFacilityData(
                FACILITY_DEFINITIONS.TAXI_NAMES,
                FACILITY_REQUESTS.FACILITY_TAXI_NAMES,
                lstrICAO,
                ""
            )

        Catch ex As Exception
            WriteLog("[FACILITY] Taxi Name request ERROR: " & ex.Message)

        End Try

    End Sub

    Private Sub RequestTaxiFacility(icao As String)
        ' Requests Taxi Facility data for the specified airport.
        Try

            If my_SimConnect Is Nothing Then

                WriteLog("[FACILITY] SimConnect is not connected.")
                Exit Sub

            End If

            If String.IsNullOrWhiteSpace(icao) Then

                WriteLog("[FACILITY] ICAO missing.")
                Exit Sub

            End If

            Dim lstrICAO As String = icao.Trim().ToUpperInvariant()

            ' Ensures the combined definition has been added before it is requested. If that
            ' fails, the request below is still sent.
            InitTaxiFacilityDefinition()

            WriteLog("[FACILITY] Requesting " & lstrICAO & " airport facility data...")
            my_SimConnect.RequestFacilityData(
                FACILITY_DEFINITIONS.TAXI_AIRPORT,
                FACILITY_REQUESTS.FACILITY_TAXI_AIRPORT,
                lstrICAO,
                ""
            )

        Catch ex As System.Exception
            WriteLog("[FACILITY] RequestTaxiFacility Error: " & ex.Message)

        End Try

    End Sub

    Private Sub RequestTaxiPaths(icao As String)
        ' Requests Taxi Path facility data for the specified airport.
        Try

            If my_SimConnect Is Nothing Then

                WriteLog("[FACILITY] SimConnect is not connected.")
                Exit Sub

            End If

            If String.IsNullOrWhiteSpace(icao) Then

                WriteLog("[FACILITY] ICAO missing.")
                Exit Sub

            End If

            ' Like the names request, this relies on InitTaxiPathDefinition having run on the
            ' current client.
            Dim lstrICAO As String = icao.Trim().ToUpperInvariant()
            WriteLog("[FACILITY] Requesting " & lstrICAO & " Taxi Paths...")
            my_SimConnect.RequestFacilityData(
                FACILITY_DEFINITIONS.TAXI_PATHS,
                FACILITY_REQUESTS.FACILITY_TAXI_PATHS,
                lstrICAO,
                ""
            )

        Catch ex As Exception
            WriteLog("[FACILITY] Taxi Path request ERROR: " & ex.Message)

        End Try

    End Sub

    Private Sub RequestTaxiParking(icao As String)
        ' Requests Taxi Parking facility data for the specified airport.
        Try

            If my_SimConnect Is Nothing Then

                WriteLog("[FACILITY] SimConnect is not connected.")
                Exit Sub

            End If

            If String.IsNullOrWhiteSpace(icao) Then

                WriteLog("[FACILITY] ICAO missing.")
                Exit Sub

            End If

            Dim lstrICAO As String = icao.Trim().ToUpperInvariant()

            ' The parking dictionary is emptied before the request, so replies for this airport
            ' are not mixed with entries from a previous one.
            fobjFacilityTaxiParking.Clear()

            my_SimConnect.RequestFacilityData(
                FACILITY_DEFINITIONS.TAXI_PARKING,
                FACILITY_REQUESTS.FACILITY_TAXI_PARKING,
                lstrICAO,
                ""
            )

            ' Logged after the call returns, so the message appears only if queuing the request
            ' did not throw.
            WriteLog("[FACILITY] Requesting " & lstrICAO & " Taxi Parking...")

        Catch ex As Exception
            WriteLog("[FACILITY] Taxi Parking request ERROR: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' No Nothing check, trimming or upper-casing is done here. The caller passes an already
    ''' normalized code. With no client, the call throws and the Catch logs it.
    ''' </summary>
    Private Sub RequestAirportReference(icao As String)
        Try

            my_SimConnect.RequestFacilityData(
                FACILITY_DEFINITIONS.TAXI_REFERENCE,
                FACILITY_REQUESTS.FACILITY_TAXI_REFERENCE,
                icao,
                ""
            )

            WriteLog("[FACILITY] Requesting " & icao & " Airport Reference...")

        Catch ex As Exception
            WriteLog("[FACILITY] Airport Reference request ERROR: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Like the airport reference request, this takes the ICAO as given and has no client check of
    ''' its own. Any failure ends up in the Catch.
    ''' </summary>
    Private Sub RequestRunways(icao As String)
        ' Requests Runway facility data for the specified airport.

        Try

            my_SimConnect.RequestFacilityData(
                FACILITY_DEFINITIONS.TAXI_RUNWAY,
                FACILITY_REQUESTS.FACILITY_TAXI_RUNWAY,
                icao,
                ""
            )

            WriteLog("[FACILITY] Requesting " & icao & " Runways...")

        Catch ex As Exception
            WriteLog("[FACILITY] Runway request ERROR: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Returns True when cached data was loaded or when the SimConnect requests were queued, and
    ''' False on a missing ICAO, a missing client or an exception.
    ''' </summary>
    Private Function StartFacilityTaxiData(lstrICAO As String) As Boolean

        Try

            If String.IsNullOrWhiteSpace(lstrICAO) = True Then

                TaxiLog.Info("[FACILITY] ICAO missing.")
                Return False

            End If

            ' For example, " lfpg " becomes "LFPG". This value is the cache key, and the same
            ' normalization is applied again below for the SimConnect path.
            Dim lstrTaxiFacilityICAO As String = lstrICAO.Trim().ToUpperInvariant()

            ' Reset Facility data state.
            fbolFacilityPositionTestDone = False
            ' All completion and position flags start False for the new airport, whether the data
            ' then comes from the cache or from SimConnect.
            fbolAircraftFacilityPositionValid = False
            fbolFacilityTaxiComplete = False
            fbolFacilityRunwaysComplete = False
            fbolFacilityReferenceComplete = False

            ' Try loading the cached Facility dataset first.
            ' If a valid cache exists, no SimConnect request is required.
            If Me.IsFacilityCacheValid(lstrTaxiFacilityICAO) Then

                TaxiLog.Info("[FACILITY CACHE] Valid cache found for " & lstrTaxiFacilityICAO)
                ' Set before the load is attempted, so it already names this airport even if the
                ' load fails and the method later returns False.
                fstrFacilityICAO = lstrTaxiFacilityICAO

                ' If the cached data can be loaded, no SimConnect calls are needed.
                If Me.LoadFacilityTaxiDataFromJson(lstrTaxiFacilityICAO) Then

                    TaxiLog.Info("[FACILITY CACHE] " & lstrTaxiFacilityICAO & " loaded successfully.")
                    ' The cache path returns here without clearing the dictionaries or sending any
                    ' request, so what the loader produced is the data in use.
                    Return True

                End If

                TaxiLog.Info("[FACILITY CACHE] Load failed. Falling back to SimConnect.")

            End If

            ' From here on, SimConnect is required.
            ' Abort if it is not available.
            If my_SimConnect Is Nothing Then

                ' Reached either with no valid cache or after a failed cache load. In both cases
                ' nothing has been requested yet.
                TaxiLog.Info("[FACILITY] SimConnect is not connected.")
                Return False

            End If

            ' Each facility type is kept in its own dictionary.
            fstrFacilityICAO = lstrICAO.Trim().ToUpperInvariant()

            TaxiLog.Info("[FACILITY] Starting Facility data for " & fstrFacilityICAO)

            ' The collections are emptied before the new requests, so replies for this airport
            ' fill empty dictionaries instead of adding to a previous airport's data.
            fobjFacilityTaxiPoints.Clear()
            fobjFacilityTaxiNames.Clear()
            fobjFacilityTaxiPaths.Clear()
            fobjFacilityTaxiParking.Clear()
            fobjFacilityRunways.Clear()

            ' Three requests are sent here: taxi points, airport reference and runways. The points
            ' request registers its own definition, while the other two are preceded by their Init
            ' call because their Request methods do not register.
            RequestTaxiPoints(fstrFacilityICAO)

            InitAirportReferenceDefinition()
            RequestAirportReference(fstrFacilityICAO)

            InitRunwayDefinition()
            RequestRunways(fstrFacilityICAO)

            ' True here means the requests were queued, not that any data has arrived. Replies
            ' come later through SimConnect's receive callbacks.
            Return True

        Catch exComERR As COMException

            ' COMException is caught before the general Exception as the more specific type. Both
            ' branches log the type name and message and return False.
            TaxiLog.Info("[FACILITY] Start ERROR: " & exComERR.GetType().Name & ": " & exComERR.Message)
            Return False

        Catch exERR As Exception

            TaxiLog.Info("[FACILITY] Start ERROR: " & exERR.GetType().Name & ": " & exERR.Message)
            Return False

        End Try

    End Function

End Class
