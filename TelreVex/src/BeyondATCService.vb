' Listens on a local WebSocket for ATC text and turns each message into shared global state: gate,
' display runway, departure and arrival runway, cleared altitude, QNH, pushback approval, SID,
' STAR and transition. StartListener must run first. The client then calls HandleMessage for each
' received message and HandleReconnection on reconnects. HandleMessage first decides whether a
' message concerns the own aircraft, and applies the altitude, QNH, pushback and procedure parsers
' only to such messages. It reads DATIS, gate and runway InfoBox data from any message. Each
' parser returns "---" for no result, and callers treat that as "keep the current value".
' WriteATCLog sends each event to a log file and to the main form's log box.
Imports System.Text.Json

Imports System.Text.RegularExpressions
Imports System.Text
Imports System.IO
Imports System.Net.Http
Imports System.Drawing
Imports System.Net.WebSockets
Imports System.Text.Json.Serialization
Imports Websocket.Client

''' <summary>
''' Only the WebSocket client and the log lock are instance state. Everything parsed goes into
''' globals, so results are visible to other code and outlive the instance.
''' </summary>
Public Class BeyondATCService
    Private _batcClient As WebsocketClient
    ''' <summary>
    ''' Serializes the file appends made from message handler threads and from any other caller of
    ''' WriteATCLog, so concurrent lines do not interleave in the file.
    ''' </summary>
    Private LogLock As New Object()

    ' --- 1. START BEYOND ATC ---
    Public Sub StartListener()
        Try
            ' Fixed loopback address, so the ATC server must run on the same machine.
            Dim batcUrl As New Uri("ws://127.0.0.1:41716")

            ' WebsocketClient constructor without custom client factory and memory stream manager
            _batcClient = New WebsocketClient(batcUrl)
            ' If no message arrives for 5 seconds, the client treats the connection as dead and
            ' reconnects. A quiet server therefore produces periodic reconnects, which
            ' HandleReconnection reports.
            _batcClient.ReconnectTimeout = TimeSpan.FromSeconds(5)

            ' Subscribe to MessageReceived & ReconnectionHappened events
            _batcClient.MessageReceived.Subscribe(AddressOf HandleMessage)
            ' Both subscriptions are made before Start, so no message or reconnect event is missed
            ' between connecting and subscribing.
            _batcClient.ReconnectionHappened.Subscribe(AddressOf HandleReconnection)

            ' Start the client
            _batcClient.Start()
            WriteATCLog("[BATC] Listener started and ready.")

        Catch ex As Exception
            ' A setup failure is only logged. _batcClient may then be Nothing or unstarted, and
            ' Dispose handles the Nothing case.
            WriteATCLog("[ERROR] Setup BeyondATC: " & ex.Message)
        End Try
    End Sub

    ' --- 2. HANDLERS UND DATENVERARBEITUNG ---
    Private Sub HandleMessage(msg As ResponseMessage)
        ' Any exception from a parser is logged and drops the rest of this message. The listener
        ' keeps receiving later messages.
        Try
            ' Robust message processing with reliable callsign detection
            If msg IsNot Nothing AndAlso Not String.IsNullOrEmpty(msg.Text) Then
                ' The raw text of every message lands here, not only own ones. DATIS parsing runs
                ' on it next, before the ownership test.
                Dim lstrMyAtcMsg As String = msg.Text

                ' QNH from DATIS broadcast
                UpdateBeyondATCDatis(lstrMyAtcMsg)

                ' The callsign match ignores case, spaces and punctuation. "Dlh45 F, taxi" becomes
                ' "DLH45FTAXI", a callsign "DLH-45F" becomes "DLH45F", and Contains succeeds. A
                ' shorter callsign such as "DLH45" also matches inside "DLH451".
                Dim lstrMsgNorm As String =
                    Regex.Replace(lstrMyAtcMsg.ToUpperInvariant(), "[^A-Z0-9]", "")
                ' If() turns a Nothing callsign into "". The Length > 0 test below then stops an
                ' empty callsign from matching every message, because Contains("") is always true.
                Dim lstrCallNorm As String =
                    Regex.Replace(If(gstrCallsign, "").ToUpperInvariant(), "[^A-Z0-9]", "")

                ' A message counts as own when it contains the normalized callsign, carries a JSON
                ' "is_player":true flag written without spaces, or starts with "Player:".
                Dim lbolIsMyMsg As Boolean =
                    (lstrCallNorm.Length > 0 AndAlso lstrMsgNorm.Contains(lstrCallNorm)) OrElse
                    lstrMyAtcMsg.IndexOf("""is_player"":true", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                    lstrMyAtcMsg.StartsWith("Player:", StringComparison.OrdinalIgnoreCase)

                ' Only log own messages
                If lbolIsMyMsg Then
                    ' SID, STAR and transition are only taken from own messages, so procedures
                    ' given to other aircraft are ignored.
                    WriteATCLog("[MY-ATC]: " & lstrMyAtcMsg)
                    UpdateBeyondATCProcedures(lstrMyAtcMsg)
                End If

                ' Cleared altitude instruction from Beyond ATC
                If lbolIsMyMsg Then
                    ' GetBeyondATCClearedAltitude only looks at lines starting with "ATC:" and
                    ' returns "---" for anything else.
                    Dim lstrClearedAltitude As String =
                    GetBeyondATCClearedAltitude(lstrMyAtcMsg)

                    ' A new value is stored and logged only when it differs, so repeated
                    ' read-backs of the same altitude produce no extra log lines.
                    If lstrClearedAltitude <> "---" AndAlso lstrClearedAltitude <> gstrBeyondATCClearedAltitude Then
                        gstrBeyondATCClearedAltitude = lstrClearedAltitude
                        WriteATCLog("[BATC CLEARED ALTITUDE] " & lstrClearedAltitude)
                    End If
                End If

                ' QNH from own ATC
                If lbolIsMyMsg AndAlso lstrMyAtcMsg.TrimStart().StartsWith("ATC:", StringComparison.OrdinalIgnoreCase) Then
                    ' Both this block and UpdateBeyondATCDatis write gstrBeyondATCQnh, so
                    ' whichever message arrives last sets the displayed QNH.
                    Dim lstrQnh As String = GetBeyondATCQnh(lstrMyAtcMsg)
                    If lstrQnh <> "---" AndAlso lstrQnh <> gstrBeyondATCQnh Then
                        gstrBeyondATCQnh = lstrQnh
                        WriteATCLog("[BATC QNH] " & lstrQnh)
                    End If
                End If

                ' Pushback approved (only from own messages)
                If lbolIsMyMsg AndAlso Not gbolPushbackApproved Then
                    ' Matches "pushback ... approved" or "push and start ... approved" in any
                    ' case, with "approved" anywhere later in the text. The check runs only while
                    ' the flag is still False.
                    If Regex.IsMatch(lstrMyAtcMsg, "\b(?:pushback|push\s+and\s+start)\b.*\bapproved\b", RegexOptions.IgnoreCase) Then
                        ' This method only ever sets the flag. Nothing here clears it, so the
                        ' notification fires at most once until other code resets it.
                        gbolPushbackApproved = True
                        WriteATCLog("[BATC GSX] Pushback approved - tablet notification activated.")
                    End If
                End If

                ' Gate and Runway always searchable (broadcast, not ownship-specific)
                Dim lstrGate As String = GetBeyondATCGate(lstrMyAtcMsg)
                ' The gate is taken from any message, because GetBeyondATCGate accepts only "Taxi
                ' to Gate/Ramp/Stand" InfoBoxes and ignores plain text.
                If lstrGate <> "---" Then
                    gstrBeyondATCGate = lstrGate
                    WriteATCLog("[BATC GATE] Detected: " & lstrGate)
                End If

                ' These are plain substring tests on the raw JSON. A payload written as "title":
                ' "Taxi to Runway", with a space after the colon, would not count.
                Dim lbolHasTaxiToRunway As Boolean =
                    lstrMyAtcMsg.IndexOf("""title"":""Taxi to Runway""", StringComparison.OrdinalIgnoreCase) >= 0
                Dim lbolHasArrivalRunway As Boolean =
                    lstrMyAtcMsg.IndexOf("""title"":""Arrival Runway""", StringComparison.OrdinalIgnoreCase) >= 0
                ' If(a, True, b) evaluates to the same result as a OrElse b.
                Dim lbolIsRunwayMessage As Boolean =
                    If(lbolHasTaxiToRunway, True, lbolHasArrivalRunway)

                ' Runway: Own ATC cleared runway (InfoBox: "Taxi to Runway") OR arrival approach runway (InfoBox: "Arrival Runway") from any aircraft
                If lbolIsMyMsg OrElse lbolIsRunwayMessage Then
                    ' Runway messages from any aircraft reach this point when they carry one of
                    ' the two InfoBox titles. Other messages need to be own ones.
                    Dim lstrRunway As String = GetBeyondATCRunway(lstrMyAtcMsg)

                    If lstrRunway <> "---" Then
                        ' "Hold short, cross runway 27" must not change the displayed runway.
                        ' Return ends the handler, which is harmless because this block is its
                        ' last step.
                        If Regex.IsMatch(lstrMyAtcMsg, "\bcross(?:ing)?\s+runway\b", RegexOptions.IgnoreCase) Then
                            WriteATCLog("[BATC RUNWAY] Crossing runway " & lstrRunway & " - display runway unchanged.")
                            Return
                        End If

                        ' The display runway is set before the arrival/departure decision, so it
                        ' changes even when neither specific runway does.
                        gstrBeyondATCRunway = lstrRunway
                        WriteATCLog("[BATC RUNWAY] Detected: " & lstrRunway)

                        ' The runway counts as an arrival runway in three cases: the payload has
                        ' an "Arrival Runway" InfoBox, the word arrival or approach appears
                        ' anywhere (JSON keys included), or, once airborne, the text contains a
                        ' visual, cleared-for-runway or cleared-to-land phrase. The landing
                        ' patterns repeat those in GetBeyondATCRunway.
                        If lbolHasArrivalRunway OrElse
                        Regex.IsMatch(lstrMyAtcMsg, "\b(?:arrival|approach)\b", RegexOptions.IgnoreCase) OrElse
                        (gbolHasBeenAirborne AndAlso
                         Regex.IsMatch(lstrMyAtcMsg,
                             "\b(?:visual|cleared)\s+(?:for\s+)?(?:the\s+)?runway\s+\d{1,2}[LRC]?\b|" &
                             "\brunway\s+\d{1,2}[LRC]?\s*,?\s*cleared\s+to\s+land\b|" &
                             "\bcleared\s+to\s+land\s*,?\s*(?:on\s+)?runway\s+\d{1,2}[LRC]?\b",
                             RegexOptions.IgnoreCase)) Then
                            ' Arrival approach runway
                            gstrArrivalRunway = lstrRunway
                            WriteATCLog("[BATC ARRIVAL RUNWAY] " & gstrArrivalRunway)
                        ElseIf Not gbolHasBeenAirborne Then
                            ' Before the first takeoff, any runway without arrival wording is
                            ' treated as the departure runway. "Runway 27" on the ground stores
                            ' "27" here.
                            gstrDepartureRunway = lstrRunway
                            WriteATCLog("[BATC DEPARTURE RUNWAY] " & gstrDepartureRunway)
                        Else
                            ' Once airborne, a runway without arrival wording changes only the
                            ' display runway, so a stray runway mention cannot overwrite the
                            ' departure runway after takeoff.
                            WriteATCLog("[BATC RUNWAY] No arrival clearance: " & lstrRunway)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            WriteATCLog("[ERROR] HandleMessage: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' This handler takes the runway from every message but uses the callsign only to classify it
    ''' as arrival or departure. It also logs raw InfoBox payloads. StartListener subscribes
    ''' HandleMessage, not this method.
    ''' </summary>
    Private Sub HandleMessage_V1(msg As ResponseMessage)
        Try
            ' Robust message processing with reliable callsign detection
            If msg IsNot Nothing AndAlso Not String.IsNullOrEmpty(msg.Text) Then
                Dim lstrMyAtcMsg As String = msg.Text

                ' Raw InfoBox JSON from Beyond ATC - log for format review
                If lstrMyAtcMsg.IndexOf("InfoBoxes", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   lstrMyAtcMsg.IndexOf("Taxi to Gate", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    ' Payloads are logged in full whenever they mention InfoBoxes or "Taxi to
                    ' Gate", whoever they are addressed to.
                    WriteATCLog("[BATC INFOBOX RAW] " & lstrMyAtcMsg)
                End If

                ' Gate from "Taxi to Gate" InfoBox - always search so user doesn't miss the event
                Dim lstrGate As String = GetBeyondATCGate(lstrMyAtcMsg)
                If lstrGate <> "---" Then
                    gstrBeyondATCGate = lstrGate
                    WriteATCLog("[BATC GATE] Detected: " & lstrGate)
                End If

                ' Robust runway parsing with reliable callsign detection
                Dim lstrRunway As String = GetBeyondATCRunway(lstrMyAtcMsg)

                If lstrRunway <> "---" Then
                    If Regex.IsMatch(lstrMyAtcMsg, "\bcross(?:ing)?\s+runway\b", RegexOptions.IgnoreCase) Then
                        WriteATCLog("[BATC RUNWAY] Crossing runway " & lstrRunway & " - display runway unchanged.")
                    Else
                        ' The display runway is set before the callsign test here, so runways
                        ' given to other aircraft also reach it.
                        gstrBeyondATCRunway = lstrRunway
                        WriteATCLog("[BATC RUNWAY] Detected: " & lstrRunway)

                        ' Only process runway when ATC message is addressed to our callsign
                        ' Normalize: A-Z0-9 only, so "Dlh45 F gate delta charlie" matches "DLH45F"
                        Dim lstrMsgNorm As String = Regex.Replace(lstrMyAtcMsg.ToUpperInvariant(), "[^A-Z0-9]", "")
                        Dim lstrCallNorm As String = Regex.Replace(gstrCallsign.ToUpperInvariant(), "[^A-Z0-9]", "")
                        Dim lbolIsMyMsg As Boolean = lstrCallNorm.Length > 0 AndAlso lstrMsgNorm.Contains(lstrCallNorm)

                        If lbolIsMyMsg Then
                            If Regex.IsMatch(lstrMyAtcMsg, "\b(?:arrival|approach)\b", RegexOptions.IgnoreCase) Then
                                ' Arrival approach runway -> persistent arrival variable
                                gstrArrivalRunway = lstrRunway
                                WriteATCLog("[BATC ARRIVAL RUNWAY] " & gstrArrivalRunway)
                            ElseIf Not gbolHasBeenAirborne Then
                                ' Departure before takeoff -> departure variable
                                gstrDepartureRunway = lstrRunway
                                WriteATCLog("[BATC DEPARTURE RUNWAY] " & gstrDepartureRunway)
                            End If
                        End If
                    End If
                End If

                ' Log all own ATC messages
                If lstrMyAtcMsg.Contains(gstrCallsign) OrElse
                   lstrMyAtcMsg.Contains("""is_player"":true") OrElse
                   lstrMyAtcMsg.StartsWith("Player:") Then
                    ' This test compares the raw callsign with case-sensitive Contains, unlike the
                    ' normalized comparison above.
                    WriteATCLog("[MY-ATC]: " & lstrMyAtcMsg)
                End If
            End If

        Catch ex As Exception
            WriteATCLog("[ERROR] HandleMessage: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The first connect is not logged, because StartListener already writes its own start line.
    ''' Later reconnects log their type.
    ''' </summary>
    Private Sub HandleReconnection(info As Models.ReconnectionInfo)
        If info.Type <> ReconnectionType.Initial Then
            WriteATCLog("[BATC] Status: " & info.Type.ToString())
        End If
    End Sub

    ' --- 3. LOGGING (Threadsicher) ---
    Public Sub WriteATCLog(lstrMessage As String)
        ' The timestamp is local time with second resolution and is built once, so the file and
        ' the window show the same text.
        Dim lstrLine As String = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} - {lstrMessage}"

        SyncLock LogLock
            Try
                ' The file is opened and closed for each line, and FileShare.ReadWrite lets other
                ' readers or writers open it at the same time. A failing write is ignored and the
                ' line still reaches the window.
                Using lobjStream As New FileStream(gstrLogFilePath, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                    Using lobjWriter As New StreamWriter(lobjStream)
                        lobjWriter.WriteLine(lstrLine)
                    End Using
                End Using
            Catch ex As Exception
            End Try
        End SyncLock

        ' Uses the dedicated log window
        If frmMain.txtLogEntrys.InvokeRequired Then
            ' BeginInvoke queues the append on the UI thread without waiting, so socket threads
            ' never block on the form. The line may appear after this method has returned.
            frmMain.txtLogEntrys.BeginInvoke(Sub() frmMain.txtLogEntrys.AppendText(lstrLine & Environment.NewLine))
        Else
            ' AppendText appends reliably without location jumping
            frmMain.txtLogEntrys.AppendText(lstrLine & Environment.NewLine)
        End If
    End Sub

    Public Sub Dispose()
        ' Disposing closes the socket and stops reconnects. Nothing happens if StartListener never
        ' created the client.
        If _batcClient IsNot Nothing Then _batcClient.Dispose()
    End Sub

    ''' <summary>
    ''' Finds the first InfoBox whose title contains "Taxi to Gate", "Taxi to Ramp" or "Taxi to
    ''' Stand" and whose info is one token, optionally prefixed by that word. For example,
    ''' 'InfoBoxes:[{"title":"Taxi to Stand","info":"stand 7a"}]' returns "7A", while an info of
    ''' "Gate B 12" fails the anchored pattern.
    ''' </summary>
    Private Function GetBeyondATCGate(lstrRawData As String) As String
        ' Gate comes exclusively from InfoBoxes "Taxi to Gate" payload.
        Try
            If String.IsNullOrWhiteSpace(lstrRawData) Then Return "---"

            Dim jsonPayload As String = lstrRawData.Trim()
            If jsonPayload.StartsWith("InfoBoxes:", StringComparison.OrdinalIgnoreCase) Then
                jsonPayload = jsonPayload.Substring("InfoBoxes:".Length).Trim()
            End If

            ' Plain-text messages are not JSON. Parse throws JsonException, which the Catch below
            ' turns into "---", so this is the normal path for most traffic.
            Using doc As JsonDocument = JsonDocument.Parse(jsonPayload)
                Dim infoBoxesElem As JsonElement
                ' The root may be the array itself or an object holding an InfoBoxes property. The
                ' ElseIf has no body because TryGetProperty itself assigns infoBoxesElem.
                If doc.RootElement.ValueKind = JsonValueKind.Array Then
                    infoBoxesElem = doc.RootElement
                ElseIf doc.RootElement.ValueKind = JsonValueKind.Object AndAlso doc.RootElement.TryGetProperty("InfoBoxes", infoBoxesElem) Then
                Else
                    Return "---"
                End If

                ' Also returns "---" when an InfoBoxes property exists but is not an array.
                If infoBoxesElem.ValueKind <> JsonValueKind.Array Then Return "---"

                For Each box As JsonElement In infoBoxesElem.EnumerateArray()
                    Dim titleElem As JsonElement
                    Dim infoElem As JsonElement
                    If box.TryGetProperty("title", titleElem) AndAlso box.TryGetProperty("info", infoElem) Then
                        Dim title As String = titleElem.GetString()
                        Dim info As String = infoElem.GetString()
                        If Not String.IsNullOrWhiteSpace(title) AndAlso Not String.IsNullOrWhiteSpace(info) Then
                            If Regex.IsMatch(title, "Taxi to (Ramp|Gate|Stand)", RegexOptions.IgnoreCase) Then
                                Dim gateMatch = Regex.Match(info.Trim(), "^(?:(?:Ramp|Gate|Stand)\s+)?([A-Z0-9]+)$", RegexOptions.IgnoreCase)
                                If gateMatch.Success Then
                                    Return gateMatch.Groups(1).Value.ToUpperInvariant()
                                End If
                            End If
                        End If
                    End If
                Next
            End Using
        Catch ex As JsonException
        End Try
        Return "---"
    End Function

    ''' <summary>
    ''' Tries a fixed order of sources and returns the first hit: the two cleared-to-land phrasings,
    ''' "visual/cleared (for the) runway N", "arrival runway N", "visual approach runway N", then
    ''' InfoBox JSON. Numbers 1–36 with an optional L, R or C are zero-padded. "Runway 9L, cleared
    ''' to land" gives "09L". The text patterns also run on raw JSON, so wording inside an info
    ''' string can win before the InfoBox parse.
    ''' </summary>
    Private Function GetBeyondATCRunway(lstrRawData As String) As String
        ' Runway from free message text or from InfoBoxes "Taxi to Runway" / "Arrival Runway" payload.
        Try
            If String.IsNullOrWhiteSpace(lstrRawData) Then Return "---"

            ' Arrival runway: Terminology from ATC is often different here
            ' Look for arrival runway in free message text (not JSON)
            Dim lstrMatch = Regex.Match(lstrRawData,
                "\brunway\s+(0?[1-9]|[12][0-9]|3[0-6])([LRC])?\s*,?\s*cleared\s+to\s+land\b",
                RegexOptions.IgnoreCase)

            If Not lstrMatch.Success Then
                lstrMatch = Regex.Match(lstrRawData,
                    "\bcleared\s+to\s+land\s*,?\s*(?:on\s+)?runway\s+(0?[1-9]|[12][0-9]|3[0-6])([LRC])?\b",
                    RegexOptions.IgnoreCase)
            End If

            If lstrMatch.Success Then
                ' Group 1 holds the number and group 2 the optional side letter. "7" becomes "07",
                ' and "27r" becomes "27R".
                Return lstrMatch.Groups(1).Value.PadLeft(2, "0"c) & lstrMatch.Groups(2).Value.ToUpperInvariant()
            End If

            Dim lstrVisualMatch As Match = Regex.Match(lstrRawData,
                "\b(?:visual|cleared)\s+(?:for\s+)?(?:the\s+)?runway\s+(0?[1-9]|[12][0-9]|3[0-6])([LRC])?\b",
                RegexOptions.IgnoreCase)
            If lstrVisualMatch.Success Then
                Return lstrVisualMatch.Groups(1).Value.PadLeft(2, "0"c) & lstrVisualMatch.Groups(2).Value.ToUpperInvariant()
            End If

            Dim lstrArrivalMatch As Match = Regex.Match(lstrRawData,
                "\barrival\s*,?\s*runway\s+(0?[1-9]|[12][0-9]|3[0-6])([LRC])?\b",
                RegexOptions.IgnoreCase)
            If lstrArrivalMatch.Success Then
                Return lstrArrivalMatch.Groups(1).Value.PadLeft(2, "0"c) & lstrArrivalMatch.Groups(2).Value.ToUpperInvariant()
            End If

            Dim lstrApproachMatch As Match = Regex.Match(lstrRawData,
                "\bvisual\s+approach\s+runway\s+(0?[1-9]|[12][0-9]|3[0-6])([LRC])?\b",
                RegexOptions.IgnoreCase)
            If lstrApproachMatch.Success Then
                Return lstrApproachMatch.Groups(1).Value.PadLeft(2, "0"c) & lstrApproachMatch.Groups(2).Value.ToUpperInvariant()
            End If

            ' Parse other runway data from InfoBoxes structure
            Dim jsonPayload As String = lstrRawData.Trim()
            If jsonPayload.StartsWith("InfoBoxes:", StringComparison.OrdinalIgnoreCase) Then
                jsonPayload = jsonPayload.Substring("InfoBoxes:".Length).Trim()
            End If

            ' Non-JSON text that matched none of the phrases above throws JsonException here and
            ' ends as "---".
            Using doc As JsonDocument = JsonDocument.Parse(jsonPayload)
                Dim infoBoxesElem As JsonElement
                If doc.RootElement.ValueKind = JsonValueKind.Array Then
                    infoBoxesElem = doc.RootElement
                ElseIf doc.RootElement.ValueKind = JsonValueKind.Object AndAlso doc.RootElement.TryGetProperty("InfoBoxes", infoBoxesElem) Then
                Else
                    Return "---"
                End If

                If infoBoxesElem.ValueKind <> JsonValueKind.Array Then Return "---"

                ' Search for runway related titles in InfoBoxes
                For Each box As JsonElement In infoBoxesElem.EnumerateArray()
                    If box.ValueKind = JsonValueKind.Object Then
                        Dim titleElem As JsonElement
                        Dim infoElem As JsonElement
                        If box.TryGetProperty("title", titleElem) AndAlso box.TryGetProperty("info", infoElem) AndAlso
                           titleElem.ValueKind = JsonValueKind.String AndAlso infoElem.ValueKind = JsonValueKind.String Then
                            Dim title As String = titleElem.GetString()
                            Dim info As String = infoElem.GetString()

                            If Not String.IsNullOrWhiteSpace(title) AndAlso Not String.IsNullOrWhiteSpace(info) Then
                                ' The title test also accepts "Takeoff" and "Landing"; gate and
                                ' stand boxes are left to GetBeyondATCGate.
                                If Regex.IsMatch(title, "Runway|Takeoff|Landing", RegexOptions.IgnoreCase) Then
                                    ' The RWY/Runway prefix is optional, so the first standalone
                                    ' number from 1 to 36 wins. An info of "via taxiway 5, runway
                                    ' 27" yields "05". A digit glued to letters, such as "A3", has
                                    ' no word boundary and is skipped.
                                    Dim runwayMatch = Regex.Match(info, "\b(?:RWY|Runway)?\s*(0?[1-9]|[12][0-9]|3[0-6])([LRC])?\b",
                                                                  RegexOptions.IgnoreCase)
                                    If runwayMatch.Success Then
                                        Dim rwyNum = runwayMatch.Groups(1).Value.PadLeft(2, "0"c)
                                        Dim rwySide = runwayMatch.Groups(2).Value
                                        Return rwyNum & rwySide.ToUpperInvariant()
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End Using
        Catch ex As JsonException
        End Try
        Return "---"
    End Function

    ' --- Cleared altitude parser ---
    Private Function GetBeyondATCClearedAltitude(lstrText As String) As String
        Try
            ' The flight-level form is tried before the feet form, so "climb and maintain FL 90"
            ' returns "FL090", with the level padded to three digits.
            If String.IsNullOrWhiteSpace(lstrText) Then Return "---"

            ' Outgoing only, incoming contain countless other altitudes (VIA SIDs, TRANSITIONs etc.)
            If Not lstrText.TrimStart().StartsWith("ATC:", StringComparison.OrdinalIgnoreCase) Then
                Return "---"
            End If

            ' Flight levels: "climb and maintain flight level 230" -> FL230
            Dim lstrFlMatch As Match = Regex.Match(lstrText,
                "\b(?:climb|descend|maintain)\s+(?:and\s+maintain\s+)?(?:to\s+)?(?:FL\s*|flight\s+level\s+)(\d{2,3})\b",
                RegexOptions.IgnoreCase)
            If lstrFlMatch.Success Then
                Return "FL" & lstrFlMatch.Groups(1).Value.PadLeft(3, "0"c)
            End If

            ' Feet: "descend to 18,000 feet", "climb and maintain 11000 ft"
            Dim lstrFeetMatch As Match = Regex.Match(lstrText,
                "\b(?:climb|descend|maintain)\s+(?:via\s+SID\s+)?(?:and\s+maintain\s+)?(?:to\s+)?(?:altitude\s+)?(\d{1,2},\d{3}|\d{3,5})\s*(?:feet\b|ft\b|(?=[,.]|$))",
                RegexOptions.IgnoreCase)
            ' Feet need "feet" or "ft", or a following comma, period or end of text. "descend and
            ' maintain 11,000 feet" gives "11000 ft", and "maintain 5000." gives "5000 ft", but
            ' "maintain 5000 until" gives nothing.
            If lstrFeetMatch.Success Then
                Return lstrFeetMatch.Groups(1).Value.Replace(",", "") & " ft"
            End If

        Catch ex As Exception
            WriteATCLog("[BATC ALTITUDE ERROR] " & ex.Message)
        End Try
        Return "---"
    End Function

    ' --- QNH parser ---
    Private Function GetBeyondATCQnh(lstrText As String) As String
        ' Returns either four digits as spoken ("QNH is 1013" gives "1013") or a dotted altimeter
        ' value, so the two forms share one string field.
        If String.IsNullOrWhiteSpace(lstrText) Then Return "---"

        ' "QNH 1013" (4 digits)
        Dim lstrQMatch As Match = Regex.Match(lstrText, "\bQNH\s+(?:IS\s+)?(\d{4})\b", RegexOptions.IgnoreCase)
        If lstrQMatch.Success Then Return lstrQMatch.Groups(1).Value

        ' "ALTIMETER 30.15" (2 digits . 2 digits)
        Dim lstrAltMatch As Match = Regex.Match(lstrText, "\bALTIMETER\s+(?:IS\s+)?(\d{2}\.?\d{2})\b", RegexOptions.IgnoreCase)
        If lstrAltMatch.Success Then
            Dim lstrAlt As String = lstrAltMatch.Groups(1).Value.Replace(".", "")
            ' The altimeter is accepted with or without its dot. "altimeter 2992" and "altimeter
            ' 29.92" both give "29.92". Values outside 2500–3500 return "---".
            If Val(lstrAlt) >= 2500 AndAlso Val(lstrAlt) <= 3500 Then
                Return lstrAlt.Insert(2, ".")  ' 3015 -> "30.15"
            End If
        End If

        Return "---"
    End Function
    ' --- DATIS QNH ---
    Private Sub UpdateBeyondATCDatis(lstrRawData As String)
        If String.IsNullOrWhiteSpace(lstrRawData) Then Return
        ' Only messages starting with "DATIS:" are handled here. Everything else leaves at once,
        ' so calling this for every message costs little.
        If Not lstrRawData.StartsWith("DATIS:", StringComparison.OrdinalIgnoreCase) Then Return

        ' Format: DATIS:<airport icao>|<airport name>|<information + timestamp + QNH + RWY>
        ' Only take QNH from own airport
        Dim lstrParts As String() = lstrRawData.Substring("DATIS:".Length).Split("|"c)
        ' Fields after the second pipe are rejoined below, so a pipe inside the information text
        ' does not cut off the QNH.
        If lstrParts.Length < 3 Then Return

        Dim lstrDatisAirport As String = lstrParts(0).Trim().ToUpperInvariant()
        Dim lstrInfo As String = String.Join("|", lstrParts.Skip(2)).ToUpperInvariant()

        ' Arrival/departure depending on flight phase
        Dim lstrFlightPhase As String = gstrCurrentFlightPhase
        ' In DESCENT or ARRIVAL the arrival airport's broadcast is used. Every other phase,
        ' including an empty one, uses the departure airport.
        Dim lstrMyAirport As String =
        If(lstrFlightPhase = "DESCENT" OrElse lstrFlightPhase = "ARRIVAL",
           gstrSimBriefArrivalICAO, gstrSimBriefDepartureICAO)

        ' A Nothing airport becomes "", which an ICAO field such as "EDDF" never equals, so the
        ' broadcast is ignored.
        If Not String.Equals(lstrDatisAirport, If(lstrMyAirport, "").Trim(), StringComparison.OrdinalIgnoreCase) Then Return

        ' Only take Q-code, ignore METAR altimeter
        Dim lstrQnh As String = "---"
        ' The information text is already upper-case, so "Q1013" matches with a case-sensitive
        ' pattern and yields "1013".
        Dim lstrQMatch As Match = Regex.Match(lstrInfo, "\bQ(\d{4})\b")

        If lstrQMatch.Success Then
            ' Q1013 -> 1013
            lstrQnh = lstrQMatch.Groups(1).Value
        Else
            ' No Q-code: take altimeter after temperature/dew point
            ' broadcast format "021240Z 21009KT 9999 SCT040 33/23 1021"
            Dim lstrAltMatch As Match = Regex.Match(lstrInfo, "\b\d{2}/\d{2}\s+(\d{4})\b")
            ' The altimeter is only taken when it directly follows a temperature/dew-point pair.
            ' "33/23 2992" becomes "29.92".
            If lstrAltMatch.Success Then
                Dim lstrAlt As String = lstrAltMatch.Groups(1).Value
                ' Only accept realistic QNH-Area
                If Val(lstrAlt) >= 2500 AndAlso Val(lstrAlt) <= 3500 Then
                    lstrQnh = lstrAlt.Insert(2, ".")   ' 3015 -> "30.15"
                End If
            End If
        End If

        If lstrQnh = "---" Then Return

        ' Only a changed value is stored and logged. An unchanged broadcast repeated many times
        ' writes nothing.
        If lstrQnh <> gstrBeyondATCQnh Then
            gstrBeyondATCQnh = lstrQnh
            WriteATCLog("[BATC DATIS QNH] " & lstrDatisAirport & " - " & lstrQnh)
        End If
    End Sub

    ' --- SID / TRANSITION / STAR ---
    Private Sub UpdateBeyondATCProcedures(lstrRawData As String)
        If String.IsNullOrWhiteSpace(lstrRawData) Then Return

        ' Upper-casing lets every pattern below be written in capitals without IgnoreCase.
        Dim lstrText As String = lstrRawData.ToUpperInvariant()

        ' SID: "... via the ABCDE1 departure"
        Dim lstrSidMatch As Match = Regex.Match(lstrText,
        "\b([A-Z]{2,5}\d[A-Z]?)\s+(?:DEPARTURE|SID)\b")
        ' A SID is a code of 2–5 letters, one digit and an optional letter, placed before
        ' DEPARTURE or SID. "via the ABCDE1A departure" gives "ABCDE1A". Only a change is stored
        ' and logged.
        If lstrSidMatch.Success Then
            Dim lstrSid As String = lstrSidMatch.Groups(1).Value
            If gstrBeyondATCSID <> lstrSid Then
                gstrBeyondATCSID = lstrSid
                WriteATCLog("[BATC SID] " & lstrSid)
            End If
        End If

        ' STAR: "vothr07a ..."
        Dim lstrStarMatch As Match = Regex.Match(lstrText,
        "\b([A-Z]{2,5}\d[A-Z]?)\s+(?:ARRIVAL|STAR)\b")
        If lstrStarMatch.Success Then
            Dim lstrStar As String = lstrStarMatch.Groups(1).Value
            If gstrBeyondATCSTAR <> lstrStar Then
                gstrBeyondATCSTAR = lstrStar
                ' The transition is cleared whenever a different STAR arrives. Because the
                ' transition parse runs afterwards, a transition named in the same message
                ' survives.
                gstrBeyondATCTransition = "---" ' reset TRANSITION when new STAR comes
                WriteATCLog("[BATC STAR] " & lstrStar)
            End If
        End If

        ' TRANSITION: "with the gorge transition", "via the gorge transition" - only once airborne
        If gbolHasBeenAirborne Then
            ' Transition names of 3–8 letters or digits follow WITH or VIA and an optional THE.
            ' "VIA THE GORGE TRANSITION" gives "GORGE". On the ground this block is skipped
            ' entirely.
            Dim lstrTransMatch As Match = Regex.Match(lstrText,
            "\b(?:WITH|VIA)\s+(?:THE\s+)?([A-Z0-9]{3,8})\s+TRANSITION\b")
            If lstrTransMatch.Success Then
                Dim lstrTrans As String = lstrTransMatch.Groups(1).Value
                If gstrBeyondATCTransition <> lstrTrans Then
                    gstrBeyondATCTransition = lstrTrans
                    WriteATCLog("[BATC TRANSITION] " & lstrTrans)
                End If
            End If
        End If

    End Sub

End Class
