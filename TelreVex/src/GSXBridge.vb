Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Windows.Forms
Imports Fleck
Imports Microsoft.FlightSimulator.SimConnect
Imports Newtonsoft.Json

Public Class GSXBridge

    Private Shared _server As WebSocketServer
    Private Shared _clients As New List(Of IWebSocketConnection)
    ' Erstellung eines Lock-Objekts
    Private Shared LogLock As Object = New Object()

    ' --- Est. Performance & Request Tracking ---
    ' Speichert den exakten Zeitpunkt der letzten Anfrage an das Tablet.
    Private Shared fdtLastGsxRequest As DateTime = DateTime.MinValue
    ' Schutz-Variable gegen Polling-Spam (Duplicate-Guard)
    Public Shared fbolGsxRequestPending As Boolean = False
    Private Shared _gsxInitialized As Boolean = False


    ' ==========================================================================
    ' SECTION: SERVER LIFECYCLE (WEBSOCKET)
    ' Verwaltet den Start, Betrieb und das Beenden des WebSocket-Servers.
    ' ==========================================================================

    ''' <summary>
    ''' Startet den WebSocket-Server an dem definierten Port.
    ''' </summary>
    ''' <param name="lintPort">Der Netzwerkport (Standard: 9883).</param>
    Public Shared Sub StartServer(lintPort As Integer)
        _server = New WebSocketServer("ws://0.0.0.0:" & lintPort.ToString(), True)

        _server.Start(Sub(socket)
                          socket.OnOpen = Sub()
                                              SyncLock _clients
                                                  _clients.Add(socket)
                                              End SyncLock
                                              GSXBridge.WriteGSXLog("[GSX] Browser connected: " & socket.ConnectionInfo.ClientIpAddress)
                                          End Sub
                          socket.OnClose = Sub()
                                               SyncLock _clients
                                                   _clients.Remove(socket)
                                               End SyncLock
                                               GSXBridge.WriteGSXLog("[GSX] Browser separated.")
                                           End Sub
                          socket.OnMessage = Sub(message) GSXBridge.HandleIncomingMessage(message)
                      End Sub)
        WriteGSXLog("[GSX] WebSocket server is running on Port: " & lintPort)
    End Sub

    ''' <summary>
    ''' Sendet einen JSON-codierten Datensatz an das verbundene Tablet.
    ''' </summary>
    ''' <param name="type">Typ der Daten (z.B. "GSX_MENU").</param>
    ''' <param name="content">Inhalt der Daten.</param>
    Public Shared Sub SendData(type As String, content As Object)
        Try
            ' Vereinfachte Erstellung des Anonymous Objects durch Typinferenz (DataPayload)
            Dim msg = JsonConvert.SerializeObject(New With {.type = type, .payload = content, .timestamp = DateTime.Now.ToString("HH:mm:ss")})
            ' ToList() erstellt eine Kopie, sodass die Liste bei einem Verbindungsabbruch im UI-Thread sicher verändert werden kann.
            Dim lstClients As List(Of IWebSocketConnection)
            SyncLock _clients
                lstClients = _clients.ToList()
            End SyncLock
            For Each socket In lstClients
                If socket.IsAvailable Then socket.Send(msg)
            Next
        Catch ex As Exception
            ' Kein WriteGSXLog hier, um bei einem Ausfall des Tablets endlose Logs zu vermeiden.
        End Try
    End Sub


    ' ==========================================================================
    ' SECTION: COMMAND PROCESSING (INCOMING FROM TABLET)
    ' ==========================================================================

    ''' <summary>
    ''' Verarbeitet eingehende WebSocket-Nachrichten vom Tablet (z.B. Klick auf Menüpunkte).
    ''' </summary>
    Public Shared Sub HandleIncomingMessage(lstrMessage As String)

        Dim lfrmMainForm As frmMain = DirectCast(Application.OpenForms("frmMain"), frmMain)
        If lfrmMainForm Is Nothing OrElse lfrmMainForm.my_SimConnect Is Nothing Then
            WriteGSXLog("[GSX] ERROR: SimConnect instance not found!")
            Return
        End If
        WriteGSXLog("[DEBUG] Tablet Command: " & lstrMessage)

        Try
            If lstrMessage = "REQUEST_GSX" Then
                Try
                    ' Schutz gegen Polling-Spam: Wenn GSX deaktiviert ist, müssen wir eine
                    ' Antwort senden, um das "Loading..." im Tablet-Menü zu beenden.
                    If Not gbolGSXProChecked OrElse Not gbolSimConnect Then
                        SendData("GSX_MENU", "CLOSED")
                        Return
                    End If
                    ' --- NORMALER REQUEST_GSX PROZESS -------------------------------------
                    ' field-tested and optimized call without retry logic 
                    ' (using ReadWrite for read-only purposes to avoid "File locked" exceptions 
                    ' that were experienced during read-and-write access attempts)

                    Dim rawXml As String = ""
                    If Not String.IsNullOrEmpty(gstrGSXMenuPath) AndAlso IO.File.Exists(gstrGSXMenuPath) Then
                        ' Verwendung von ReadWrite, um Sharing-Verletzungen beim Zugriff zu vermeiden.
                        Using stream As New IO.FileStream(gstrGSXMenuPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                            Using reader As New IO.StreamReader(stream, System.Text.Encoding.UTF8)
                                rawXml = reader.ReadToEnd().Trim()
                            End Using
                        End Using
                    End If
                    ' Senden der XML-Daten an das Tablet oder CLOSED
                    ' falls die Datei leer ist.
                    If String.IsNullOrEmpty(rawXml) Then
                        SendData("GSX_MENU", "CLOSED")
                    Else
                        SendData("GSX_MENU", rawXml)
                    End If

                Catch ex As Exception
                    SendData("GSX_MENU", "CLOSED")
                End Try
                Return

            ElseIf lstrMessage = "OPEN_GSX" Then
                Try
                    If Not gbolGSXProChecked Then Return

                    lfrmMainForm.SetGsxLVar(frmMain.DEFINITIONS.GSX_LVAR_MENU_OPEN, 1.0)
                    WriteGSXLog("[GSX Bridge] OPEN_GSX received: LVar successfully sent to Sim.")

                Catch ex As Exception
                    WriteGSXLog("GSX Bridge] Error at OPEN_GSX: " & ex.Message)
                End Try
                Return
            End If

            ' Strukturierte Verarbeitung von Befehlen (Choice, Close, Reset)
            Dim lintChoice As Integer = 0
            Dim lboolProcessDialog As Boolean = True
            Dim lboolIsResetCommand As Boolean = False

            If lstrMessage = "GSX_CLOSE" Then
                lintChoice = -1
            ElseIf lstrMessage = "GSX_RESET" Then
                lintChoice = -2 ' Der spezielle Reset-Wert
                lboolIsResetCommand = True ' Markiere den Befehl als Reset
            ElseIf lstrMessage = "GSX_WAKEUP" Then
                ' --- STEP 1: GSX_WakeUP Hotkey (CTRL+SHIFT+F12) ---
                Try
                    Dim larrProcesses() As Process = Process.GetProcesses()
                    ' Find Flight Sim by Title Startswith (allows language independent detection)
                    Dim flightSimProcess As Process = larrProcesses.FirstOrDefault(Function(p) p.MainWindowTitle.StartsWith("Microsoft Flight Simulator"))
                    If flightSimProcess IsNot Nothing Then
                        AppActivate(flightSimProcess.Id)
                        Thread.Sleep(200)
                        SendKeys.SendWait("^+{F12}")
                        WriteGSXLog($"[GSX Bridge] WakeUp successfully sent to '{flightSimProcess.MainWindowTitle}'.")
                    Else
                        WriteGSXLog("[GSX Bridge] Error: No running Flight Simulator could be found!")
                    End If

                Catch ex As Exception
                    WriteGSXLog("[GSX Bridge] Error sending hotkey: " & ex.Message)
                End Try
                lboolProcessDialog = False

            ElseIf lstrMessage.StartsWith("GSX_SELECT:") Then
                Try
                    Dim lstrParts = lstrMessage.Split(":"c)
                    Dim lintMenuEntryNumber As Integer = Integer.Parse(lstrParts(1))
                    lintChoice = lintMenuEntryNumber - 1 ' GSX Menus are zero based
                Catch
                    lboolProcessDialog = False
                End Try
            Else
                lboolProcessDialog = False
            End If

            If lboolProcessDialog Then
                If gbolGSXProChecked AndAlso gbolSimConnect Then
                    ' Wenn es der Reset-Befehl ist, wird der Wert -2 an den LVar gesendet
                    If lboolIsResetCommand Then
                        ' IMMER aufrufen, auch wenn das Menü wahrscheinlich schon "CLOSED" ist
                        ' (Dieser Aufruf sorgt für Sicherheit und Konsistenz)
                        lfrmMainForm.SetGsxLVar(frmMain.DEFINITIONS.GSX_LVAR_MENU_CHOICE, -2.0)
                        lfrmMainForm.SetGsxLVar(frmMain.DEFINITIONS.GSX_LVAR_MENU_OPEN, 0.0)
                        WriteGSXLog("[GSX bridge] L-Var Reset (-2) successfully executed.")

                    ElseIf lstrMessage = "GSX_CLOSE" Then
                        ' SetGsxLVar (Wert -1)
                        lfrmMainForm.SetGsxLVar(frmMain.DEFINITIONS.GSX_LVAR_MENU_CHOICE, -1.0)
                        ' Explizit Menü-Status auf geschlossen setzen (Safeguard)
                        lfrmMainForm.SetGsxLVar(frmMain.DEFINITIONS.GSX_LVAR_MENU_OPEN, 0.0)
                        WriteGSXLog("[GSX bridge] L-Var Close (-1) successfully executed.")
                    Else
                        ' --- NORMALE KLICKS (GSX_SELECT) -------------------------------
                        ' Auswahl (Click) sofort senden, ohne Delay
                        Try
                            ' Click sofort senden
                            lfrmMainForm.SetGsxLVar(frmMain.DEFINITIONS.GSX_LVAR_MENU_CHOICE, lintChoice)
                            WriteGSXLog($"[GSX bridge] Choice ({lintChoice}) successfully sent.")
                            ' --- Auto-Reset-Check starten (Asynchron, 250ms Verzögerung) ---
                            Task.Run(Async Function()
                                         ' Verzögerung (250 ms), um sicherzustellen, dass der Sim den Klick
                                         ' verarbeitet hat. Das Update-Intervall ist 200ms.
                                         Await Task.Delay(250)

                                         ' Aufruf der Status-Reset-Funktion im UI-Thread
                                         lfrmMainForm.Invoke(Sub()
                                                                 ' Safeguard: Erzwingt CLOSED-Status, falls der Klick ignoriert wurde.
                                                                 ' SetGsxLVar (Wert -1)
                                                                 lfrmMainForm.SetGsxLVar(frmMain.DEFINITIONS.GSX_LVAR_MENU_CHOICE, -1.0)
                                                                 lfrmMainForm.my_SimConnect.TransmitClientEvent(0, frmMain.EVENT_ID.EXTERNAL_SYSTEM_TOGGLE, 2, frmMain.EVENT_ID.EXTERNAL_SYSTEM_TOGGLE, SIMCONNECT_EVENT_FLAG.DEFAULT)
                                                             End Sub)
                                     End Function)
                        Catch ex As Exception
                            WriteGSXLog("[GSX Bridge] Error processing tile click: " & ex.Message)
                        End Try
                    End If
                Else
                    WriteGSXLog("[GSX Bridge] Action ignored: GSX disabled or no connection to the sim.")
                End If
            End If

        Catch ex As Exception
            WriteGSXLog("[GSX] Error in HandleIncomingMessage: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Beendet den Server sauber und gibt Ressourcen frei.
    ''' </summary>
    Public Shared Sub StopServer()
        Try
            SyncLock _clients
                For Each socket In _clients.ToList()
                    socket.Close()
                Next
                _clients.Clear()
            End SyncLock
            If _server IsNot Nothing Then
                _server.Dispose()
                _server = Nothing
            End If
            Console.WriteLine("[UI] WebSocket server was shut down cleanly.")
        Catch ex As Exception
            Console.WriteLine("[ERROR] Error stopping the server: " & ex.Message)
        End Try
    End Sub

    ' Sendet das Reset-Signal separat
    Public Sub ResetGSXMenu()
        Try
            ' Der spezielle Reset-Wert -2 als vorzeichenloser Wert
            Dim luintResetValue As UInteger = 4294967294UI
            My.Forms.frmMain.my_SimConnect.TransmitClientEvent(SimConnect.SIMCONNECT_OBJECT_ID_USER, frmMain.EVENT_ID.GSX_CHOICE_SET, luintResetValue, frmMain.GROUP_ID.PRIORITY_STANDARD, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
            WriteGSXLog("[GSX] Reset signal (-2) sent.")
        Catch ex As Exception
            WriteGSXLog("[GSX] Reset error: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Schreibt einen Log-Eintrag für GSX inklusive Zeitstempel asynchron in die Logdatei.
    ''' Diese asynchrone Version entlastet den UI-Thread.
    ''' </summary>
    ''' <param name="lstrMessage">Der Text, der ins Log geschrieben werden soll.</param>
    Public Shared Sub WriteGSXLog(lstrMessage As String)

        Dim lstrEntry = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} - {lstrMessage}"

        Task.Run(Sub()
                     Try
                         ' 1. --- SCHRITT A: Synchronen I/O-Vorgang sperren und ausführen ---
                         ' Der Lock verhindert, dass mehrere Threads gleichzeitig die Datei
                         ' öffnen, um zu schreiben (was zu Fehlern führen würde).
                         SyncLock LogLock

                             ' FileShare.ReadWrite erlaubt dem UI-Thread (ConfigForm) das Öffnen zum Lesen
                             ' (Tail), während der Background-Thread schreibt.
                             Using lFs = New IO.FileStream(gstrLogFilePath, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite)
                                 Using lSw = New IO.StreamWriter(lFs)
                                     ' Synchrones Schreiben in Background-Thread ist hier zulässig,
                                     ' da es bereits im Task.Run-Block ausgelagert ist.
                                     lSw.WriteLine(lstrEntry)
                                 End Using
                             End Using
                         End SyncLock
                         ' 2. --- SCHRITT B: UI-Update im UI-Thread planen ---
                         ' Holen Sie sich die Instanz der Log-Box im Haupt-UI-Thread
                         Dim lForm = DirectCast(Application.OpenForms("frmMain"), frmMain)

                         ' Sicherstellen, dass das Formular geöffnet und das TextBox-Handle initialisiert ist
                         If lForm IsNot Nothing AndAlso lForm.txtLogEntrys.IsHandleCreated Then

                             ' BeginInvoke entkoppelt den Background-Thread sofort vom UI-Update.
                             lForm.txtLogEntrys.BeginInvoke(Sub()
                                                                Try
                                                                    ' 1. 50 KB Kappungsgrenze überprüfen und kürzen (behält Roll-Verhalten)
                                                                    ' Kappungsgrenze: 50 KB (50.000 Zeichen), Puffer: 40 KB (40.000 Zeichen)
                                                                    Const const_max_length As Integer = 50000
                                                                    Const const_buffer_size As Integer = 40000

                                                                    If lForm.txtLogEntrys.TextLength > const_max_length Then
                                                                        Dim lstrCurrentText As String = lForm.txtLogEntrys.Text

                                                                        ' Zielposition ist 40 KB vom Ende nach oben
                                                                        Dim lintTargetPosition As Integer = Math.Max(0, lstrCurrentText.Length - const_buffer_size)

                                                                        ' Finde die erste NewLine (Zeilenumbruch) nach der Ziel-Position
                                                                        Dim iNewLinePos As Integer = lstrCurrentText.IndexOf(Environment.NewLine, lintTargetPosition)

                                                                        ' Wenn ein Zeilenumbruch gefunden wurde, schneiden wir alles ab diesem Punkt
                                                                        ' Wenn keiner gefunden wird, schneiden wir an der Ziel-Position
                                                                        If iNewLinePos >= 0 Then
                                                                            lintTargetPosition = iNewLinePos + Environment.NewLine.Length
                                                                        End If

                                                                        ' Kürzen des Textes
                                                                        lForm.txtLogEntrys.Text = lstrCurrentText.Substring(lintTargetPosition)
                                                                    End If

                                                                    ' 2. Den neuen Log-Eintrag anhängen und scrollen
                                                                    lForm.txtLogEntrys.AppendText(lstrEntry & Environment.NewLine)

                                                                    ' Automatisches Scrollen nach unten und Cursor ans Ende
                                                                    lForm.txtLogEntrys.SelectionStart = lForm.txtLogEntrys.TextLength
                                                                    lForm.txtLogEntrys.ScrollToCaret()

                                                                Catch
                                                                    ' Silent Fail beim UI-Update, um Absturz zu vermeiden
                                                                End Try
                                                            End Sub)
                         End If

                     Catch
                         ' Silent fail verhindert, dass Dienste wie SimConnect beim Loggen abstürzen
                     End Try
                 End Sub)
    End Sub

    ' --- Flags für State Machine ---
    Private Shared fbolMobiFlightBestellt As Boolean = False


End Class
