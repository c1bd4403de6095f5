' Holds the form's connection and settings handling: on close it stores the checkbox states and
' window position and detaches the cabin manager events, and the settings button writes the input
' fields to the app settings before Reload_Settings copies every control value into the form's
' working fields. CloseConnection winds down a session in a fixed order: it stops the traffic and
' ground vehicle timers, zeroes their pending counters, empties the shared ground vehicle lists
' and only then disposes the SimConnect object. Set_ConnectionStatus reports the state purely from
' whether that object is still set.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.FlightSimulator.SimConnect

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Vlaues"
    ' Hintergrund wird als bool-Wert ausgegeben. True = BATC ist gestartet

    ' Version des Flugsimulators wird abgefragt und als variable zwischengespeichert
    ' Kabinen Crew Manager

    ' Die Verbindung zum Flugsimulator ist aktiv,
    ' wird im Status bei jeder Abfrage neu bewertet,
    ' ist False, wenn die Verbindung verloren oder nicht verbunden ist
    ' True = Connected to the simulator


    ' Timer für die Aktualisierung der KI-Verkehrsdaten, bei denen wir eine direkte Kontrolle haben ( GroundVehicles )

    Public Shared ReadOnly groundVehicleLock As New Object
    ''' <summary>
    ''' Both lists are Shared, so every form instance sees the same pair, and they are read or
    ''' changed only inside SyncLock groundVehicleLock, as CloseConnection shows when it empties
    ''' them together.
    ''' </summary>
    Public Shared tempGroundVehicleList As New List(Of GroundVehicleInfo)
    Public Shared finalGroundVehicleList As New List(Of GroundVehicleInfo)

#End Region

    ''' <summary>
    ''' Runs after the form has closed, whether through cmdClose or the window frame, so these four
    ''' settings are written on every exit.
    ''' </summary>
    Private Sub frmMain_FormClosed(eventSender As Object, eventArgs As FormClosedEventArgs) Handles Me.FormClosed

        ' Aktuelle Einstellungen zwischenspeichern, wenn nicht, false
        UpdateAppSetting("AutoConnect", chkAutoConnect.Checked.ToString())
        UpdateAppSetting("AutoClose", chkAutoClose.Checked.ToString())
        UpdateAppSetting("WindowLocationX", Me.Location.X.ToString())
        UpdateAppSetting("WindowLocationY", Me.Location.Y.ToString())

        ' Events aus dem Cabin Manager entfernen, damit sie nicht mehr aufgerufen werden
        RemoveHandler myCabinManager.DoorStateChanged, AddressOf OnDoorStateChanged
        ' Detaching the handlers stops the cabin manager from calling into a form that is already
        ' closed.
        RemoveHandler myCabinManager.SeatbeltChanged, AddressOf OnSeatbeltChanged
        RemoveHandler myCabinManager.SmokingChanged, AddressOf OnSmokingChanged
        RemoveHandler myCabinManager.PhaseChanged, AddressOf OnPhaseChanged

    End Sub

    Private Sub AutoConnect()

        lblStatus_FlightSim.Text = "⌛ AutoConnect: Verbinde..."
        ' Re-enables the form so the user can work with it again after the connect attempt.
        Enabled = True

        Dim connected As Boolean = False
        If connected Then

            lblStatus_FlightSim.Text = "✅ Connected to Simulator"

            myChecklist = New Checklist()
            myChecklist.SetControls(txtInputNr, cmbInputcards, lstCheckList, lstCheckPhrase, chkPlayResponse)
            myChecklist.StartPolling(1000)


        Else

            lblStatus_FlightSim.Text = "❌ AutoConnect failed!"

        End If

    End Sub

#Region "-ADDON--------------------------------------------------------"
    ''' <summary>
    ''' Chooses the label purely by whether my_SimConnect is set; any exception while updating the
    ''' labels is swallowed and the labels keep their previous text.
    ''' </summary>
    Private Sub Set_ConnectionStatus()

        Try

            If my_SimConnect IsNot Nothing Then
                lblStatus_FlightSim.Text = "Connected to Flight Simulator " & fstrMsfsVersion
                lblStatus_FlightSim.ForeColor = Color.DarkGreen
                ToolStripStatusLabel.Text = "Connected..."
            Else
                lblStatus_FlightSim.Text = "Disconnected. Looking for Flight Simulator..."
                lblStatus_FlightSim.ForeColor = Color.Red
                ToolStripStatusLabel.Text = "Connecting..."
            End If

        Catch

        End Try

    End Sub

#End Region


    ''' <summary>
    ''' Writes the input card, input number and response checkbox to the app settings, then applies
    ''' every control through Reload_Settings.
    ''' </summary>
    Private Sub cmdSaveSettings_Input_Click(sender As Object, e As EventArgs) Handles cmdSaveSettings_Input.Click

        Try

            Dim strInterfaceCard As String = cmbInputcards.Text.Trim()

            ' Prüfe, ob ein gültiger Text eingegeben wurde
            Dim sngInputNumber As Single = 0
            ' The number is checked only when a card is chosen; with an empty card a failed parse
            ' leaves sngInputNumber at 0, so "0" is stored.
            If Not String.IsNullOrWhiteSpace(strInterfaceCard) AndAlso Not Single.TryParse(txtInputNr.Text, sngInputNumber) Then
                MessageBox.Show("Please enter a valid Input Number!", "Settings", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtInputNr.Focus()
                txtInputNr.SelectAll()
                Exit Sub
            End If

            ' Alle Setting Werte dauerhaft mit app.xml überschreiben
            UpdateAppSetting("InterfaceCard", strInterfaceCard)
            ' Runs before Reload_Settings, so if that later throws (for example on a non-numeric
            ' VSpeed field) these values are already saved and the error goes to the log and a
            ' message box.
            UpdateAppSetting("Inputnumber", CStr(sngInputNumber))

            UpdateAppSetting("PlayResponse", chkPlayResponse.Checked.ToString())

            ' Einstellungen neu laden
            Reload_Settings()

            MessageBox.Show("Settings saved successfully!", "Settings", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception

            WriteLog("Error Settings saved: " & ex.Message)
            MessageBox.Show("Error Settings saved: " & ex.Message, "Attention", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub

    '   @ Zweck : Übernimmt die Einstellungen aus den Steuerelementen,
    '   wird auch geladen bei Button cmdSaveSettings_Input
    Private Sub Reload_Settings()

        fbolRaasProChecked = chkRaasPro.Checked
        gbolGSXProChecked = chkGSXPro.Checked
        fbolCabinAnnouncementChecked = chkCabinAnnouncement.Checked
        gbolAITrafficMap = chkAITrafficMap.Checked
        gbolGroundTrafficMap = chkGroundTraffic.Checked
        ' CDbl throws on empty or non-numeric text, which stops the reload at this point and
        ' leaves the remaining fields unchanged.
        fdblSettings_VSpeed_Descent = CDbl(txtSetting_VSpeed_Descent.Text)
        fdblSettings_VSpeed_Final = CDbl(txtSetting_VSpeed_Final.Text)

        ' Wert aus ComboBox einlesen und begrenzen
        Dim selectedIndex = cmbCabinKIVoice.SelectedIndex
        ' Cabin voices occupy IDs 0 to 4, so any index outside that range, including -1 for no
        ' selection, falls back to 0.
        If selectedIndex < 0 OrElse selectedIndex > 4 Then
            selectedIndex = 0 ' Standardwert, falls nichts ausgewählt ist
        End If

        ' CabinCrewManager-Sprecher-ID setzen
        CabinCrewManager.SetSpeakerID(selectedIndex)

        If cmbCaptainKIVoice.SelectedIndex >= 0 AndAlso cmbCaptainKIVoice.SelectedIndex <= 4 Then
            ' Captain voices sit directly after the cabin voices: index 0 maps to ID 5 and index 2
            ' to ID 7, giving 5 to 9; no selection gives 5.
            fintCaptainSpeakerID = cmbCaptainKIVoice.SelectedIndex + 5
        Else
            fintCaptainSpeakerID = 5
        End If

        fbolVibration = chkVibration.Checked
        fbolVibrationBassShaker = chkVibrationBassShaker.Checked
        fbolVibrationFlaps = chkVibrationFlaps.Checked
        fbolVibrationTaxiBumps = chkVibrationTaxiBumps.Checked

        ' The aircraft version is always taken; the GalbeRia version only when GalbeRia is the
        ' provider.
        gstrAircraftVersion = cmbGalbeRiaVersion.Text

        If cmbAircraftProvider.Text = "GalbeRia" Then
            fstrGalbeRiaVersion = cmbGalbeRiaVersion.Text
        End If

        fbolGalbeRiaStart = chkGalbeRiaStart.Checked
        fbolGalbeRiaPortReset = chkMCPPortReset.Checked
        fbolBATCStart = chkBeyondATCStart.Checked
        fstrBATCRenderer = cmbBATCRenderer.Text

        Dim selectedOutput As SoundCardItem = TryCast(cmbSoundCard_Vibration.SelectedItem, SoundCardItem)
        If selectedOutput IsNot Nothing Then
            ' Uses the device number carried by the SoundCardItem; -1 below marks that no such
            ' item is selected.
            fintVibrationSoundCardID = selectedOutput.fintDeviceNumber
        Else
            fintVibrationSoundCardID = -1
        End If
        ' Alle Setting Werte zwischenspeichern 
        fdblVibrationVolume = trkVibrationVolume.Value / 100
        fdblVibrationCamera = trkVibrationCamera.Value / 100
        fsngShakerFrequency = trkVibrationHertz.Value
        fdblShakerIntensity = trkVibrationShaker.Value / 100

        If (String.IsNullOrEmpty(txtInputNr.Text) = False) Then
            ' The text is parsed as Single and then rounded to the nearest integer, so "3.7"
            ' becomes 4 and "2.5" becomes 2 because halves round to even; non-numeric text throws.
            fintButtonIndex = CInt(CSng(txtInputNr.Text))
        End If
        ' Each of these fields is copied only when its control has text, so clearing a box keeps
        ' the previous value instead of storing an empty one.
        If (String.IsNullOrEmpty(cmbInputcards.Text) = False) Then
            fstrInterfaceCard = cmbInputcards.Text
        End If
        If (String.IsNullOrEmpty(txtPilotName.Text) = False) Then
            fstrCabinPilotName = txtPilotName.Text
        End If
        If (String.IsNullOrEmpty(txtCoPilotName.Text) = False) Then
            fstrCabinCoPilotName = txtCoPilotName.Text
        End If
        If (String.IsNullOrEmpty(txtSimBriefID.Text) = False) Then
            fstrSimBriefID = txtSimBriefID.Text
        End If
        If (String.IsNullOrEmpty(cmbAircraftProvider.Text) = False) Then
            gstrAircraftProvider = cmbAircraftProvider.Text
        End If
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        ' The flag is set before Close so that later shutdown code can tell a user-requested close
        ' apart; CloseConnection sets it back to False when the form stays open.
        fbolCancel = True
        Close()
    End Sub

    Private Sub CloseConnection()

        Try

            ' Timers are stopped and their pending counters reset before the SimConnect object is
            ' disposed, so no timer tick starts a new request on a session that is going away;
            ' Interlocked is used because these counters are shared with other threads.
            tmrTrafficUpdate.Stop()
            Interlocked.Exchange(fintAiTrafficRequestPending, 0)
            Interlocked.Exchange(fintAiRecorderRunning, 0)

            tmrGroundVehicleUpdate.Stop()
            Interlocked.Exchange(fintGroundVehicleRequestPending, 0)
            ' Clearing under the same lock as all other access keeps readers from seeing one list
            ' emptied while the other still holds data.
            SyncLock groundVehicleLock
                tempGroundVehicleList.Clear()
                finalGroundVehicleList.Clear()
            End SyncLock

            fbolConnectionOpen = False
            gbolSimConnect = False

            tmrGroundVehicleUpdate.Stop()
            Interlocked.Exchange(fintGroundVehicleRequestPending, 0)
            SyncLock groundVehicleLock
                tempGroundVehicleList.Clear()
                finalGroundVehicleList.Clear()
            End SyncLock

            If my_SimConnect IsNot Nothing Then

                ' Dispose ends the SimConnect session, and setting the reference to Nothing is
                ' what Set_ConnectionStatus checks to report the disconnected state.
                my_SimConnect.Dispose()
                my_SimConnect = Nothing

                fbolIsMobiConnected = False
                fbolFieldsRegistered = False
                ToolStripStatusLabel.Text = "Connection closed"

                If chkAutoClose.Checked = False And my_SimConnect Is Nothing Then

                    ToolStripStatusLabel.Text = "Ready..."
                    fbolCancel = False

                Else

                    ' With AutoClose checked the whole application ends as soon as the simulator
                    ' connection is closed.
                    Application.Exit()

                End If

            Else

                ToolStripStatusLabel.Text = "Connected at closing..."

            End If

        Catch ex As COMException

            ' Only COMException is caught here; any other exception goes back to the caller.
            WriteLog("Error... " & ex.Message)
            MessageBox.Show("Error : " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

    End Sub

End Class
