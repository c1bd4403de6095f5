' Drives spoken aircraft checklists. Checklist types for the current aircraft are loaded from
' checklistdata.xml into the checklist box. Selecting one fills the phrase box with "call,
' response" text whose names are looked up by id in checklists.xml. A 50 ms WinForms timer polls a
' DirectInput joystick picked in the input combo box. A press edge on the configured button either
' starts a fully timed run (PlayWaveWithOutButton) or advances the press-driven state machine
' (HandleButtonPress), depending on chkPlayResponse, while ManualChecklistStartAsync and
' ManualChecklistNextAsync drive the same lists from outside. All paths share fintChecklistIndex,
' the list contents and the playing flags, so SetControls must run first and Get_InputDevices
' before a device is selected.
Imports System.Media
Imports System.Net.NetworkInformation
Imports Microsoft
Imports System.Text.RegularExpressions
Imports System.Text.Json.Serialization
Imports System.IO.Ports
Imports System.Text.Json
Imports SharpDX.DirectInput

Public Class Checklist
    ''' <summary>
    ''' Checked list of checklist type names; fintChecklistIndex indexes this list and a check mark
    ''' means that checklist has been completed.
    ''' </summary>
    Private WithEvents lstChecklist As CheckedListBox
    ''' <summary>
    ''' Phrase list for the selected checklist; every item is text "call, response" that is later
    ''' split at the comma into two audio file base names.
    ''' </summary>
    Private WithEvents lstCheckPhrase As CheckedListBox
    Private WithEvents ButtonLoad As Button
    Private txtInputNbr As TextBox
    Private WithEvents ComboClType As ComboBox
    Private WithEvents cmbInputCards As ComboBox
    Private WithEvents chkPlayResponse As CheckBox
    ''' <summary>
    ''' Created by InitializeTimer, so it stays Nothing until SetControls runs; it is started only
    ''' after a joystick has been acquired.
    ''' </summary>
    Private TimerPolling As Timer
    ''' <summary>
    ''' Re-entry guard for PollingTaskAsyncWrapper: set before the work and cleared in Finally, so a
    ''' call arriving while one is running is dropped rather than queued.
    ''' </summary>
    Private _isChecking As Boolean = False
    ''' <summary>
    ''' Lets callers see whether a timed run of PlayWaveWithOutButton or PlayWaveWithOutButton_V1 is
    ''' in progress.
    ''' </summary>
    Public ReadOnly Property IsChecklistPlaying As Boolean
        Get
            Return fbolChecklistPlaying
        End Get
    End Property
    ''' <summary>
    ''' One entry from checklists.xml; VarValue is filled only for response entries whose varvalue
    ''' attribute is present and non-empty.
    ''' </summary>
    Public Class ClItem
        Public Property ID As Integer
        Public Property Name As String
        Public Property VarValue As Integer?
    End Class

    ''' <summary>
    ''' Holds the call entries from the items section and the response entries from the itemsrb
    ''' section, as parsed by GetNamesByID.
    ''' </summary>
    Public Class ClItemLists
        Public Property Items As New List(Of ClItem)
        Public Property ItemsRb As New List(Of ClItem)
    End Class

    ''' <summary>
    ''' Pairs a call id, looked up among items, with a response id, looked up among itemsrb; both
    ''' come from one cldefitem element.
    ''' </summary>
    Public Class ClDefItem
        Public Property ChkItem As Integer
        Public Property ChkItemRb As Integer
    End Class

    ''' <summary>
    ''' One cltype from checklistdata.xml; DefItems keeps the XML order, which becomes the order of
    ''' rows in the phrase list.
    ''' </summary>
    Public Class ChecklistType
        Public Property ID As Integer
        Public Property Name As String
        Public Property DefItems As New List(Of ClDefItem)
    End Class

    Public Class ChecklistItem
        Public Property Name As String
        Public Property Group As String
        Public Property ID As Integer
        Public Property VarValue As Integer? ' Wichtig für Schaltersteuerung
        ''' <summary>
        ''' Returning Name makes list controls display the item by its name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class ChecklistSection
        Public Property Title As String
        Public Property Items As New List(Of ChecklistItem)
    End Class

    Public Class ListBoxItemData
        Public Property Name As String
        Public Property Group As String
        Public Property ID As Integer
        Public Property VarValue As Integer? ' Zukunftssichere Wertübergabe
    End Class

    Public Class ChecklistEntry
        Public Property PilotID As Integer
        Public Property CoPilotID As Integer
    End Class

    Public Class AudioDefinition
        Public Property ID As Integer
        Public Property Name As String
        Public Property WavFile As String
    End Class

    ''' <summary>
    ''' True while a timed run is playing; both timed runs check it on entry and clear it in
    ''' Finally, TimerPolling_Tick will not start another timed run while it is set, and the manual
    ''' methods return early.
    ''' </summary>
    Private fbolChecklistPlaying As Boolean = False
    ''' <summary>
    ''' Position of the current checklist in lstChecklist; follows selection changes and moves up by
    ''' one after each completed checklist, so it can equal Items.Count once the last one is done.
    ''' </summary>
    Private fintChecklistIndex As Integer = 0 ' Index interning für Durchlauf Checklist ComboBox
    ''' <summary>
    ''' Set True only during the 700 ms wait after each call in the timed runs; TimerPolling_Tick
    ''' skips a new start while it is set and WaitForButtonAsync waits for it.
    ''' </summary>
    Private fbolButtonAlreadyPressed As Boolean = False     'Test verhindert Endlosdurchlauf
    Private fbolStartChecklist As Boolean = False
    Private ChecklistTypes As New List(Of ChecklistType)
    Private Sections As New List(Of ChecklistSection)
    Private DirectInput As DirectInput
    Private InputDevices As List(Of DeviceInstance)
    Private Joystick As Joystick
    ''' <summary>
    ''' Edge detector for the joystick: set on the first tick that sees the configured button and
    ''' cleared only on a tick with no button held, so holding the button triggers once.
    ''' </summary>
    Private ButtonAlreadyPressed As Boolean = False
    Private ChecklistEntries As New List(Of ChecklistEntry) ' Merkliste
    Private PilotAudio As New Dictionary(Of Integer, AudioDefinition)
    Private CoPilotAudio As New Dictionary(Of Integer, AudioDefinition)
    ''' <summary>
    ''' Phrase position used by HandleButtonPress; reset to 0 by LoadXml, by
    ''' ManualChecklistStartAsync and at the end of every checklist.
    ''' </summary>
    Private fintCurrentIndex As Integer = 0
    ''' <summary>
    ''' False until the first press of a checklist has played its announcement; HandleButtonPress
    ''' uses it to tell a start press from a confirm press.
    ''' </summary>
    Private fbolChecklistRunning As Boolean = False
    ''' <summary>
    ''' True only while HandleButtonPress waits for the press that confirms the call just played;
    ''' cleared before the response plays so presses during audio are ignored.
    ''' </summary>
    Private fbolAwaitPilotConfirm As Boolean = False

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Binds the form's controls to this instance and creates the polling timer; must be called
    ''' before any other member touches the lists, the combo box or the timer.
    ''' </summary>
    Public Sub SetControls(outputTextbox As TextBox, outputInputCards As ComboBox, outputCheckList As CheckedListBox, outputCheckPhrase As CheckedListBox, outputCheckPlay As CheckBox)
        Me.txtInputNbr = outputTextbox
        Me.cmbInputCards = outputInputCards
        Me.lstChecklist = outputCheckList
        Me.lstCheckPhrase = outputCheckPhrase
        Me.chkPlayResponse = outputCheckPlay
        Me.ButtonLoad = frmMain.cmdXMLLoad  ' the "…" button reloads checklistdata.xml (ButtonLoad_Click)
        ' Creating the timer here does not start it; cmbInputCards_SelectedIndexChanged starts it
        ' once a device is acquired.
        InitializeTimer()
    End Sub

    Public Sub StartPolling(intervalMs As Integer)
    End Sub

    ''' <summary>
    ''' Signature matches a System.Timers elapsed event; runs PollingTask at most once at a time and
    ''' reports any exception through the status label instead of letting it escape.
    ''' </summary>
    Private Sub PollingTaskAsyncWrapper(sender As Object, e As System.Timers.ElapsedEventArgs)

        If Not _isChecking Then
            _isChecking = True

            Try
                PollingTask()
            Catch ex As Exception
                UpdateStatus($"Polling-Fehler: {ex.Message}")
            Finally
                ' Cleared in Finally so an exception in PollingTask cannot leave the guard stuck
                ' at True.
                _isChecking = False
            End Try
        End If

    End Sub
    Private Sub PollingTask()

        Dim isReady As Boolean

        isReady = False

        UpdateStatus(If(isReady, "✅ Simulator bereit", "⌛ Warten auf Simulator..."))
    End Sub

    Private Sub InitializeTimer()
        ' 50 ms gives about 20 joystick polls per second, short enough that a quick press is still
        ' seen by at least one tick.
        TimerPolling = New Timer With {
            .Interval = 50
        }
        ' Tick events of this timer run on the UI thread, which is why TimerPolling_Tick can touch
        ' controls directly.
        AddHandler TimerPolling.Tick, AddressOf TimerPolling_Tick
    End Sub

    Private Sub UpdateStatus(lstrText As String)
        frmMain.lblStatus_Checklist.Text = lstrText
    End Sub

    ' Checklist Type List 
    Public Sub LoadXml(path As String)

        ' Reads checklistdata.xml, picks the checklists element whose name attribute equals the
        ' aircraft folder name ignoring case, and rebuilds ChecklistTypes from its cltype and
        ' cldefitem elements. Every failure, including a missing attribute or a non-numeric id, is
        ' caught and logged, and the list keeps whatever was added before the failure.
        Try

            Dim lobjDoc = XDocument.Load(path)
            ' Cleared and the indexes reset before the provider check, so an unknown provider or a
            ' missing aircraft leaves an empty type list rather than the previous aircraft's
            ' types.
            ChecklistTypes.Clear()
            fintChecklistIndex = 0      ' Index zurücksetzen für neuen Checklist Type
            fintCurrentIndex = 0
            fbolChecklistRunning = False
            fbolAwaitPilotConfirm = False

            Dim lstrAircraftType As String

            ' The known providers take their aircraft from GetChecklistAudioAircraftName, so the
            ' list and the audio agree. A Nothing provider throws here and ends up in the log.
            Select Case gstrAircraftProvider.Trim().ToUpperInvariant()

                ' Only these three provider strings load anything; the comparison uses the trimmed
                ' upper-case value, so " galberia " also matches.
                Case "GALBERIA", "PMDG", "INIBUILDS"
                    lstrAircraftType = GetChecklistAudioAircraftName()

                Case Else

                    WriteLog("[CHECKLIST] Unknown provider: " & gstrAircraftProvider)
                    Return

            End Select

            ' 1. Flugzeug suchen (z.B. FBW A320)

            Dim lobjAircraft = lobjDoc.Root.
                Elements("checklists").
                FirstOrDefault(Function(x) String.Equals(CStr(x.Attribute("name")), lstrAircraftType, StringComparison.OrdinalIgnoreCase))

            ' No element for the returned folder name ends loading with ChecklistTypes still
            ' empty.
            If lobjAircraft Is Nothing Then

                WriteLog("[CHECKLIST] Aircraft not found: " & lstrAircraftType)
                Return

            End If

            ' 2. Alle Checklist-Typen durchlaufen (Cold&Dark, Start, etc.)

            For Each lobjChecklistElement In lobjAircraft.Elements("cltype")

                ' CInt throws on a non-numeric id and .Value throws on a missing attribute; either
                ' aborts the whole load through the Catch.
                Dim lobjChecklistType As New ChecklistType With {
                        .ID = CInt(lobjChecklistElement.Attribute("id").Value),
                        .Name = lobjChecklistElement.Attribute("name").Value
                    }

                ' 3. Alle Items im Checklist-Typ laden
                For Each lobjChecklistItem In lobjChecklistElement.Elements("cldefitem")

                    ' Both ids are required; an element missing either attribute aborts the load.
                    Dim lobjChecklistDefItem As New ClDefItem With {
                            .ChkItem = CInt(lobjChecklistItem.Attribute("chkitem").Value),
                            .ChkItemRb = CInt(lobjChecklistItem.Attribute("chkitemrb").Value)
                        }

                    lobjChecklistType.DefItems.Add(lobjChecklistDefItem)

                Next

                ChecklistTypes.Add(lobjChecklistType)

            Next

            ' The count logged is the number of cltype elements loaded.
            WriteLog($"[CHECKLIST] Loaded {lstrAircraftType} | Sections: {ChecklistTypes.Count}")

        Catch ex As Exception

            WriteLog("[CHECKLIST] LoadXml error: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Fills the checklist box with the type names in load order; selecting index 0 raises
    ''' lstChecklist_SelectedIndexChanged, which loads that first checklist's phrases. An empty type
    ''' list leaves the box empty and nothing selected.
    ''' </summary>
    Public Sub PopulateComboBox()
        lstChecklist.Items.Clear()

        For Each cltp In ChecklistTypes
            lstChecklist.Items.Add(cltp.Name)
        Next
        ' Setze den aktuellen Index auf 0, wenn Einträge vorhanden sind
        If lstChecklist.Items.Count > 0 Then
            lstChecklist.SelectedIndex = 0
        End If
    End Sub
    ' Neue Methoden
    Private Sub ComboClType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboClType.SelectedIndexChanged
        ' Rebuilds the phrase list for the type whose name equals the combo text; with no match
        ' the list is left empty.
        Dim lstrClType = ComboClType.SelectedItem.ToString()
        Dim Cltp = ChecklistTypes.FirstOrDefault(Function(c) c.Name = lstrClType)
        lstCheckPhrase.Items.Clear()

        If Cltp IsNot Nothing Then
            Dim zCount As Integer = 1
            For Each row In Cltp.DefItems
                ' GetNamesByID opens and parses checklists.xml again for every row, so a checklist
                ' with 20 rows reads the file 20 times.
                Dim result As (Name1 As String, Name2 As String) = GetNamesByID(System.IO.Path.Combine(Application.StartupPath, "Checklists", "checklists.xml"), row.ChkItem, row.ChkItemRb)
                ' A missing id gives Nothing, which interpolates as an empty string, so a row with
                ' an unknown call id becomes ", Response".
                lstCheckPhrase.Items.Add($"{result.Name1}, {result.Name2}")

                zCount = zCount + 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reloads only when the file exists; a missing file leaves the current lists untouched without
    ''' a message.
    ''' </summary>
    Private Sub ButtonLoad_Click(sender As Object, e As EventArgs) Handles ButtonLoad.Click

        ' Wenn Du Daten im Programm aufbauen willst (oder aus Datei), kannst Du gleich 
        ' PopulateComboBox() aufrufen. Hier ein Beispielpfad:
        Dim xmlPath As String = System.IO.Path.Combine(Application.StartupPath, "Checklists", "checklistdata.xml")

        If System.IO.File.Exists(xmlPath) Then
            LoadXml(xmlPath)
            PopulateComboBox()
        End If

    End Sub
    ''' <summary>
    ''' Plays the file synchronously on a thread-pool thread, so the returned task completes only
    ''' when playback ends; a missing file shows a warning box instead.
    ''' </summary>
    Private Function PlayWavAsync(lstrFilePath As String) As Task
        Return Task.Run(Sub()
                            If System.IO.File.Exists(lstrFilePath) Then
                                Using lobjAudio As New SoundPlayer(lstrFilePath)
                                    lobjAudio.PlaySync()
                                End Using
                            Else
                                MessageBox.Show("Audio nicht gefunden: " & lstrFilePath, "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            End If
                        End Sub)
    End Function

    ''' <summary>
    ''' Returns the call name for searchID from the items section and the response name for
    ''' searchIDRB from the itemsrb section. Either is Nothing when its id is not found, and both
    ''' are Nothing when the file does not exist. The whole document is parsed on every call.
    ''' </summary>
    Public Function GetNamesByID(xmlPath As String, searchID As Integer, searchIDRB As Integer) As (String, String)
        If Not System.IO.File.Exists(xmlPath) Then
            Return (Nothing, Nothing)
        End If

        Dim doc = XDocument.Load(xmlPath)
        Dim clkitms As New ClItemLists

        ' Every clitem below any items element counts, at any depth; ids go through CInt, so a
        ' missing or non-numeric id throws to the caller.
        For Each itemsElement As XElement In doc.Descendants(XName.Get("items", "")).Descendants(XName.Get("clitem", ""))
            clkitms.Items.Add(New ClItem With {
                .ID = CInt(itemsElement.@id),
                .Name = itemsElement.@name
                })
        Next

        For Each itemsElement As XElement In doc.Descendants(XName.Get("itemsrb", "")).Descendants(XName.Get("clitem", ""))
            Dim OrdinalValue As Integer? = Nothing ' Standardwert: Nothing
            ' An absent or empty varvalue leaves VarValue as Nothing; any other text must be
            ' numeric.
            If Not String.IsNullOrEmpty(itemsElement.@varvalue) Then
                OrdinalValue = CInt(itemsElement.@varvalue)
            End If

            clkitms.ItemsRb.Add(New ClItem() With {
                .ID = CInt(itemsElement.@id),
                .Name = itemsElement.@name,
                .VarValue = OrdinalValue
            })
        Next

        ' FirstOrDefault means that with duplicate ids the first entry in document order wins.
        Dim checkItem = clkitms.Items.FirstOrDefault(Function(c) c.ID = searchID)
        Dim checkItemRB = clkitms.ItemsRb.FirstOrDefault(Function(c) c.ID = searchIDRB)

        Dim item1 As String = If(checkItem IsNot Nothing, checkItem.Name, Nothing)
        Dim item2 As String = If(checkItemRB IsNot Nothing, checkItemRB.Name, Nothing)

        Return (item1, item2)
    End Function

    ' Fügt Device zur Combobox Inputcards hinzu nur einmal Aufrufen
    Public Function Get_InputDevices() As Boolean

        Try

            ' 1. DirectInput initialisieren
            DirectInput = New DirectInput()
            ' The combo box and this list are filled in lockstep, so a combo index is also the
            ' index of the matching DeviceInstance.
            InputDevices = New List(Of DeviceInstance)()        'holt alle Devices

            ' ComboBox leeren 
            cmbInputCards.Items.Clear()

            ' 2. Nur Joysticks & Gamecontroller abrufen
            For Each device In DirectInput.GetDevices(DeviceType.Joystick, DeviceEnumerationFlags.AllDevices)
                cmbInputCards.Items.Add(device.ProductName)                     ' In Combo, nur der Produktname/ ein bisschen erweitern damit zu sehen ist es Game oder Input Controller
                InputDevices.Add(device)                                        ' Speichern der Gerätedaten im liste
            Next

            ' A device reported by both enumerations is added twice, once per query.
            For Each device As DeviceInstance In DirectInput.GetDevices(DeviceClass.GameControl, DeviceEnumerationFlags.AllDevices)
                cmbInputCards.Items.Add(device.ProductName)                     ' In Combo, nur der Produktname/ ein bisschen erweitern damit zu sehen ist es Game oder Input Controller
                InputDevices.Add(device)                                        ' Speichern der Gerätedaten im liste
            Next

            ' False means enumeration threw; entries added before the exception stay in the combo
            ' box and the list.
            Get_InputDevices = True

        Catch ex As Exception

            Get_InputDevices = False

        End Try

    End Function
    ''' <summary>
    ''' Returns the aircraft folder name for checklist audio. A Nothing or empty provider and
    ''' unknown providers fall back to Boeing. For example, GALBERIA with a version containing "A320"
    ''' gives "Airbus - A320neo".
    ''' </summary>
    Private Function GetChecklistAudioAircraftName() As String
        ' Gleiche fachliche Logik wie der normale STARTUP-Audioordner:
        ' GALBERIA -> Boeing, INIBUILDS -> Airbus, PMDG -> Boeing.
        Dim lstrProvider As String = If(gstrAircraftProvider, "").Trim()
        ' Nothing values become empty strings, so an unset provider falls through to the final
        ' return.
        Dim lstrVersion As String = If(gstrAircraftVersion, "").Trim()
        Dim lstrProbe As String = lstrProvider.ToUpperInvariant()

        If lstrProbe = "GALBERIA" Then
            If lstrVersion.IndexOf("A320", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return "Airbus - A320neo"
            End If
            Return "Boeing - 737-800"
        ElseIf lstrProbe = "PMDG" Then
            If lstrVersion.IndexOf("737", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return "Boeing - 737-800"
            End If
            Return "Boeing - 737-800"
        ElseIf lstrProbe = "INIBUILDS" Then
            Return "Airbus - A320neo"
        End If

        Return "Boeing - 737-800"
    End Function
    ''' <summary>
    ''' Opens the device chosen in the combo box and restarts polling; the index must fall inside
    ''' InputDevices, so Get_InputDevices has to run first.
    ''' </summary>
    Private Sub cmbInputCards_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbInputCards.SelectedIndexChanged

        Try

            ' 1. Auswahl einlesen
            Dim lintSelectedIndex As Integer = cmbInputCards.SelectedIndex

            ' A combo index without a matching device, such as -1 after the box is cleared, only
            ' shows a warning.
            If lintSelectedIndex < 0 OrElse lintSelectedIndex >= InputDevices.Count Then
                MessageBox.Show("Please select a valid Device.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' 2. Stoppe vorhandene Polls (optional, sicherheitshalber)
            If Not TimerPolling Is Nothing Then
                ' Stopping first keeps ticks from polling while the Joystick field is being
                ' replaced.
                TimerPolling.Stop()
            End If

            ' 3. Neues Gerät anlegen
            Dim deviceInstance As DeviceInstance = InputDevices(lintSelectedIndex)
            ' DirectInput erzeugen (wird hier als globale Variable übernommen)
            Joystick = New Joystick(DirectInput, deviceInstance.InstanceGuid)
            ' Acquire must succeed before Poll and GetCurrentState can read the device; if it
            ' throws, the Catch reports the failure and the timer stays stopped.
            Joystick.Acquire()

            ' Status auf UI
            frmMain.lblStatus_Checklist.Text = $"Connected with: {deviceInstance.ProductName}"
            frmMain.lblStatus_Checklist.ForeColor = Color.Green

            ' 4. Timer neu starten
            TimerPolling.Interval = 50
            ' Polling resumes only on this success path.
            TimerPolling.Start()

        Catch ex As Exception
            ' Fehlerausgabe in Log und Label
            WriteLog($"Error: {ex.Message}")
            frmMain.lblStatus_Checklist.Text = "Connection failed!"
            frmMain.lblStatus_Checklist.ForeColor = Color.Red
        End Try

    End Sub
    ''' <summary>
    ''' Stores the new index in fintChecklistIndex and rebuilds the phrase list with every row
    ''' unchecked and the first row selected. The type is found by case-sensitive name equality, so
    ''' with duplicate names the first type wins; without a match the previous phrases stay.
    ''' </summary>
    Private Sub lstChecklist_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstChecklist.SelectedIndexChanged

        ' The null-conditional and If turn a cleared selection into an empty name, which matches
        ' no type.
        Dim lstrClType = If(lstChecklist.SelectedItem?.ToString(), "")
        Dim Cltp = ChecklistTypes.FirstOrDefault(Function(c) c.Name = lstrClType)

        If lstChecklist.SelectedIndex >= 0 Then
            fintChecklistIndex = lstChecklist.SelectedIndex

            'LOAD  Phrases

            If Cltp IsNot Nothing Then
                lstCheckPhrase.Items.Clear()
                Dim zCount As Integer = 0
                For Each row In Cltp.DefItems
                    Dim result As (Name1 As String, Name2 As String) = GetNamesByID(System.IO.Path.Combine(Application.StartupPath, "Checklists", "checklists.xml"), row.ChkItem, row.ChkItemRb)
                    lstCheckPhrase.Items.Add($"{result.Name1}, {result.Name2}")
                    ' Setzt standardmäßig alle Haken auf ungecheckt
                    lstCheckPhrase.SetItemChecked(zCount, False)

                    zCount = zCount + 1
                Next
                If lstCheckPhrase.Items.Count > 0 Then
                    ' Selecting row 0 sets the starting point that ManualChecklistNextAsync reads
                    ' through SelectedIndex.
                    lstCheckPhrase.SelectedIndex = 0
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Maps a checklist display name to the request audio name used by HandleButtonPress; any other
    ''' name gives "", for which PlayAudioAsync logs a missing ".wav" and pauses 300 ms.
    ''' </summary>
    Private Function Get_Request_Pilot_Checklist(lstrName As String) As String

        Select Case lstrName

            Case "Before Start"
                Return "cockpitpreparationchecklist"

            Case "Start"
                Return "StartChecklist"

            Case "After Start"
                Return "AfterStartChecklist"

            Case "Taxi"
                Return "TaxiChecklist"

            Case "Before Takeoff"
                ' "Before Takeoff" and "Takeoff" share one request file.
                Return "TakeoffChecklist"

            Case "Takeoff"
                Return "TakeoffChecklist"

            Case "After Takeoff"
                Return "AfterTakeoffChecklist"

            Case "Descent"
                Return "descendchecklist"

            Case "Landing"
                Return "LandingChecklist"

            Case "After Landing"
                Return "AfterLandingChecklist"

            Case "Shutdown"
                Return "ShutdownChecklist"

            Case "Secured"
                Return "SecuredChecklist"

            Case Else
                Return ""

        End Select

    End Function


    ' Neue Methoden
    Private Async Function PlayWaveWithOutButton(e As EventArgs) As Task


        ' Timed run of the current checklist without waiting for presses: announcement, then for
        ' each row the call, 700 ms, the response, a tick and 500 ms, then 1000 ms and the
        ' completion audio. With 3 rows that is 700 + 3 × 1200 + 1000 = 5300 ms of fixed delay
        ' plus audio time. Finished, it ticks the checklist and selects the next one.
        If fbolChecklistPlaying = True Then
            WriteLog("[CHECKLIST] Playback already running.")
            Exit Function
        End If

        ' Set before the Try so Finally always clears it, including on each Exit Function below.
        fbolChecklistPlaying = True

        Try
            ' Letzte Zeile lostChecklist auslesen und speichern
            Dim lstrChecklistText As String

            If fintChecklistIndex >= 0 AndAlso fintChecklistIndex < lstChecklist.Items.Count Then

                lstrChecklistText = lstChecklist.Items(fintChecklistIndex).ToString()

                ' "Before Start" gives "BeforeStartChecklist", played from the Pilot folder.
                Dim lstrWavFile = lstrChecklistText.Replace(" ", "") & "Checklist"  '"BeforeStartChecklist"       
                WriteLog($"[CHECKLIST YOKE] Request={lstrWavFile}")

                ' STEP 1:   Vorgeben lstchecklist abspielen zb" Before start checklsit "

                Await PlayAudioAsync(lstrWavFile, True)

            Else
                WriteLog("[CHECKLIST] Invalid ChecklistIndex: " & fintChecklistIndex)
                Exit Function
            End If

            ' STEP 2:   Warte kurz auf „next“ (wird von außen später gesetzt) und Vorgegebene Phrase spielen

            Await Task.Delay(700)

            ' The count is taken once; the loop relies on the phrase list not being rebuilt while
            ' it awaits.
            Dim lintPhraseCount As Integer = lstCheckPhrase.Items.Count - 1
            Dim zCount As Integer = 0

            For zCount = 0 To lintPhraseCount

                Dim lstrEntry As String = lstCheckPhrase.Items(zCount).ToString
                ' Only the first two parts are used, so a name containing a comma shifts the
                ' response part; an entry with no comma stops the run without completing the
                ' checklist.
                Dim parts = lstrEntry.Split(","c)

                If parts.Length < 2 Then
                    WriteLog("[CHECKLIST] Invalid entry: " & lstrEntry)
                    Exit Function
                End If

                ' "Battery 1 , On" gives "Battery1" and "On" as file base names.
                Dim wavPilot = Replace(parts(0).Trim, " ", "")
                Dim wavCtrPil = Replace(parts(1).Trim, " ", "")

                ' The call part is played from the CoPilot folder and the response part below from
                ' the Pilot folder.
                Await PlayAudioAsync(wavPilot, False)

                ' STEP 3:                    Play Button WAV CoPilot

                fbolButtonAlreadyPressed = True

                ' STEP 4:   Warten auf Bestätigung Copilot (nur Simulation)
                Await Task.Delay(700)       ' Verzögerung/ in Yoke onbtn_click(sender, e) prüfen Observziermen

                ' Cleared before the response plays, so the flag covers only the 700 ms window.
                fbolButtonAlreadyPressed = False

                ' STEP 5:   Wird die Antwort gesprochen

                Await PlayAudioAsync(wavCtrPil, True)       'CoPlot

                ' Ticks the finished row and selects the next so the list shows progress; the last
                ' row leaves the selection where it is.
                If zCount >= 0 AndAlso zCount < lstCheckPhrase.Items.Count Then
                    lstCheckPhrase.SetItemChecked(zCount, True)
                    If zCount + 1 < lstCheckPhrase.Items.Count Then
                        lstCheckPhrase.SelectedIndex = zCount + 1
                    End If
                Else
                    WriteLog($"[CHECKLIST] Invalid index: {zCount} | Count: {lstCheckPhrase.Items.Count}")
                    Exit Function
                End If

                ' STEP 6:   Playback Lines einzeln aufzählen zb "Bat 1 On" und 'Bat 1 On Check"
                ' Da Playback in playbackwave statt findet wird das nicht benötigt
                ' hier müsste jeweils der Button finden ausgeführt werden für die jeweilige Phrase

                Await Task.Delay(500)     'Verzögerung zwischen den Schritten

            Next

            ' Playback Complete        
            Await Task.Delay(1000)     'Verzögerung zwischen den Schritten

            ' "Before Start" gives "BeforeStartChecklistCompleted", played from the CoPilot
            ' folder.
            Dim lstrCompleted = lstrChecklistText.Replace(" ", "") & "ChecklistCompleted"
            WriteLog("[CHECKLIST] Completed=" & lstrCompleted)
            Await PlayAudioAsync(lstrCompleted, False)

            fbolStartChecklist = False

            If fintChecklistIndex >= 0 AndAlso fintChecklistIndex < lstChecklist.Items.Count Then
                lstChecklist.SetItemChecked(fintChecklistIndex, True)
            End If

            ' After the last checklist the index equals Items.Count; the selection is then cleared
            ' and HandleButtonPress returns at once until another checklist is selected.
            fintChecklistIndex += 1

            ' Setze den Index der combobox liste auf ItemIndex
            If (fintChecklistIndex >= 0) AndAlso (fintChecklistIndex < lstChecklist.Items.Count) Then
                ' Selecting the next checklist raises lstChecklist_SelectedIndexChanged, which
                ' loads its phrases unchecked.
                lstChecklist.SelectedIndex = fintChecklistIndex
            Else
                ' Listbox leeren, falls keine gültige Auswahl getroffen werden kann
                lstChecklist.ClearSelected()
            End If

            fintCurrentIndex = 0

            ' Zustandsvariabeln zurücksetzen

            fbolButtonAlreadyPressed = False

        Catch ex As Exception
            ' ToString logs the stack trace as well; the Finally block still releases the playing
            ' flag.
            WriteLog("[CHECKLIST] Playback error: " & ex.ToString)
        Finally

            fbolButtonAlreadyPressed = False
            fbolChecklistPlaying = False

        End Try

    End Function

    ''' <summary>
    ''' Same timed sequence as PlayWaveWithOutButton but as Async Sub, so callers cannot await it.
    ''' Files come from the flat Sounds\CoPilot and Sounds\Pilot folders through PlayWavAsync,
    ''' missing files are skipped with no pause, and the completion audio is one fixed file for
    ''' every checklist.
    ''' </summary>
    Private Async Sub PlayWaveWithOutButton_V1(e As EventArgs)

        If fbolChecklistPlaying = True Then

            WriteLog("[CHECKLIST] Playback already running.")
            Exit Sub

        End If

        ' Set before the Try so the Finally block always clears it.
        fbolChecklistPlaying = True

        Try       ' decrapted process

            ' Letzte Zeile lostChecklist auslesen und speichern
            If fintChecklistIndex >= 0 AndAlso fintChecklistIndex < lstChecklist.Items.Count Then

                Dim lstrChecklistText = lstChecklist.Items(fintChecklistIndex).ToString()
                Dim lstrWavFile = lstrChecklistText.Replace(" ", "") & "Checklist"  '"BeforeStartChecklist" & ".wav"

                WriteLog($"[CHECKLIST YOKE] Request={lstrWavFile}")
                ' STEP 1:   Vorgeben lstchecklist abspielen zb" Before start checklsit "

                Await PlayAudioAsync(lstrWavFile, True)

            Else
                WriteLog("[CHECKLIST] Invalid ChecklistIndex: " & fintChecklistIndex)
                Return
            End If

            ' STEP 2:   Warte kurz auf „next“ (wird von außen später gesetzt) und Vorgegebene Phrase spielen

            Await Task.Delay(700)

            Dim lintPhraseCount As Integer = lstCheckPhrase.Items.Count - 1
            Dim zCount As Integer = 0

            For zCount = 0 To lintPhraseCount

                If zCount < lstCheckPhrase.Items.Count Then
                Else
                    WriteLog($"[CHECKLIST] Entry index invalid: {zCount}")
                End If

                Dim parts = lstCheckPhrase.Items(zCount).ToString.Split(","c)

                If parts.Length < 2 Then
                    WriteLog("[CHECKLIST] Invalid entry: " & lstCheckPhrase.Items(zCount).ToString)
                    Return
                End If

                Dim wavPilot = Replace(parts(0).Trim, " ", "")
                Dim wavCtrPil = Replace(parts(1).Trim, " ", "")

                ' The call "Battery1" resolves to StartupPath\Sounds\CoPilot\Battery1.wav.
                Dim lptrFile = IO.Path.Combine(Application.StartupPath, "Sounds\CoPilot", wavPilot & ".wav")

                ' Checking existence here means PlayWavAsync's warning box is not reached from
                ' this method.
                If IO.File.Exists(lptrFile) Then
                    Await PlayWavAsync(lptrFile)
                End If

                ' STEP 3:                    Play Button WAV CoPilot

                fbolButtonAlreadyPressed = True

                ' STEP 4:   Warten auf Bestätigung Copilot (nur Simulation)
                Await Task.Delay(700)       ' Verzögerung/ in Yoke onbtn_click(sender, e) prüfen Observziermen

                fbolButtonAlreadyPressed = False

                ' STEP 5:   Wird die Antwort gesprochen

                lptrFile = IO.Path.Combine(Application.StartupPath, "Sounds\Pilot", wavCtrPil & ".wav")

                If IO.File.Exists(lptrFile) Then
                    Await PlayWavAsync(lptrFile)
                End If

                If zCount >= 0 AndAlso zCount < lstCheckPhrase.Items.Count Then
                    lstCheckPhrase.SetItemChecked(zCount, True)
                    If zCount + 1 < lstCheckPhrase.Items.Count Then
                        lstCheckPhrase.SelectedIndex = zCount + 1
                    End If
                Else
                    WriteLog($"[CHECKLIST] Invalid index: {zCount} | Count: {lstCheckPhrase.Items.Count}")
                    Return
                End If

                ' STEP 6:   Playback Lines einzeln aufzählen zb "Bat 1 On" und 'Bat 1 On Check"
                ' Da Playback in playbackwave statt findet wird das nicht benötigt
                ' hier müsste jeweils der Button finden ausgeführt werden für die jeweilige Phrase

                Await Task.Delay(500)     'Verzögerung zwischen den Schritten

            Next

            ' Playback Complete        
            Await Task.Delay(1000)     'Verzögerung zwischen den Schritten

            ' Audiokonstante: vor Tarktstart Checklist
            Dim lptrFileComplete = IO.Path.Combine(Application.StartupPath, "Sounds\CoPilot", "beforetartchecklistcompleted.wav")

            If IO.File.Exists(lptrFileComplete) Then
                Await PlayWavAsync(lptrFileComplete)
            End If

            fbolStartChecklist = False

            If fintChecklistIndex >= 0 AndAlso fintChecklistIndex < lstChecklist.Items.Count Then
                lstChecklist.SetItemChecked(fintChecklistIndex, True)
            End If

            fintChecklistIndex += 1

            ' Setze den Index der combobox liste auf ItemIndex
            If (fintChecklistIndex >= 0) AndAlso (fintChecklistIndex < lstChecklist.Items.Count) Then
                lstChecklist.SelectedIndex = fintChecklistIndex
            Else
                ' Listbox leeren, falls keine gültige Auswahl getroffen werden kann
                lstChecklist.ClearSelected()
            End If

            fintCurrentIndex = 0

            ' Zustandsvariabeln zurücksetzen

            fbolButtonAlreadyPressed = False

        Catch ex As Exception

            WriteLog("[CHECKLIST] Playback error: " & ex.ToString)

        Finally

            fbolButtonAlreadyPressed = False
            fbolChecklistPlaying = False

        End Try

    End Sub

    ''' <summary>
    ''' Runs every 50 ms on the UI thread. Reads the lowest-numbered pressed button (1-based) and
    ''' updates the status label. It then either feeds that number to txtInputNr while the box is
    ''' active or, for the configured device and button, starts a checklist on the press edge. Being
    ''' Async Sub, later ticks keep running while a run started here is awaited, and any exception
    ''' stops the timer until a device is selected again.
    ''' </summary>
    Private Async Sub TimerPolling_Tick(sender As Object, e As EventArgs)

        ' Auswertung
        Dim lobjFrmMain As frmMain = frmMain.MainForm
        Dim lintButtonIndex As Integer = 0
        Dim lbolPressed As Boolean = False
        Dim lstrPressedKey As String = Nothing

        Try

            If Joystick IsNot Nothing Then
                Joystick.Poll()
                Dim state = Joystick.GetCurrentState()

                ' Exit For keeps only the lowest pressed button, so holding a lower-numbered
                ' button hides the configured one.
                For i = 0 To state.Buttons.Length - 1
                    If state.Buttons(i) Then
                        lstrPressedKey = $"Button: {i + 1}"
                        lintButtonIndex = i + 1
                        lbolPressed = True
                        Exit For
                    End If
                Next
            End If

            ' Statusanzeige
            Dim lstrStatus = If(lstrPressedKey IsNot Nothing, "Pressed " & lstrPressedKey, "No Key pressed")
            Dim lStatusColor = If(lstrPressedKey IsNot Nothing, Color.Blue, Color.Green)

            ' Writing the label only when the text changes avoids repainting it 20 times a second.
            If lobjFrmMain.lblStatus_Checklist.Text <> lstrStatus Then
                lobjFrmMain.lblStatus_Checklist.Text = lstrStatus
                lobjFrmMain.lblStatus_Checklist.ForeColor = lStatusColor
            End If

            ' While txtInputNr is visible and enabled the tick only teaches a button number and
            ' never starts a checklist; ButtonAlreadyPressed follows the raw state, so leaving
            ' that mode does not fire on a held button.
            If lobjFrmMain.txtInputNr.Visible = True AndAlso lobjFrmMain.txtInputNr.Enabled = True Then
                If lbolPressed AndAlso lintButtonIndex > 0 AndAlso lobjFrmMain.txtInputNr.Text <> lintButtonIndex.ToString Then
                    lobjFrmMain.txtInputNr.Text = lintButtonIndex.ToString()
                End If
                ButtonAlreadyPressed = lbolPressed
                Return
            End If

            If Joystick IsNot Nothing Then

                ' All four must hold: the joystick's product name matches fstrInterfaceCard
                ' ignoring case, the lowest pressed button is fintButtonIndex, a button is down,
                ' and it was not already down on an earlier tick.
                If String.Equals(Joystick.Information.ProductName.ToString, lobjFrmMain.fstrInterfaceCard, StringComparison.OrdinalIgnoreCase) AndAlso
                   lintButtonIndex = lobjFrmMain.fintButtonIndex AndAlso
                   lbolPressed = True AndAlso
                   Not ButtonAlreadyPressed = True Then

                    ' Set before any await, so the following ticks see the press as already
                    ' handled.
                    ButtonAlreadyPressed = True

                    ' Checked means one step per press through HandleButtonPress, which is not
                    ' awaited; unchecked starts the full timed run.
                    If lobjFrmMain.chkPlayResponse.Checked Then
                        HandleButtonPress()
                    Else
                        ' A press during a timed run is swallowed; ButtonAlreadyPressed stays True
                        ' until the button is released.
                        If fbolButtonAlreadyPressed OrElse fbolChecklistPlaying Then Exit Sub
                        Await PlayWaveWithOutButton(Nothing)
                    End If

                End If

                ' Only a tick with no button held re-arms the trigger.
                If lbolPressed = False Then
                    ButtonAlreadyPressed = False
                End If

            End If

        Catch ex As Exception

            ' Fehlerausgabe in Log und Label
            WriteLog("Error in TimerPolling_Tick: " & ex.Message)
            ' The timer is stopped below; polling restarts only through
            ' cmbInputCards_SelectedIndexChanged.
            lobjFrmMain.lblStatus_Checklist.Text = "Polling Fehler"
            lobjFrmMain.lblStatus_Checklist.ForeColor = Color.Red

            ' Polling vorübergehend stoppen, um Ressourcen zu schonen
            TimerPolling.Stop()
        End Try

    End Sub


    ''' <summary>
    ''' Step-by-step state machine, one call per press. The first press announces the checklist and
    ''' plays the first call. Each later press plays the current response, ticks it, then plays the
    ''' next call or finishes. For example, 3 phrases take 4 presses: start, then one confirm per
    ''' phrase. The current entry must contain a comma, since both parts are read before any check.
    ''' A press with no phrase loaded, or after the last checklist is done, does nothing.
    ''' </summary>
    Private Async Sub HandleButtonPress()

        ' Covers an empty phrase list, the end of the current list, and the state after the last
        ' checklist, when fintChecklistIndex equals the checklist count.
        If fintCurrentIndex >= lstCheckPhrase.Items.Count OrElse fintChecklistIndex >= lstChecklist.Items.Count Then Return

        ' Phrase lesen
        Dim lparts = lstCheckPhrase.Items(fintCurrentIndex).ToString.Split(","c)
        ' Spaces are removed so the text maps to a file name, so "Fuel Pump" gives "FuelPump".
        Dim lstrPilot As String = Replace(lparts(0).Trim, " ", "")
        Dim lstrCoPil As String = Replace(lparts(1).Trim, " ", "")        'gelesener Text /Stand

        If fbolChecklistRunning = False Then
            ' --- 1. Start-Knopf gedrückt?  a) Copilor sagt Checklist x now it is your call. Beim ersten Mal pilotcall
            ' --- 2. Pilot Antwort vorgeben b)

            ' hole lstrChecklist /startchecklist, nextchecklist, landingchecklist, afterlandingchecklist, usw

            Dim llstrRequest As String = Get_Request_Pilot_Checklist(lstChecklist.Items(fintChecklistIndex).ToString)  ' So könnte es aussehen
            ' The request name comes from Get_Request_Pilot_Checklist and is played from the Pilot
            ' folder.
            Await PlayAudioAsync(llstrRequest, True)    'Audio afordern Start checklist now it is your call

            Await Task.Delay(600)

            ' Running is set only after the announcement and its pause have finished.
            fbolChecklistRunning = True
            fintCurrentIndex = 0

            ' Despite its variable name, lstrPilot is played from the CoPilot folder; the response
            ' part is played from the Pilot folder on the confirming press.
            Await PlayAudioAsync(lstrPilot, False)

            ' Armed only after the call audio ends, so a press during the call is ignored.
            fbolAwaitPilotConfirm = True

            Return
        Else
            ' A press while no call waits for confirmation does nothing.
            If fbolAwaitPilotConfirm = False Then
                Return
            End If

            ' Cleared before the response audio, so presses during it are ignored until the next
            ' call has been played.
            fbolAwaitPilotConfirm = False
        End If

        ' --- 3. CoPilot sagt Antwort vor zb voreinstellen fueltransfertordercutoff

        Await PlayAudioAsync(lstrCoPil, True)

        ' The row confirmed by this press is ticked and the next row selected for display.
        lstCheckPhrase.SetItemChecked(fintCurrentIndex, True)

        If fintCurrentIndex < lstCheckPhrase.Items.Count - 1 Then
            lstCheckPhrase.SelectedIndex = fintCurrentIndex + 1  'wenn reingepresst wird wird Index hochgesetzt, da fintCurrentIndex = +1
        End If

        Await Task.Delay(600)

        ' --- 4. Hochzählen fintPhraseIndex und prüfen ob Ende der Phrase Liste 

        fintCurrentIndex = fintCurrentIndex + 1

        ' More rows left: play the next call and wait for its confirming press; otherwise finish
        ' the checklist.
        If fintCurrentIndex < lstCheckPhrase.Items.Count Then           'werden noch Lines in der Phrase vorgegeben
            ' --- 5. NextPhrase posten zur Bestätigung 

            Dim parts = lstCheckPhrase.Items(fintCurrentIndex).ToString.Split(","c)

            ' Entries after the first are checked for a comma here; a bad entry is logged and
            ' leaves fbolAwaitPilotConfirm False while the checklist stays running, so later
            ' presses return at the confirm check.
            If parts.Length < 2 Then
                WriteLog("[CHECKLIST] Invalid entry: " & lstCheckPhrase.Items(fintCurrentIndex).ToString)
                Return
            End If

            Dim lstrWavPilot = Replace(parts(0).Trim, " ", "")
            Dim lstrWavCtlPilot = Replace(parts(1).Trim, " ", "")

            ' Only the call part is needed now; the response is read again from the same row on
            ' the confirming press.
            Await PlayAudioAsync(lstrWavPilot, False)        ' hier vorgabe Phtase Pilot
            fbolAwaitPilotConfirm = True

        Else
            '--- 6. Checklistende gemeldet
            ' --Play Procedure is completed--
            Dim lptrFileComplete = IO.Path.Combine(Application.StartupPath, "Sounds\CoPilot\beforetartchecklistcompleted.wav")
            ' The completion audio is one fixed file from the flat Sounds\CoPilot folder, the same
            ' for every checklist.
            If IO.File.Exists(lptrFileComplete) Then
                Await AudioService.PlayWavAsync(lptrFileComplete)
            End If

            ' Ticks the checklist and advances; selecting the next one reloads its phrases through
            ' lstChecklist_SelectedIndexChanged.
            lstChecklist.SetItemChecked(fintChecklistIndex, True)
            fintChecklistIndex += 1                         ' nächste Liste aufrufen 
            If fintChecklistIndex < lstChecklist.Items.Count Then
                lstChecklist.SelectedIndex = fintChecklistIndex
            Else
                lstChecklist.ClearSelected()
            End If
            fintCurrentIndex = 0
            ' Cleared so the next press starts the next checklist with its announcement.
            fbolChecklistRunning = False

        End If

    End Sub

    ''' <summary>
    ''' Builds StartupPath\Sounds\Checklists\&lt;aircraft folder&gt;\&lt;Pilot or
    ''' CoPilot&gt;\&lt;name&gt;.wav, so "Battery1" with lbolisPilot False is looked up in the
    ''' CoPilot subfolder of the aircraft folder. A missing file is logged and replaced by a 300 ms
    ''' pause, and every exception is logged and swallowed, so callers always go on with their next
    ''' step.
    ''' </summary>
    Private Async Function PlayAudioAsync(lstrFile As String, lbolisPilot As Boolean) As Task
        Try

            ' True selects the Pilot folder, False the CoPilot folder.
            Dim lstrFolder As String = If(lbolisPilot, "Pilot", "CoPilot")
            Dim lstrACName As String = GetChecklistAudioAircraftName()
            Dim lstrFullPath As String = System.IO.Path.Combine(Application.StartupPath, "Sounds", "Checklists", lstrACName, lstrFolder, lstrFile & ".wav")

            If IO.File.Exists(lstrFullPath) Then
                WriteLog("[CHECKLIST WAV] Playing: " & lstrFullPath)
                Await AudioService.PlayWavAsync(lstrFullPath, 1.0F)
            Else
                WriteLog("[CHECKLIST WAV] Missing: " & lstrFullPath)
                Await Task.Delay(300)      ' Pause simulieren
            End If

        Catch ex As Exception
            WriteLog("Error in PlayAudioAsync: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Tries three locations in order: ChecklistWavTest\&lt;aircraft&gt;\&lt;folder&gt;,
    ''' ChecklistWavTest\&lt;folder&gt;, then Sounds\&lt;folder&gt;; the first existing file is
    ''' played, otherwise it logs and pauses 300 ms like PlayAudioAsync.
    ''' </summary>
    Private Async Function PlayAudioAsync_V2(lstrFile As String, lbolisPilot As Boolean) As Task
        Try

            Dim lstrFolder As String = If(lbolisPilot, "Pilot", "CoPilot")
            Dim lstrACName As String = GetChecklistAudioAircraftName()
            Dim lstrFullPath As String = System.IO.Path.Combine(Application.StartupPath, "ChecklistWavTest", lstrACName, lstrFolder, lstrFile & ".wav")

            If Not IO.File.Exists(lstrFullPath) Then
                lstrFullPath = System.IO.Path.Combine(Application.StartupPath, "ChecklistWavTest", lstrFolder, lstrFile & ".wav")
            End If

            If Not IO.File.Exists(lstrFullPath) Then
                lstrFullPath = System.IO.Path.Combine(Application.StartupPath, "Sounds", lstrFolder, lstrFile & ".wav")
            End If

            If IO.File.Exists(lstrFullPath) Then
                WriteLog("[CHECKLIST WAV] Playing: " & lstrFullPath)
                Await AudioService.PlayWavAsync(lstrFullPath, 1.0F)
            Else
                WriteLog("[CHECKLIST WAV] Missing: " & lstrACName & " / " & lstrFolder & " / " & lstrFile & ".wav")
                Await Task.Delay(300)      ' Pause simulieren
            End If

        Catch ex As Exception
            WriteLog("Error in PlayAudioAsync: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Looks only in the flat Sounds\Pilot or Sounds\CoPilot folders; a missing file just pauses
    ''' 300 ms without a log entry.
    ''' </summary>
    Private Async Function PlayAudioAsync_V1(lstrFile As String, lbolisPilot As Boolean) As Task
        Try
            Dim lstrFolder As String = If(lbolisPilot, "Sounds\Pilot", "Sounds\CoPilot")
            Dim lstrFullPath As String = System.IO.Path.Combine(Application.StartupPath, lstrFolder, lstrFile & ".wav")

            If IO.File.Exists(lstrFullPath) Then
                Await AudioService.PlayWavAsync(lstrFullPath, 1.0F)
            Else
                Await Task.Delay(300)      ' Pause simulieren
            End If

        Catch ex As Exception
            WriteLog("Error in PlayAudioAsync: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Polls fbolButtonAlreadyPressed every 50 ms until it is True, then waits another 500 ms; it
    ''' does not return while the flag stays False.
    ''' </summary>
    Private Async Function WaitForButtonAsync() As Task
        While Not fbolButtonAlreadyPressed
            Await Task.Delay(50)
        End While
        Await Task.Delay(500)
    End Function

    ' ============================
    ' Manuelle Checklist Steuerung
    ' ============================

    ' Optional: spielt eine einzelne Phrase per Index ab (z. B. für Einzel-Play-Buttons)

    Public Async Function PlaySinglePhraseAudioAsync(index As Integer) As Task

        ' Plays one row's call from the CoPilot folder, pauses 600 ms and plays its response from
        ' the Pilot folder. Reads the list on frmMain directly; an index outside the list or an
        ' entry without a comma plays nothing.
        Dim lobjFrmMain As frmMain = frmMain.MainForm

        Try

            If index >= 0 AndAlso index < lobjFrmMain.lstCheckPhrase.Items.Count Then
                Dim parts = lobjFrmMain.lstCheckPhrase.Items(index).ToString.Split(","c)
                If parts.Length >= 2 Then
                    Dim wavPilot = Replace(parts(0).Trim, " ", "")
                    Dim wavCtrPil = Replace(parts(1).Trim, " ", "")

                    Await PlayAudioAsync(wavPilot, False)
                    Await Task.Delay(600)
                    Await PlayAudioAsync(wavCtrPil, True)

                End If
            End If
        Catch ex As Exception
            WriteLog("[CHECKLIST] PlaySinglePhraseAudioAsync Error: " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Starts the selected checklist from outside the form's own events: rebinds the list fields to
    ''' the form's controls, unchecks every row, selects the first, then plays either only the first
    ''' row (chkPlayResponse checked) or the full timed run.
    ''' </summary>
    Public Async Function ManualChecklistStartAsync() As Task
        ' Wechsel auf UI-Thread VOR der State Machine, da UI-Zugriff nötig
        Dim lobjFrmMain As frmMain = frmMain.MainForm


        If lobjFrmMain.InvokeRequired Then

            ' Invoke runs the same method on the UI thread and returns its task, which is awaited
            ' so the caller still waits for the whole start.
            Await lobjFrmMain.Invoke(Function() ManualChecklistStartAsync())
            Return
        End If

        ' A timed run already in progress makes the start a no-op.
        If fbolChecklistPlaying Then
            Return
        End If

        Try

            lstChecklist = lobjFrmMain.lstCheckList
            lstCheckPhrase = lobjFrmMain.lstCheckPhrase
            chkPlayResponse = lobjFrmMain.chkPlayResponse
            ' 1. Validierung
            If lobjFrmMain.lstCheckList.SelectedIndex < 0 OrElse lobjFrmMain.lstCheckPhrase.Items.Count = 0 Then
                ' With no checklist selected or no rows there is nothing to start.
                Return  'Keine gültige Auswahl
            End If
            ' hier Alle Auswahlen zurücksetzen
            ' 2. Manuelle Steuerungs-Flags setzen
            fintChecklistIndex = lobjFrmMain.lstCheckList.SelectedIndex    ' Aktuelle Checklist
            fintCurrentIndex = 0

            ' Set around the unchecking and selection changes so code reading
            ' gbolIsProgrammaticChange can tell them from user clicks; the Finally block clears it
            ' again if anything throws.
            gbolIsProgrammaticChange = True

            For zCount = 0 To lobjFrmMain.lstCheckPhrase.Items.Count - 1
                lobjFrmMain.lstCheckPhrase.SetItemChecked(zCount, False)    ' Alle Haken entfernen
            Next

            lobjFrmMain.lstCheckPhrase.SelectedIndex = 0
            lobjFrmMain.lstCheckPhrase.TopIndex = 0

            gbolIsProgrammaticChange = False
            ' 3. Audio-Playback starten (entspricht OnResponseButtonClick + HandleButtonPress)
            If lobjFrmMain.chkPlayResponse.Checked Then
                WriteLog("[CHECKLIST BROWSER] Manual playback.")
                ' Manual mode plays only the first row; later rows follow through
                ' ManualChecklistNextAsync.
                Await PlaySinglePhraseAudioAsync(0)

            Else        ' Autoplay
                WriteLog("[CHECKLIST BROWSER] Automatic playback.")
                ' Awaited, so this method returns only after the whole timed run and its checklist
                ' advance.
                Await PlayWaveWithOutButton(Nothing)
            End If

        Catch ex As Exception
            WriteLog("[CHECKLIST] Manual START Error: " & ex.ToString)
        Finally

            gbolIsProgrammaticChange = False

        End Try
    End Function

    ''' <summary>
    ''' Confirms the selected row and moves on. With 4 rows and row 1 selected, row 1 is ticked and
    ''' row 2 selected and played; with row 3 selected, the completion audio plays, the checklist is
    ''' ticked and the next one selected. Progress comes from the phrase list's selection, not from
    ''' fintCurrentIndex.
    ''' </summary>
    Public Async Function ManualChecklistNextAsync() As Task
        Dim lobjFrmMain As frmMain = frmMain.MainForm

        If lobjFrmMain.InvokeRequired Then
            Await lobjFrmMain.Invoke(Function() ManualChecklistNextAsync())
            Return
        End If

        WriteLog("[CHECKLIST BROWSER] NEXT received.")

        ' Ignored while a timed run is playing; the log entry above is still written.
        If fbolChecklistPlaying Then
            Return
        End If

        Try

            gbolIsProgrammaticChange = True

            Dim lintCurrentPhraseIndex = lobjFrmMain.lstCheckPhrase.SelectedIndex
            ' With no row selected (SelectedIndex -1) nothing is ticked or played.
            If lintCurrentPhraseIndex >= 0 AndAlso lintCurrentPhraseIndex < lobjFrmMain.lstCheckPhrase.Items.Count Then
                ' Aktuelle Phrase abhaken
                lobjFrmMain.lstCheckPhrase.SetItemChecked(lintCurrentPhraseIndex, True)
            Else
                WriteLog("[CHECKLIST BROWSER] Invalid index: " & lintCurrentPhraseIndex)
                Return
            End If

            If lintCurrentPhraseIndex < lobjFrmMain.lstCheckPhrase.Items.Count - 1 Then
                ' Zur nächsten Phrase aufrücken
                Dim lintNextPhraseIndex = lintCurrentPhraseIndex + 1
                ' Setting TopIndex scrolls so the selected row is the first visible one.
                lobjFrmMain.lstCheckPhrase.SelectedIndex = lintNextPhraseIndex
                lobjFrmMain.lstCheckPhrase.TopIndex = lintNextPhraseIndex

                ' Cleared before the audio so the flag covers only the list changes.
                gbolIsProgrammaticChange = False

                ' Audio der nächsten Phrase spielen
                Await PlaySinglePhraseAudioAsync(lintNextPhraseIndex)
            Else
                ' Letzte Phrase erreicht
                Dim lintIndex = lobjFrmMain.lstCheckList.SelectedIndex
                If lintIndex < 0 OrElse lintIndex >= lobjFrmMain.lstCheckList.Items.Count Then Return

                ' "After Takeoff" gives "AfterTakeoffChecklistCompleted", played from the CoPilot
                ' folder.
                Dim lstrItemName = lobjFrmMain.lstCheckList.Items(lintIndex).ToString().Replace(" ", "") & "ChecklistCompleted"

                Await PlayAudioAsync(lstrItemName, False)      'Save keeping   aftertakeoffchecklistcompleted"

                lobjFrmMain.lstCheckList.SetItemChecked(lintIndex, True)    ' Haken setzen

                ' Index hochsetzen und nächste Checklist anzeigen
                fintChecklistIndex = lintIndex + 1

                ' Selecting the next checklist reloads its phrases through
                ' lstChecklist_SelectedIndexChanged; past the last one the selection is cleared.
                If fintChecklistIndex < lobjFrmMain.lstCheckList.Items.Count Then
                    lobjFrmMain.lstCheckList.SelectedIndex = fintChecklistIndex
                Else
                    lobjFrmMain.lstCheckList.ClearSelected()
                End If

                ' Reset so a later HandleButtonPress starts from the first row.
                fintCurrentIndex = 0        ' zurzücksetzen interner Index
            End If

        Catch ex As Exception
            WriteLog("[CHECKLIST BROWSER] NEXT Error: " & ex.ToString)
        Finally
            gbolIsProgrammaticChange = False
        End Try
    End Function

End Class
