' Stands in for the Fleck WebSocket server library: a real WebSocket server on a TcpListener. It answers
' the RFC 6455 opening handshake itself and hands the frames on to the served
' System.Net.WebSockets.WebSocketProtocol package; messages are text.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace Fleck

    Public Interface IWebSocketConnection
        Property OnOpen As Action
        Property OnClose As Action
        Property OnMessage As Action(Of String)
        ReadOnly Property ConnectionInfo As WebSocketConnectionInfo
        ReadOnly Property IsAvailable As Boolean
        Function Send(message As String) As Task
        Sub Close()
    End Interface

    Public Class WebSocketConnectionInfo
        Public Property ClientIpAddress As String
    End Class

    Public Class WebSocketServer
        Implements IDisposable

        Private ReadOnly fobjListener As TcpListener

        ''' <summary>
        ''' location is ws://address:port; supportDualStack lets an IPv6 address take IPv4 clients too.
        ''' </summary>
        Public Sub New(location As String, supportDualStack As Boolean)
            Dim lobjUri As New Uri(location)
            ' The scheme is not read, so a wss location is served without TLS here; Fleck serves
            ' wss over TLS once given a certificate.
            fobjListener = New TcpListener(IPAddress.Parse(lobjUri.Host), lobjUri.Port)
            If supportDualStack AndAlso fobjListener.LocalEndpoint.AddressFamily = AddressFamily.InterNetworkV6 Then
                fobjListener.Server.DualMode = True
            End If
        End Sub

        ''' <summary>
        ''' config gets each new connection before its handshake, to set its handlers.
        ''' </summary>
        Public Sub Start(config As Action(Of IWebSocketConnection))
            fobjListener.Start()
            Task.Run(Async Function()
                         Do
                             Dim lobjConnection As New WebSocketConnection(Await fobjListener.AcceptTcpClientAsync())
                             config(lobjConnection)
                             Dim lobjRun = lobjConnection.RunAsync()
                         Loop
                     End Function)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            fobjListener.Stop()
        End Sub
    End Class

    Friend Class WebSocketConnection
        Implements IWebSocketConnection

        Private ReadOnly fobjClient As TcpClient
        Private fobjSocket As WebSocket
        Private fobjLastSend As Task = Task.CompletedTask

        Public Property OnOpen As Action = Sub() Return Implements IWebSocketConnection.OnOpen
        Public Property OnClose As Action = Sub() Return Implements IWebSocketConnection.OnClose
        Public Property OnMessage As Action(Of String) = Sub(message) Return Implements IWebSocketConnection.OnMessage
        Public ReadOnly Property ConnectionInfo As WebSocketConnectionInfo Implements IWebSocketConnection.ConnectionInfo

        Public ReadOnly Property IsAvailable As Boolean Implements IWebSocketConnection.IsAvailable
            Get
                Return fobjSocket IsNot Nothing AndAlso fobjSocket.State = WebSocketState.Open
            End Get
        End Property

        Friend Sub New(client As TcpClient)
            fobjClient = client
            ConnectionInfo = New WebSocketConnectionInfo With {.ClientIpAddress = DirectCast(client.Client.RemoteEndPoint, IPEndPoint).Address.ToString()}
        End Sub

        ''' <summary>
        ''' Answers the handshake, raises OnOpen, raises OnMessage for each text message until the
        ''' connection ends, then raises OnClose.
        ''' </summary>
        Friend Async Function RunAsync() As Task
            Try
                Dim lobjStream = fobjClient.GetStream()
                ' Only the RFC 6455 handshake is answered, with no subprotocol negotiated, whereas
                ' Fleck also takes subprotocols and older handshake drafts.
                Dim lstrKey = Regex.Match(ReadRequestHead(lobjStream), "^Sec-WebSocket-Key:\s*(\S+)", RegexOptions.Multiline Or RegexOptions.IgnoreCase).Groups(1).Value
                Dim lstrAccept = Convert.ToBase64String(SHA1.Create().ComputeHash(Encoding.ASCII.GetBytes(lstrKey & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")))
                Dim lbytResponse = Encoding.ASCII.GetBytes("HTTP/1.1 101 Switching Protocols" & vbCrLf & "Upgrade: websocket" & vbCrLf &
                                                           "Connection: Upgrade" & vbCrLf & "Sec-WebSocket-Accept: " & lstrAccept & vbCrLf & vbCrLf)
                Await lobjStream.WriteAsync(lbytResponse, 0, lbytResponse.Length)
                fobjSocket = WebSocketProtocol.CreateFromStream(lobjStream, True, Nothing, TimeSpan.FromSeconds(30))
            Catch
                fobjClient.Close()
                Return
            End Try

            OnOpen.Invoke()
            ' A receive error ends the connection with OnClose alone; Fleck also raises OnError,
            ' which this stub lacks.
            Try
                Dim lbytBuffer(8191) As Byte
                Dim lobjMessage As New MemoryStream()
                Do
                    Dim lobjResult = Await fobjSocket.ReceiveAsync(New ArraySegment(Of Byte)(lbytBuffer), CancellationToken.None)
                    If lobjResult.MessageType = WebSocketMessageType.Close Then
                        Await fobjSocket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None)
                        Exit Do
                    End If
                    lobjMessage.Write(lbytBuffer, 0, lobjResult.Count)
                    ' Binary messages reach OnMessage decoded as UTF-8 here, where Fleck raises
                    ' OnBinary for them.
                    If lobjResult.EndOfMessage Then
                        OnMessage.Invoke(Encoding.UTF8.GetString(lobjMessage.ToArray()))
                        lobjMessage.SetLength(0)
                    End If
                Loop
            Catch
            End Try
            fobjClient.Close()
            OnClose.Invoke()
        End Function

        ''' <summary>
        ''' Reads the request up to its blank line, byte by byte, so no frame after it is taken.
        ''' </summary>
        Private Shared Function ReadRequestHead(stream As Stream) As String
            Dim lobjHead As New StringBuilder()
            Do Until lobjHead.ToString().EndsWith(vbCrLf & vbCrLf)
                Dim lintByte = stream.ReadByte()
                If lintByte < 0 Then Throw New EndOfStreamException()
                lobjHead.Append(ChrW(lintByte))
            Loop
            Return lobjHead.ToString()
        End Function

        ''' <summary>
        ''' Sends are queued, since the socket takes one at a time.
        ''' </summary>
        Public Function Send(message As String) As Task Implements IWebSocketConnection.Send
            Dim lbytMessage = Encoding.UTF8.GetBytes(message)
            SyncLock Me
                fobjLastSend = fobjLastSend.ContinueWith(Function(previous) fobjSocket.SendAsync(New ArraySegment(Of Byte)(lbytMessage), WebSocketMessageType.Text, True, CancellationToken.None)).Unwrap()
                Return fobjLastSend
            End SyncLock
        End Function

        Public Sub Close() Implements IWebSocketConnection.Close
            If IsAvailable Then fobjSocket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None)
        End Sub
    End Class

End Namespace
