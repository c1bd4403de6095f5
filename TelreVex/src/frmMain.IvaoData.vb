' Part of the main form that prepares cabin announcement audio, loads a SimBrief flight plan into
' the screen, and fetches the IVAO whazzup feed. The cabin generator works in two passes. First it
' builds each announcement's text and a hash of text, language, speaker and speed, and queues
' every WAV whose cached hash does not match. Then it synthesizes only the queued files,
' normalizes them and writes a ".hash" file next to each. Both passes report through
' tspCabinProgressBar and ToolStripStatusLabel, and both the cabin generator and the flight plan
' loader read the form's shared Plan object.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Media
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.Json
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports AutoUpdaterDotNET
Imports TelreVex.VPS
Imports Microsoft.FlightSimulator.SimConnect
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports NVorbis.NAudioSupport
Imports QRCoder
Imports System.Net.Sockets
Imports System.Threading.Tasks


Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Returns True when every WAV is already current or has been generated, and False when Plan is
    ''' missing, a synthesis fails or an exception occurs; the Finally block restores the cursor on
    ''' every one of these paths.
    ''' </summary>
    Private Async Function GenerateCabinAnnouncementsAsync_V1() As Task(Of Boolean)
        Try
            Cursor = Cursors.WaitCursor
            ' Pumps pending messages so the wait cursor appears before the work starts.
            Application.DoEvents()

            If Plan Is Nothing Then
                Return False
            End If

            ' A Nothing language falls back to "en", while a whitespace-only value becomes empty
            ' after Trim and is caught by the next line; for example " DE " becomes "de".
            Dim strCabinLanguage As String = If(Plan.AirlineLanguage, "en").Trim().ToLowerInvariant()
            If String.IsNullOrWhiteSpace(strCabinLanguage) Then strCabinLanguage = "en"

            Dim strAirlineName As String = AirlineDatabase.GetCabinAirlineNameByICAO(Plan.Airline)
            Dim strCrewChief As String = CabinCrewManager.CabinName
            Dim intCabinSpeaker As Integer = CabinCrewManager.SpeakerID
            ' The folder is created below so that writing WAV and hash files cannot fail on a
            ' first run.
            Dim strSoundsDir As String = Path.Combine(AppContext.BaseDirectory, "Sounds", "Cabin", "Announcements")

            ' Each pair holds the key passed to the text builder and the WAV file name inside the
            ' sounds folder; the entry count also sets the check-phase progress maximum.
            Dim listAnnouncement As (String, String)() = {
                ("boardingcomplete", "boardingcomplete.wav"),
                ("doorsautomatic", "doorsautomatic.wav"),
                ("doorsmanual", "doorsmanual.wav"),
                ("preparetakeoff", "preparetakeoff.wav"),
                ("preparelanding", "preparelanding.wav"),
                ("welcome", "welcome.wav"),
                ("safety", "safety.wav"),
                ("crewclimb", "crewclimb.wav"),
                ("cruise", "cruise.wav"),
                ("electronicdevices", "electronicdevices.wav"),
                ("turbulence", "turbulence.wav"),
                ("descent", "descent.wav"),
                ("beforelanding", "beforelanding.wav"),
                ("afterlanding", "afterlanding.wav")
            }

            Directory.CreateDirectory(strSoundsDir)

            ' Tuple fields in order: key, file name, full path, text, English text, hash,
            ' force-English flag, speaker, speed; the generation loop reads them by Item number,
            ' so this order must stay as it is.
            Dim listMissing As New List(Of (String, String, String, String, String, String, Boolean, Integer, Single))()

            ' --- Progressbar GUI setup ---
            ToolStripStatusLabel.Text = "Checking Cabin Audio..."
            tspCabinProgressBar.Visible = True
            tspCabinProgressBar.Minimum = 0
            tspCabinProgressBar.Maximum = listAnnouncement.Length
            tspCabinProgressBar.Value = 0
            If tspCabinProgressBar.GetCurrentParent() IsNot Nothing Then tspCabinProgressBar.GetCurrentParent().Refresh()

            For i As Integer = 0 To listAnnouncement.Length - 1
                Dim fileEntry = listAnnouncement(i)

                Dim strAnnouncement As String = fileEntry.Item1
                Dim strWavFile As String = Path.Combine(strSoundsDir, fileEntry.Item2)
                ' When blnForceEnglish is True, only one text is built, with "en" passed, and the second
                ' text stays empty. These entries are then generated as a single-language file,
                ' and the other entries become two-language files.
                Dim blnForceEnglish As Boolean =
                    (strAnnouncement = "boardingcomplete" OrElse strAnnouncement = "doorsautomatic" OrElse
               strAnnouncement = "doorsmanual" OrElse strAnnouncement = "preparetakeoff" OrElse
               strAnnouncement = "preparelanding")

                Dim strText As String
                Dim strTextEnglish As String

                If blnForceEnglish Then
                    strText = CabinAnnouncementBuilder.BuildAnnouncement(strAnnouncement, Plan, strAirlineName, strCrewChief, "en")
                    strTextEnglish = String.Empty
                Else
                    strText = CabinAnnouncementBuilder.BuildAnnouncement(strAnnouncement, Plan, strAirlineName, strCrewChief, Nothing)
                    strTextEnglish = CabinAnnouncementBuilder.BuildAnnouncement(strAnnouncement, Plan, strAirlineName, strCrewChief, "en")
                End If


                ' === Cache Invalidation: Use same logic as SupertonicTtsManager ===
                Dim intSpeakerForHash As Integer = intCabinSpeaker
                ' The four door, takeoff and landing entries use the captain's speaker, limited to
                ' 5..9 with 5 as the fallback, so a captain ID of 12 hashes and speaks as 5;
                ' boardingcomplete is English-only but keeps the cabin speaker.
                Select Case strAnnouncement
                    Case "doorsautomatic", "doorsmanual", "preparetakeoff", "preparelanding"
                        intSpeakerForHash = fintCaptainSpeakerID
                        If intSpeakerForHash < 5 OrElse intSpeakerForHash > 9 Then intSpeakerForHash = 5
                End Select
                ' Speakers 5 to 9 get speed 1.08 and all others 1.06, so a cabin speaker of 2
                ' gives 1.06, while the captain entries always give 1.08 after the clamp.
                Dim sngSpeedForHash As Single = If(intSpeakerForHash >= 5 AndAlso intSpeakerForHash <= 9, 1.08F, 1.06F)
                ' The hash covers both texts, the language, the speaker and the speed, so changing
                ' any of them makes the cached WAV stale. Entries with blnForceEnglish hash with "en"
                ' whatever the airline language is.
                Dim strHash As String = CreateCabinCacheHash(strText, strTextEnglish, If(blnForceEnglish, "en", strCabinLanguage),
                                                  intSpeakerForHash,
                                                  sngSpeedForHash)

                ' Stale entries are queued with their texts, hash, speaker and speed, so the
                ' generation pass does not rebuild or rehash anything.
                If Not IsCabinWavCacheValid(strWavFile, strHash) Then
                    listMissing.Add((fileEntry.Item1, fileEntry.Item2, strWavFile, strText, strTextEnglish, strHash, blnForceEnglish,
                            intSpeakerForHash, sngSpeedForHash))
                End If

                ' --- Update progressbar in check phase ---
                tspCabinProgressBar.Value = i + 1
                Await Task.Yield() ' lässt GUI aktualisieren
            Next

            Dim intTotal As Integer = listMissing.Count
            ' Nothing is stale: the status shows for 750 ms, the bar is hidden, and the method
            ' returns True without starting the TTS engine.
            If intTotal = 0 Then
                ToolStripStatusLabel.Text = "Cabin Audio is up to date."
                tspCabinProgressBar.Minimum = 0
                tspCabinProgressBar.Maximum = 1
                tspCabinProgressBar.Value = 0
                Await Task.Delay(750)
                tspCabinProgressBar.Visible = False
                ToolStripStatusLabel.Text = "Ready..."
                Return True
            End If

            ' --- Start generation ---
            Dim manager As New SupertonicTtsManager()
            ' The speech engine is only initialized when at least one file needs generating.
            Await manager.InitializeAsync()

            ' The bar is rescaled to the queued count, so three stale files give a maximum of 3.
            tspCabinProgressBar.Minimum = 0
            tspCabinProgressBar.Maximum = intTotal
            tspCabinProgressBar.Value = 0
            tspCabinProgressBar.Visible = True

            ' === GENERATE NEW WAVs ===
            For intIndex As Integer = 0 To listMissing.Count - 1
                Dim item = listMissing(intIndex)
                ToolStripStatusLabel.Text = $"Generating Cabin Audio... {intIndex + 1}/{intTotal}"
                Await Task.Yield()

                ' item is a copy of a value tuple, so the replacement below changes only this copy
                ' and not the list entry.
                Dim blnForceEnglish As Boolean = item.Item7

                ' --- Captain overwrite fix (only for English sentence, not bilingual DE) ---
                If Not blnForceEnglish AndAlso strCabinLanguage = "de" Then
                    ' For German bilingual entries the first text is altered just before
                    ' synthesis; the hash was computed from the unaltered text, so the cache check
                    ' still matches on later runs.
                    item.Item4 = item.Item4.Replace("Maître de Cabine", "Mätre de Kabin")
                End If

                ' Generate: EN by default, EN+DE when the capatin makes DE welcome speech
                Dim ok As Boolean
                If blnForceEnglish Then
                    ' English-only entries are synthesized as a single language with "en"; the
                    ' speaker and speed used here are the same ones that went into the hash.
                    ok = Await manager.GenerateCabinAnnouncementAsync(item.Item4, item.Item3, "en", item.Item8, item.Item9, 8)
                Else
                    ok = Await manager.GenerateCabinBilingualAnnouncementAsync(item.Item4, item.Item5, item.Item3, strCabinLanguage, item.Item8, item.Item9, 8)
                End If
                ' The first failure stops the remaining queue, but files finished earlier already
                ' have their hash files, so a later run skips them.
                If Not ok Then
                    WriteLog("Cabin Audio generation failed: " & $"{item.Item1}")
                    ToolStripStatusLabel.Text = "Cabin Audio generation failed: " & $"{item.Item1}"
                    tspCabinProgressBar.Value = 0
                    tspCabinProgressBar.Visible = False
                    Return False
                End If
                ' The hash file is written only after synthesis and normalization succeed, so if
                ' either throws, the WAV stays stale and is regenerated next time.
                manager.NormalizeWavFile(item.Item3, -1.0F)
                ' The cache marker path is the WAV path with ".hash" appended.
                File.WriteAllText(item.Item3 & ".hash", item.Item6)
                tspCabinProgressBar.Value = intIndex + 1
                If tspCabinProgressBar.GetCurrentParent() IsNot Nothing Then tspCabinProgressBar.GetCurrentParent().Refresh()
            Next

            ToolStripStatusLabel.Text = String.Format("Cabin Audio ready. {0} file(s) generated.", intTotal)
            Await Task.Delay(1000)
            tspCabinProgressBar.Value = 0
            tspCabinProgressBar.Visible = False
            ToolStripStatusLabel.Text = "Ready..."
            Return True

        Catch ex As Exception
            ' Any exception is logged and reported in the status bar, and the method returns
            ' False.
            WriteLog("GenerateCabinAnnouncementsAsync Error: " & ex.Message)
            tspCabinProgressBar.Value = 0
            ToolStripStatusLabel.Text = "Cabin Audio generation failed."
            Return False
        Finally
            Cursor = Cursors.Default
        End Try
    End Function

    ''' <summary>
    ''' Returns False if the route load fails or anything throws; otherwise it fills the SimBrief
    ''' labels from Plan and returns True.
    ''' </summary>
    Private Async Function Get_SimBrief_FlightPlan_V1() As Task(Of Boolean)
        Try
            Dim Client As New SimBriefClient()
            Dim enmPilotRole As PilotRole

            ' Route auslesen – wartet auf Abschluss!
            Dim blnRouteOK = Await Client.LoadSimBriefFlightPlanRoute(fstrSimBriefID)
            If Not blnRouteOK Then
                Return False
            End If

            ' Clears the web server's last calculated route so that a route from an earlier plan
            ' is not kept for the new one.
            WebServer.LastCalculatedRoute = Nothing

            ' Build Captain Welcome Text
            If Not String.IsNullOrEmpty(fstrCabinPilotName) Then
                Plan.CaptainName = fstrCabinPilotName
            End If
            Dim strPilotText = PilotPAEngine.BuildText_DE(Plan, enmPilotRole, Plan.CaptainName)
            ' An empty result leaves the existing welcome text in place.
            If Not String.IsNullOrEmpty(strPilotText) Then txtCaptainWelcome.Text = strPilotText

            ' Selects the language for the city names; unlike the cabin generator, this value is
            ' not trimmed.
            Dim strAirlineLang As String = (If(Plan.AirlineLanguage, "en")).ToLowerInvariant()


            ' If Plan.Airline is Nothing, ToUpper throws, and the Catch turns that into a logged
            ' False.
            lblSimBriefFlight.Text = Plan.Airline.ToUpper & " " & Plan.FlightNumber
            lblSimBriefAirline.Text = AirlineDatabase.GetAirlineNameByICAO(Plan.Airline)
            lblSimBriefOrigin.Text = Plan.DepartureICAO
            lblSimBriefDestination.Text = Plan.ArrivalICAO
            lblSimBriefCruiseAltitude.Text = Plan.CruiseAltitude
            lblSimBriefDepartureName.Text = CityNameDatabase.GetName(Plan.DepartureNameEN, strAirlineLang)
            lblSimBriefDestinationName.Text = CityNameDatabase.GetName(Plan.DestinationNameEN, strAirlineLang)
            lblSimBriefFlightTime.Text = Plan.FlightTime
            lblSimBriefArrivalTime.Text = Plan.ArrivalTime
            txtPilotName.Text = Plan.CaptainName

            WriteLog("FlightPlan successfuly loaded: " & Plan.Airline & " " & Plan.FlightNumber)
            Return True
        Catch ex As Exception
            WriteLog("Error to load FlightPlan: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A single HttpClient is shared by every call so its connections are reused instead of opening
    ''' a new client for each poll.
    ''' </summary>
    Private Shared ReadOnly _mainClient As New HttpClient()

    ''' <summary>
    ''' Returns the parsed feed, or Nothing on a non-success status, an empty body or any exception,
    ''' including invalid JSON from Parse.
    ''' </summary>
    Public Async Function Get_Loading_IVAO_Data() As Task(Of JObject)
        Try
            'NETWORK POLLING
            Dim ivaoApiUrl As String = If(Config("IvaoWhazzupUrl"), "https://api.ivao.aero/v2/tracker/whazzup")

            Dim request As New HttpRequestMessage(HttpMethod.Get, ivaoApiUrl)
            ' The User-Agent is set on each request rather than on the shared client's default
            ' headers, so the shared client is never modified.
            request.Headers.UserAgent.ParseAdd("MyApp/1.0 (info@contact.example)")


            ' ResponseHeadersRead completes once the headers arrive, so a failing status is
            ' detected before any body is downloaded.
            Using response As HttpResponseMessage = Await _mainClient.SendAsync(request, HttpCompletionOption.ResponseHeadersRead)
                If Not response.IsSuccessStatusCode Then
                    WriteLog("IVAO API Error: " & response.StatusCode.ToString())
                    Return Nothing
                End If

                Using stream = Await response.Content.ReadAsStreamAsync()
                    Using reader As New StreamReader(stream, Encoding.UTF8)
                        Dim responseBody As String = Await reader.ReadToEndAsync()

                        ' A blank body returns Nothing instead of letting JObject.Parse throw.
                        If String.IsNullOrWhiteSpace(responseBody) Then Return Nothing
                        Return JObject.Parse(responseBody)


                    End Using
                End Using
            End Using
        Catch ex As Exception
            WriteLog("Error IVAO loading Data: " & ex.Message)
            Return Nothing
        End Try
    End Function

End Class
