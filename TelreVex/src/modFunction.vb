' Holds process-wide state and shared helpers: public fields keep flight-plan, airport, runway,
' ATC-log, traffic and connection values that other code reads and writes, while the routines
' cover logging, spoken time and duration text, simulator config lookups, port and firewall setup,
' and preloading airport map files. WriteLog puts each entry on two concurrent queues, one for the
' log file and one for the main form's log box. StartLogWriter and ScheduleLogUiUpdate drain those
' queues in the background, and interlocked flags allow at most one drain of each kind at a time.
' The TTS formatters parse a string, choose a language branch and call private number-to-words
' helpers built for 0 through 59. The port checks report whether a listener, firewall rule or URL
' reservation already exists, and the Ensure/Set routines run netsh elevated to add what is
' missing.
Option Explicit On

Imports TelreVex.SimBriefClient
Imports NAudio.Wave.SampleProviders
Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Being a VB module, every member here is shared and reachable without qualification, so the
''' public fields act as single global instances visible to every form and background task in the
''' process.
''' </summary>
Module modFunction

    ' === Variables ===
    ' === Simbrief Config Settings
    Public Plan As New SimBriefFlightPlan()

    ' === Global Vars API Connections ===
    Public gstrServerIP As String
    ''' <summary>
    ''' Ends in a slash so a relative endpoint path can be appended directly.
    ''' </summary>
    Public Const gstrAPIBaseURL As String = "https://www.vendor.example/api/"
    Public Const gstrWebsiteURL As String = "https://www.vendor.example/"
    Public Const gstrUpdateURL As String = "https://www.vendor.example/updater/update.xml"
    ''' <summary>
    ''' Contact mailboxes, one per purpose.
    ''' </summary>
    Public Const gstrLicenseEmail As String = "license.vendor@mail.example"
    Public Const gstrSupportEmail As String = "support@vendor.example"
    Public Const gstrSalesEmail As String = "sales@vendor.example"
    Public Const gstrInfoEmail As String = "info@vendor.example"

    ' === Global Vars (Set Vars Program) ===
    Public gstrSimBriefDepartureICAO As String
    Public gstrSimBriefArrivalICAO As String
    Public gstrDetectedRunway As String
    Public gdblBridgeGapsDepartureSetting As Double
    Public gdblBridgeGapsArrivalSetting As Double
    ''' <summary>
    ''' Declared without a type, so it holds an Object and accepts any value assigned to it.
    ''' </summary>
    Public gintCruiseAltitude
    ''' <summary>
    ''' Passed to GetTimeOfDayTag by FindFileInFolderAsync.
    ''' </summary>
    Public gintLocalTime_Hour As Integer
    Public gdatLocalTime As Date
    Public gdatUTCTime As Date
    Public gdatSimTime As Date
    Public gdblFlightTime As Double
    Public gdatArrivalTime As Date

    ' === Global Vars ===
    Public gstrAircraftName As String = "Boeing 738"
    Public gstrCallsign As String = "Swiss 2406"
    Public gstrCurrentFacilityGate As String = "---"
    Public gstrAircraftProvider As String = "GalbeRia"
    Public gstrAircraftVersion As String = "GalbeRia737NG"

    Public gbolIsProgrammaticChange As Boolean = False
    Public gbolHasBeenAirborne As Boolean = False
    ''' <summary>
    ''' Starts in the "PREFLIGHT" phase string; other code compares against these literal phase
    ''' names.
    ''' </summary>
    Public gstrCurrentFlightPhase As String = "PREFLIGHT"
    Public gbolIsGoAround As Boolean = False
    Public gintEfisRange As Integer = -1

    Public gbolBeyondATCDepartureICAO As Boolean = False
    Public gbolBeyondATCArrivalICAO As Boolean = False
    Public gstrDepBatcICAOPath As String = ""
    Public gstrArrBatcICAOPath As String = ""
    Public gstrLastBeyondATCText As String = ""
    ''' <summary>
    ''' "---" serves as the shared "no value" placeholder; PreloadFlightAirports skips an ICAO equal
    ''' to "---" for the same reason.
    ''' </summary>
    Public gstrBeyondATCGate As String = "---"
    Public gstrBeyondATCRunway As String = "---"
    Public gstrDepartureRunway As String = "---"
    Public gstrArrivalRunway As String = "---"
    Public gstrBeyondATCClearedAltitude As String = "---"
    Public gstrBeyondATCSID As String = "---"
    Public gstrBeyondATCSTAR As String = "---"
    Public gstrBeyondATCTransition As String = "---"
    Public gstrBeyondATCQnh As String = "---"
    Public gstrLastAtcText As String = ""
    Public gbolSimConnect As Boolean = False
    Public gdblCurrentShakeX As Double = 0
    Public gdblCurrentShakeY As Double = 0

    ' === Initialize Global variables ===
    Public gbolAITrafficMap As Boolean = False
    Public gbolGroundTrafficMap As Boolean = False

    ' === Initialize Global variables GSX Pro ===
    Public gbolGSXConnectionReady As Boolean = False
    Public gbolGSXProChecked As Boolean = False
    Public gstrGSXMenuPath As String = ""

    ' === Files / Path Variables ===
    Public AirportLearningOffsets As New Dictionary(Of String, Double)()
    Public gstrCurrentICAO As String = ""
    ''' <summary>
    ''' Built from the application base directory, so the data files resolve next to the executable
    ''' whatever the current working directory is.
    ''' </summary>
    Public gstrAirportsCSV As String = AppContext.BaseDirectory & "\Data\airports.csv"
    Public gstrRunwaysCSV As String = AppContext.BaseDirectory & "\Data\runways.csv"

    ' === Log File Path ===
    Public gstrLogFilePath As String = Path.Combine(Application.StartupPath, "Log", "ApplicationLog.log")
    ''' <summary>
    ''' Serializes file appends in WriteLog_V1; the queue-based WriteLog path does not take this
    ''' lock and relies on a single writer instead.
    ''' </summary>
    Private LogLock As New Object()

    ''' <summary>
    ''' Pending entries for the log file, filled by WriteLog and drained in FIFO order by
    ''' StartLogWriter, so file order matches call order.
    ''' </summary>
    Private ReadOnly fobjLogQueue As New Concurrent.ConcurrentQueue(Of String)()
    ''' <summary>
    ''' Pending entries for the on-screen log box, drained in batches by ScheduleLogUiUpdate on the
    ''' UI thread.
    ''' </summary>
    Private ReadOnly fobjLogUiQueue As New Concurrent.ConcurrentQueue(Of String)()
    ''' <summary>
    ''' 0 when no file writer runs, 1 while one does; changed only through Interlocked so two
    ''' threads cannot both start a writer.
    ''' </summary>
    Private fintLogWriterRunning As Integer = 0
    ''' <summary>
    ''' 0 when no UI update is queued, 1 while a BeginInvoke is pending; same interlocked guard as
    ''' the writer flag.
    ''' </summary>
    Private fintLogUiUpdatePending As Integer = 0

    Public gbolPushbackApproved As Boolean = False
    Public gbolPushbackStarted As Boolean = False

    ''' <summary>
    ''' Explicit values 0 to 3 let the level round-trip through integer storage or comparison, with
    ''' higher meaning stronger.
    ''' </summary>
    Public Enum TurbulenceLevel As Integer
        None = 0
        Light = 1
        Moderate = 2
        Severe = 3
    End Enum

    ' === Generic Functions ===
    Public Function Lerp(ByVal a As Double, ByVal b As Double, ByVal t As Double) As Double
        Return a + (b - a) * t
    End Function

    ''' <summary>
    ''' Returns right away without touching the disk or the UI: the same timestamped entry goes on
    ''' both queues, and the background drains do the work, so it can be called from any thread.
    ''' </summary>
    Public Sub WriteLog(ByVal lstrMessage As String)
        ' Uses local time in a sortable year-month-day 24-hour pattern.
        Dim lstrLogEntry = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} - {lstrMessage}"

        fobjLogQueue.Enqueue(lstrLogEntry)
        StartLogWriter()

        fobjLogUiQueue.Enqueue(lstrLogEntry)
        ScheduleLogUiUpdate()
    End Sub

    ''' <summary>
    ''' Synchronous variant: creates the log folder, appends under LogLock, ignores any I/O error,
    ''' then writes the entry to the main form's log box, switching to the UI thread when needed.
    ''' </summary>
    Public Sub WriteLog_V1(ByVal lstrMessage As String)
        Dim lstrLogEntry As String = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} - {lstrMessage}"
        Dim lstrLogDirectory = Path.GetDirectoryName(gstrLogFilePath)

        If Not Directory.Exists(lstrLogDirectory) Then
            Directory.CreateDirectory(lstrLogDirectory)
        End If

        ' The lock keeps concurrent callers from interleaving their appends in the same file.
        SyncLock LogLock
            Try
                Using fstrmLog As New FileStream(gstrLogFilePath, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                    Using objWriter As New StreamWriter(fstrmLog)
                        objWriter.WriteLine(lstrLogEntry)
                    End Using
                End Using
            Catch ex As Exception

            End Try

        End SyncLock

        ' Controls may only be touched on the thread that created them; BeginInvoke queues the
        ' append there without waiting for it.
        If frmMain.txtLogEntrys.InvokeRequired Then
            frmMain.txtLogEntrys.BeginInvoke(Sub() frmMain.txtLogEntrys.AppendText(lstrLogEntry & Environment.NewLine))
        Else
            frmMain.txtLogEntrys.AppendText(lstrLogEntry & Environment.NewLine)
        End If

    End Sub

    ''' <summary>
    ''' Task-returning wrapper for async callers; it completes at once because WriteLog only
    ''' enqueues.
    ''' </summary>
    Public Function WriteLogAsync(lstrMessage As String) As Task
        WriteLog(lstrMessage)
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Writes the entry on a thread-pool thread without a lock, then posts the UI append through
    ''' the form's synchronization context if one was captured.
    ''' </summary>
    Public Async Function WriteLogAsync_V1(ByVal lstrMessage As String) As Task

        Dim lstrLogEntry As String = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} - {lstrMessage}"

        ' Write log file
        Await Task.Run(Sub()
                           Try
                               Using fstrmLog As New FileStream(gstrLogFilePath, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                                   Using objWriter As New StreamWriter(fstrmLog)
                                       objWriter.WriteLine(lstrLogEntry)
                                   End Using
                               End Using
                           Catch
                               ' Fehler ignorieren, Log soll nicht Programm blockieren
                           End Try
                       End Sub)

        ' Write to UI Thread
        If frmMain.UISyncContext IsNot Nothing Then
            frmMain.UISyncContext.Post(Sub(state)
                                           ' Checking the My.Forms backing field instead of
                                           ' frmMain avoids creating a fresh default form instance
                                           ' just to log into it.
                                           If My.Forms.m_frmMain IsNot Nothing AndAlso Not frmMain.IsDisposed Then
                                               frmMain.txtLogEntrys.AppendText(lstrLogEntry & Environment.NewLine)
                                           End If
                                       End Sub, Nothing)
        End If

    End Function

    ''' <summary>
    ''' Converts Unix seconds to UTC and then shifts by whole hours; epoch 3600 with offset -1
    ''' yields the epoch instant itself. The returned DateTime keeps Kind Utc even after the shift.
    ''' </summary>
    Public Function UnixTimeToDateTime(ByVal epoch As Long, ByVal tzOffsetHours As Integer) As DateTime
        Dim baseUtc As DateTime = DateTimeOffset.FromUnixTimeSeconds(epoch).UtcDateTime
        Return baseUtc.AddHours(tzOffsetHours)
    End Function

    ''' <summary>
    ''' Hours are not wrapped at 24: 3725 gives 01:02:05 and 90000 gives 25:00:00.
    ''' </summary>
    Public Function SecondsToHMS(ByVal sec As Integer) As String
        Dim h As Integer = sec \ 3600
        Dim m As Integer = (sec Mod 3600) \ 60
        Dim s As Integer = sec Mod 60
        Return $"{h:D2}:{m:D2}:{s:D2}"
    End Function

    ''' <summary>
    ''' Only "de" turns the numbers into words; any other language keeps the two-digit strings, and
    ''' " Uhr " is inserted either way, so "07:05" with "en" gives "07 Uhr 05". Unparseable input
    ''' comes back unchanged.
    ''' </summary>
    Public Function FormatTimeForTTS_V1(ByVal lstrInputTime As String, ByVal lstrLanguage As String) As String

        Dim ldatTime As DateTime
        If DateTime.TryParse(lstrInputTime, ldatTime) Then
            Dim lstrHourText As String = ldatTime.ToString("HH")  ' Stunden
            Dim lstrMinuteText As String = ldatTime.ToString("mm") ' Minuten

            ' Convert numbers to words in German
            Dim lobjHoursWords As Object = If(lstrLanguage = "de", NumberToGermanWords(CInt(lstrHourText)), lstrHourText)
            Dim lobjMinutesWords As Object = If(lstrLanguage = "de", NumberToGermanWords(CInt(lstrMinuteText)), lstrMinuteText)

            Return $"{lobjHoursWords} Uhr {lobjMinutesWords}"
        Else
            Return lstrInputTime
        End If
    End Function

    ''' <summary>
    ''' German only, and it reads the Hours component, so whole days in the span are dropped;
    ''' "02:15" gives "zwei Stunden und fünfzehn Minuten".
    ''' </summary>
    Public Function FormatDurationForTTS_V1(ByVal lstrDuration As String) As String

        Dim lspanDuration As TimeSpan
        If TimeSpan.TryParse(lstrDuration, lspanDuration) Then
            Dim lintHours = lspanDuration.Hours
            Dim lintMinutes = lspanDuration.Minutes

            ' Create the string, respecting zero hours/minutes
            If lintHours = 0 Then
                Return $"{NumberToGermanWords(lintMinutes)} Minuten"
            ElseIf lintMinutes = 0 Then
                Return $"{NumberToGermanWords(lintHours)} Stunden"
            Else
                Return $"{NumberToGermanWords(lintHours)} Stunden und {NumberToGermanWords(lintMinutes)} Minuten"
            End If
        Else
            Return lstrDuration
        End If

    End Function

    ''' <summary>
    ''' Parses the input as a date/time, then builds spoken text in the requested language; input
    ''' that does not parse comes back unchanged. Examples: "14:05" with "en" gives "fourteen five",
    ''' and "21:30" with "de" gives "einundzwanzig Uhr dreißig".
    ''' </summary>
    Public Function FormatTimeForTTS(ByVal lstrInputTime As String, ByVal lstrLanguage As String) As String

        Dim ldatTime As DateTime
        If Not DateTime.TryParse(lstrInputTime, ldatTime) Then
            Return lstrInputTime
        End If

        Dim lintHour As Integer = ldatTime.Hour
        Dim lintMinute As Integer = ldatTime.Minute

        ' A Nothing language falls back to English, and trimming plus lower-casing lets " DE "
        ' match the "de" branch.
        lstrLanguage = If(lstrLanguage, "en").Trim().ToLowerInvariant()

        Select Case lstrLanguage

            Case "de"
                Dim lstrHourWord As String = NumberToGermanWords(lintHour)
                If lintMinute = 0 Then
                    Return $"{lstrHourWord} Uhr"
                Else
                    Dim lstrMinuteWord As String = NumberToGermanWords(lintMinute)
                    Return $"{lstrHourWord} Uhr {lstrMinuteWord}"
                End If

            Case "en"
                Dim lstrHourWord As String = NumberToEnglishWords(lintHour)
                If lintMinute = 0 Then
                    Return $"{lstrHourWord} o'clock"
                Else
                    Dim lstrMinuteWord As String = NumberToEnglishWords(lintMinute)
                    Return $"{lstrHourWord} {lstrMinuteWord}"
                End If

            Case "fr"
                ' French uses the singular unit only for hour 1.
                Dim lstrHourUnit = If(lintHour = 1, "heure", "heures")
                Dim lstrHourWord = NumberToFrenchWords(lintHour)
                If lintMinute = 0 Then
                    Return $"{lstrHourWord} {lstrHourUnit}"
                Else
                    Dim lstrMinuteWord = NumberToFrenchWords(lintMinute)
                    Return $"{lstrHourWord} {lstrHourUnit} {lstrMinuteWord}"
                End If

            Case "it"
                Dim lstrHourWord As String = NumberToItalianWords(lintHour)
                If lintMinute = 0 Then
                    ' On the full hour the Italian form is the bare hour word.
                    Return $"{lstrHourWord}"
                Else
                    Dim lstrMinuteWord As String = NumberToItalianWords(lintMinute)
                    Return $"{lstrHourWord} e {lstrMinuteWord}"
                End If

            Case "es"
                Dim lstrHourWord As String = NumberToSpanishWords(lintHour)
                If lintMinute = 0 Then
                    Return $"{lstrHourWord} en punto"
                Else
                    Dim lstrMinuteWord As String = NumberToSpanishWords(lintMinute)
                    Return $"{lstrHourWord} y {lstrMinuteWord}"
                End If

            Case "pt"
                Dim lstrHourWord As String = NumberToPortugueseWords(lintHour)
                If lintMinute = 0 Then
                    Return $"{lstrHourWord} horas"
                Else
                    Dim lstrMinuteWord As String = NumberToPortugueseWords(lintMinute)
                    Return $"{lstrHourWord} horas e {lstrMinuteWord}"
                End If

            Case Else
                ' Fallback (z. B. bei nicht unterstützter Sprache)
                Return ldatTime.ToString("HH:mm")

        End Select

    End Function

    ''' <summary>
    ''' Spoken form of an h:mm duration in one of six languages; unparseable input or an unknown
    ''' language returns the original string. "00:00" takes the zero-hours branch and yields "zero
    ''' minutes" in English.
    ''' </summary>
    Public Function FormatDurationForTTS(ByVal lstrDuration As String, ByVal lstrLanguage As String) As String

        Dim lspanDuration As TimeSpan
        If Not TimeSpan.TryParse(lstrDuration, lspanDuration) Then
            Return lstrDuration
        End If

        ' Hours come from the floored TotalHours, so days fold into hours: "1.02:00" is 26 hours,
        ' giving "twenty six hours" in English.
        Dim lintHours = CInt(Math.Floor(lspanDuration.TotalHours))
        Dim lintMinutes = lspanDuration.Minutes
        lstrLanguage = If(lstrLanguage, "en").Trim().ToLowerInvariant()

        Select Case lstrLanguage

            Case "de"
                If lintHours = 0 Then
                    ' A count of exactly one uses a fixed singular phrase instead of the number
                    ' word plus plural unit; the same pattern repeats in every branch.
                    Return If(lintMinutes = 1, "eine Minute", $"{NumberToGermanWords(lintMinutes)} Minuten")
                ElseIf lintMinutes = 0 Then
                    Return If(lintHours = 1, "eine Stunde", $"{NumberToGermanWords(lintHours)} Stunden")
                Else
                    Dim lstrHours = If(lintHours = 1, "eine Stunde", $"{NumberToGermanWords(lintHours)} Stunden")
                    Dim lstrMinutes = If(lintMinutes = 1, "eine Minute", $"{NumberToGermanWords(lintMinutes)} Minuten")
                    Return $"{lstrHours} und {lstrMinutes}"
                End If

            Case "en"
                If lintHours = 0 Then
                    Return If(lintMinutes = 1, "one minute", $"{NumberToEnglishWords(lintMinutes)} minutes")
                ElseIf lintMinutes = 0 Then
                    Return If(lintHours = 1, "one hour", $"{NumberToEnglishWords(lintHours)} hours")
                Else
                    Dim lstrHours = If(lintHours = 1, "one hour", $"{NumberToEnglishWords(lintHours)} hours")
                    Dim lstrMinutes = If(lintMinutes = 1, "one minute", $"{NumberToEnglishWords(lintMinutes)} minutes")
                    Return $"{lstrHours} and {lstrMinutes}"
                End If

            Case "fr"
                If lintHours = 0 Then
                    Return If(lintMinutes = 1, "une minute", $"{NumberToFrenchWords(lintMinutes)} minutes")
                ElseIf lintMinutes = 0 Then
                    Return If(lintHours = 1, "une heure", $"{NumberToFrenchWords(lintHours)} heures")
                Else
                    Dim lstrHours = If(lintHours = 1, "une heure", $"{NumberToFrenchWords(lintHours)} heures")
                    Dim lstrMinutes = If(lintMinutes = 1, "une minute", $"{NumberToFrenchWords(lintMinutes)} minutes")
                    Return $"{lstrHours} et {lstrMinutes}"
                End If

            Case "it"
                If lintHours = 0 Then
                    Return If(lintMinutes = 1, "un minuto", $"{NumberToItalianWords(lintMinutes)} minuti")
                ElseIf lintMinutes = 0 Then
                    Return If(lintHours = 1, "un'ora", $"{NumberToItalianWords(lintHours)} ore")
                Else
                    Dim lstrHours = If(lintHours = 1, "un'ora", $"{NumberToItalianWords(lintHours)} ore")
                    Dim lstrMinutes = If(lintMinutes = 1, "un minuto", $"{NumberToItalianWords(lintMinutes)} minuti")
                    Return $"{lstrHours} e {lstrMinutes}"
                End If

            Case "es"
                If lintHours = 0 Then
                    Return If(lintMinutes = 1, "un minuto", $"{NumberToSpanishWords(lintMinutes)} minutos")
                ElseIf lintMinutes = 0 Then
                    Return If(lintHours = 1, "una hora", $"{NumberToSpanishWords(lintHours)} horas")
                Else
                    Dim lstrHours = If(lintHours = 1, "una hora", $"{NumberToSpanishWords(lintHours)} horas")
                    Dim lstrMinutes = If(lintMinutes = 1, "un minuto", $"{NumberToSpanishWords(lintMinutes)} minutos")
                    Return $"{lstrHours} y {lstrMinutes}"
                End If

            Case "pt"
                If lintHours = 0 Then
                    Return If(lintMinutes = 1, "um minuto", $"{NumberToPortugueseWords(lintMinutes)} minutos")
                ElseIf lintMinutes = 0 Then
                    Return If(lintHours = 1, "uma hora", $"{NumberToPortugueseWords(lintHours)} horas")
                Else
                    Dim lstrHours = If(lintHours = 1, "uma hora", $"{NumberToPortugueseWords(lintHours)} horas")
                    Dim lstrMinutes = If(lintMinutes = 1, "um minuto", $"{NumberToPortugueseWords(lintMinutes)} minutos")
                    Return $"{lstrHours} e {lstrMinutes}"
                End If

            Case Else
                Return lstrDuration ' Fallback

        End Select

    End Function

    ' German helper
    Private Function NumberToGermanWords(ByVal n As Integer) As String
        Dim lstrOnes() As String = {"null", "eins", "zwei", "drei", "vier", "fünf", "sechs", "sieben", "acht", "neun",
                              "zehn", "elf", "zwölf", "dreizehn", "vierzehn", "fünfzehn", "sechzehn", "siebzehn",
                              "achtzehn", "neunzehn"}
        If n < 20 Then Return lstrOnes(n)
        ' Indices 0 and 1 stay empty because values below 20 never reach this table.
        Dim lstrTens = New String() {"", "", "zwanzig", "dreißig", "vierzig", "fünfzig"}
        If n Mod 10 = 0 Then Return lstrTens(n \ 10)
        Return (If(n Mod 10 = 1, "ein", lstrOnes(n Mod 10)) & "und" & lstrTens(n \ 10))
    End Function

    ''' <summary>
    ''' Same 0 to 59 layout as the German helper, with tens first: 42 gives "forty two".
    ''' </summary>
    Private Function NumberToEnglishWords(ByVal n As Integer) As String

        Dim lstrOnes() As String = {"zero", "one", "two", "three", "four", "five", "six", "seven", "eight", "nine",
                              "ten", "eleven", "twelve", "thirteen", "fourteen", "fifteen", "sixteen", "seventeen",
                              "eighteen", "nineteen"}

        If n < 20 Then Return lstrOnes(n)

        Dim lstrTens() As String = {"", "", "twenty", "thirty", "forty", "fifty"}
        If n Mod 10 = 0 Then Return lstrTens(n \ 10)

        Return lstrTens(n \ 10) & " " & lstrOnes(n Mod 10)

    End Function

    ' French helper
    Private Function NumberToFrenchWords(ByVal n As Integer) As String

        Dim ones = {"zéro", "un", "deux", "trois", "quatre", "cinq", "six", "sept", "huit", "neuf", "dix", "onze", "douze", "treize", "quatorze", "quinze", "seize", "dix-sept", "dix-huit", "dix-neuf"}
        If n < 20 Then Return ones(n)
        Dim t = {"", "", "vingt", "trente", "quarante", "cinquante"}
        If n Mod 10 = 0 Then Return t(n \ 10)

        ' 21 → vingt et un, 22 → vingt-deux, etc.
        If n Mod 10 = 1 Then
            Return t(n \ 10) & " et un"
        Else
            Return t(n \ 10) & "-" & ones(n Mod 10)
        End If

    End Function

    ' Italian helper
    Private Function NumberToItalianWords(ByVal n As Integer) As String

        Dim ones = {"zero", "uno", "due", "tre", "quattro", "cinque", "sei", "sette", "otto", "nove", "dieci", "undici", "dodici", "tredici", "quattordici", "quindici", "sedici", "diciassette", "diciotto", "diciannove"}
        If n < 20 Then Return ones(n)
        Dim t = {"", "", "venti", "trenta", "quaranta", "cinquanta"}
        If n Mod 10 = 0 Then Return t(n \ 10)

        Return t(n \ 10) & " " & ones(n Mod 10)

    End Function

    ' Spanish helper
    Private Function NumberToSpanishWords(ByVal n As Integer) As String

        Dim ones = {"cero", "uno", "dos", "tres", "cuatro", "cinco", "seis", "siete", "ocho", "nueve", "diez", "once", "doce", "trece", "catorce", "quince", "dieciséis", "diecisiete", "dieciocho", "diecinueve"}

        If n < 20 Then Return ones(n)
        If n < 30 Then
            Dim veintis = {"veinte", "veintiuno", "veintidós", "veintitrés", "veinticuatro", "veinticinco", "veintiséis", "veintisiete", "veintiocho", "veintinueve"}
            Return veintis(n - 20)
        End If

        ' Index 2 is blank because the twenties are already handled above.
        Dim t = {"", "", "", "treinta", "cuarenta", "cincuenta"}
        If n Mod 10 = 0 Then Return t(n \ 10)

        Return t(n \ 10) & " y " & ones(n Mod 10)

    End Function

    ' Portuguese helper
    Private Function NumberToPortugueseWords(ByVal n As Integer) As String

        Dim ones = {"zero", "um", "dois", "três", "quatro", "cinco", "seis", "sete", "oito", "nove", "dez", "onze", "doze", "treze", "catorze", "quinze", "dezasseis", "dezassete", "dezoito", "dezanove"}
        If n < 20 Then Return ones(n)
        Dim t = {"", "", "vinte", "trinta", "quarenta", "cinquenta"}
        If n Mod 10 = 0 Then Return t(n \ 10)
        Return t(n \ 10) & " e " & ones(n Mod 10)

    End Function

    ''' <summary>
    ''' Buckets the current local clock hour: 6 to 11 MORNING, 12 to 16 AFTERNOON, 17 to 20 EVENING,
    ''' and everything else, such as 5 or 21, NIGHT. These tags match the bracketed markers in file
    ''' names searched by FindFileInFolderAsync.
    ''' </summary>
    Private Function GetTimeOfDayTag(ByVal lintHour As Integer) As String
        ' We need the local time of the user for FOBox to improve the pleasing experience
        Dim ldatLocalTime As Date = Date.Now
        Dim lintHourLocal As Integer = ldatLocalTime.Hour

        If lintHourLocal >= 6 AndAlso lintHourLocal <= 11 Then
            Return "MORNING"
        ElseIf lintHourLocal >= 12 AndAlso lintHourLocal <= 16 Then
            Return "AFTERNOON"
        ElseIf lintHourLocal >= 17 AndAlso lintHourLocal <= 20 Then
            Return "EVENING"
        Else
            Return "NIGHT"
        End If
    End Function

    ''' <summary>
    ''' Checks the packaged install's LocalCache location first and then the roaming AppData
    ''' location, returning the first that exists or Nothing if neither does.
    ''' </summary>
    Public Function GetUserCfgPath() As String
        Dim lstrCfgPaths = New String() {Environment.ExpandEnvironmentVariables("%LOCALAPPDATA%\Packages\Microsoft.FlightSimulator_8wekyb3d8bbwe\LocalCache\UserCfg.opt"), Environment.ExpandEnvironmentVariables("%APPDATA%\Microsoft Flight Simulator\UserCfg.opt")}

        For Each lstrPath In lstrCfgPaths
            If File.Exists(lstrPath) Then Return lstrPath
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the second whitespace-separated token of the first line whose trimmed text starts
    ''' with the key, ignoring case; "FrameGeneration DLSSFG" yields "DLSSFG". Returns Nothing if no
    ''' such line exists. The whole file is read on each call, and read errors reach the caller.
    ''' </summary>
    Private Function ReadUserCfgValue(ByVal lstrCFGPath As String, ByVal lstrKey As String) As String
        Dim lstrLines As String() = File.ReadAllLines(lstrCFGPath)
        For Each lstrLine In lstrLines
            Dim lstrTrimmedLine As String = lstrLine.Trim()
            If lstrTrimmedLine.StartsWith(lstrKey, StringComparison.OrdinalIgnoreCase) Then
                Dim lstrParts As String() = lstrTrimmedLine.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If lstrParts.Length >= 2 Then
                    Return lstrParts(1).Trim()
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Off or a missing setting gives the OFF text. Otherwise the factor is generated frames plus
    ''' one, so NBFramesToGenerate 1 gives "… – 2× / FPS:". A missing or non-numeric count parses as
    ''' 0 and gives 1×. The text ends at "FPS:" so a frame-rate value can follow it.
    ''' </summary>
    Public Function GetFrameGenerationText(ByVal lstrCFGPath As String) As String
        Dim lstrFgVal As String = ReadUserCfgValue(lstrCFGPath, "FrameGeneration")
        If String.IsNullOrEmpty(lstrFgVal) OrElse lstrFgVal.Equals("OFF", StringComparison.OrdinalIgnoreCase) Then
            Return "Frame Generation: OFF"
        End If

        Dim lstrNBFramesStr As String = ReadUserCfgValue(lstrCFGPath, "NBFramesToGenerate")
        Dim lintN As Integer = 0
        Integer.TryParse(lstrNBFramesStr, lintN)
        Dim lintFactor = lintN + 1

        Return $"Frame Generation: {lstrFgVal} – {lintFactor}× / FPS:"
    End Function

    ''' <summary>
    ''' Numeric counterpart of GetFrameGenerationText using the same rule: 1 when off, otherwise
    ''' generated frames + 1.
    ''' </summary>
    Public Function GetFrameGenerationMultiplier(ByVal lstrCFGPath As String) As Integer
        Dim lstrFgVal As String = ReadUserCfgValue(lstrCFGPath, "FrameGeneration")
        If String.IsNullOrEmpty(lstrFgVal) OrElse lstrFgVal.Equals("OFF", StringComparison.OrdinalIgnoreCase) Then
            Return 1
        End If

        Dim lstrNBFramesStr As String = ReadUserCfgValue(lstrCFGPath, "NBFramesToGenerate")
        Dim lintN As Integer = 0
        Integer.TryParse(lstrNBFramesStr, lintN)

        Return lintN + 1
    End Function

    ''' <summary>
    ''' Prefers the first of three candidate config files whose text mentions frame-generation
    ''' settings. If none does, it falls back to the first file that merely exists, and returns
    ''' Nothing when none exists.
    ''' </summary>
    Public Function FindActiveUserCfg() As String
        Dim lstrUserCfgPaths As String() = {Environment.ExpandEnvironmentVariables("%APPDATA%\Microsoft Flight Simulator 2024\UserCfg.opt"), Environment.ExpandEnvironmentVariables("%LOCALAPPDATA%\Packages\Microsoft.FlightSimulator_8wekyb3d8bbwe\LocalCache\UserCfg.opt"), Environment.ExpandEnvironmentVariables("%APPDATA%\Microsoft Flight Simulator\UserCfg.opt")}

        For Each lstrPath In lstrUserCfgPaths
            If File.Exists(lstrPath) Then
                Dim lstrContent As String = File.ReadAllText(lstrPath)
                If lstrContent.Contains("FrameGeneration FSRFG") OrElse lstrContent.Contains("FrameGeneration DLSSFG") OrElse lstrContent.Contains("NBFramesToGenerate") Then
                    Return lstrPath
                End If
            End If
        Next

        Return lstrUserCfgPaths.FirstOrDefault(Function(p) File.Exists(p))

    End Function

    ''' <summary>
    ''' Looks for player.log first under the local AppData vendor folder, then under the InstallPath
    ''' stored in the current user's registry key. Registry errors are swallowed, and String.Empty,
    ''' not Nothing, means not found.
    ''' </summary>
    Public Function GetBeyondATCLogPath() As String

        ' Try AppData
        Dim lstrPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Skirmish Mode Games, Inc", "BeyondATC", "player.log")

        If File.Exists(lstrPath) Then
            Return lstrPath
        End If

        ' Try Registry
        Try
            Using lobjRegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Skirmish Mode Games\BeyondATC")
                If lobjRegKey IsNot Nothing Then
                    ' The "" default keeps ToString from failing when the value is absent.
                    Dim lstrInstallPath As String = lobjRegKey.GetValue("InstallPath", "").ToString()

                    If Not String.IsNullOrEmpty(lstrInstallPath) Then
                        Dim lstrFullPath As String = Path.Combine(lstrInstallPath, "player.log")

                        If File.Exists(lstrFullPath) Then
                            Return lstrFullPath
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception

        End Try

        Return String.Empty

    End Function

    ''' <summary>
    ''' Reads appsettings.json from the current working directory, sets or adds one top-level key to
    ''' a string value, rewrites the file indented, then reloads configuration so readers see the
    ''' new value. Existing values pass through as JSON elements and are written back unchanged. A
    ''' missing or malformed file raises an exception to the caller.
    ''' </summary>
    Public Sub UpdateAppSetting(lstrKey As String, lstrValue As String)

        Dim lstrJson As String = File.ReadAllText("appsettings.json")
        Dim lobjConfig = System.Text.Json.JsonSerializer.Deserialize(Of Dictionary(Of String, Object))(lstrJson)

        lobjConfig(lstrKey) = lstrValue
        Dim lstrNew_Json As String = System.Text.Json.JsonSerializer.Serialize(lobjConfig, New System.Text.Json.JsonSerializerOptions With {.WriteIndented = True})
        File.WriteAllText("appsettings.json", lstrNew_Json)

        ' The reload runs only when Config is an IConfigurationRoot; otherwise the file changes
        ' but in-memory configuration is not refreshed here.
        Dim objRoot = TryCast(frmMain.Config, Microsoft.Extensions.Configuration.IConfigurationRoot)
        If objRoot IsNot Nothing Then
            objRoot.Reload()
        End If

    End Sub

    ''' <summary>
    ''' Start info that hands a web address or mailto link to the system's opener: the shell on
    ''' Windows, xdg-open elsewhere, where Mono's shell execute does not open links.
    ''' </summary>
    Public Function LinkStartInfo(lstrLink As String) As ProcessStartInfo
        ' The link is wrapped in quotes so it reaches xdg-open as one argument even if it contains
        ' spaces.
        If Environment.OSVersion.Platform <> PlatformID.Unix Then Return New ProcessStartInfo(lstrLink) With {.UseShellExecute = True}
        Return New ProcessStartInfo("xdg-open", $"""{lstrLink}""") With {.UseShellExecute = False}
    End Function

    ''' <summary>
    ''' Reserves an HTTP URL prefix for every user by running netsh elevated, which raises a UAC
    ''' prompt. Declining the prompt, an exception or a non-zero netsh exit code is logged, and the
    ''' method returns without throwing.
    ''' </summary>
    Public Sub EnsureUrlAcl(ByVal lstrPrefix As String)

        Try
            ' The prefix is pasted into the command line, so a space, quote, tab or line break
            ' would split or end the url= token; such prefixes are refused before netsh runs.
            If lstrPrefix Is Nothing OrElse lstrPrefix.IndexOfAny(New Char() {" "c, """"c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
                WriteLog($"ACL could not be set: invalid prefix")
                Exit Sub
            End If

            ' Translating the well-known World SID yields the localized name of the everyone
            ' group, so the user= argument matches on non-English Windows installs too.
            Dim lstrEveryone As String = New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, Nothing).Translate(GetType(System.Security.Principal.NTAccount)).Value
            Dim lprocInfo As New ProcessStartInfo("netsh", $"http add urlacl url={lstrPrefix} user=""{lstrEveryone}""") With {
            .UseShellExecute = True,
            .Verb = "runas",
            .WindowStyle = ProcessWindowStyle.Hidden
        }
            Using lproc = Process.Start(lprocInfo)
                lproc.WaitForExit()
                If lproc.ExitCode <> 0 Then
                    WriteLog($"ACL could not be set: netsh exit code {lproc.ExitCode}")
                    Exit Sub
                End If
            End Using
            WriteLog($"URL ACL set: {lstrPrefix}")
        Catch ex As Exception
            WriteLog($"ACL could not be set: {ex.Message}")
        End Try

    End Sub

    ''' <summary>
    ''' Probes by starting and stopping a real listener on the prefix; any failure, such as a
    ''' malformed prefix, a port taken by another process or a missing reservation, returns False.
    ''' </summary>
    Public Function CanListen(ByVal prefix As String) As Boolean
        Try
            Using lsnr As New Net.HttpListener()
                lsnr.Prefixes.Add(prefix)
                lsnr.Start()
                lsnr.Stop()
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Sub SetUrlAcl(ByVal lstrPrefix As String, ByVal lintPort As Integer)
        Try
            Dim currentUser As String = Environment.UserDomainName & "\" & Environment.UserName
            Dim lstrNetsh As String = $"http add urlacl url=http://+:{lintPort}/ user=""{currentUser}"""

            Dim ProcInfo As New ProcessStartInfo("netsh", lstrNetsh) With {
            .UseShellExecute = True,
            .Verb = "runas",
            .WindowStyle = ProcessWindowStyle.Hidden
        }
            Using ProcST = Process.Start(ProcInfo)
                ProcST.WaitForExit()
            End Using
            WriteLog("URL ACL set for: " & lstrPrefix)
        Catch ex As Exception
            WriteLog("ACL could not be set: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first IPv4 address the host's DNS entry lists, in the order DNS gives, and falls
    ''' back to loopback when there is none. Lookup exceptions propagate.
    ''' </summary>
    Public Function GetLocalIp() As String
        For Each a In System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList
            If a.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then Return a.ToString()
        Next
        Return "127.0.0.1"
    End Function

    ''' <summary>
    ''' Runs netsh with the given arguments elevated and hidden, and blocks until it exits.
    ''' </summary>
    Private Sub RunNetsh(ByVal arguments As String)
        Dim psi As New ProcessStartInfo("netsh", arguments) With {
            .UseShellExecute = True,
            .Verb = "runas",
            .WindowStyle = ProcessWindowStyle.Hidden
        }
        Using p = Process.Start(psi)
            p.WaitForExit()
        End Using
    End Sub

    ''' <summary>
    ''' True when any active TCP listener, on any local address, uses the port; established
    ''' connections and UDP are not checked.
    ''' </summary>
    Public Function IsPortInUse(ByVal port As Integer) As Boolean
        Return Net.NetworkInformation.IPGlobalProperties _
             .GetIPGlobalProperties() _
             .GetActiveTcpListeners() _
             .Any(Function(ep) ep.Port = port)
    End Function

    ''' <summary>
    ''' Reads the text output of netsh's rule listing and searches for a "LocalPort:" line with the
    ''' port. The \b stops port 80 from matching a rule for 8080. Errors are written to the console
    ''' and return False.
    ''' </summary>
    Public Function IsFirewallRuleForPortExists(ByVal lintPort As Integer) As Boolean
        Try
            Dim lprocInfo As New ProcessStartInfo("netsh", "advfirewall firewall show rule name=all") With {
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .CreateNoWindow = True
            }

            Using lproc = Process.Start(lprocInfo)
                Dim lstrOutput As String = lproc.StandardOutput.ReadToEnd()
                lproc.WaitForExit()

                ' Check if the port is in the firewall rules
                Return Regex.IsMatch(lstrOutput, $"LocalPort:\s+{lintPort}\b")
            End Using
        Catch ex As Exception
            Console.WriteLine("Fehler beim Prüfen der Firewall-Regeln: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks the firewall policy first and adds an inbound TCP allow rule named "HTTP
    ''' &lt;port&gt;" only when no enabled rule covers the port. The add runs elevated and waits for
    ''' netsh to exit.
    ''' </summary>
    Public Sub EnsureFirewallRule(ByVal lintPort As Integer)
        Try
            If IsPortAllowedInFirewall(lintPort) Then
                WriteLog($"A firewall rule for port {lintPort} already exists.")
                Exit Sub
            End If

            Dim lstrRuleName = $"HTTP {lintPort}"
            Dim lstrNetsh = $"advfirewall firewall add rule name=""{lstrRuleName}"" dir=in action=allow protocol=TCP localport={lintPort}"
            Dim lproc As New ProcessStartInfo("netsh", lstrNetsh) With {
                .UseShellExecute = True,
                .Verb = "runas",
                .WindowStyle = ProcessWindowStyle.Hidden
            }

            Using proc As Process = Process.Start(lproc)
                proc.WaitForExit()
            End Using

            Console.WriteLine($"Firewall rule added for port {lintPort}.")

        Catch ex As Exception
            Console.WriteLine("Error adding firewall rule: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Goes through the firewall policy COM object by late binding. It checks only enabled inbound
    ''' TCP allow rules. "*" or "Any" matches every port; otherwise the comma list is checked for an
    ''' exact port or an inclusive range. For "80,3000-3010" and port 3005, the second part splits
    ''' into 3000 and 3010 and returns True.
    ''' </summary>
    Private Function IsPortAllowedInFirewall(ByVal lintPort As Integer) As Boolean
        Dim lobjPolicy = CreateObject("HNetCfg.FwPolicy2")
        Dim lobjRules = lobjPolicy.Rules

        For Each rule In lobjRules
            If Not rule.Enabled Then Continue For
            If rule.Direction <> 1 Then Continue For ' 1 = incoming
            If rule.Protocol <> 6 Then Continue For ' 6 = TCP
            If rule.Action <> 1 Then Continue For ' 1 = allow

            Dim lstrRulePorts As String = rule.LocalPorts.ToString()
            If lstrRulePorts = "*" OrElse String.Equals(lstrRulePorts, "Any", StringComparison.OrdinalIgnoreCase) Then Return True

            Dim lParts As String() = lstrRulePorts.Split(","c)
            For Each part In lParts
                Dim lstrTrimmedPart As String = part.Trim()

                ' Einzelner Port?
                If lstrTrimmedPart = lintPort.ToString() Then Return True

                ' Bereich wie 3000-3010?
                If lstrTrimmedPart.Contains("-") Then
                    Dim lRangeParts = lstrTrimmedPart.Split("-"c)
                    Dim lintStartPort, lintEndPort As Integer
                    If Integer.TryParse(lRangeParts(0), lintStartPort) AndAlso Integer.TryParse(lRangeParts(1), lintEndPort) Then
                        If lintPort >= lintStartPort AndAlso lintPort <= lintEndPort Then Return True
                    End If
                End If
            Next
        Next

        Return False
    End Function

    Public Function UrlAclExists(ByVal lintPort As Integer) As Boolean
        Try
            Dim lprocInfo As New ProcessStartInfo("netsh", "http show urlacl") With {
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .CreateNoWindow = True
            }

            Using lproc = Process.Start(lprocInfo)
                Dim lstrOutput As String = lproc.StandardOutput.ReadToEnd()
                lproc.WaitForExit()

                ' Check if the port is in the URL ACL list
                Dim lstrLines = lstrOutput.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                For Each lstrLine In lstrLines
                    If lstrLine.Trim().Contains($"://+:{lintPort}/") Then
                        Return True
                    End If
                Next
            End Using

            Return False
        Catch ex As Exception
            Console.WriteLine("Fehler beim Prüfen der URL-ACL: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Refills frmMain's COM port combo box with sorted port names and returns how many were found.
    ''' It touches the control directly, so it must run on the UI thread. Zero ports also writes a
    ''' log hint.
    ''' </summary>
    Public Function Get_ListAvailableComPorts() As Integer

        frmMain.cmbComPort.Items.Clear()

        Dim lstrPorts As String() = IO.Ports.SerialPort.GetPortNames()
        ' OrderBy compares the names as strings, so "COM10" sorts before "COM2".
        Dim lstrOrderedPorts As String() = lstrPorts.OrderBy(Function(p) p).ToArray()
        frmMain.cmbComPort.Items.AddRange(lstrOrderedPorts)

        If lstrOrderedPorts.Length = 0 Then
            WriteLog("No COM ports found. Is the MCP plugged in?")
            Return 0
        Else
            Return lstrOrderedPorts.Length
        End If

    End Function

    ''' <summary>
    ''' Writes the full exception text to CRASH_LOG.txt on the desktop, replacing any earlier crash
    ''' log.
    ''' </summary>
    Public Sub GlobalExceptionHandler(sender As Object, e As UnhandledExceptionEventArgs)
        Dim lclsException As Exception = DirectCast(e.ExceptionObject, Exception)
        IO.File.WriteAllText(IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Desktop, "CRASH_LOG.txt"), lclsException.ToString())
    End Sub

    ''' <summary>
    ''' Trims and lower-cases the ICAO and checks for "&lt;icao&gt;.json" in the given folder, so "
    ''' EDDF" looks for "eddf.json".
    ''' </summary>
    Public Function CheckBeyondATCAirportExists(ByVal lstrIcao As String, ByVal lstrBatcBaseDir As String) As Boolean
        Dim lstrJsonFile As String = lstrIcao.ToLower().Trim() & ".json"
        Return File.Exists(Path.Combine(lstrBatcBaseDir, lstrJsonFile))
    End Function

    ''' <summary>
    ''' Starts a background drain only if the flag moves from 0 to 1, so at most one writer appends
    ''' at a time and entries keep queue order. Each run opens the file once, writes everything
    ''' queued, and flushes.
    ''' </summary>
    Private Sub StartLogWriter()
        If Threading.Interlocked.CompareExchange(fintLogWriterRunning, 1, 0) <> 0 Then Return

        Task.Run(Sub()
                     Dim lbolFailed As Boolean = False
                     Try
                         Dim lstrLogDirectory = Path.GetDirectoryName(gstrLogFilePath)

                         ' Guards against a rooted path whose directory name is empty or Nothing.
                         If Not String.IsNullOrWhiteSpace(lstrLogDirectory) AndAlso Not Directory.Exists(lstrLogDirectory) Then
                             Directory.CreateDirectory(lstrLogDirectory)
                         End If

                         Using lFileStream As New FileStream(gstrLogFilePath, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                             Using lWriter As New StreamWriter(lFileStream)
                                 Dim lstrEntry As String = Nothing

                                 While fobjLogQueue.TryDequeue(lstrEntry)
                                     lWriter.WriteLine(lstrEntry)
                                 End While

                                 lWriter.Flush()
                             End Using
                         End Using

                     Catch ex As Exception
                         ' Entries stay queued; the next WriteLog call tries again.
                         lbolFailed = True
                     Finally
                         ' The flag is cleared before the queue is checked again, so an entry
                         ' enqueued after the drain loop ended still gets a writer. After a
                         ' failure no writer is started here, so a broken file cannot cause a
                         ' tight retry loop.
                         Threading.Interlocked.Exchange(fintLogWriterRunning, 0)

                         If Not lbolFailed AndAlso Not fobjLogQueue.IsEmpty Then
                             StartLogWriter()
                         End If
                     End Try
                 End Sub)

    End Sub

    ''' <summary>
    ''' Schedules at most one pending UI append. The callback empties the UI queue into one string
    ''' and appends it in a single call, so a burst of WriteLog calls becomes one text box update.
    ''' </summary>
    Private Sub ScheduleLogUiUpdate()
        If Threading.Interlocked.CompareExchange(fintLogUiUpdatePending, 1, 0) <> 0 Then Return

        ' Without a live window handle, BeginInvoke cannot be used. The flag is released and the
        ' entries stay queued until a later WriteLog schedules again.
        If My.Forms.m_frmMain Is Nothing OrElse frmMain.IsDisposed OrElse Not frmMain.IsHandleCreated Then
            Threading.Interlocked.Exchange(fintLogUiUpdatePending, 0)
            Return
        End If

        Try
            frmMain.BeginInvoke(Sub()
                                     Try
                                         Dim lobjBuilder As New StringBuilder()
                                         Dim lstrEntry As String = Nothing

                                         While fobjLogUiQueue.TryDequeue(lstrEntry)
                                             lobjBuilder.AppendLine(lstrEntry)
                                         End While

                                         ' The form can be closed between scheduling and running;
                                         ' a disposed log box is skipped while its batch is still
                                         ' dequeued.
                                         If lobjBuilder.Length > 0 AndAlso Not frmMain.txtLogEntrys.IsDisposed Then
                                             frmMain.txtLogEntrys.AppendText(lobjBuilder.ToString())
                                         End If

                                     Catch ex As Exception

                                     Finally
                                         ' Same release-then-recheck order as StartLogWriter, so
                                         ' entries arriving during the append are picked up by
                                         ' another scheduled update.
                                         Threading.Interlocked.Exchange(fintLogUiUpdatePending, 0)

                                         If Not fobjLogUiQueue.IsEmpty Then
                                             ScheduleLogUiUpdate()
                                         End If
                                     End Try
                                 End Sub)
        Catch ex As Exception
            ' BeginInvoke throws if the handle is destroyed in the meantime; releasing the flag
            ' lets later calls try again.
            Threading.Interlocked.Exchange(fintLogUiUpdatePending, 0)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Accepts "h:mm" or a plain minute count: "02:35" gives 155, "1:30:00" gives 90 because parts
    ''' after the second are ignored, and "95" gives 95. Blank, Nothing or unparseable text gives 0.
    ''' </summary>
    Public Function GetFlightTimeMinutes(ByVal lstrFlightTime As String) As Integer

        Try
            If String.IsNullOrWhiteSpace(lstrFlightTime) Then Return 0

            lstrFlightTime = lstrFlightTime.Trim()

            If lstrFlightTime.Contains(":"c) Then
                Dim lstrParts = lstrFlightTime.Split(":"c)
                If lstrParts.Length >= 2 Then
                    Dim lintHours As Integer = 0
                    Dim lintMinutes As Integer = 0
                    If Integer.TryParse(lstrParts(0), lintHours) AndAlso Integer.TryParse(lstrParts(1), lintMinutes) Then
                        Return lintHours * 60 + lintMinutes
                    End If
                End If
            End If

            Dim intTotalMinutes As Integer = 0
            If Integer.TryParse(lstrFlightTime, intTotalMinutes) Then
                Return intTotalMinutes
            End If

            Return 0

        Catch ex As Exception
            WriteLog("GetFlightTimeMinutes error: " & ex.Message)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' For departure then arrival, normalizes the ICAO and skips blanks and "---". It keeps
    ''' webroot\&lt;ICAO&gt;.geojson as a cache. Downloads run one airport at a time.
    ''' </summary>
    Public Async Function PreloadFlightAirports(ByVal lstrDepICAO As String, ByVal lstrArrICAO As String) As Task

        Dim lstrIcaos As String() = New String() {lstrDepICAO, lstrArrICAO}
        Dim lstrWebrootDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "webroot")

        For Each lstrRawICAO In lstrIcaos
            Dim lstrICAO As String = lstrRawICAO.Trim().ToUpperInvariant()

            If lstrICAO = "" OrElse lstrICAO = "---" Then Continue For

            Dim lstrTargetFile As String = Path.Combine(lstrWebrootDir, lstrICAO & ".geojson")
            Dim lbolNeedsUpdate As Boolean = False

            Dim ldatFileModTime As DateTime
            Dim ltsFileAge As TimeSpan

            If Not File.Exists(lstrTargetFile) Then
                ' File does not exist, we need to download it
                lbolNeedsUpdate = True
                WriteLog($"[PRE-FLIGHT] {lstrICAO} map not found locally. Download required.")
            Else
                ldatFileModTime = File.GetLastWriteTimeUtc(lstrTargetFile)
                ltsFileAge = DateTime.UtcNow - ldatFileModTime

                ' The age comes from the UTC write time: a file written 8.5 days ago is refreshed,
                ' while one 6.9 days old is used as is. A failed refresh leaves the old file in
                ' place.
                If ltsFileAge.TotalDays >= 7 Then
                    ' File exists but is older than 7 days, we need to update it
                    lbolNeedsUpdate = True
                    WriteLog($"[PRE-FLIGHT] {lstrICAO} map is {ltsFileAge.TotalDays:0.0} days old. Updating...")
                Else
                    ' File is recent enough, no need to update
                    WriteLog($"[PRE-FLIGHT] {lstrICAO} map is {ltsFileAge.TotalDays:0.0} days old. Using cached file.")
                End If
            End If

            If lbolNeedsUpdate Then
                Dim lobjManager As New AirportDataManager(lstrWebrootDir)
                Dim lbolSuccess As Boolean = Await lobjManager.UpdateAirportGeoJson(lstrICAO)

                If lbolSuccess Then
                    WriteLog($"[PRE-FLIGHT] {lstrICAO} map updated successfully.")
                ElseIf File.Exists(lstrTargetFile) Then
                    WriteLog($"[PRE-FLIGHT] Update for {lstrICAO} failed. Using existing cached file.")
                Else
                    WriteLog($"[PRE-FLIGHT] Failed to pre-load {lstrICAO}. Will retry during flight.")
                End If
            End If

        Next

    End Function

    ''' <summary>
    ''' Downloads a map only when the file is absent; existing files are kept regardless of age.
    ''' </summary>
    Public Async Function PreloadFlightAirports_V1(ByVal lstrDepICAO As String, ByVal lstrArrICAO As String) As Task
        Dim lstrIcaos As String() = New String() {lstrDepICAO, lstrArrICAO}

        For Each lstrRawICAO In lstrIcaos
            Dim lstrICAO As String = lstrRawICAO.Trim().ToUpperInvariant()

            If lstrICAO = "" OrElse lstrICAO = "---" Then Continue For

            Dim lstrTargetFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "webroot", lstrICAO & ".geojson")
            If File.Exists(lstrTargetFile) Then
                WriteLog($"[PRE-FLIGHT] {lstrICAO} already exists locally. Ready.")
                Continue For
            End If

            WriteLog($"[PRE-FLIGHT] Pre-loading map for {lstrICAO}...")
            Dim lstrWebrootDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "webroot")

            Dim lobjManager As New AirportDataManager(lstrWebrootDir)
            If Await lobjManager.UpdateAirportGeoJson(lstrICAO) Then
                WriteLog($"[PRE-FLIGHT] {lstrICAO} is ready.")
            Else
                WriteLog($"[PRE-FLIGHT] Failed to pre-load {lstrICAO}. Will retry during flight.")
            End If

        Next

    End Function

    ''' <summary>
    ''' Runs the directory scan on a pool thread. Bracketed tags are removed from each base name
    ''' before a case-insensitive comparison with lstrNamePart. A file tagged with the current time
    ''' of day wins; otherwise the first match in enumeration order is returned. The result is
    ''' Nothing when the folder is missing or nothing matches.
    ''' </summary>
    Public Async Function FindFileInFolderAsync(ByVal lstrFolder As String, ByVal lstrNamePart As String, Optional ByVal lstrExtension As String = Nothing) As Task(Of String)
        Return Await Task.Run(Function()
                                  If Not Directory.Exists(lstrFolder) Then Return Nothing

                                  ' The extension is given without a dot: "mp3" becomes the
                                  ' pattern "*.mp3".
                                  Dim lstrSearchPattern = If(String.IsNullOrEmpty(lstrExtension), "*.*", "*." & lstrExtension)
                                  Dim lstrCurrentTimeOfDay = GetTimeOfDayTag(gintLocalTime_Hour)
                                  Dim lstrFirstMatch As String = Nothing

                                  For Each lstrFilePath In Directory.EnumerateFiles(lstrFolder, lstrSearchPattern)

                                      Dim lstrFileName = Path.GetFileName(lstrFilePath)
                                      ' The lazy pattern removes each bracketed segment
                                      ' separately, so "Boarding [EVENING]" compares as
                                      ' "Boarding".
                                      Dim lstrNameWithoutTimeOfDay As String = Regex.Replace(Path.GetFileNameWithoutExtension(lstrFilePath), "\[.*?\]", "").Trim()

                                      If lstrNameWithoutTimeOfDay.Equals(lstrNamePart, StringComparison.OrdinalIgnoreCase) Then
                                          ' For "Welcome" at 9 local time, "Welcome [MORNING].mp3"
                                          ' is returned at once, while "Welcome.mp3" would only be
                                          ' remembered as the fallback.
                                          If lstrFileName.IndexOf($"[{lstrCurrentTimeOfDay}]", StringComparison.OrdinalIgnoreCase) >= 0 Then
                                              Return lstrFilePath
                                          End If
                                          If lstrFirstMatch Is Nothing Then lstrFirstMatch = lstrFilePath
                                      End If
                                  Next

                                  Return lstrFirstMatch
                              End Function)
    End Function

End Module
