' Builds a small dark-themed WinForms dialog that turns one aircraft's checklist text into spoken
' WAV files with the Supertonic text-to-speech manager. The caller sets AircraftProvider,
' AircraftVersion and the two speaker IDs before the form loads. Load lays out the controls, and
' InitializeChecklistVoices fills the CoPilot voice list from those IDs. Clicking Generate runs
' GenerateAllWavFilesAsync, which maps provider and version to an aircraft name and reads
' checklists.xml and checklistdata.xml into a dictionary of relative WAV path to spoken text. It
' then synthesizes and normalizes each file under Sounds\Checklists\<aircraft>, choosing the
' speaker from each file's CoPilot or Pilot subfolder, and saves the CoPilot voice as an app
' setting only after every file succeeded.
Imports System.IO
Imports System.Linq
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports System.Drawing.Text
Imports System.Drawing
Imports NAudio.Wave

Public Class frmChecklistWavGenerator
    Private Const FBOL_GENERATE_ALL_AIRCRAFT As Boolean = False

    ''' <summary>
    ''' Read by GetChecklistAircraftName together with AircraftVersion and shown in the header label
    ''' at load, so both must be set before the form is shown.
    ''' </summary>
    Public Property AircraftProvider As String = ""
    Public Property AircraftVersion As String = ""
    ''' <summary>
    ''' Speaker IDs run 0 to 9: IDs up to 4 display as Female (ID + 1) and higher ones as Male (ID -
    ''' 4), so the default 5 is Male 1 and the CoPilot default 0 is Female 1.
    ''' </summary>
    Public Property CaptainSpeakerID As Integer = 5
    ''' <summary>
    ''' May be rewritten by InitializeChecklistVoices when the requested voice is not offered in the
    ''' list, and by CoPilotVoiceChanged on every selection.
    ''' </summary>
    Public Property CoPilotSpeakerID As Integer = 0

    Private ReadOnly fobjBtnGenerateAll As New Button()
    Private ReadOnly fobjBtnClose As New Button()
    Private ReadOnly fobjProgress As New ProgressBar()
    Private ReadOnly fobjLog As New TextBox()
    Private ReadOnly fobjLblStatus As New Label()
    Private fobjLblCaptainVoice As New Label()
    Private fobjLblCoPilotVoice As New Label()
    Private fobjCmbCoPilotVoice As New ComboBox()

    <System.Runtime.InteropServices.DllImport("dwmapi.dll")>
    Private Shared Function DwmSetWindowAttribute(ByVal hwnd As IntPtr, ByVal dwAttribute As Integer, ByRef pvAttribute As Integer, ByVal cbAttribute As Integer) As Integer
    End Function

    ''' <summary>
    ''' Asks the Desktop Window Manager to recolour the caption, passing each colour as a Win32
    ''' COLORREF by reference with a 4-byte size; the return value is not checked and any exception
    ''' is swallowed, so the form keeps its default title bar on failure.
    ''' </summary>
    Private Sub ApplyDarkTitleBar()
        Try
            Dim lintHeaderColor As Integer = ColorTranslator.ToWin32(Color.FromArgb(22, 26, 33))
            DwmSetWindowAttribute(Me.Handle, 35, lintHeaderColor, 4)

            Dim lintTextColor As Integer = ColorTranslator.ToWin32(Color.White)
            DwmSetWindowAttribute(Me.Handle, 36, lintTextColor, 4)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds the whole layout in code, stacked top to bottom: header labels, the voice row at
    ''' y=160 via InitializeChecklistVoices, then the Generate button, progress bar, status label,
    ''' log box and Close button.
    ''' </summary>
    Private Sub frmChecklistWavGenerator_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "TelreVex - Checklist WAV Generator"
        Me.ShowIcon = True
        ' Clones the main form's icon so this dialog holds its own Icon instance.
        Me.Icon = CType(frmMain.Icon.Clone(), Icon)

        TelreVexChecklistTheme.Apply(Me)
        Me.ApplyDarkTitleBar()

        Dim lblAircraft As New Label() With {
            .Text = "Aircraft: " & AircraftProvider & " - " & AircraftVersion,
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .ForeColor = Color.FromArgb(32, 40, 51),
            .Location = New Point(20, 100),
            .Size = New Size(460, 25)
        }
        Me.Controls.Add(lblAircraft)

        Dim lblTitle As New Label() With {
            .Text = "Generate checklist WAV files using Supertonic AI.",
            .Location = New Point(20, 130),
            .Size = New Size(460, 22),
            .Font = New Font("Segoe UI", 9),
            .ForeColor = Color.FromArgb(77, 89, 106)
        }
        Me.Controls.Add(lblTitle)

        InitializeChecklistVoices()

        fobjBtnGenerateAll.Text = "Generate Checklist WAV Files"
        fobjBtnGenerateAll.Location = New Point(20, 195)
        fobjBtnGenerateAll.Size = New Size(85, 28)
        ' StyleButton resets Size to 85x28, so any different size must be set after this call, not
        ' before it.
        StyleButton(fobjBtnGenerateAll)
        AddHandler fobjBtnGenerateAll.Click, AddressOf GenerateAll_Click
        Me.Controls.Add(fobjBtnGenerateAll)

        fobjProgress.Location = New Point(20, 245)
        fobjProgress.Size = New Size(460, 20)
        fobjProgress.Minimum = 0
        ' This 0–100 range only applies until generation starts; GenerateAllWavFilesAsync resets
        ' Maximum to the file count.
        fobjProgress.Maximum = 100
        Me.Controls.Add(fobjProgress)

        fobjLblStatus.Text = "Ready."
        fobjLblStatus.Location = New Point(20, 280)
        fobjLblStatus.Size = New Size(460, 22)
        fobjLblStatus.ForeColor = Color.FromArgb(77, 89, 106)
        Me.Controls.Add(fobjLblStatus)

        fobjLog.Location = New Point(20, 310)
        fobjLog.Size = New Size(460, 165)
        fobjLog.Multiline = True
        fobjLog.ReadOnly = True
        fobjLog.ScrollBars = ScrollBars.Vertical
        fobjLog.BackColor = Color.FromArgb(43, 52, 65)
        fobjLog.ForeColor = Color.White
        fobjLog.Font = New Font("Consolas", 9)
        Me.Controls.Add(fobjLog)

        fobjBtnClose.Text = "Close"
        fobjBtnClose.Location = New Point(395, 495)
        fobjBtnClose.Size = New Size(85, 28)
        StyleButton(fobjBtnClose)
        ' Close is disabled while generation runs, so this button cannot close the form in the
        ' middle of a run.
        AddHandler fobjBtnClose.Click, Sub(sender2, e2) Me.Close()
        Me.Controls.Add(fobjBtnClose)

        ToolTip.SetToolTip(fobjBtnGenerateAll, "Generate AI voice WAV files for the selected aircraft checklist.")
        ToolTip.SetToolTip(fobjBtnClose, "Close the Checklist WAV Generator.")
    End Sub

    ' Sets up dynamic Captain and CoPilot checklist voice labels and dropdown values.
    Private Sub InitializeChecklistVoices()
        ' ID 6 is never offered (the list loop below skips it), so a Captain on 6 is moved to 9,
        ' which displays as Male 5.
        If CaptainSpeakerID = 6 Then
            CaptainSpeakerID = 9
        End If

        Dim lstrCaptainVoice As String
        ' Example: ID 3 gives Female 4, ID 7 gives Male 3.
        If CaptainSpeakerID <= 4 Then
            lstrCaptainVoice = "Female " & (CaptainSpeakerID + 1).ToString()
        Else
            lstrCaptainVoice = "Male " & (CaptainSpeakerID - 4).ToString()
        End If

        fobjLblCaptainVoice.Text = "Captain Voice: " & lstrCaptainVoice
        fobjLblCaptainVoice.Location = New Point(20, 160)
        fobjLblCaptainVoice.Size = New Size(200, 22)
        fobjLblCaptainVoice.Font = New Font("Segoe UI", 9)
        fobjLblCaptainVoice.ForeColor = Color.FromArgb(32, 40, 51)
        Me.Controls.Add(fobjLblCaptainVoice)

        fobjLblCoPilotVoice.Text = "CoPilot Voice:"
        fobjLblCoPilotVoice.Location = New Point(235, 160)
        fobjLblCoPilotVoice.Size = New Size(95, 22)
        fobjLblCoPilotVoice.Font = New Font("Segoe UI", 9)
        fobjLblCoPilotVoice.ForeColor = Color.FromArgb(32, 40, 51)
        Me.Controls.Add(fobjLblCoPilotVoice)

        fobjCmbCoPilotVoice.Location = New Point(335, 160)
        fobjCmbCoPilotVoice.Size = New Size(145, 28)
        fobjCmbCoPilotVoice.Font = New Font("Segoe UI", 9)
        fobjCmbCoPilotVoice.DropDownStyle = ComboBoxStyle.DropDownList
        fobjCmbCoPilotVoice.Items.Clear()

        ' Lists IDs 0–9 except the Captain's and 6, so the CoPilot can never share the Captain's
        ' voice; with the default Captain 5 the list is Female 1–5, Male 3, Male 4, Male 5.
        For lintIndex As Integer = 0 To 9
            If lintIndex <> CaptainSpeakerID AndAlso lintIndex <> 6 Then
                Dim lstrVoiceName As String
                If lintIndex <= 4 Then
                    lstrVoiceName = "Female " & (lintIndex + 1).ToString()
                Else
                    lstrVoiceName = "Male " & (lintIndex - 4).ToString()
                End If

                fobjCmbCoPilotVoice.Items.Add(lstrVoiceName)
            End If
        Next

        Dim lstrSelectedVoice As String
        If CoPilotSpeakerID <= 4 Then
            lstrSelectedVoice = "Female " & (CoPilotSpeakerID + 1).ToString()
        Else
            lstrSelectedVoice = "Male " & (CoPilotSpeakerID - 4).ToString()
        End If

        ' If the stored CoPilot ID is not listed (for example it equals the Captain's ID or is 6),
        ' Male 5 is picked instead, or the first entry when the Captain already holds Male 5.
        If fobjCmbCoPilotVoice.Items.Contains(lstrSelectedVoice) Then
            fobjCmbCoPilotVoice.SelectedItem = lstrSelectedVoice
        ElseIf fobjCmbCoPilotVoice.Items.Contains("Male 5") Then
            fobjCmbCoPilotVoice.SelectedItem = "Male 5"
        ElseIf fobjCmbCoPilotVoice.Items.Count > 0 Then
            fobjCmbCoPilotVoice.SelectedIndex = 0
        End If

        ' Removing before adding keeps exactly one subscription if this setup runs again;
        ' attaching after the initial selection means that selection is not logged.
        RemoveHandler fobjCmbCoPilotVoice.SelectedIndexChanged, AddressOf CoPilotVoiceChanged
        AddHandler fobjCmbCoPilotVoice.SelectedIndexChanged, AddressOf CoPilotVoiceChanged
        Me.Controls.Add(fobjCmbCoPilotVoice)

        ' Converts the selected name back to an ID so CoPilotSpeakerID matches what the list
        ' shows, e.g. Male 5 gives 5 + 4 = 9 and Female 1 gives 0; this repeats the parsing in
        ' CoPilotVoiceChanged, so both must change together if the naming scheme changes.
        If fobjCmbCoPilotVoice.SelectedItem IsNot Nothing Then
            Dim lstrCoPilotVoice As String = fobjCmbCoPilotVoice.SelectedItem.ToString()
            Dim lintSpeakerNumber As Integer

            If Integer.TryParse(lstrCoPilotVoice.Split(" "c).Last(), lintSpeakerNumber) Then
                If lstrCoPilotVoice.StartsWith("Female") Then
                    CoPilotSpeakerID = lintSpeakerNumber - 1
                ElseIf lstrCoPilotVoice.StartsWith("Male") Then
                    CoPilotSpeakerID = lintSpeakerNumber + 4
                End If
            End If
        End If
    End Sub

    ' Stores the selected Checklist CoPilot voice and logs the selection.
    Private Sub CoPilotVoiceChanged(sender As Object, e As EventArgs)
        If fobjCmbCoPilotVoice.SelectedItem Is Nothing Then Exit Sub

        Dim lstrCoPilotVoice As String = fobjCmbCoPilotVoice.SelectedItem.ToString()
        Dim lintSpeakerNumber As Integer

        ' The number after the last space is the voice index; Female n maps back to n - 1 and Male
        ' n to n + 4, the inverse of the naming used in InitializeChecklistVoices.
        If Integer.TryParse(lstrCoPilotVoice.Split(" "c).Last(), lintSpeakerNumber) Then
            If lstrCoPilotVoice.StartsWith("Female") Then
                CoPilotSpeakerID = lintSpeakerNumber - 1
            ElseIf lstrCoPilotVoice.StartsWith("Male") Then
                CoPilotSpeakerID = lintSpeakerNumber + 4
            End If

            WriteLog("[CHECKLIST VOICE] CoPilot=" & lstrCoPilotVoice & " | SID=" & CoPilotSpeakerID.ToString())
        End If
    End Sub

    ' Creates a safe WAV file name from the full checklist announcement text.
    Private Function GetWavFileName(ByVal lstrName As String) As String
        ' Example: " Flaps / Set " trims to "Flaps / Set", loses its spaces to "Flaps/Set", and
        ' with the slash stripped as an invalid file-name character becomes "FlapsSet.wav"; texts
        ' differing only in spacing, case or such characters therefore share a name.
        Dim lstrFileName As String = lstrName.Trim()
        lstrFileName = lstrFileName.Replace(" ", "")

        Dim lchrInvalidChars As Char() = Path.GetInvalidFileNameChars()

        For Each lchrCharacter As Char In lchrInvalidChars
            lstrFileName = lstrFileName.Replace(lchrCharacter.ToString(), "")
        Next

        Return lstrFileName & ".wav"
    End Function

    ' Adds one Checklist WAV entry to the central output dictionary without overwriting different texts.
    Private Sub AddChecklistWav(ByVal lobjFiles As Dictionary(Of String, String), ByVal lstrFolder As String, ByVal lstrText As String)
        ' A blank text aborts the whole run, since the exception propagates through the generator
        ' to the click handler.
        If String.IsNullOrWhiteSpace(lstrText) Then
            Throw New Exception("Leerer Checklist-Text gefunden.")
        End If

        Dim lstrWavFileName As String = GetWavFileName(lstrText)
        Dim lstrRelativePath As String = Path.Combine(lstrFolder, lstrWavFileName)

        ' The dictionary ignores case but this text check is ordinal, so "Flaps Set" and "FLAPS
        ' SET" collide on FlapsSet.wav and throw, while the same text reused by several checklist
        ' lines is stored once.
        If lobjFiles.ContainsKey(lstrRelativePath) Then
            ' same Text is allowed
            If Not String.Equals(lobjFiles(lstrRelativePath), lstrText, StringComparison.Ordinal) Then
                Throw New Exception("Dateinamenskonflikt: " & lstrRelativePath & " | " & lobjFiles(lstrRelativePath) & " | " & lstrText)
            End If

            Exit Sub
        End If

        lobjFiles.Add(lstrRelativePath, lstrText)
    End Sub

    ' Reads all required Checklist WAV files for one aircraft from checklists.xml and checklistdata.xml.
    Private Function ReadChecklistWavFiles(ByVal lstrDefinitionsFile As String, ByVal lstrDataFile As String, Optional ByVal lstrAircraftName As String = "") As Dictionary(Of String, String)
        ' Keys are relative paths such as CoPilot\FlapsSet.wav, built with Path.Combine and
        ' compared ignoring case; values are the exact text to speak.
        Dim lobjFiles As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Dim lobjDefinitions As XDocument = XDocument.Load(lstrDefinitionsFile)
        Dim lobjData As XDocument = XDocument.Load(lstrDataFile)

        Dim lobjChecklistItems As New Dictionary(Of Integer, String)()
        Dim lobjChecklistItemsRb As New Dictionary(Of Integer, String)()

        Dim lstrSelectedAircraftName As String = lstrAircraftName

        If String.IsNullOrWhiteSpace(lstrSelectedAircraftName) Then
            lstrSelectedAircraftName = GetChecklistAircraftName()
        End If

        fobjLog.AppendText("Selected Aircraft: " & lstrSelectedAircraftName & Environment.NewLine)

        ' Builds ID-to-text lookups from the items list (used for CoPilot texts) and the itemsrb
        ' list (used for Pilot texts); a repeated id, a non-numeric id or a missing id or name
        ' attribute throws and stops the run.
        For Each lobjItem As XElement In lobjDefinitions.Root.Element("items").Elements("clitem")
            Dim lintItemId As Integer = Integer.Parse(lobjItem.Attribute("id").Value)
            Dim lstrTextCoPilot As String = lobjItem.Attribute("name").Value
            lobjChecklistItems.Add(lintItemId, lstrTextCoPilot)
        Next

        For Each lobjItemRb As XElement In lobjDefinitions.Root.Element("itemsrb").Elements("clitem")
            Dim lintItemId As Integer = Integer.Parse(lobjItemRb.Attribute("id").Value)
            Dim lstrTextPilot As String = lobjItemRb.Attribute("name").Value
            lobjChecklistItemsRb.Add(lintItemId, lstrTextPilot)
        Next

        Dim lblnAircraftFound As Boolean = False

        ' Every checklists element whose name matches, ignoring case, is processed, so two entries
        ' for the same aircraft merge into one file set.
        For Each lobjChecklist As XElement In lobjData.Root.Elements("checklists")
            Dim lstrChecklistName As String = lobjChecklist.Attribute("name").Value

            If String.Equals(lstrChecklistName, lstrSelectedAircraftName, StringComparison.OrdinalIgnoreCase) Then
                lblnAircraftFound = True
                fobjLog.AppendText("Processing: " & lstrChecklistName & Environment.NewLine)

                For Each lobjChecklistType As XElement In lobjChecklist.Elements("cltype")
                    For Each lobjDefItem As XElement In lobjChecklistType.Elements("cldefitem")
                        ' Each cldefitem must carry both chkitem and chkitemrb; both IDs are
                        ' checked before anything is added, so the message names whichever lookup
                        ' is missing.
                        Dim lintNumber As Integer = Integer.Parse(lobjDefItem.Attribute("chkitem").Value)
                        Dim lintNumberRB As Integer = Integer.Parse(lobjDefItem.Attribute("chkitemrb").Value)

                        If Not lobjChecklistItems.ContainsKey(lintNumber) Then
                            Throw New Exception("Checklist Item ID fehlt: " & lintNumber)
                        End If

                        If Not lobjChecklistItemsRb.ContainsKey(lintNumberRB) Then
                            Throw New Exception("Checklist Response ID fehlt: " & lintNumberRB)
                        End If

                        ' The folder chosen here later decides the speaker: CoPilot files use
                        ' CoPilotSpeakerID and Pilot files use CaptainSpeakerID.
                        AddChecklistWav(lobjFiles, "CoPilot", lobjChecklistItems(lintNumber))
                        AddChecklistWav(lobjFiles, "Pilot", lobjChecklistItemsRb(lintNumberRB))
                    Next
                Next
            End If
        Next

        ' Without a matching aircraft the result would be empty; throwing here gives a clearer
        ' message than the later zero-file check.
        If Not lblnAircraftFound Then
            Throw New Exception("No checklist definitions found for: " & lstrSelectedAircraftName)
        End If

        Return lobjFiles
    End Function

    ' Adds the start and completion announcements for each checklist type of the aircraft.
    Private Sub AddChecklistAnnouncementWavs(ByVal lobjFiles As Dictionary(Of String, String), ByVal lstrDataFile As String, Optional ByVal lstrAircraftName As String = "")
        ' Loads the data file again instead of sharing the XDocument from ReadChecklistWavFiles,
        ' and adds into the dictionary that method returned.
        Dim lobjData As XDocument = XDocument.Load(lstrDataFile)
        Dim lstrSelectedAircraftName As String = lstrAircraftName

        If String.IsNullOrWhiteSpace(lstrSelectedAircraftName) Then
            lstrSelectedAircraftName = GetChecklistAircraftName()
        End If

        For Each lobjChecklist As XElement In lobjData.Root.Elements("checklists")
            If Not String.Equals(lobjChecklist.Attribute("name").Value, lstrSelectedAircraftName, StringComparison.OrdinalIgnoreCase) Then Continue For

            For Each lobjChecklistType As XElement In lobjChecklist.Elements("cltype")
                Dim lstrName As String = lobjChecklistType.Attribute("name").Value.Trim()

                If String.IsNullOrWhiteSpace(lstrName) Then Continue For

                ' Example: a cltype named "Before Start" yields Pilot\BeforeStartChecklist.wav
                ' speaking "Before Start Checklist" and CoPilot\BeforeStartChecklistCompleted.wav
                ' speaking "Before Start Checklist Completed"; repeated type names add nothing,
                ' since the text is identical.
                AddChecklistWav(lobjFiles, "Pilot", lstrName & " Checklist")
                AddChecklistWav(lobjFiles, "CoPilot", lstrName & " Checklist Completed")
            Next
        Next
    End Sub

    Private Sub StyleButton(btn As Button)
        btn.Size = New Size(85, 28)
        btn.Font = New Font("Segoe UI", 9)
        btn.FlatStyle = FlatStyle.Flat
        btn.BackColor = Color.FromArgb(39, 61, 86)
        btn.ForeColor = Color.White
        btn.FlatAppearance.BorderSize = 1
        btn.FlatAppearance.BorderColor = Color.FromArgb(55, 80, 108)
        btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(53, 79, 108)
        btn.FlatAppearance.MouseDownBackColor = Color.FromArgb(24, 40, 63)
        btn.TextAlign = ContentAlignment.MiddleCenter
        btn.Cursor = Cursors.Hand
        btn.UseVisualStyleBackColor = False
    End Sub

    ' Returns the checklist folder name based on the selected aircraft provider and version.
    Private Function GetChecklistAircraftName() As String
        ' If() turns a Nothing property into an empty string, and trimming plus upper-casing make
        ' provider and version match regardless of case or surrounding spaces.
        Dim lstrProvider As String = If(AircraftProvider, "").Trim().ToUpperInvariant()
        Dim lstrVersion As String = If(AircraftVersion, "").Trim().ToUpperInvariant()

        Select Case lstrProvider
            Case "GALBERIA"
                ' Checks run in order, so a GalbeRia version containing both "A320" and "737"
                ' resolves to the Airbus.
                If lstrVersion.Contains("A320") Then
                    Return "Airbus - A320neo"
                ElseIf lstrVersion.Contains("MAX") Then
                    Return "Boeing - 737-800"
                ElseIf lstrVersion.Contains("737") Then
                    Return "Boeing - 737-800"
                End If
            Case "PMDG"
                If lstrVersion.Contains("777") Then
                    Return "Boeing - 777-300ER"
                ElseIf lstrVersion.Contains("737") Then
                    Return "Boeing - 737-800"
                End If
            Case "INIBUILDS"
                If lstrVersion.Contains("A320") Then
                    Return "Airbus - A320neo"
                End If
        End Select

        ' Reached when no branch returned, including a known provider whose version matched
        ' nothing; the click handler turns this into an error message box.
        Throw New Exception("Unsupported aircraft: " & AircraftProvider & " - " & AircraftVersion)
    End Function

    ' Handles Generate all WAV files.
    Private Async Sub GenerateAll_Click(sender As Object, e As EventArgs)
        ' Both buttons stay disabled for the whole awaited run, so a second click cannot start
        ' overlapping generation; Finally re-enables them on success or failure.
        fobjBtnGenerateAll.Enabled = False
        fobjBtnClose.Enabled = False

        Try
            fobjLog.Clear()
            fobjProgress.Value = 0

            fobjLog.AppendText("Captain SID: " & CaptainSpeakerID & Environment.NewLine)
            fobjLog.AppendText("CoPilot SID: " & CoPilotSpeakerID & Environment.NewLine & Environment.NewLine)

            ' Because this is an Async Sub, awaiting here is what routes any exception from the
            ' generator into the Catch below instead of leaving it unobserved.
            Await GenerateAllWavFilesAsync()

            MessageBox.Show(Me, "All checklist WAV files generated successfully!", "Checklist WAV Generator", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            ' Files generated before the failure stay on disk; only the status, log and message
            ' box report it.
            fobjLblStatus.Text = "WAV generation failed."
            fobjLog.AppendText("[ERROR] " & ex.Message & Environment.NewLine)
            MessageBox.Show(Me, ex.Message, "Checklist WAV Generator", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Finally
            fobjBtnGenerateAll.Enabled = True
            fobjBtnClose.Enabled = True
        End Try
    End Sub

    ' Generates all checklist WAV files for selected Aircraft
    Private Async Function GenerateAllWavFilesAsync() As Task
        ' Paths are relative to the executable folder: XML input comes from Checklists, and output
        ' goes under Sounds\Checklists.
        Dim strChecklistDirectory As String = Path.Combine(Application.StartupPath, "Checklists")
        Dim lstrDefinitionsFile As String = Path.Combine(strChecklistDirectory, "checklists.xml")
        Dim lstrDataFile As String = Path.Combine(strChecklistDirectory, "checklistdata.xml")

        If Not File.Exists(lstrDefinitionsFile) Then
            Throw New FileNotFoundException("checklists.xml not found.", lstrDefinitionsFile)
        End If

        If Not File.Exists(lstrDataFile) Then
            Throw New FileNotFoundException("checklistdata.xml not found.", lstrDataFile)
        End If

        Dim lobjAircraftNames As New List(Of String)
        ' Only the aircraft resolved from AircraftProvider and AircraftVersion is processed; an
        ' unsupported pair throws here before any XML is read.
        lobjAircraftNames.Add(GetChecklistAircraftName())

        If lobjAircraftNames.Count = 0 Then
            Throw New Exception("No aircraft checklists found.")
        End If

        fobjLblStatus.Text = "Reading checklist XML..."

        Dim lobjWorkItems As New List(Of (Aircraft As String, AircraftFolder As String, Files As Dictionary(Of String, String)))
        Dim lstrSoundsDirectory As String = Path.Combine(Application.StartupPath, "Sounds", "Checklists")
        Dim lintTotalFiles As Integer = 0

        For Each lstrAircraftName As String In lobjAircraftNames
            ' Both readers receive the resolved name explicitly, so neither falls back to calling
            ' GetChecklistAircraftName itself.
            Dim lobjFiles As Dictionary(Of String, String) = ReadChecklistWavFiles(lstrDefinitionsFile, lstrDataFile, lstrAircraftName)
            AddChecklistAnnouncementWavs(lobjFiles, lstrDataFile, lstrAircraftName)

            Dim lstrAircraftFolder As String = Path.Combine(lstrSoundsDirectory, lstrAircraftName)
            Directory.CreateDirectory(lstrAircraftFolder)
            WriteLog("[CHECKLIST GENERATOR] Output folder: " & lstrAircraftFolder)

            lobjWorkItems.Add((lstrAircraftName, lstrAircraftFolder, lobjFiles))
            ' Counts across all work items so the progress bar and status text show one overall
            ' total.
            lintTotalFiles += lobjFiles.Count
            fobjLog.AppendText(lstrAircraftName & ": " & lobjFiles.Count & " WAV files" & Environment.NewLine)
        Next

        If lintTotalFiles = 0 Then
            Throw New Exception("No checklist WAV files found.")
        End If

        ' Maximum becomes the real file count, so each completed file advances Value by exactly
        ' one and the last file fills the bar.
        fobjProgress.Minimum = 0
        fobjProgress.Maximum = lintTotalFiles
        fobjProgress.Value = 0

        fobjLog.AppendText(Environment.NewLine & "TOTAL: " & lintTotalFiles & " WAV files" & Environment.NewLine & Environment.NewLine)
        fobjLblStatus.Text = "Initializing Supertonic..."

        Dim lobjStopwatch As Stopwatch = Stopwatch.StartNew()
        ' The speech engine is initialized only after all XML was read and validated, so bad
        ' checklist data fails without loading it; the init time is logged.
        Dim lobjTtsManager As New SupertonicTtsManager()
        Await lobjTtsManager.InitializeAsync()
        lobjStopwatch.Stop()
        WriteLog("[SUPERTONIC INIT] " & lobjStopwatch.Elapsed.TotalSeconds.ToString("F2") & " seconds")

        Dim lintGeneratedCount As Integer = 0

        For Each lobjWorkItem In lobjWorkItems
            fobjLog.AppendText(Environment.NewLine & "Aircraft: " & lobjWorkItem.Aircraft & Environment.NewLine)

            ' Ordering by relative path gives a repeatable order, with all CoPilot files before
            ' the Pilot files.
            For Each lobjFile In lobjWorkItem.Files.OrderBy(Function(x) x.Key)
                Dim lstrRelativePath As String = lobjFile.Key
                Dim lstrText As String = lobjFile.Value

                Dim lstrOutputPath As String = Path.Combine(lobjWorkItem.AircraftFolder, lstrRelativePath)
                ' Creates the CoPilot or Pilot subfolder on first use; CreateDirectory does
                ' nothing if it already exists.
                Directory.CreateDirectory(Path.GetDirectoryName(lstrOutputPath))

                Dim lintSpeakerId As Integer

                ' The prefix includes the separator so "Pilot" cannot match inside CoPilot paths;
                ' any other prefix means an entry was added outside the two known folders.
                If lstrRelativePath.StartsWith("CoPilot" & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                    lintSpeakerId = CoPilotSpeakerID
                ElseIf lstrRelativePath.StartsWith("Pilot" & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                    lintSpeakerId = CaptainSpeakerID
                Else
                    Throw New Exception("Unknown checklist folder: " & lstrRelativePath)
                End If

                Const lsngSpeed As Single = 1.0F

                fobjLblStatus.Text = "Generating WAV " & (lintGeneratedCount + 1) & " / " & lintTotalFiles & " - " & lobjWorkItem.Aircraft
                ' A false result stops the whole run rather than skipping the file, so later files
                ' are not generated.
                Dim lblnSuccess As Boolean = Await lobjTtsManager.GenerateAsync(lstrText, lstrOutputPath, "en", lintSpeakerId, lsngSpeed, 8)

                If Not lblnSuccess Then
                    Throw New Exception("WAV generation failed: " & lstrOutputPath)
                End If

                ' Each file is normalized in place right after it is written, before it counts as
                ' done.
                lobjTtsManager.NormalizeWavFile(lstrOutputPath, -1.0F)

                lintGeneratedCount += 1
                fobjProgress.Value = lintGeneratedCount
                fobjLog.AppendText("[OK] " & lintGeneratedCount & "/" & lintTotalFiles & " - " & lobjWorkItem.Aircraft & " - " & lstrRelativePath & Environment.NewLine)

                ' Yields back to the UI message loop between files so the progress bar, status and
                ' log repaint during a long run.
                Await Task.Yield()
            Next
        Next

        ' Saved only when every file succeeded, since any failure above throws past this line; the
        ' Captain ID is not stored here.
        UpdateAppSetting("ChecklistCoPilotVoice", CoPilotSpeakerID.ToString())
        WriteLog("[CHECKLIST SETTINGS] CoPilot Voice saved | SID=" & CoPilotSpeakerID.ToString())

        fobjLblStatus.Text = "All " & lintTotalFiles & " WAV files generated successfully."
        fobjLog.AppendText(Environment.NewLine & "--------------------------------" & Environment.NewLine & "COMPLETED: " & lintTotalFiles & " WAV files" & Environment.NewLine & "Output: " & lstrSoundsDirectory & Environment.NewLine)
    End Function
End Class
