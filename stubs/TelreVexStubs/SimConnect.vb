' Stands in for the simulator's managed SimConnect client (Microsoft.FlightSimulator.SimConnect) and for
' the simulator behind it. It connects when the scenario file exists (environment variable
' TELREVEX_SCENARIO, else key "SimConnectScenario" of appsettings.json in the working directory, else
' scenario.json there) and otherwise throws a COMException, as when the simulator isn't running.
' Replies are queued; each batch posts message userEventWin32 to the window handle it was given (through
' Mono's XplatUI), so the form's WndProc calls ReceiveMessage, which raises the queued events. With
' handle 0 they wait for a call of ReceiveMessage. What the program sets, maps or transmits is written
' to the log named by TELREVEX_SIMCONNECT_LOG (else simconnect.log in the working directory), a line each.
'
' Scenario (JSON). A table is {"fields": ["t", name, …], "rows": [[seconds, value, …], …]}: keyframes in
' scenario seconds since the connection, datum names as the program writes them, values in the units it
' asks for, null where a row has no keyframe of a datum. Numbers run linearly to the datum's next
' keyframe, true/false and text step, the first and last keyframes hold, a datum never given reads 0 or "".
'   "version": 12           dwApplicationVersionMajor of the open reply (12 MSFS2024, 11 MSFS2020)
'   "speed": 1              scenario seconds per real second
'   "user": [table, …]      the user aircraft; "FRAME RATE" feeds the "Frame" event (ten a second).
'                           SetDataOnSimObject overrides a datum until its next keyframe.
'   "objects": [{"id": 101, "type": "AIRCRAFT" | "GROUND", "fields": …, "rows": …}]   AI objects
'   "events": [{"t": 900, "name": "SimStop", "data": 0}]   system events for their subscribers;
'                           the name "Quit" ends the session
'   "clientData": {"PMDG_NG3_Data": table}   client data areas by name; field names are
'                           "byte offset:type" with type u8, i32, u32, f32 or f64
'   "airports": {"EDDF": {"LATITUDE": 50.03, "LONGITUDE": 8.57, "RUNWAY": table, "TAXI_POINT": table, …}}
'                           facility records: the airport's own fields and, per child record type, a
'                           table without "t" holding one row per record
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json.Linq

Namespace Microsoft.FlightSimulator.SimConnect

    Public Enum SIMCONNECT_DATATYPE
        INT32 = 1
        FLOAT64 = 4
        STRING32 = 6
        STRING64 = 7
        STRING128 = 8
        STRING256 = 9
    End Enum

    Public Enum SIMCONNECT_PERIOD
        ONCE = 1
        SECOND = 4
    End Enum

    Public Enum SIMCONNECT_DATA_REQUEST_FLAG
        [DEFAULT] = 0
        CHANGED = 1
    End Enum

    Public Enum SIMCONNECT_DATA_SET_FLAG
        [DEFAULT] = 0
    End Enum

    Public Enum SIMCONNECT_SIMOBJECT_TYPE
        ALL = 1
        AIRCRAFT = 2
        GROUND = 5
    End Enum

    Public Enum SIMCONNECT_EVENT_FLAG
        [DEFAULT] = 0
        GROUPID_IS_PRIORITY = 16
    End Enum

    Public Enum SIMCONNECT_CLIENT_DATA_PERIOD
        ON_SET = 3
    End Enum

    Public Enum SIMCONNECT_CLIENT_DATA_REQUEST_FLAG
        CHANGED = 1
    End Enum

    Public Enum SIMCONNECT_FACILITY_DATA_TYPE
        AIRPORT = 0
        RUNWAY = 1
        TAXI_POINT = 14
        TAXI_PARKING = 15
        TAXI_PATH = 16
        TAXI_NAME = 17
    End Enum

    Public Class SIMCONNECT_RECV
    End Class

    Public Class SIMCONNECT_RECV_OPEN
        Inherits SIMCONNECT_RECV
        Public dwApplicationVersionMajor As UInteger
    End Class

    Public Class SIMCONNECT_RECV_EXCEPTION
        Inherits SIMCONNECT_RECV
        Public dwException As UInteger
        Public dwSendID As UInteger
    End Class

    Public Class SIMCONNECT_RECV_EVENT
        Inherits SIMCONNECT_RECV
        Public uEventID As UInteger
        Public dwData As UInteger
    End Class

    Public Class SIMCONNECT_RECV_EVENT_FRAME
        Inherits SIMCONNECT_RECV_EVENT
        Public fFrameRate As Single
    End Class

    Public Class SIMCONNECT_RECV_EVENT_OBJECT_ADDREMOVE
        Inherits SIMCONNECT_RECV_EVENT
        Public eObjType As SIMCONNECT_SIMOBJECT_TYPE
    End Class

    Public Class SIMCONNECT_RECV_SIMOBJECT_DATA
        Inherits SIMCONNECT_RECV
        Public dwRequestID As UInteger
        Public dwObjectID As UInteger
        Public dwentrynumber As UInteger
        Public dwoutof As UInteger
        Public dwData As Object()
    End Class

    Public Class SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE
        Inherits SIMCONNECT_RECV_SIMOBJECT_DATA
    End Class

    Public Class SIMCONNECT_RECV_CLIENT_DATA
        Inherits SIMCONNECT_RECV_SIMOBJECT_DATA
    End Class

    Public Class SIMCONNECT_RECV_FACILITY_DATA
        Inherits SIMCONNECT_RECV
        Public UserRequestId As UInteger
        Public Type As UInteger
        Public ItemIndex As UInteger
        Public ListSize As UInteger
        Public Data As Object()
    End Class

    Public Class SIMCONNECT_RECV_FACILITY_DATA_END
        Inherits SIMCONNECT_RECV
        Public RequestId As UInteger
    End Class

    Public Class SimConnect
        Implements IDisposable

        Public Const SIMCONNECT_OBJECT_ID_USER As UInteger = 0
        Public Const SIMCONNECT_UNUSED As UInteger = UInteger.MaxValue

        Public Event OnRecvOpen(sender As SimConnect, data As SIMCONNECT_RECV_OPEN)
        Public Event OnRecvQuit(sender As SimConnect, data As SIMCONNECT_RECV)
        Public Event OnRecvException(sender As SimConnect, data As SIMCONNECT_RECV_EXCEPTION)
        Public Event OnRecvSimobjectData(sender As SimConnect, data As SIMCONNECT_RECV_SIMOBJECT_DATA)
        Public Event OnRecvSimobjectDataBytype(sender As SimConnect, data As SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE)
        Public Event OnRecvEventFrame(sender As SimConnect, data As SIMCONNECT_RECV_EVENT_FRAME)
        Public Event OnRecvEvent(sender As SimConnect, data As SIMCONNECT_RECV_EVENT)
        Public Event OnRecvFacilityData(sender As SimConnect, data As SIMCONNECT_RECV_FACILITY_DATA)
        Public Event OnRecvFacilityDataEnd(sender As SimConnect, data As SIMCONNECT_RECV_FACILITY_DATA_END)
        Public Event OnRecvClientData(sender As SimConnect, data As SIMCONNECT_RECV_CLIENT_DATA)

        ' One request that repeats (SECOND, client data ON_SET) or waits for the CHANGED check.
        Private Class Request
            Public RequestID, DefineID, ObjectID As UInteger
            Public Changed As Boolean
            Public ClientArea As String ' Nothing for simulation object data
            Public Last As String
        End Class

        Private Shared ReadOnly fobjPostMessage As MethodInfo = FindPostMessage()

        Private ReadOnly fobjLock As New Object
        Private ReadOnly fobjQueue As New Queue(Of Action)
        Private ReadOnly fobjScenario As JObject
        Private ReadOnly fstrLog As String
        Private ReadOnly fhWnd As IntPtr
        Private ReadOnly fintMessage As Integer
        Private ReadOnly fdatStart As DateTime = DateTime.UtcNow
        Private ReadOnly fobjTimer As Threading.Timer
        Private fbolPosted, fbolClosed As Boolean
        Private fuintSendID As UInteger
        Private fdblLastTick As Double = -1
        Private flngLastSecond As Long

        Private ReadOnly fobjDefinitions As New Dictionary(Of UInteger, List(Of (Name As String, Type As SIMCONNECT_DATATYPE)))
        Private ReadOnly fobjStructs As New Dictionary(Of UInteger, Type)
        Private ReadOnly fobjRequests As New Dictionary(Of String, Request)
        Private ReadOnly fobjSubscriptions As New List(Of (Name As String, EventID As UInteger))
        Private ReadOnly fobjMappedEvents As New Dictionary(Of UInteger, String)
        Private ReadOnly fobjOverrides As New Dictionary(Of String, (Value As Object, Time As Double))
        Private ReadOnly fobjFacilityDefinitions As New Dictionary(Of UInteger, List(Of String))
        Private ReadOnly fobjFacilityStructs As New Dictionary(Of SIMCONNECT_FACILITY_DATA_TYPE, Type)
        Private ReadOnly fobjClientAreas As New Dictionary(Of UInteger, String)
        Private ReadOnly fobjClientDefinitions As New Dictionary(Of UInteger, (Offset As UInteger, Size As UInteger))
        Private ReadOnly fobjClientStructs As New Dictionary(Of UInteger, Type)

        ''' <summary>
        ''' The name, hEventHandle and configIndex arguments are ignored. SimConnect signals
        ''' hEventHandle whenever messages wait, but this stub never does, so a client that waits on
        ''' that handle and not on the window message gets no wake-up.
        ''' </summary>
        Public Sub New(name As String, hWnd As IntPtr, userEventWin32 As UInteger, hEventHandle As Threading.WaitHandle, configIndex As UInteger)
            Dim lstrScenario As String = Environment.GetEnvironmentVariable("TELREVEX_SCENARIO")
            If String.IsNullOrEmpty(lstrScenario) AndAlso File.Exists("appsettings.json") Then
                lstrScenario = CStr(JObject.Parse(File.ReadAllText("appsettings.json"))("SimConnectScenario"))
            End If
            If String.IsNullOrEmpty(lstrScenario) Then lstrScenario = "scenario.json"
            If Not File.Exists(lstrScenario) Then
                Throw New COMException("Error HRESULT E_FAIL has been returned from a call to a COM component.", &H80004005)
            End If
            fobjScenario = JObject.Parse(File.ReadAllText(lstrScenario))
            fstrLog = Environment.GetEnvironmentVariable("TELREVEX_SIMCONNECT_LOG")
            If String.IsNullOrEmpty(fstrLog) Then fstrLog = "simconnect.log"
            fhWnd = hWnd
            fintMessage = CInt(userEventWin32)
            Dim lobjOpen As New SIMCONNECT_RECV_OPEN With {.dwApplicationVersionMajor = If(fobjScenario.Value(Of UInteger?)("version"), 0UI)}
            SyncLock fobjLock
                Post(Sub() RaiseEvent OnRecvOpen(Me, lobjOpen))
            End SyncLock
            fobjTimer = New Threading.Timer(AddressOf Tick, Nothing, 100, 100)
        End Sub

        ' ---------- data on simulation objects ----------

        Public Sub AddToDataDefinition(defineID As [Enum], datumName As String, unitsName As String, datumType As SIMCONNECT_DATATYPE, epsilon As Single, datumID As UInteger)
            ' The unitsName, epsilon and datumID arguments are ignored. Values come as the
            ' scenario holds them, and a CHANGED request compares the joined text of all values.
            ' SimConnect instead converts each datum to the named units and counts a change only
            ' beyond its epsilon.
            SyncLock fobjLock
                Send()
                Dim lobjDefinition As List(Of (Name As String, Type As SIMCONNECT_DATATYPE)) = Nothing
                If Not fobjDefinitions.TryGetValue(Id(defineID), lobjDefinition) Then
                    lobjDefinition = New List(Of (Name As String, Type As SIMCONNECT_DATATYPE))
                    fobjDefinitions(Id(defineID)) = lobjDefinition
                End If
                lobjDefinition.Add((datumName, datumType))
            End SyncLock
        End Sub

        Public Sub RegisterDataDefineStruct(Of T)(dwID As [Enum])
            SyncLock fobjLock
                Send()
                fobjStructs(Id(dwID)) = GetType(T)
            End SyncLock
        End Sub

        Public Sub RequestDataOnSimObject(requestID As [Enum], defineID As [Enum], objectID As UInteger, period As SIMCONNECT_PERIOD, flags As SIMCONNECT_DATA_REQUEST_FLAG, origin As UInteger, interval As UInteger, limit As UInteger)
            SyncLock fobjLock
                Dim luintSendID As UInteger = Send()
                If Not fobjDefinitions.ContainsKey(Id(defineID)) Then Fail(3, luintSendID) : Return
                Dim lobjRequest As New Request With {.RequestID = Id(requestID), .DefineID = Id(defineID), .ObjectID = objectID, .Changed = (flags = SIMCONNECT_DATA_REQUEST_FLAG.CHANGED)}
                ' The origin, interval and limit arguments are ignored, and every period other
                ' than ONCE repeats once a real second. SimConnect delays by origin periods, skips
                ' interval periods between sends and stops after limit sends.
                If period = SIMCONNECT_PERIOD.ONCE Then
                    SendObjectData(lobjRequest, SimTime())
                Else
                    fobjRequests(lobjRequest.RequestID & "/" & objectID) = lobjRequest
                End If
            End SyncLock
        End Sub

        Public Sub RequestDataOnSimObjectType(requestID As [Enum], defineID As [Enum], radiusMeters As UInteger, type As SIMCONNECT_SIMOBJECT_TYPE)
            SyncLock fobjLock
                Dim luintSendID As UInteger = Send()
                If Not fobjDefinitions.ContainsKey(Id(defineID)) Then Fail(3, luintSendID) : Return
                Dim ldblTime As Double = SimTime()
                Dim ldblLat As Double = Number(UserValue("PLANE LATITUDE", ldblTime))
                Dim ldblLon As Double = Number(UserValue("PLANE LONGITUDE", ldblTime))
                ' The user aircraft counts as an aircraft; a radius of 0 returns it alone.
                Dim lobjFound As New List(Of JObject)
                If type <> SIMCONNECT_SIMOBJECT_TYPE.GROUND Then lobjFound.Add(Nothing)
                For Each lobjObject As JObject In If(fobjScenario("objects"), New JArray())
                    If radiusMeters = 0 OrElse (type <> SIMCONNECT_SIMOBJECT_TYPE.ALL AndAlso CStr(lobjObject("type")) <> type.ToString()) Then Continue For
                    Dim ldblDz As Double = (Number(Value(lobjObject, "PLANE LATITUDE", ldblTime)) - ldblLat) * 111320.0
                    Dim ldblDx As Double = (Number(Value(lobjObject, "PLANE LONGITUDE", ldblTime)) - ldblLon) * 111320.0 * Math.Cos(ldblLat * Math.PI / 180.0)
                    If Math.Sqrt(ldblDx * ldblDx + ldblDz * ldblDz) <= radiusMeters Then lobjFound.Add(lobjObject)
                Next
                Dim lobjDefinition = fobjDefinitions(Id(defineID))
                If lobjFound.Count = 0 Then
                    Dim lobjEmpty As New SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE With {.dwRequestID = Id(requestID), .dwData = {Fill(Struct(Id(defineID)), New List(Of Object))}}
                    Post(Sub() RaiseEvent OnRecvSimobjectDataBytype(Me, lobjEmpty))
                End If
                For i As Integer = 0 To lobjFound.Count - 1
                    Dim lobjObject As JObject = lobjFound(i)
                    Dim lobjValues = lobjDefinition.Select(Function(d) ObjectValue(lobjObject, d, ldblTime)).ToList()
                    Dim lobjData As New SIMCONNECT_RECV_SIMOBJECT_DATA_BYTYPE With {
                        .dwRequestID = Id(requestID), .dwObjectID = ObjectNumber(lobjObject),
                        .dwentrynumber = CUInt(i + 1), .dwoutof = CUInt(lobjFound.Count),
                        .dwData = {Fill(Struct(Id(defineID)), lobjValues)}}
                    Post(Sub() RaiseEvent OnRecvSimobjectDataBytype(Me, lobjData))
                Next
            End SyncLock
        End Sub

        Public Sub SetDataOnSimObject(defineID As [Enum], objectID As UInteger, flags As SIMCONNECT_DATA_SET_FLAG, data As Object)
            SyncLock fobjLock
                Dim luintSendID As UInteger = Send()
                Dim lobjDefinition As List(Of (Name As String, Type As SIMCONNECT_DATATYPE)) = Nothing
                If Not fobjDefinitions.TryGetValue(Id(defineID), lobjDefinition) Then Fail(3, luintSendID) : Return
                Dim lobjValues As Object() = {data}
                If data IsNot Nothing AndAlso Not data.GetType().IsPrimitive AndAlso TypeOf data IsNot String Then
                    lobjValues = Fields(data.GetType()).Select(Function(f) f.GetValue(data)).ToArray()
                End If
                For i As Integer = 0 To Math.Min(lobjValues.Length, lobjDefinition.Count) - 1
                    ' Overrides are keyed by datum name alone and are read only for the user
                    ' aircraft, so objectID and flags are ignored. Setting a datum on an AI object
                    ' changes the user aircraft's value here, where SimConnect sets it on the
                    ' object given.
                    fobjOverrides(Norm(lobjDefinition(i).Name)) = (lobjValues(i), SimTime())
                    Log($"SetDataOnSimObject object={objectID} {lobjDefinition(i).Name}={Convert.ToString(lobjValues(i), CultureInfo.InvariantCulture)}")
                Next
            End SyncLock
        End Sub

        ' ---------- events ----------

        Public Sub SubscribeToSystemEvent(eventID As [Enum], name As String)
            SyncLock fobjLock
                Send()
                ' Only "Frame" and the names listed in the scenario's events are ever raised.
                ' SimConnect's periodic system events, such as "1sec" or "4sec", are not generated
                ' on their own in this stub.
                fobjSubscriptions.Add((name.ToUpperInvariant(), Id(eventID)))
            End SyncLock
        End Sub

        Public Sub MapClientEventToSimEvent(eventID As [Enum], name As String)
            SyncLock fobjLock
                Send()
                fobjMappedEvents(Id(eventID)) = name
                Log($"MapClientEventToSimEvent {eventID}({Id(eventID)}) -> {name}")
            End SyncLock
        End Sub

        Public Sub TransmitClientEvent(objectID As UInteger, eventID As [Enum], dwData As UInteger, groupID As [Enum], flags As SIMCONNECT_EVENT_FLAG)
            SyncLock fobjLock
                Dim luintSendID As UInteger = Send()
                ' A transmitted event only reaches the log and changes no scenario value, whereas
                ' the simulator acts on it. An ID that was never mapped gives exception 3,
                ' SimConnect's UNRECOGNIZED_ID.
                Dim lstrSimEvent As String = Nothing
                fobjMappedEvents.TryGetValue(Id(eventID), lstrSimEvent)
                Log($"TransmitClientEvent object={objectID} event={eventID}({Id(eventID)}) -> {If(lstrSimEvent, "(not mapped)")} data={dwData} group={Id(groupID)} flags={flags}")
                If lstrSimEvent Is Nothing Then Fail(3, luintSendID)
            End SyncLock
        End Sub

        ' ---------- client data ----------

        Public Sub MapClientDataNameToID(clientDataName As String, clientDataID As [Enum])
            SyncLock fobjLock
                Send()
                fobjClientAreas(Id(clientDataID)) = clientDataName
            End SyncLock
        End Sub

        Public Sub AddToClientDataDefinition(defineID As [Enum], dwOffset As UInteger, dwSizeOrType As UInteger, fEpsilon As Single, datumID As UInteger)
            SyncLock fobjLock
                Send()
                ' Each call replaces the define ID's one offset and size, where SimConnect appends
                ' every call to the definition. dwSizeOrType is always read as a byte count, never
                ' as one of SimConnect's client data type constants.
                fobjClientDefinitions(Id(defineID)) = (dwOffset, dwSizeOrType)
            End SyncLock
        End Sub

        Public Sub RegisterStruct(Of TRecv As SIMCONNECT_RECV, T)(dwID As [Enum])
            SyncLock fobjLock
                Send()
                fobjClientStructs(Id(dwID)) = GetType(T)
            End SyncLock
        End Sub

        Public Sub RequestClientData(clientDataID As [Enum], requestID As [Enum], defineID As [Enum], period As SIMCONNECT_CLIENT_DATA_PERIOD, flags As SIMCONNECT_CLIENT_DATA_REQUEST_FLAG, origin As UInteger, interval As UInteger, limit As UInteger)
            SyncLock fobjLock
                ' The period, flags, origin, interval and limit arguments are ignored. Every
                ' request answers at once and is then checked once a real second, whatever period
                ' SimConnect was asked for.
                Dim luintSendID As UInteger = Send()
                Dim lstrArea As String = Nothing
                If Not fobjClientAreas.TryGetValue(Id(clientDataID), lstrArea) OrElse Not fobjClientDefinitions.ContainsKey(Id(defineID)) Then Fail(3, luintSendID) : Return
                ' ON_SET: sent whenever the scenario's bytes of the area change.
                Dim lobjRequest As New Request With {.RequestID = Id(requestID), .DefineID = Id(defineID), .ClientArea = lstrArea, .Changed = True}
                fobjRequests("C" & lobjRequest.RequestID) = lobjRequest
                SendClientData(lobjRequest, SimTime())
            End SyncLock
        End Sub

        ' ---------- facilities ----------

        Public Sub AddToFacilityDefinition(defineID As [Enum], fieldName As String)
            SyncLock fobjLock
                Send()
                Dim lobjFields As List(Of String) = Nothing
                If Not fobjFacilityDefinitions.TryGetValue(Id(defineID), lobjFields) Then
                    lobjFields = New List(Of String)
                    fobjFacilityDefinitions(Id(defineID)) = lobjFields
                End If
                lobjFields.Add(fieldName.Trim().ToUpperInvariant())
            End SyncLock
        End Sub

        Public Sub RegisterFacilityDataDefineStruct(Of T)(type As SIMCONNECT_FACILITY_DATA_TYPE)
            SyncLock fobjLock
                Send()
                fobjFacilityStructs(type) = GetType(T)
            End SyncLock
        End Sub

        ' Answers one record per opened block of the definition (the airport, then each record of
        ' every child type in the order opened), then the end of the request.
        Public Sub RequestFacilityData(defineID As [Enum], requestID As [Enum], icao As String, region As String)
            SyncLock fobjLock
                Dim luintSendID As UInteger = Send()
                Dim lobjFields As List(Of String) = Nothing
                If Not fobjFacilityDefinitions.TryGetValue(Id(defineID), lobjFields) Then Fail(3, luintSendID) : Return
                Dim luintRequest As UInteger = Id(requestID)
                ' The region argument is ignored, so the ICAO code alone picks the airport.
                Dim lobjAirport = TryCast(fobjScenario("airports")?(icao.Trim().ToUpperInvariant()), JObject)
                If lobjAirport IsNot Nothing Then
                    Dim lobjBlocks As New List(Of (Name As String, Fields As List(Of String)))
                    Dim lobjOpen As New Stack(Of List(Of String))
                    For Each lstrField As String In lobjFields
                        If lstrField.StartsWith("OPEN ") Then
                            lobjBlocks.Add((lstrField.Substring(5).Trim(), New List(Of String)))
                            lobjOpen.Push(lobjBlocks.Last().Fields)
                        ElseIf lstrField.StartsWith("CLOSE ") Then
                            If lobjOpen.Count > 0 Then lobjOpen.Pop()
                        ElseIf lobjOpen.Count > 0 Then
                            lobjOpen.Peek().Add(lstrField)
                        End If
                    Next
                    For Each lobjBlock In lobjBlocks
                        Dim lenuType As SIMCONNECT_FACILITY_DATA_TYPE
                        If Not [Enum].TryParse(lobjBlock.Name, lenuType) Then Continue For
                        Dim lobjRecords As New List(Of List(Of Object))
                        If lenuType = SIMCONNECT_FACILITY_DATA_TYPE.AIRPORT Then
                            lobjRecords.Add(lobjBlock.Fields.Select(Function(f) Raw(lobjAirport(f))).ToList())
                        ElseIf lobjAirport(lobjBlock.Name) IsNot Nothing Then
                            Dim lobjNames As List(Of String) = lobjAirport(lobjBlock.Name)("fields").Select(Function(f) CStr(f).ToUpperInvariant()).ToList()
                            For Each lobjRow As JArray In lobjAirport(lobjBlock.Name)("rows")
                                lobjRecords.Add(lobjBlock.Fields.Select(Function(f) If(lobjNames.IndexOf(f) < 0, Nothing, Raw(lobjRow(lobjNames.IndexOf(f))))).ToList())
                            Next
                        End If
                        Dim lobjStruct As Type = Nothing
                        fobjFacilityStructs.TryGetValue(lenuType, lobjStruct)
                        For i As Integer = 0 To lobjRecords.Count - 1
                            Dim lobjData As New SIMCONNECT_RECV_FACILITY_DATA With {
                                .UserRequestId = luintRequest, .Type = CUInt(lenuType), .ItemIndex = CUInt(i),
                                .ListSize = CUInt(lobjRecords.Count), .Data = {Fill(lobjStruct, lobjRecords(i))}}
                            Post(Sub() RaiseEvent OnRecvFacilityData(Me, lobjData))
                        Next
                    Next
                End If
                Dim lobjEnd As New SIMCONNECT_RECV_FACILITY_DATA_END With {.RequestId = luintRequest}
                Post(Sub() RaiseEvent OnRecvFacilityDataEnd(Me, lobjEnd))
            End SyncLock
        End Sub

        ' ---------- delivery ----------

        ' Raises the queued messages on the calling thread, one at a time, including those queued by
        ' the handlers meanwhile.
        Public Sub ReceiveMessage()
            SyncLock fobjLock
                fbolPosted = False
            End SyncLock
            Do
                Dim lobjAction As Action
                SyncLock fobjLock
                    If fobjQueue.Count = 0 Then Return
                    lobjAction = fobjQueue.Dequeue()
                End SyncLock
                lobjAction()
            Loop
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock fobjLock
                fbolClosed = True
                fobjQueue.Clear()
            End SyncLock
            fobjTimer.Dispose()
        End Sub

        ' Called under fobjLock. Tells the window once per batch.
        Private Sub Post(action As Action)
            fobjQueue.Enqueue(action)
            If fbolPosted OrElse fhWnd = IntPtr.Zero OrElse fobjPostMessage Is Nothing Then Return
            fbolPosted = True
            Dim lobjMsg As Object = [Enum].ToObject(fobjPostMessage.GetParameters()(1).ParameterType, fintMessage)
            fobjPostMessage.Invoke(Nothing, {fhWnd, lobjMsg, IntPtr.Zero, IntPtr.Zero})
        End Sub

        ' Mono's internal XplatUI.PostMessage(IntPtr, Msg, IntPtr, IntPtr); Nothing elsewhere.
        Private Shared Function FindPostMessage() As MethodInfo
            Dim lobjAssembly As Assembly = GetType(System.Windows.Forms.Control).Assembly
            Dim lobjXplatUI As Type = lobjAssembly.GetType("System.Windows.Forms.XplatUI")
            Dim lobjMsg As Type = lobjAssembly.GetType("System.Windows.Forms.Msg")
            If lobjXplatUI Is Nothing OrElse lobjMsg Is Nothing Then Return Nothing
            Dim lobjTypes As Type() = {GetType(IntPtr), lobjMsg, GetType(IntPtr), GetType(IntPtr)}
            Return lobjXplatUI.GetMethods(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic).FirstOrDefault(
                Function(m) m.Name = "PostMessage" AndAlso m.GetParameters().Select(Function(p) p.ParameterType).SequenceEqual(lobjTypes))
        End Function

        ' Every 100 ms: frame events and the scenario's events; every second: the repeating requests.
        Private Sub Tick(state As Object)
            SyncLock fobjLock
                If fbolClosed Then Return
                Try
                    Dim ldblTime As Double = SimTime()
                    For Each lobjSubscription In fobjSubscriptions.Where(Function(s) s.Name = "FRAME")
                        Dim lobjFrame As New SIMCONNECT_RECV_EVENT_FRAME With {.uEventID = lobjSubscription.EventID, .fFrameRate = CSng(Number(UserValue("FRAME RATE", ldblTime)))}
                        Post(Sub() RaiseEvent OnRecvEventFrame(Me, lobjFrame))
                    Next
                    For Each lobjEvent As JObject In If(fobjScenario("events"), New JArray())
                        Dim ldblEventTime As Double = CDbl(lobjEvent("t"))
                        If ldblEventTime <= fdblLastTick OrElse ldblEventTime > ldblTime Then Continue For
                        Dim lstrName As String = CStr(lobjEvent("name")).ToUpperInvariant()
                        If lstrName = "QUIT" Then
                            fbolClosed = True
                            Post(Sub() RaiseEvent OnRecvQuit(Me, New SIMCONNECT_RECV()))
                            Return
                        End If
                        For Each lobjSubscription In fobjSubscriptions.Where(Function(s) s.Name = lstrName)
                            Dim lobjData As New SIMCONNECT_RECV_EVENT With {.uEventID = lobjSubscription.EventID, .dwData = If(lobjEvent.Value(Of UInteger?)("data"), 0UI)}
                            Post(Sub() RaiseEvent OnRecvEvent(Me, lobjData))
                        Next
                    Next
                    fdblLastTick = ldblTime
                    Dim llngSecond As Long = CLng(Math.Floor((DateTime.UtcNow - fdatStart).TotalSeconds))
                    If llngSecond = flngLastSecond Then Return
                    flngLastSecond = llngSecond
                    For Each lobjRequest As Request In fobjRequests.Values
                        If lobjRequest.ClientArea Is Nothing Then SendObjectData(lobjRequest, ldblTime) Else SendClientData(lobjRequest, ldblTime)
                    Next
                Catch ex As Exception
                    Log("Scenario error: " & ex.Message)
                End Try
            End SyncLock
        End Sub

        Private Sub SendObjectData(request As Request, time As Double)
            Dim lobjObject As JObject = Nothing
            If request.ObjectID > 1 Then
                lobjObject = If(fobjScenario("objects"), New JArray()).OfType(Of JObject).FirstOrDefault(Function(o) CUInt(o("id")) = request.ObjectID)
                If lobjObject Is Nothing Then Return
            End If
            Dim lobjValues = fobjDefinitions(request.DefineID).Select(Function(d) ObjectValue(lobjObject, d, time)).ToList()
            Dim lstrKey As String = String.Join("|", lobjValues)
            If request.Changed AndAlso lstrKey = request.Last Then Return
            request.Last = lstrKey
            Dim lobjData As New SIMCONNECT_RECV_SIMOBJECT_DATA With {
                .dwRequestID = request.RequestID, .dwObjectID = ObjectNumber(lobjObject), .dwentrynumber = 1, .dwoutof = 1,
                .dwData = {Fill(Struct(request.DefineID), lobjValues)}}
            Post(Sub() RaiseEvent OnRecvSimobjectData(Me, lobjData))
        End Sub

        ' Writes the area's keyframed values into its bytes and hands the definition's slice over as
        ' the registered structure. An area the scenario doesn't have is never sent.
        Private Sub SendClientData(request As Request, time As Double)
            Dim lobjKeys As JToken = fobjScenario("clientData")?(request.ClientArea)
            If lobjKeys Is Nothing Then Return
            Dim lobjDefinition = fobjClientDefinitions(request.DefineID)
            Dim lbytArea(CInt(lobjDefinition.Offset + lobjDefinition.Size) - 1) As Byte
            For Each lstrName As String In lobjKeys("fields").Select(Function(f) CStr(f)).Where(Function(n) n <> "t")
                Dim lstrParts As String() = lstrName.Split(":"c)
                Dim ldblValue As Double = Number(Value(lobjKeys, lstrName, time))
                Dim lbytValue As Byte()
                Select Case lstrParts(1)
                    Case "u8" : lbytValue = {CByte(ldblValue)}
                    Case "i32" : lbytValue = BitConverter.GetBytes(CInt(ldblValue))
                    Case "u32" : lbytValue = BitConverter.GetBytes(CUInt(ldblValue))
                    Case "f32" : lbytValue = BitConverter.GetBytes(CSng(ldblValue))
                    Case Else : lbytValue = BitConverter.GetBytes(ldblValue)
                End Select
                Array.Copy(lbytValue, 0, lbytArea, CInt(lstrParts(0)), lbytValue.Length)
            Next
            Dim lbytSlice As Byte() = lbytArea.Skip(CInt(lobjDefinition.Offset)).ToArray()
            Dim lstrKey As String = Convert.ToBase64String(lbytSlice)
            If lstrKey = request.Last Then Return
            request.Last = lstrKey
            Dim lobjValue As Object = lbytSlice
            Dim lobjStruct As Type = Nothing
            If fobjClientStructs.TryGetValue(request.DefineID, lobjStruct) Then
                Dim lobjHandle As GCHandle = GCHandle.Alloc(lbytSlice, GCHandleType.Pinned)
                lobjValue = Marshal.PtrToStructure(lobjHandle.AddrOfPinnedObject(), lobjStruct)
                lobjHandle.Free()
            End If
            Dim lobjData As New SIMCONNECT_RECV_CLIENT_DATA With {.dwRequestID = request.RequestID, .dwObjectID = 1, .dwentrynumber = 1, .dwoutof = 1, .dwData = {lobjValue}}
            Post(Sub() RaiseEvent OnRecvClientData(Me, lobjData))
        End Sub

        ' ---------- scenario values ----------

        Private Function SimTime() As Double
            Return (DateTime.UtcNow - fdatStart).TotalSeconds * If(fobjScenario.Value(Of Double?)("speed"), 1.0)
        End Function

        ' The keyframes of a datum in a table or a list of tables.
        Private Shared Iterator Function Keyframes(tables As JToken, datum As String) As IEnumerable(Of (Time As Double, Value As Object))
            If tables Is Nothing Then Return
            For Each lobjTable As JToken In If(TypeOf tables Is JArray, tables.Children(), {tables})
                Dim lobjFields As List(Of String) = lobjTable("fields").Select(Function(f) Norm(CStr(f))).ToList()
                Dim lintColumn As Integer = lobjFields.IndexOf(Norm(datum))
                If lintColumn < 0 Then Continue For
                For Each lobjRow As JArray In lobjTable("rows")
                    If Raw(lobjRow(lintColumn)) IsNot Nothing Then Yield (Number(Raw(lobjRow(lobjFields.IndexOf("T")))), Raw(lobjRow(lintColumn)))
                Next
            Next
        End Function

        ' Numbers run linearly to the next keyframe, other values step; before the first keyframe the
        ' first one holds, after the last the last.
        Private Shared Function Value(table As JToken, datum As String, time As Double) As Object
            Dim lobjPrevious As (Time As Double, Value As Object) = (0, Nothing)
            For Each lobjKey In Keyframes(table, datum).OrderBy(Function(k) k.Time)
                If lobjKey.Time <= time Then
                    lobjPrevious = lobjKey
                    Continue For
                End If
                If lobjPrevious.Value Is Nothing Then Return lobjKey.Value
                If IsNumber(lobjPrevious.Value) AndAlso IsNumber(lobjKey.Value) Then
                    Return CDbl(lobjPrevious.Value) + (CDbl(lobjKey.Value) - CDbl(lobjPrevious.Value)) * (time - lobjPrevious.Time) / (lobjKey.Time - lobjPrevious.Time)
                End If
                Exit For
            Next
            Return lobjPrevious.Value
        End Function

        ' The user aircraft's value, where a value the program set holds until the datum's next keyframe.
        Private Function UserValue(datum As String, time As Double) As Object
            Dim lobjOverride As (Value As Object, Time As Double) = Nothing
            If fobjOverrides.TryGetValue(Norm(datum), lobjOverride) AndAlso
               Not Keyframes(fobjScenario("user"), datum).Any(Function(k) k.Time > lobjOverride.Time AndAlso k.Time <= time) Then
                Return lobjOverride.Value
            End If
            Return Value(fobjScenario("user"), datum, time)
        End Function

        ' Nothing stands for the user aircraft.
        Private Function ObjectValue(scenarioObject As JObject, datum As (Name As String, Type As SIMCONNECT_DATATYPE), time As Double) As Object
            Dim lobjValue As Object = If(scenarioObject Is Nothing, UserValue(datum.Name, time), Value(scenarioObject, datum.Name, time))
            If datum.Type >= SIMCONNECT_DATATYPE.STRING32 Then Return Convert.ToString(If(lobjValue, ""), CultureInfo.InvariantCulture)
            Return If(lobjValue, 0.0)
        End Function

        Private Shared Function ObjectNumber(scenarioObject As JObject) As UInteger
            Return If(scenarioObject Is Nothing, 1UI, CUInt(scenarioObject("id")))
        End Function

        ' A structure filled field by field in declaration order, a single value for a primitive or
        ' String, the values themselves when nothing is registered.
        Private Shared Function Fill(target As Type, values As List(Of Object)) As Object
            If target Is Nothing Then Return values.ToArray()
            If target.IsPrimitive OrElse target Is GetType(String) Then Return ConvertTo(values.FirstOrDefault(), target)
            ' Held as ValueType: an Object variable would hand SetValue a copy of the boxed structure.
            Dim lobjResult As ValueType = CType(Activator.CreateInstance(target), ValueType)
            ' Fields are set by converting each value in declaration order, not by marshalling
            ' bytes. A string longer than its field's declared fixed size is therefore kept whole,
            ' where SimConnect's fixed-size string data would cut it.
            Dim lobjFields As FieldInfo() = Fields(target)
            For i As Integer = 0 To Math.Min(lobjFields.Length, values.Count) - 1
                lobjFields(i).SetValue(lobjResult, ConvertTo(values(i), lobjFields(i).FieldType))
            Next
            Return lobjResult
        End Function

        Private Shared Function ConvertTo(value As Object, target As Type) As Object
            If target Is GetType(String) Then Return System.Convert.ToString(If(value, ""), CultureInfo.InvariantCulture)
            Return System.Convert.ChangeType(If(value, 0), target, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Fields(target As Type) As FieldInfo()
            Return target.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).OrderBy(Function(f) f.MetadataToken).ToArray()
        End Function

        Private Function Struct(defineID As UInteger) As Type
            Dim lobjType As Type = Nothing
            fobjStructs.TryGetValue(defineID, lobjType)
            Return lobjType
        End Function

        Private Shared Function Raw(token As JToken) As Object
            Return TryCast(token, JValue)?.Value
        End Function

        Private Shared Function IsNumber(value As Object) As Boolean
            Return TypeOf value Is Double OrElse TypeOf value Is Long
        End Function

        Private Shared Function Number(value As Object) As Double
            Return System.Convert.ToDouble(If(value, 0), CultureInfo.InvariantCulture)
        End Function

        ' "ENG COMBUSTION: 1" and "eng combustion:1" name the same datum.
        Private Shared Function Norm(datum As String) As String
            Return datum.Trim().ToUpperInvariant().Replace(": ", ":")
        End Function

        Private Shared Function Id(value As [Enum]) As UInteger
            Return System.Convert.ToUInt32(value)
        End Function

        ' ---------- connection ----------

        ' Every call is a packet; its number is the dwSendID of an exception it causes.
        Private Function Send() As UInteger
            If fbolClosed Then Throw New COMException("Error HRESULT E_FAIL has been returned from a call to a COM component.", &H80004005)
            fuintSendID += 1UI
            Return fuintSendID
        End Function

        Private Sub Fail(exception As UInteger, sendID As UInteger)
            Dim lobjData As New SIMCONNECT_RECV_EXCEPTION With {.dwException = exception, .dwSendID = sendID}
            Post(Sub() RaiseEvent OnRecvException(Me, lobjData))
        End Sub

        Private Sub Log(line As String)
            File.AppendAllText(fstrLog, $"{SimTime().ToString("F1", CultureInfo.InvariantCulture)} {line}{Environment.NewLine}")
        End Sub

    End Class

End Namespace
