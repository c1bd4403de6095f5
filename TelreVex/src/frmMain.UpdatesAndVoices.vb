' Gathers main-window work for update checks, airport data loading and pre-rendering cabin voice
' announcements. The update check registers AutoUpdaterOnCheckForUpdate with AutoUpdater before
' starting it. That handler logs the outcome and sets My.Settings.InfoUpdate, which
' Get_Load_UpdateInfo reads at the next start to open the updates page. Get_Full_Airport_Data
' returns a cached GeoJSON file from webroot, asking modNetwork to download it first when it is
' missing. Cabin audio generation builds each announcement's text and voice settings from Plan,
' checks a hash against the cached WAV, and synthesizes only the stale files inside a modal
' frmProgress; cmdCreateVoices_Click drives this and reports the result.
Imports System.IO
Imports AutoUpdaterDotNET
Imports Newtonsoft.Json.Linq

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Plays the crew take-off seating announcement mixed over the cabin ambient loop, with the
    ''' cockpit and background volume fields; both paths are resolved under the application start
    ''' folder.
    ''' </summary>
    Private Async Sub Button1_Click(sender As Object, e As EventArgs)
        Await AudioService.PlayOggWithMixerAsync(Path.Combine(Application.StartupPath, "Sounds\Cabin\SWR\CrewSeatsTakeoff.ogg"), Path.Combine(Application.StartupPath, "Sounds\Cabin\cabinambientloop.wav"), fsngCabinCockpitVolume, fsngCabinBackgroundVolume)
    End Sub
    ''' <summary>
    ''' Returns True once AutoUpdater.Start has returned on a worker thread, and False after a
    ''' message box if anything threw; whether an update exists arrives separately through
    ''' AutoUpdaterOnCheckForUpdate, not through this value.
    ''' </summary>
    Private Async Function Get_Check_Update() As Task(Of Boolean)
        Try
            ' 1) Remove the handler, just in case, so we don't accumulate duplicates:
            RemoveHandler AutoUpdater.CheckForUpdateEvent, AddressOf AutoUpdaterOnCheckForUpdate

            ' 2) Re-add the handler so that we can handle the update information:
            AddHandler AutoUpdater.CheckForUpdateEvent, AddressOf AutoUpdaterOnCheckForUpdate

            AutoUpdater.ReportErrors = True
            ' With Synchronous set, Start blocks until the check is done, so running it in
            ' Task.Run keeps that wait off the UI thread.
            AutoUpdater.Synchronous = True
            ' A fresh GUID makes each check send a different user agent string.
            AutoUpdater.HttpUserAgent = "AutoUpdater-" & Guid.NewGuid.ToString()


            Await Task.Run(Sub()
                               ' The configured UpdateXmlUrl is used; the fallback address applies
                               ' only when Config returns Nothing.
                               AutoUpdater.Start(If(Config("UpdateXmlUrl"), "https://www.updates.example/updater/update.xml"))
                           End Sub)


            Return True

        Catch ex As Exception
            MessageBox.Show($"Error starting the Updater: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Shows the program updates page once after an update was found (My.Settings.InfoUpdate, which
    ''' frmUpdate clears). The update check itself runs at every start.
    ''' </summary>
    Private Function Get_Load_UpdateInfo() As Boolean
        ' Always returns True, whether or not the page was found and shown.
        If My.Settings.InfoUpdate Then Get_LoadUpdatesText("TelreVex.html", "TelreVex - Program Updates")
        Return True
    End Function

    ''' <summary>
    ''' Shows an updates page of the program folder in frmUpdate, beside the main window, so the
    ''' start goes on. False when the file is missing.
    ''' </summary>
    Friend Function Get_LoadUpdatesText(lstrFile As String, lstrTitle As String) As Boolean
        ' The file is looked up in the application directory; when it is absent no form is
        ' created.
        If Not File.Exists(Path.Combine(My.Application.Info.DirectoryPath, lstrFile)) Then Return False
        Dim lfrmUpdate As New frmUpdate With {.Text = lstrTitle}
        ' Show with Me as owner is modeless, so this returns at once while the form stays above
        ' the main window.
        lfrmUpdate.Show(Me)
        Return True
    End Function

    ''' <summary>
    ''' Result of AutoUpdater.Start. A newer version is reported in the status bar and the log, and
    ''' marks the program updates page to be shown at the next start.
    ''' </summary>
    Private Sub AutoUpdaterOnCheckForUpdate(args As UpdateInfoEventArgs)
        ' An error takes precedence over the availability flag, so a failed check never sets
        ' InfoUpdate.
        If args.Error IsNot Nothing Then
            WriteLog("[UPDATE] Check failed: " & args.Error.Message)
        ElseIf args.IsUpdateAvailable Then
            WriteLog($"[UPDATE] Version {args.CurrentVersion} available (installed {args.InstalledVersion}): {args.DownloadURL}")
            My.Settings.InfoUpdate = True
            ' Saved at once so the next start sees the flag.
            My.Settings.Save()
            ' The handler can be raised off the UI thread because Start runs inside Task.Run, so
            ' the label change is marshalled with BeginInvoke.
            BeginInvoke(Sub() ToolStripStatusLabel.Text = $"Update {args.CurrentVersion} available!")
        Else
            WriteLog($"[UPDATE] No update available (installed {args.InstalledVersion}).")
        End If
    End Sub

    ''' <summary>
    ''' The ICAO code is upper-cased for the file name, so "eddf" and "EDDF" share
    ''' webroot\EDDF.geojson.
    ''' </summary>
    Public Async Function Get_Full_Airport_Data(lstrICAO As String) As Task(Of JObject)
        Try
            Dim baseFolder = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "webroot")

            Dim airportFileName = lstrICAO.ToUpperInvariant() & ".geojson"
            Dim airportFilePath = System.IO.Path.Combine(baseFolder, airportFileName)

            If Not File.Exists(airportFilePath) Then
                WriteLog($"[DATA] {airportFileName} not found. Starting unified download...")
                Await modNetwork.UpdateAirportGeoJson(lstrICAO)
            End If

            ' The file is checked again after the download instead of trusting the call, since it
            ' may still be missing.
            If File.Exists(airportFilePath) Then
                Dim json = File.ReadAllText(airportFilePath)
                WriteLog($"[DATA] Loaded {airportFileName} successfully.")
                Return JObject.Parse(json)
            Else
                WriteLog($"[ERROR] Could not retrieve data for {lstrICAO}.")
                ' A missing file yields an empty FeatureCollection that callers can still iterate;
                ' an exception, such as malformed JSON or a null code, yields a bare empty JObject
                ' instead.
                Return New JObject From {
                    {"type", "FeatureCollection"},
                    {"features", New JArray()}
                }
            End If
        Catch ex As Exception
            WriteLog($"Error in Get_Full_Airport_Data for {lstrICAO}: {ex.Message}")
            Return New JObject()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when all announcements are current, False when no plan is loaded or an
    ''' exception occurs, and otherwise frmProgress.GenerationSuccessful after its dialog closes.
    ''' </summary>
    Private Async Function GenerateCabinAnnouncementsAsync() As Task(Of Boolean)
        Try
            Cursor = Cursors.WaitCursor
            ' Lets the wait cursor appear before the work starts.
            Application.DoEvents()

            If Plan Is Nothing Then
                Return False
            End If

            ' A null or blank airline language falls back to "en"; for example " DE " becomes
            ' "de".
            Dim lstrLanguage As String = If(Plan.AirlineLanguage, "en").Trim().ToLowerInvariant()
            If String.IsNullOrWhiteSpace(lstrLanguage) Then lstrLanguage = "en"

            Dim lstrAirlineName As String = AirlineDatabase.GetCabinAirlineNameByICAO(Plan.Airline)
            Dim lstrCrewName As String = CabinCrewManager.CabinName
            Dim lintCrewSpeakerID As Integer = CabinCrewManager.SpeakerID

            Dim lstrCaptainWelcomeText As String = txtCaptainWelcome.Text.Trim()
            Dim lstrPilotName As String = txtPilotName.Text.Trim()
            Dim lstrAnnouncementsFolder As String = IO.Path.Combine(AppContext.BaseDirectory, "Sounds", "Cabin", "Announcements")
            IO.Directory.CreateDirectory(lstrAnnouncementsFolder)

            ' This order sets the progress steps and generation order; each key is also the
            ' announcement id passed to the builder.
            Dim larrAnnouncementsList() As (Key As String, FileName As String) = {
                                                        ("boardingcomplete", "boardingcomplete.wav"),
                                                        ("doorsautomatic", "doorsautomatic.wav"),
                                                        ("doorsmanual", "doorsmanual.wav"),
                                                        ("preparetakeoff", "preparetakeoff.wav"),
                                                        ("preparelanding", "preparelanding.wav"),
                                                        ("captainwelcome", "captainwelcome.wav"),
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

            ' Holds only the announcements whose WAV is stale, with everything synthesis needs, so
            ' the second phase builds no text.
            Dim lobjGenerateList As New List(Of (Key As String,
                                                  FileName As String,
                                                  WavPath As String,
                                                  Text As String,
                                                  TextEnglish As String,
                                                  CacheHash As String,
                                                  ForceEnglish As Boolean,
                                                  VoiceSettings As (SpeakerID As Integer, Speed As Single)))()

            ToolStripStatusLabel.Text = "Checking Cabin Audio..."
            tspCabinProgressBar.Visible = True
            tspCabinProgressBar.Minimum = 0
            tspCabinProgressBar.Maximum = larrAnnouncementsList.Length
            tspCabinProgressBar.Value = 0

            If tspCabinProgressBar.GetCurrentParent() IsNot Nothing Then
                tspCabinProgressBar.GetCurrentParent().Refresh()
            End If

            For lintIndex As Integer = 0 To larrAnnouncementsList.Length - 1
                Dim lAnnouncement = larrAnnouncementsList(lintIndex)

                ' An empty captain welcome is neither queued nor deleted, so any existing
                ' captainwelcome.wav stays as it is.
                If lAnnouncement.Key = "captainwelcome" AndAlso String.IsNullOrWhiteSpace(lstrCaptainWelcomeText) Then
                    WriteLog("[CAPTAIN] Welcome generation skipped - text is empty.")
                    tspCabinProgressBar.Value = lintIndex + 1
                    Await Task.Yield()
                    Continue For
                End If

                ' These five are rendered in English only, regardless of airline language, and get
                ' no second-language text.
                Dim lblnForceEnglish As Boolean =
                    lAnnouncement.Key = "boardingcomplete" OrElse
                    lAnnouncement.Key = "doorsautomatic" OrElse
                    lAnnouncement.Key = "doorsmanual" OrElse
                    lAnnouncement.Key = "preparetakeoff" OrElse
                    lAnnouncement.Key = "preparelanding"

                Dim lstrText As String
                Dim lstrTextEnglish As String

                If lAnnouncement.Key = "captainwelcome" Then
                    lstrText = lstrCaptainWelcomeText
                    ' The captain text is used as typed; for a non-English airline an English
                    ' version from PilotPAEngine is paired with it for the bilingual render.
                    lstrTextEnglish = If(lstrLanguage = "en", String.Empty, PilotPAEngine.BuildText_EN(Plan, PilotRole.Captain, lstrPilotName, True))
                ElseIf lblnForceEnglish Then
                    lstrText = CabinAnnouncementBuilder.BuildAnnouncement(lAnnouncement.Key, Plan, lstrAirlineName, lstrCrewName, "en")
                    lstrTextEnglish = String.Empty
                Else
                    ' Nothing leaves the language choice to the builder, while the second call
                    ' always asks for English.
                    lstrText = CabinAnnouncementBuilder.BuildAnnouncement(lAnnouncement.Key, Plan, lstrAirlineName, lstrCrewName, Nothing)
                    lstrTextEnglish = CabinAnnouncementBuilder.BuildAnnouncement(lAnnouncement.Key, Plan, lstrAirlineName, lstrCrewName, "en")
                End If

                Dim lintSpeakerID As Integer
                Select Case lAnnouncement.Key
                    Case "doorsautomatic", "doorsmanual", "preparetakeoff", "preparelanding", "captainwelcome"
                        lintSpeakerID = fintCaptainSpeakerID
                        ' Captain-voiced keys accept only speaker IDs 5 to 9; for example a
                        ' captain ID of 12 becomes 5.
                        If lintSpeakerID < 5 OrElse lintSpeakerID > 9 Then lintSpeakerID = 5
                    Case Else
                        lintSpeakerID = lintCrewSpeakerID
                End Select

                Dim lsngSpeed As Single
                ' The speed depends only on the ID, so a crew speaker with ID 7 also gets 1.08,
                ' while ID 2 gets 1.06.
                If lintSpeakerID >= 5 AndAlso lintSpeakerID <= 9 Then
                    lsngSpeed = 1.08F
                Else
                    lsngSpeed = 1.06F
                End If

                Dim lstrVoiceLanguage As String =
                    If(lblnForceEnglish, "en", lstrLanguage)

                ' The hash covers text, English text, voice language, speaker and speed, so
                ' changing any of them, such as the crew name inside the text, marks the WAV
                ' stale.
                Dim lstrCacheHash As String = CreateCabinCacheHash(lstrText, lstrTextEnglish, lstrVoiceLanguage, lintSpeakerID, lsngSpeed)
                Dim lstrWavPath As String = IO.Path.Combine(lstrAnnouncementsFolder, lAnnouncement.FileName)

                ' The stored value is the .hash file written beside the WAV after a successful
                ' render.
                If Not IsCabinWavCacheValid(lstrWavPath, lstrCacheHash) Then
                    lobjGenerateList.Add((lAnnouncement.Key, lAnnouncement.FileName, lstrWavPath, lstrText, lstrTextEnglish, lstrCacheHash, lblnForceEnglish, (lintSpeakerID, lsngSpeed)))
                End If

                tspCabinProgressBar.Value = lintIndex + 1
                Await Task.Yield()
            Next


            Dim llngTotal As Integer = lobjGenerateList.Count

            If llngTotal = 0 Then
                ToolStripStatusLabel.Text = "Cabin Audio is up to date."
                tspCabinProgressBar.Minimum = 0
                tspCabinProgressBar.Maximum = 1
                tspCabinProgressBar.Value = 0

                ' The short pause keeps the up-to-date message readable; returning here skips the
                ' progress dialog entirely.
                Await Task.Delay(750)

                tspCabinProgressBar.Visible = False
                ToolStripStatusLabel.Text = "Ready..."

                Return True
            End If

            ' SetWork hands the delegate to frmProgress, and its GenerationSuccessful property is
            ' returned once the modal dialog closes.
            Using lfrmProgress As New frmProgress()
                lfrmProgress.SetWork(
                    Async Function() As Task(Of Boolean)

                        WriteLog("[CABIN] Generating " & llngTotal.ToString() & " cabin announcements...")
                        ' One TTS manager is initialized once and reused for every queued file.
                        Dim lobjTts As New SupertonicTtsManager()
                        Await lobjTts.InitializeAsync()
                        Dim lintDone As Integer = 0

                        For Each lAnnouncement In lobjGenerateList

                            ' The old WAV and MP3 are removed first, so a failed render leaves no
                            ' outdated audio under the current name.
                            If File.Exists(lAnnouncement.WavPath) Then
                                File.Delete(lAnnouncement.WavPath)
                            End If

                            Dim lMP3Path As String = IO.Path.ChangeExtension(lAnnouncement.WavPath, ".mp3")
                            If File.Exists(lMP3Path) Then
                                File.Delete(lMP3Path)
                            End If

                            lfrmProgress.UpdateStatus("Generating Cabin Audio...", $"{lintDone + 1}/{llngTotal}")
                            Dim lbolGenerated As Boolean
                            If lAnnouncement.ForceEnglish Then
                                ' English-only keys use the single-language call with "en"; the
                                ' others use the bilingual call with the airline language.
                                lbolGenerated = Await lobjTts.GenerateCabinAnnouncementAsync(lAnnouncement.Text, lAnnouncement.WavPath, "en", lAnnouncement.VoiceSettings.SpeakerID, lAnnouncement.VoiceSettings.Speed, 8)
                            Else
                                lbolGenerated = Await lobjTts.GenerateCabinBilingualAnnouncementAsync(lAnnouncement.Text, lAnnouncement.TextEnglish, lAnnouncement.WavPath, lstrLanguage, lAnnouncement.VoiceSettings.SpeakerID, lAnnouncement.VoiceSettings.Speed, 8)
                            End If
                            ' Stops at the first failure; what was made keeps its hash, the rest stays stale.
                            If Not lbolGenerated Then
                                WriteLog("Cabin Audio generation failed: " & lAnnouncement.Key)
                                Return False
                            End If
                            ' Normalizing comes before writing the hash, so a hash file exists
                            ' only for a finished, normalized WAV.
                            lobjTts.NormalizeWavFile(lAnnouncement.WavPath, -1.0F)
                            File.WriteAllText(lAnnouncement.WavPath & ".hash", lAnnouncement.CacheHash)
                            lintDone += 1
                        Next

                        Return True

                    End Function)

                lfrmProgress.StartPosition = FormStartPosition.CenterParent
                ' Copies the main window's TopMost so the dialog is not hidden behind it.
                lfrmProgress.TopMost = TopMost
                lfrmProgress.ShowDialog(Me)

                Return lfrmProgress.GenerationSuccessful
            End Using

        Catch ex As Exception
            WriteLog("GenerateCabinAnnouncementsAsync Error: " & ex.Message)
            tspCabinProgressBar.Value = 0
            ToolStripStatusLabel.Text = "Cabin Audio generation failed."
            Return False
        Finally
            ' Runs on every exit, including the early return for a missing plan, hiding the bar
            ' and restoring the cursor.
            tspCabinProgressBar.Visible = False
            Cursor = Cursors.Default
        End Try
    End Function

    Private Async Sub cmdCreateVoices_Click(sender As Object, e As EventArgs) Handles cmdCreateVoices.Click
        Try
            ' Checked here too so the user gets a message instead of a plain failure.
            If Plan Is Nothing Then
                MessageBox.Show("Please load a SimBrief flight plan first.", "TelreVex", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Disabled to prevent a second concurrent run; the Finally re-enables it on every
            ' path, including the failure returns.
            cmdCreateVoices.Enabled = False

            Dim ok As Boolean = Await GenerateCabinAnnouncementsAsync()

            If Not ok Then
                MessageBox.Show("Voice generation failed.", "TelreVex", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            MessageBox.Show("Voice files are ready.", "TelreVex", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            WriteLog("Create Voices error: " & ex.Message)
            MessageBox.Show("Voice generation failed." & Environment.NewLine & Environment.NewLine & ex.Message, "TelreVex", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            cmdCreateVoices.Enabled = True
        End Try
    End Sub
End Class
