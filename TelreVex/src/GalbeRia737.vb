' Starts one of three simulator executables selected by a version string, first finding it by
' scanning the top two directory levels of C: and D:, and optionally opening and closing a serial
' port beforehand. StartSequence drives the flow: it maps the version to a file and process name,
' returns early if that process already runs, calls FindGalbeRiaByDiskScan, then PrepareMCP, then
' Process.Start. Every failure in that path is caught and written through WriteLog, so callers
' never see an exception. Other helpers read a COM port's latency timer from the registry, and
' GalbeRiaCallback satisfies ISDKCallback with empty handlers.
Imports System
Imports System.Diagnostics
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports Microsoft.Win32

Public Class GalbeRia737

    ''' <summary>
    ''' Shared port object used by PrepareMCP_V1; PrepareMCP and PrepareMCP_V2 each create and
    ''' dispose their own local port instead.
    ''' </summary>
    Public WithEvents mcpPort As New SerialPort
    ''' <summary>
    ''' Fallback port name that PrepareMCP_V1 uses when it is passed Nothing or an empty string.
    ''' </summary>
    Private Const MCP_PORT_NAME As String = "COM3"

    Public Sub StartSequence(lstrGalbeRiaVersion As String, lstrComPort As String)
        Try
            Dim lstrPath As String = ""
            Dim lstrFileName As String = ""
            Dim lstrProcessName As String = ""
            Dim lProc As Process

            ' Trim lets padded input match, but the comparison stays case-sensitive; any other
            ' value throws, and the Catch below logs it, so nothing is launched.
            Select Case lstrGalbeRiaVersion.Trim()
                Case "GalbeRia737NG"
                    lstrFileName = "GalbeRiaB738.exe"
                    lstrProcessName = "GalbeRiaB738"
                Case "GalbeRia737MAX"
                    lstrFileName = "GalbeRiaB38M.exe"
                    lstrProcessName = "GalbeRiaB38M"
                Case "GalbeRiaA320"
                    lstrFileName = "GalbeRiaA322-System.exe"
                    lstrProcessName = "GalbeRiaA322-System"
                Case Else
                    Throw New ArgumentException("Unknown GalbeRia version: " & lstrGalbeRiaVersion)
            End Select

            ' GetProcessesByName expects the name without ".exe"; returning here also skips the
            ' disk scan and the port preparation, so a running instance keeps its port untouched.
            If Process.GetProcessesByName(lstrProcessName).Length > 0 Then
                WriteLog("[GALBERIA] " & lstrProcessName & " is already running.")
                Exit Sub
            End If


            ' Suche über Laufwerke
            lstrPath = FindGalbeRiaByDiskScan(lstrFileName)

            ' FindGalbeRiaByDiskScan returns String.Empty on a miss, which becomes this exception
            ' and then a log entry.
            If String.IsNullOrWhiteSpace(lstrPath) Then
                Throw New FileNotFoundException(lstrFileName & " could not be found!")
            End If

            ' MCP vorbereiten
            If Not String.IsNullOrWhiteSpace(lstrComPort) Then
                PrepareMCP(lstrComPort)
            End If

            ' WorkingDirectory is the executable's own folder, so relative paths inside the
            ' launched program resolve there rather than in this program's folder.
            lProc = Process.Start(New ProcessStartInfo() With {
                .FileName = lstrPath,
                .WorkingDirectory = Path.GetDirectoryName(lstrPath),
                .UseShellExecute = True
            })

            ' With UseShellExecute, Process.Start can return Nothing when no new process is
            ' started.
            If lProc Is Nothing Then
                Throw New InvalidOperationException("Failed to start " & lstrFileName)
            End If

            WriteLog("[GALBERIA] " & lstrFileName & " successfully started. PID=" & lProc.Id)

        Catch ex As Exception
            ' ex.ToString() records the stack trace as well, unlike the Message-only logs in the
            ' port helpers.
            WriteLog("[GALBERIA START ERROR] " & ex.ToString())
        End Try
    End Sub


    ''' <summary>
    ''' Opens the port at 38400 baud, 8 data bits, no parity, one stop bit, with DTR and RTS raised,
    ''' holds it for 2 s, closes it, then waits another second; it only logs and never throws.
    ''' </summary>
    Private Sub PrepareMCP(lstrComPort As String)
        If String.IsNullOrWhiteSpace(lstrComPort) Then
            WriteLog("[CPFLIGHT MCP] No COM port configured - preparation skipped.")
            Return
        End If

        Try
            WriteLog("[CPFLIGHT MCP] Starting hardware initialization: " & lstrComPort)

            Thread.Sleep(500)

            ' Using disposes the port even if Open or a later step throws.
            Using lPort As SerialPort = New SerialPort(lstrComPort, 38400, Parity.None, 8, StopBits.One)
                lPort.Handshake = Handshake.None
                lPort.DtrEnable = True
                lPort.RtsEnable = True
                lPort.ReadTimeout = 500
                lPort.WriteTimeout = 500

                lPort.Open()
                WriteLog("[CPFLIGHT MCP] COM port opened: " & lstrComPort)
                WriteLog("[CPFLIGHT MCP] Baudrate=38400, DTR=True, RTS=True")

                Thread.Sleep(2000)
                lPort.Close()
                WriteLog("[CPFLIGHT MCP] COM port closed.")
            End Using

            Thread.Sleep(1000)

            WriteLog("[CPFLIGHT MCP] Hardware initialization completed successfully.")

        Catch ex As UnauthorizedAccessException
            ' Open raises UnauthorizedAccessException when another process already holds the port.
            WriteLog("[CPFLIGHT MCP] COM port already in use: " & lstrComPort)
        Catch ex As Exception
            WriteLog("[CPFLIGHT MCP] Preparation failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the port with SerialPort defaults and DTR and RTS kept low, holds it 300 ms, releases
    ''' it, then pauses 1 s; it only logs and never throws.
    ''' </summary>
    Private Sub PrepareMCP_V2(lstrComPort As String)

        If String.IsNullOrWhiteSpace(lstrComPort) Then
            WriteLog("[CPFLIGHT MCP] No COM port configured - preparation skipped.")
            Return
        End If

        Try
            Using lPort As SerialPort = New SerialPort(lstrComPort)
                lPort.DtrEnable = False
                lPort.RtsEnable = False
                lPort.Open()
                System.Threading.Thread.Sleep(300)
                lPort.Close()
            End Using
            System.Threading.Thread.Sleep(1000)
            WriteLog("[CPFLIGHT MCP] COM port " & lstrComPort & " prepared and released without DTR/RTS activation.")
        Catch ex As UnauthorizedAccessException
            WriteLog("[CPFLIGHT MCP] COM port already in use: " & lstrComPort)
        Catch ex As Exception
            WriteLog("[CPFLIGHT MCP] Preparation failed: " & ex.Message)
        End Try
    End Sub

	''' <summary>
	''' Reuses the mcpPort field, falling back to MCP_PORT_NAME for an empty name; DTR and RTS are
	''' lowered only after Open, and both buffers are discarded before the 300 ms hold and close.
	''' </summary>
	Private Sub PrepareMCP_V1(lstrComPort As String)
		Try
			If mcpPort Is Nothing Then mcpPort = New System.IO.Ports.SerialPort()

			If Not String.IsNullOrEmpty(lstrComPort) Then
				mcpPort.PortName = lstrComPort
			Else
				mcpPort.PortName = MCP_PORT_NAME
			End If

			mcpPort.Open()

			mcpPort.DtrEnable = False
			mcpPort.RtsEnable = False

			mcpPort.DiscardInBuffer()
			mcpPort.DiscardOutBuffer()
			System.Threading.Thread.Sleep(300)

			mcpPort.Close()

			System.Threading.Thread.Sleep(1000)

			WriteLog("MCP " & mcpPort.PortName & " successfully prepared and released.")

		Catch ex As UnauthorizedAccessException
			WriteLog("MCP Error: The port is already being used by another program.!")
		Catch ex As Exception
			WriteLog("MCP Preparation Failed: " & ex.Message)
		End Try
	End Sub

    ''' <summary>
    ''' Walks the driver's registry enumeration key two levels deep, device keys and then their
    ''' instance keys, reading each instance's "Device Parameters" subkey; the first instance whose
    ''' PortName matches logs its LatencyTimer and returns. The method only reads values and changes
    ''' nothing.
    ''' </summary>
    Public Sub CheckFtdiLatency(lstrPortName As String)
        If String.IsNullOrWhiteSpace(lstrPortName) Then
            WriteLog("[FTDI] No COM port configured.")
            Return
        End If

        Try
            Const basePath As String = "SYSTEM\CurrentControlSet\Enum\FTDIBUS"
            Using baseKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(basePath)
                If baseKey Is Nothing Then
                    WriteLog("[FTDI] Driver not found in registry.")
                    Return
                End If

                For Each deviceKey In baseKey.GetSubKeyNames()
                    Using deviceSubKey = baseKey.OpenSubKey(deviceKey)
                        ' Keys or values that are missing are skipped, so one odd entry does not
                        ' stop the search.
                        If deviceSubKey Is Nothing Then Continue For

                        For Each instanceName In deviceSubKey.GetSubKeyNames()
                            Using instanceKey = deviceSubKey.OpenSubKey(instanceName & "\Device Parameters")
                                If instanceKey Is Nothing Then Continue For

                                Dim portName = instanceKey.GetValue("PortName")
                                If portName Is Nothing Then Continue For

                                ' Case-insensitive, so "com5" matches a stored "COM5".
                                If portName.ToString().Equals(lstrPortName, StringComparison.OrdinalIgnoreCase) Then
                                    Dim latency = instanceKey.GetValue("LatencyTimer")
                                    If latency IsNot Nothing Then
                                        ' Convert.ToInt32 turns the boxed registry value into an
                                        ' Integer for the log text.
                                        Dim latencyValue As Integer = Convert.ToInt32(latency)
                                        WriteLog("[FTDI] " & lstrPortName & " latency: " & latencyValue & " ms (no changes applied).")
                                    Else
                                        WriteLog("[FTDI] LatencyTimer not found for " & lstrPortName)
                                    End If
                                    Return
                                End If
                            End Using
                        Next
                    End Using
                Next

                ' Reached only when no instance matched the port name.
                WriteLog("[FTDI] COM port not found: " & lstrPortName)
            End Using
        Catch ex As Exception
            WriteLog("[FTDI] Error reading latency: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same registry walk, but it compares port names case-sensitively, does not stop at the first
    ''' match, and shows a modal warning when the latency is above 2 ms: a value of 16 triggers the
    ''' dialog, while 2 or less only logs.
    ''' </summary>
    Public Sub CheckFtdiLatency_V1(lstrPortName As String)
        Try
            Const basePath As String = "SYSTEM\CurrentControlSet\Enum\FTDIBUS"
            Using baseKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(basePath)

            If baseKey Is Nothing Then
                WriteLog("FTDI-Treiber nicht in der Registry gefunden.")
                Return
            End If

            For Each deviceKey In baseKey.GetSubKeyNames()
                Using deviceSubKey = baseKey.OpenSubKey(deviceKey)
                For Each instanceName In deviceSubKey.GetSubKeyNames()
                    Using instanceKey = deviceSubKey.OpenSubKey(instanceName & "\Device Parameters")
                    If instanceKey IsNot Nothing Then
                        Dim portName = instanceKey.GetValue("PortName")
                        If portName IsNot Nothing AndAlso portName.ToString() = lstrPortName Then
                            Dim latency = instanceKey.GetValue("LatencyTimer")
                            If latency IsNot Nothing Then
                                Dim latencyValue As Integer = Convert.ToInt32(latency)
                                WriteLog("Aktuelle Latency für " & lstrPortName & ": " & latencyValue & "ms")

                                If latencyValue > 2 Then
                                    MessageBox.Show("Warning: The latency for " & lstrPortName & " is set to " &
                            latencyValue & "ms." & vbCrLf &
                            "This causes MCP EL to freeze! Please set it to 1ms in Device Manager.", "MCP Performance Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                End If

                            End If
                        End If
                    End If
                    End Using
                Next
                End Using
            Next
            End Using
        Catch ex As Exception
            WriteLog("Fehler beim Prüfen der Registry-Latency: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Checks each immediate subfolder of a drive root and each of their subfolders, but not the
    ''' root itself or anything deeper; C: is searched before D:, and the first hit in
    ''' GetDirectories order wins. For example, D:\Sims\B738\GalbeRiaB738.exe is found, but
    ''' D:\a\b\c\GalbeRiaB738.exe is not.
    ''' </summary>
    Public Function FindGalbeRiaByDiskScan(lstrTargetFile As String) As String
        Dim lstrDrives() As String = {"C:\", "D:\"}

        For Each lstrDrive In lstrDrives
            Try
                ' A drive letter that does not exist is skipped rather than treated as an error.
                If Not Directory.Exists(lstrDrive) Then Continue For

                ' Alle Verzeichnisse bis zu einer gewissen Tiefe durchsuchen
                For Each dir As String In Directory.GetDirectories(lstrDrive)
                    Dim fullPath = Path.Combine(dir, lstrTargetFile)
                    If File.Exists(fullPath) Then
                        Return fullPath
                    End If

                    ' Optional: Rekursiv 2. Ebene durchsuchen
                    Try
                        ' An inner failure, such as access denied, skips only this folder's
                        ' subfolders; an outer failure skips the rest of the drive.
                        For Each subDir In Directory.GetDirectories(dir)
                            Dim subPath = Path.Combine(subDir, lstrTargetFile)
                            If File.Exists(subPath) Then
                                Return subPath
                            End If
                        Next
                    Catch
                        ' Zugriff verweigert oder andere Fehler abfangen
                    End Try
                Next
            Catch
                ' Fehler beim Laufwerk überspringen
            End Try
        Next

        Return String.Empty
    End Function

End Class


''' <summary>
''' Satisfies ISDKCallback with handlers that ignore everything they receive.
''' </summary>
Public Class GalbeRiaCallback : Implements ISDKCallback


    Public Sub UpdateDataRefValue(updates As Dictionary(Of Integer, Object)) Implements ISDKCallback.UpdateDataRefValue

        ' Do nothing for now
    End Sub

    Public Sub pushAllFailures(failures As Failure()) Implements ISDKCallback.pushAllFailures

    End Sub
End Class


''' <summary>
''' Has no members; it exists only as the element type for pushAllFailures.
''' </summary>
Public Class Failure
End Class
