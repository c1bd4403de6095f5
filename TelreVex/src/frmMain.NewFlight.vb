' Runs the form's new-flight reset and the startup and readiness checks for the GalbeRia737 side.
' The new-flight click waits for cabin generation, loads the flight plan and resets myWebServer
' and myCabinManager, keeping the button disabled until the reset finishes. GalbeRia startup runs
' StartSequence off the UI thread, then polls for its process every 500 ms for up to 120 tries.
' RunWcfTest goes through process detection, WaitForGalveVioAsync's local port probe and
' wcfClient.Connect, in that order, before StartEfisMonitoring. EfisTimer_Tick polls the range and
' stores each change in gintEfisRange, with fbolEfisReading preventing overlapping reads.
#Disable Warning IDE1006 ' Naming Styles
Imports System.Net.Http
Imports System.Net.Sockets

Partial Public Class frmMain
    Inherits Form

    Private Async Sub cmdNewFlight_Click(sender As Object, e As EventArgs) Handles cmdNewFlight.Click

        ' Returns at once while the button is disabled, so a click that arrives while a reset is
        ' in progress does nothing.
        If Not cmdNewFlight.Enabled Then Exit Sub
        If MessageBox.Show(Me, "Do you want to start a new flight?" & vbCrLf & vbCrLf & "The current flight data, cabin announcements, checklists and map will be reset.", "TelreVex - New Flight", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> vbYes Then Exit Sub

        ' The button stays disabled from here on. Only the Finally block turns it back on, and
        ' only when the reset did not complete.
        cmdNewFlight.Enabled = False

        Dim blnSuccess = False
        Try
            WriteLog("[NEW FLIGHT] Loading new SimBrief flight plan...")

            ' Lets any cabin generation task that is still running finish before the flight plan
            ' load begins.
            If fobjCabinGenerationTask IsNot Nothing Then Await fobjCabinGenerationTask

            If Not Await Get_SimBrief_FlightPlan() Then
                MessageBox.Show(Me, "Unable to load the new SimBrief flight plan.", "TelreVex - New Flight", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                ' Exit Sub still runs the Finally block, and blnSuccess is still False there, so
                ' the button is re-enabled for another try.
                Exit Sub
            End If

            WriteLog("[NEW FLIGHT] SimBrief flight plan loaded.")

            If fobjCabinGenerationTask IsNot Nothing Then
                ' A False result from the task becomes an exception, so the Catch block logs it,
                ' shows it and leaves the button enabled.
                If Not Await fobjCabinGenerationTask Then
                    Throw New Exception("Cabin announcement generation failed.")
                End If
            End If

            WriteLog("[NEW FLIGHT] Cabin announcements ready.")

            ' Clears the arrival-map flag and its retry counter so the next flight starts its
            ' arrival map attempts from zero.
            fbolArrivalMapLoaded = False
            fintArrivalRetryCount = 0

            myWebServer.ResetFlight()

            WriteLog("[NEW FLIGHT] Flight reset completed.")

            ' Set before ResetForNewFlight, so the Finally block keeps the button disabled even if
            ' that last call throws.
            blnSuccess = True
            myCabinManager.ResetForNewFlight()
        Catch ex As Exception
            WriteLog("[NEW FLIGHT] ERROR: " & ex.Message)
            MessageBox.Show(Me, ex.Message, "TelreVex - New Flight", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            If Not blnSuccess Then cmdNewFlight.Enabled = True
        End Try

    End Sub

    Private Async Function StartGalbeRiaAndBatcAsync() As Task
        If fbolGalbeRiaStart AndAlso gstrAircraftProvider.Equals("GalbeRia", StringComparison.OrdinalIgnoreCase) Then
            Try
                myGalbeRiaInstance = New GalbeRia737()
                ' StartSequence runs on a worker thread so the UI thread stays responsive while it
                ' works.
                Await Task.Run(Sub() myGalbeRiaInstance.StartSequence(fstrGalbeRiaVersion, fstrMCPComPort))

                ' The start is skipped when a process with that name is already running.
                If fbolBATCStart AndAlso Process.GetProcessesByName("BeyondATC").Length = 0 Then
                    Dim strProcessName = GetGalbeRiaProcessName()
                    If Not String.IsNullOrWhiteSpace(strProcessName) Then
                        ' The task is stored in fobjBATCStartTask and not awaited, so this method
                        ' returns without waiting for it.
                        fobjBATCStartTask = Task.Run(Sub() StartBATC(strProcessName))
                    Else
                        WriteLog("[BATC START] Unknown GalbeRia version: " & fstrGalbeRiaVersion)
                    End If
                End If
            Catch ex As Exception
                WriteLog("[GALBERIA ERROR] " & ex.Message)
                MessageBox.Show("Error: " & ex.Message, "Attention", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

        End If

    End Function

    Private Async Sub RunWcfTest(mode As String)
        Dim blnConnected As Boolean = False
        Try
            WriteLog("[GALBERIA] Checking process...")

            'Initial waiting for process detection
            Dim strProcess = GetGalbeRiaProcessName()
            If String.IsNullOrWhiteSpace(strProcess) Then
                WriteLog("[WCF] Unknown GalbeRia version: " & fstrGalbeRiaVersion)
                Exit Sub
            End If
            Dim blnFound = False
            ' Polls 120 times at 500 ms, which gives the process about 60 seconds to appear.
            For i = 1 To 120
                If Process.GetProcessesByName(strProcess).Length > 0 Then
                    blnFound = True
                    Exit For
                End If
                Await Task.Delay(500)
            Next
            If Not blnFound Then
                WriteLog("[GALBERIA] Process not found: " & strProcess)
                Exit Sub
            End If

            WriteLog("[GALBERIA] Process detected: " & strProcess)

            ' Process detection comes first, then the port probe, and the connect is only tried
            ' after both succeed.
            If Not Await WaitForGalveVioAsync() Then
                WriteLog("[WCF] Test cancelled - SDK not ready.")
                Exit Sub
            End If

            Dim delegation As New Action(
               Sub()
                   Select Case mode
                       Case "mcdu"
                           WriteLog("[MCDU] Initializing connection...")
                           If wcfClient.Connect(fstrMCPComPort, "mcdu") Then
                               WriteLog("[MCDU] Connected to SDK")
                               blnConnected = True
                           Else
                               WriteLog("[MCDU] Connection failed")
                           End If

                       Case "efis"
                           WriteLog("[EFIS] Initializing connection...")
                           If wcfClient.Connect(fstrMCPComPort, "efis") Then
                               WriteLog("[EFIS] Connected to SDK")
                               blnConnected = True
                           Else
                               WriteLog("[EFIS] Connection failed")
                           End If

                       ' An unrecognised mode leaves blnConnected False, so monitoring does not
                       ' start.
                       Case Else
                           WriteLog("[TEST] Unknown mode: " & mode)
                   End Select
               End Sub)

            Await Task.Run(delegation)

            If blnConnected Then
                StartEfisMonitoring()
            Else
                WriteLog("[EFIS] Monitoring not started - WCF failed.")
            End If

        Catch ex As Exception
            WriteLog("[TEST ERROR] " & ex.ToString)
        End Try
    End Sub

    Private Async Function StartGalbeRiaAsync() As Task(Of Boolean)
        WriteLog("[GALBERIA DEBUG] Version=" & If(fstrGalbeRiaVersion, "<Nothing>") & " | COM=" & If(fstrMCPComPort, "<Nothing>"))
        Try
            ' The process name is fixed here, unlike RunWcfTest, which looks it up with
            ' GetGalbeRiaProcessName.
            Dim strProcessName As String = "GalbeRiaB738"
            'Check if GalbeRia is already running
            If Process.GetProcessesByName(strProcessName).Length = 0 Then
                WriteLog("[GALBERIA] Starting GalbeRia...")

                'Start GalbeRia (does not block here)
                myGalbeRiaInstance = New GalbeRia737()
                ' Runs only when no process with that name exists. Otherwise an already running
                ' instance is reused and only waited for.
                Await Task.Run(Sub() myGalbeRiaInstance.StartSequence(fstrGalbeRiaVersion, fstrMCPComPort))
            Else
                WriteLog("[GALBERIA] Already running.")
            End If

            WriteLog("[GALBERIA] Waiting for " & strProcessName & "...")

            'Initial waiting for process detection
            For i = 1 To 120
                If Process.GetProcessesByName(strProcessName).Length > 0 Then
                    WriteLog("[GALBERIA] Process detected.")
                    ' Returns True as soon as any process with that name exists, with no check
                    ' that it has finished starting.
                    Return True
                End If
                Await Task.Delay(500)
            Next

            WriteLog("[GALBERIA] Process not found after 60 seconds.")
            Return False

        Catch ex As Exception
            WriteLog("[GALBERIA ERROR] " & ex.ToString)
            Return False
        End Try
    End Function

    Private Async Function WaitForGalveVioAsync() As Task(Of Boolean)
        For i = 1 To 120
            Try
                Using client As New TcpClient()
                    ' Each attempt waits at most 1 s for the connect. A refusal or the 1 s
                    ' timeout throws, which the empty Catch swallows, so 120 tries take roughly 60
                    ' to 180 s.
                    Dim lobjConnect As Task = client.ConnectAsync("127.0.0.1", 8082)
                    ' WhenAny returns whichever task finishes first. If the 1 s delay wins, the
                    ' attempt counts as a timeout.
                    If Await Task.WhenAny(lobjConnect, Task.Delay(TimeSpan.FromSeconds(1))) IsNot lobjConnect Then Throw New TimeoutException()
                    ' WhenAny does not rethrow a failed connect, so awaiting the task again brings
                    ' out a refused connection as an exception.
                    Await lobjConnect
                    Return True 'SDK socket is listening
                End Using
            Catch
            End Try
            Await Task.Delay(500)
        Next
        ' Reached only after all 120 attempts have failed.
        Return False
    End Function

    Private Async Sub EfisTimer_Tick(sender As Object, e As EventArgs)
        ' The timer keeps ticking while the Await below is pending, so this flag stops a second
        ' read from starting before the first one ends.
        If fbolEfisReading Then Exit Sub
        fbolEfisReading = True

        Try
            Dim intRange As Integer = Await Task.Run(Function() efisClient.efisGetRange())

            ' Negative readings are ignored. fintLastEfisRange = -1 marks that no range has been
            ' seen yet. For example, from -1, a reading of 20 logs "Initial RANGE = 20", and a
            ' later 40 logs "20 -> 40".
            If intRange >= 0 AndAlso intRange <> fintLastEfisRange Then
                gintEfisRange = intRange

                If fintLastEfisRange = -1 Then
                    WriteLog("[EFIS] Initial RANGE = " & intRange)
                Else
                    WriteLog("[EFIS] RANGE changed: " & fintLastEfisRange & " -> " & intRange)
                End If

                fintLastEfisRange = intRange
            End If
        Catch ex As Exception
            WriteLog("[EFIS ERROR] " & ex.Message)
        Finally
            ' Cleared even after an exception, so a failed read does not block the ticks that
            ' follow.
            fbolEfisReading = False
        End Try
    End Sub
End Class
