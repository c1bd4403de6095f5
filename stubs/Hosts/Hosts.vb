' Stands in for the outside servers TelreVex calls, on 127.0.0.1 only: the licence check and the trial
' server (both always refuse), SimBrief's flight plan fetcher, aviationweather.gov's METAR API, the
' update XML, IVAO's whazzup feed, the GalbeRia system's HTTP XML interface and BeyondATC's WebSocket
' feed. Everything but the refusals is answered from the files of the data folder, read per request.
' Usage: mono Hosts.exe <dataFolder> [webPort=8090] [galberiaPort=8080] [beyondAtcPort=41716]
Imports System.IO
Imports System.Net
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
        ' The feed is served by the WebSocket server stand-in of stubs/TelreVexStubs (Fleck.vb).
        Dim lintFeedPort = If(args.Length > 3, CInt(args(3)), 41716)
        Dim lobjFeed As New Fleck.WebSocketServer($"ws://127.0.0.1:{lintFeedPort}", False)
        lobjFeed.Start(Sub(connection) connection.OnOpen = Sub() Feed(connection))
        Console.WriteLine($"Hosts: serving {fstrData}; BeyondATC feed on 127.0.0.1:{lintFeedPort}")
        Thread.Sleep(Timeout.Infinite)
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
    ''' Sends each line of beyondatc/messages.txt as a text message half a second apart; the
    ''' connection then stays open until the client closes it.
    ''' </summary>
    Private Sub Feed(connection As Fleck.IWebSocketConnection)
        Console.WriteLine($"BeyondATC feed: client {connection.ConnectionInfo.ClientIpAddress}")
        Dim lstrFile = DataFile("beyondatc", "messages.txt")
        Task.Run(Async Function()
                     For Each lstrLine In If(File.Exists(lstrFile), File.ReadAllLines(lstrFile), {}).Where(Function(x) x.Trim() <> "")
                         Await Task.Delay(500)
                         If connection.IsAvailable Then connection.Send(lstrLine)
                     Next
                 End Function)
    End Sub
End Module
