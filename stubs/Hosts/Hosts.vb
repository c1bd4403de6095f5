' Stands in for the outside servers TelreVex calls, on 127.0.0.1 only: the licence check and the trial
' server (both always refuse), SimBrief's flight plan fetcher, aviationweather.gov's METAR API, the
' update XML, IVAO's whazzup feed, the GalbeRia system's HTTP XML interface and BeyondATC's WebSocket
' feed. Everything but the refusals is answered from the files of the data folder, read per request.
' Usage: mono Hosts.exe <dataFolder> [webPort=8090] [galberiaPort=8080] [beyondAtcPort=41716]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web

Module Program
    Private fstrData As String

    Sub Main(args As String())
        fstrData = Path.GetFullPath(args(0))
        Listen(If(args.Length > 1, CInt(args(1)), 8090), AddressOf AnswerWeb)
        Listen(If(args.Length > 2, CInt(args(2)), 8080), AddressOf AnswerGalbeRia)
        Dim lobjFeed As New TcpListener(IPAddress.Loopback, If(args.Length > 3, CInt(args(3)), 41716))
        lobjFeed.Start()
        Console.WriteLine($"Hosts: serving {fstrData}; BeyondATC feed on {lobjFeed.LocalEndpoint}")
        Do
            Dim lobjClient = lobjFeed.AcceptTcpClient()
            Task.Run(Function() FeedAsync(lobjClient))
        Loop
    End Sub

    Private Sub Listen(lintPort As Integer, answer As Func(Of HttpListenerRequest, (Status As Integer, Type As String, Body As String)))
        Dim lobjListener As New HttpListener()
        lobjListener.Prefixes.Add($"http://127.0.0.1:{lintPort}/")
        lobjListener.Start()
        Console.WriteLine($"Hosts: http://127.0.0.1:{lintPort}/")
        Task.Run(Sub()
                     Do
                         Dim lobjContext = lobjListener.GetContext()
                         Try
                             Dim lobjAnswer = answer(lobjContext.Request)
                             Dim lbytBody = Encoding.UTF8.GetBytes(lobjAnswer.Body)
                             Console.WriteLine($"{lobjContext.Request.HttpMethod} {lobjContext.Request.Url} -> {lobjAnswer.Status}")
                             lobjContext.Response.StatusCode = lobjAnswer.Status
                             lobjContext.Response.ContentType = lobjAnswer.Type & "; charset=utf-8"
                             lobjContext.Response.ContentLength64 = lbytBody.Length
                             lobjContext.Response.OutputStream.Write(lbytBody, 0, lbytBody.Length)
                             lobjContext.Response.Close()
                         Catch ex As Exception
                             Console.WriteLine("Hosts: " & ex.Message)
                         End Try
                     Loop
                 End Sub)
    End Sub

    Private Function AnswerWeb(request As HttpListenerRequest) As (Integer, String, String)
        Dim lobjQuery = request.QueryString
        Select Case request.Url.AbsolutePath
            Case "/api/license_check.php"
                ' No licence is registered here, whatever the request sends.
                Return (200, "application/json", "{""status"":""not_found""}")
            Case "/api/trial.php", "/api/trial_120h_test.php"
                ' Every action (status, start, heartbeat, stop) is understood and no trial is allowed.
                Dim lstrHardwareId = Regex.Match(New StreamReader(request.InputStream).ReadToEnd(), """hardwareId""\s*:\s*""([^""]*)""").Groups(1).Value
                Return (200, "application/json", $"{{""success"":true,""allowed"":false,""remainingSeconds"":0,""sessionId"":"""",""message"":""No trial is available for hardware ID {lstrHardwareId}.""}}")
            Case "/api/xml.fetcher.php"
                Dim lstrPlan = DataFile("simbrief", lobjQuery("userid") & ".xml")
                If File.Exists(lstrPlan) Then Return (200, "application/xml", File.ReadAllText(lstrPlan))
                Return (400, "application/xml", "<?xml version=""1.0""?><OFP><fetch><status>Error: Unknown UserID</status></fetch></OFP>")
            Case "/api/data/metar"
                ' One object per station that has a file; stations without one are left out.
                Dim lstrObservations = From lstrId In If(lobjQuery("ids"), "").ToUpperInvariant().Split(","c)
                                       Let lstrFile = DataFile("metar", lstrId.Trim() & ".txt")
                                       Where File.Exists(lstrFile)
                                       Select $"{{""icaoId"":""{lstrId.Trim()}"",""rawOb"":{HttpUtility.JavaScriptStringEncode(File.ReadAllText(lstrFile).Trim(), True)}}}"
                Return (200, "application/json", "[" & String.Join(",", lstrObservations) & "]")
            Case "/updater/update.xml"
                Return FileAnswer(DataFile("updater", "update.xml"), "application/xml")
            Case "/v2/tracker/whazzup"
                Return FileAnswer(DataFile("ivao", "whazzup.json"), "application/json")
        End Select
        Return (404, "text/plain", "Not found")
    End Function

    ''' <summary>
    ''' /xml?query=aircraft and /xml?query=fms answer galberia/aircraft.xml and galberia/fms.xml.
    ''' </summary>
    Private Function AnswerGalbeRia(request As HttpListenerRequest) As (Integer, String, String)
        If request.Url.AbsolutePath <> "/xml" Then Return (404, "text/plain", "Not found")
        Return FileAnswer(DataFile("galberia", request.QueryString("query") & ".xml"), "application/xml")
    End Function

    Private Function DataFile(lstrFolder As String, lstrName As String) As String
        Return Path.Combine(fstrData, lstrFolder, Path.GetFileName(lstrName))
    End Function

    Private Function FileAnswer(lstrFile As String, lstrType As String) As (Integer, String, String)
        If Not File.Exists(lstrFile) Then Return (404, "text/plain", "Not found")
        Return (200, lstrType, File.ReadAllText(lstrFile))
    End Function

    ''' <summary>
    ''' Answers the WebSocket opening handshake, sends each line of beyondatc/messages.txt as a text
    ''' message half a second apart, then reads until the client closes.
    ''' </summary>
    Private Async Function FeedAsync(client As TcpClient) As Task
        Try
            Using client
                Dim lobjStream = client.GetStream()
                Dim lobjHeader As New StringBuilder()
                Do Until lobjHeader.ToString().EndsWith(vbCrLf & vbCrLf)
                    Dim lintByte = lobjStream.ReadByte()
                    If lintByte < 0 Then Return
                    lobjHeader.Append(ChrW(lintByte))
                Loop
                Dim lstrKey = Regex.Match(lobjHeader.ToString(), "Sec-WebSocket-Key:\s*(\S+)", RegexOptions.IgnoreCase).Groups(1).Value
                Dim lstrAccept = Convert.ToBase64String(SHA1.Create().ComputeHash(Encoding.ASCII.GetBytes(lstrKey & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")))
                Dim lbytReply = Encoding.ASCII.GetBytes($"HTTP/1.1 101 Switching Protocols{vbCrLf}Upgrade: websocket{vbCrLf}Connection: Upgrade{vbCrLf}Sec-WebSocket-Accept: {lstrAccept}{vbCrLf}{vbCrLf}")
                Await lobjStream.WriteAsync(lbytReply, 0, lbytReply.Length)
                Console.WriteLine($"BeyondATC feed: client {client.Client.RemoteEndPoint}")

                Using lobjSocket = WebSocketProtocol.CreateFromStream(lobjStream, True, Nothing, TimeSpan.FromSeconds(30))
                    Dim lstrFile = DataFile("beyondatc", "messages.txt")
                    For Each lstrLine In If(File.Exists(lstrFile), File.ReadAllLines(lstrFile), {}).Where(Function(x) x.Trim() <> "")
                        Await Task.Delay(500)
                        Await lobjSocket.SendAsync(New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(lstrLine)), WebSocketMessageType.Text, True, CancellationToken.None)
                    Next
                    Dim lbytBuffer(4095) As Byte
                    Do While lobjSocket.State = WebSocketState.Open
                        If (Await lobjSocket.ReceiveAsync(New ArraySegment(Of Byte)(lbytBuffer), CancellationToken.None)).MessageType = WebSocketMessageType.Close Then
                            Await lobjSocket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None)
                        End If
                    Loop
                End Using
            End Using
        Catch ex As Exception
            Console.WriteLine("BeyondATC feed: " & ex.Message)
        End Try
    End Function
End Module
