' Starts an external program once a watched process appears, and checks whether text-to-speech
' output is repeatable. StartBATC polls synchronously and hands off to StartBeyondATC.
' StartBeyondAtcDelayedAsync polls without blocking, waits 45 seconds, skips the launch if the
' program is already running or its file is missing, and reports every outcome through WriteLog.
' The two consistency tests render three phrases three times each through SupertonicTtsManager,
' normalize each WAV, hash it with SHA-256 and compare the hashes per phrase and across phrases.
' Button1_Click_1 runs the shared-instance test and turns any exception into a log entry and a
' message box.
Imports System.IO
Imports System.Security.Cryptography

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Waits up to a minute for the GalbeRia process, then starts BeyondATC with StartBeyondATC.
    ''' </summary>
    Private Sub StartBATC(lstrProcessName As String)
        ' 120 checks spaced 500 ms apart give the one-minute limit. Thread.Sleep blocks whichever
        ' thread calls this for that whole time.
        For i = 1 To 120
            ' StartBeyondATC runs at most once, on the first check that finds a match, and the
            ' loop ends at once.
            If Process.GetProcessesByName(lstrProcessName).Length > 0 Then
                StartBeyondATC()
                Exit Sub
            End If
            Threading.Thread.Sleep(500)
        Next
        ' Reached only after all 120 checks found no process.
        WriteLog("[BATC] GalbeRia not detected - start cancelled.")
    End Sub

    ''' <summary>
    ''' Same one-minute poll as StartBATC, but Task.Delay yields between checks instead of holding
    ''' the thread, followed by a fixed settle time before launching.
    ''' </summary>
    Private Async Function StartBeyondAtcDelayedAsync() As Task
        Try

            ' 1️⃣ Warten, bis GalbeRia gestartet ist (max. 1 Minute)
            For waitCounter As Integer = 1 To 120
                If Process.GetProcessesByName("GalbeRiaB738").Length > 0 Then Exit For
                Await Task.Delay(500)
            Next

            ' The loop ends either on detection or after its last try, so the process is checked
            ' again here to tell the two apart. A process that exited in between also counts as
            ' not detected.
            If Process.GetProcessesByName("GalbeRiaB738").Length = 0 Then
                WriteLog("[BATC] GalbeRia not detected - start cancelled.")
                Exit Function
            End If

            ' 2️⃣ Nach Erkennung von GalbeRia warten
            WriteLog("[BATC] Waiting 45 seconds after GalbeRia detection...")
            ' 45000 ms is 45 seconds, and no process check is made during it.
            Await Task.Delay(45000) ' 45 Sekunden

            ' 3️⃣ Prüfen, ob BeyondATC schon läuft
            If Process.GetProcessesByName("BeyondATC").Length > 0 Then
                ' Guards against starting a second instance when the program was already launched
                ' some other way.
                WriteLog("[BATC] BeyondATC already running.")
                Exit Function
            End If

            ' 4️⃣ Pfad zu BeyondATC
            Dim exePath As String = "C:\BeyondATC\BeyondATC.exe"

            ' The path is fixed, so a missing file is logged and ends the method rather than
            ' letting Process.Start throw.
            If Not File.Exists(exePath) Then
                WriteLog("[BATC] Executable not found: " & exePath)
                Exit Function
            End If

            ' 5️⃣ Programm starten
            Process.Start(New ProcessStartInfo With {
                .FileName = exePath,
                .WorkingDirectory = Path.GetDirectoryName(exePath),
                .UseShellExecute = True
            })

            ' Process.Start has returned here. Any exception it or an earlier step raised is
            ' logged by the Catch below, so the method itself never throws.
            WriteLog("[BATC] BeyondATC started: " & exePath)

        Catch ex As Exception
            WriteLog("[BATC] Start failed: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' An Async Sub hands no Task to its caller, so failures from the test have to be caught here.
    ''' The log gets the full stack trace and the user sees only the message.
    ''' </summary>
    Private Async Sub Button1_Click_1(sender As Object, e As EventArgs)
        Try
            Await TestSupertonicConsistencyAsync()
        Catch ex As Exception
            WriteLog("[SUPERTONIC TEST ERROR] " & ex.ToString())
            MessageBox.Show(ex.Message, "Supertonic Test", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Uses one manager, initialized once before the loop, so the init time is logged a single time
    ''' and each generation is timed separately.
    ''' </summary>
    Private Async Function TestSupertonicConsistencyAsync() As Task

        Dim texts As String() = {
    "APU",
    "APU Bleed",
    "Anti Ice"
}

        Dim sid As Integer = 0
        Dim speed As Single = 1.0F

        ' Output goes to its own folder, separate from the one _V1 uses, so the two tests do not
        ' overwrite each other's files.
        Dim outputDir As String = Path.Combine(Application.StartupPath, "SupertonicTestShared")
        Directory.CreateDirectory(outputDir)

        ' Maps each hash to the first phrase that produced it, across all phrases, so identical
        ' audio for different texts can be found.
        Dim successTexts As New Dictionary(Of String, String)()
        Dim totalSw As Stopwatch = Stopwatch.StartNew()

        WriteLog("[SUPERTONIC TEST] Started - Shared Instance")

        Dim ttsManager As New SupertonicTtsManager()

        Dim initSw As Stopwatch = Stopwatch.StartNew()
        Await ttsManager.InitializeAsync()
        initSw.Stop()

        WriteLog($"[SUPERTONIC INIT] Shared Instance | {initSw.Elapsed.TotalSeconds:F2} seconds")

        For Each text As String In texts

            Dim sw As Stopwatch
            Dim fileName As String
            Dim fullPath As String
            Dim wavHash As String

            Dim successfulHashes As New List(Of String)()

            ' Spaces are removed for the file name, so "APU Bleed" on run 2 becomes
            ' APUBleed_Test_2.wav.
            fileName = text.Replace(" ", "")

            WriteLog($"[SUPERTONIC TEST] Text={text} | SID={sid} | Speed={speed}")

            ' 1️⃣ Drei WAV-Dateien generieren
            For i As Integer = 1 To 3

                fullPath = Path.Combine(outputDir, fileName & "_Test_" & i.ToString() & ".wav")

                sw = Stopwatch.StartNew()
                Dim result As Boolean = Await ttsManager.GenerateAsync(
            text,
            fullPath,
            "en",
            sid,
            speed,
            8)
                sw.Stop()

                If Not result Then
                    ' Throwing stops the remaining runs and phrases. The exception reaches the
                    ' button handler's Catch.
                    Throw New Exception("Supertonic test failed: " & fullPath)
                End If

                ' Normalization rewrites the file before hashing, so the hash covers the
                ' normalized audio, not the raw output.
                ttsManager.NormalizeWavFile(fullPath, -1.0F)

                ' 2️⃣ SHA256 berechnen
                wavHash = BitConverter.ToString(
            SHA256.Create().ComputeHash(
                File.ReadAllBytes(fullPath)
            )
        ).Replace("-", "")

                ' BitConverter gives pairs such as "AB-CD", and removing the dashes leaves 64
                ' uppercase hex characters for the 32-byte hash.
                successfulHashes.Add(wavHash)

                WriteLog($"[SUPERTONIC TEST] {text} | {i}/3 | Generate={sw.Elapsed.TotalSeconds:F2} sec | SHA256={wavHash}")

                ' 3️⃣ TextMap prüfen
                If successTexts.ContainsKey(wavHash) Then

                    ' The same phrase producing the same hash again is the expected case and is
                    ' not logged. Only a match against a different phrase is.
                    If successTexts(wavHash) <> text Then
                        WriteLog($"[SUPERTONIC DUPLICATE AUDIO] Text1='{successTexts(wavHash)}' | Text2='{text}' | SHA256={wavHash}")
                    End If

                Else
                    successTexts.Add(wavHash, text)
                End If

                ' Waits half a second between generations. This also adds about 4.5 seconds in
                ' total to the measured time.
                Await Task.Delay(500)

            Next ' i

            ' 4️⃣ Verifikationslauf
            Dim allIdentical As Boolean = (successfulHashes.Distinct().Count() = 1)

            ' Three runs pass only if all three hashes match. For example, hashes A, A, B give two
            ' distinct values and report the files as different.
            WriteLog($"[SUPERTONIC TEST RESULT] {text} | " & (If(allIdentical, "All three WAV files are identical.", "WAV files are different.")))

        Next ' Text

        totalSw.Stop()
        WriteLog($"[SUPERTONIC TEST TOTAL] Shared Instance | {totalSw.Elapsed.TotalSeconds:F2} seconds")

        ' Three phrases times three runs gives the nine files named in the message.
        MessageBox.Show(
    "Supertonic test completed." & Environment.NewLine &
    Environment.NewLine &
    "Mode: Shared Instance" & Environment.NewLine &
    "9 WAV files generated." & Environment.NewLine &
    "Total time: " &
    totalSw.Elapsed.TotalSeconds.ToString("F2") &
    " seconds",
    "Supertonic Consistency Test",
    MessageBoxButtons.OK,
    MessageBoxIcon.Information)

    End Function

    ''' <summary>
    ''' Same check as TestSupertonicConsistencyAsync, except that a new manager is created and
    ''' initialized for each of the nine files, so each result also includes a fresh initialization.
    ''' </summary>
    Private Async Function TestSupertonicConsistencyAsync_V1() As Task

        Dim texts As String() = {
    "APU",
    "APU Bleed",
    "Anti Ice"
}

        Dim sid As Integer = 0
        Dim speed As Single = 1.0F

        Dim outputDir As String = Path.Combine(Application.StartupPath, "SupertonicTest")
        Directory.CreateDirectory(outputDir)

        Dim successTexts As New Dictionary(Of String, String)()
        Dim totalSw As Stopwatch = Stopwatch.StartNew()

        WriteLog("[SUPERTONIC TEST] Started")

        For Each text As String In texts

            Dim sw As Stopwatch
            Dim fileName As String
            Dim fullPath As String
            Dim wavHash As String

            Dim successfulHashes As New List(Of String)()

            fileName = text.Replace(" ", "")

            WriteLog($"[SUPERTONIC TEST] Text={text} | SID={sid} | Speed={speed}")

            ' 1️⃣ Drei WAV-Dateien generieren
            For i As Integer = 1 To 3

                fullPath = Path.Combine(outputDir, fileName & "_Test_" & i.ToString() & ".wav")

                ' A new instance for every run means no state from a previous generation is
                ' carried over.
                Dim ttsManager As New SupertonicTtsManager()

                ' Initialisierungszeit messen
                Dim initSw As Stopwatch = Stopwatch.StartNew()

                Await ttsManager.InitializeAsync()

                initSw.Stop()

                ' Init time is logged per run here, because a manager is initialized for each
                ' file.
                WriteLog($"[SUPERTONIC INIT] {text} | {i}/3 | {initSw.Elapsed.TotalSeconds:F2} seconds")

                ' Generierung messen
                sw = Stopwatch.StartNew()

                Dim result As Boolean = Await ttsManager.GenerateAsync(
            text,
            fullPath,
            "en",
            sid,
            speed,
            8)

                sw.Stop()

                If Not result Then
                    Throw New Exception("Supertonic test failed: " & fullPath)
                End If

                ttsManager.NormalizeWavFile(fullPath, -1.0F)

                ' 2️⃣ SHA256 berechnen
                wavHash = BitConverter.ToString(
            SHA256.Create().ComputeHash(
                File.ReadAllBytes(fullPath)
            )
        ).Replace("-", "")

                successfulHashes.Add(wavHash)

                WriteLog($"[SUPERTONIC TEST] {text} | {i}/3 | Generate={sw.Elapsed.TotalSeconds:F2} sec | SHA256={wavHash}")

                ' 3️⃣ TextMap prüfen
                If successTexts.ContainsKey(wavHash) Then

                    If successTexts(wavHash) <> text Then
                        ' Same condition as the duplicate-audio log in the shared-instance test,
                        ' written under a different tag.
                        WriteLog($"[SUPERTONIC HASH COLLISION] Text1='{successTexts(wavHash)}' | Text2='{text}' | SHA256={wavHash}")
                    End If

                Else

                    successTexts.Add(wavHash, text)

                End If

                Await Task.Delay(500)

            Next ' i

            ' 4️⃣ Verifikationslauf
            Dim allIdentical As Boolean = (successfulHashes.Distinct().Count() = 1)

            WriteLog($"[SUPERTONIC TEST RESULT] {text} | " & (If(allIdentical, "All three WAV files are identical.", "WAV files are different.")))

        Next ' Text

        totalSw.Stop()
        ' The total includes nine initializations and the 500 ms pauses, so it is not comparable
        ' with generation time alone.
        WriteLog($"[SUPERTONIC TEST TOTAL] {totalSw.Elapsed.TotalSeconds:F2} seconds")

        MessageBox.Show(
    "Supertonic test completed." & Environment.NewLine &
    Environment.NewLine &
    "9 WAV files generated." & Environment.NewLine &
    "Total time: " &
    totalSw.Elapsed.TotalSeconds.ToString("F2") &
    " seconds",
    "Supertonic Consistency Test",
    MessageBoxButtons.OK,
    MessageBoxIcon.Information)

    End Function
End Class
