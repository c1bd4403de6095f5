' Backs the main form's runtime behaviour: it folds OpenStreetMap nodes and ways into an airport
' GeoJSON, keeps settings fields in step with checkboxes, sliders and combo boxes, pushes the
' external menu file's text to the tablet bridge, and turns each telemetry sample into vibration,
' shaker and rolling-sound output. The slider and checkbox handlers write form fields and
' vibManager multipliers, and ProcessTelemetry reads those same fields on every sample, so a
' toggle takes effect on the next sample. The menu text reaches GSXBridge.SendData by two routes:
' a button that opens the menu and reads the file once, and a FileSystemWatcher that re-reads it
' on every write. StartGSXFileWatcher needs gstrGSXMenuPath to be set first. The flight-logic
' timer runs the phase and checklist evaluation behind a busy flag so ticks do not overlap.
Imports System.Diagnostics.Eventing.Reader
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports TelreVex.TaxiRoute
Imports Microsoft.FlightSimulator.SimConnect
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Changes airportGeoJson in place by appending to its own "features" array, and returns the
    ''' same object. Two passes are used so every node is in nodeMap before any way looks up its
    ''' node references, whatever order the elements arrive in.
    ''' </summary>
    Public Function MergeOSMwithIvao(lstrOSMJson As String, airportGeoJson As JObject) As JObject
        Try
            Dim osmRoot = JObject.Parse(lstrOSMJson)
            ' If "elements" is missing, this is Nothing and the loop below throws, which lands in
            ' the catch and returns the GeoJSON with no additions.
            Dim osmElements = CType(osmRoot("elements"), JArray)
            Dim features = CType(airportGeoJson("features"), JArray)

            ' Map für schnellen Zugriff auf OSM-Knoten (ID -> Koordinaten)
            Dim nodeMap As New Dictionary(Of Long, JObject)

            For Each elem In osmElements
                ' NODES mit ref (Gates, Standpositionen)
                If elem("type")?.ToString() = "node" Then
                    ' Every node is mapped, not only tagged ones, because ways refer to plain
                    ' untagged nodes for their geometry. A repeated id overwrites the earlier
                    ' entry.
                    nodeMap(CLng(elem("id"))) = CType(elem, JObject)

                    ' The null-conditional chain yields Nothing for nodes without tags or without
                    ' a ref tag, and those add no point feature.
                    Dim refValue = elem("tags")?("ref")?.ToString()
                    If Not String.IsNullOrEmpty(refValue) Then
                        ' Any node with a non-empty ref becomes a "gate" point, whatever its other
                        ' tags say.
                        features.Add(CreatePointFeature(elem("lat"), elem("lon"), "gate", refValue))
                    End If
                End If
            Next

            ' The second pass runs only after nodeMap is complete.
            For Each elem In osmElements
                ' WAYS mit aeroway → Linien
                If elem("type")?.ToString() = "way" Then
                    Dim tags = elem("tags")
                    Dim aeroway = tags?("aeroway")?.ToString()

                    ' Only ways carrying a non-empty aeroway tag are turned into lines; all other
                    ' ways are ignored.
                    If Not String.IsNullOrEmpty(aeroway) Then
                        Dim nodeRefs = CType(elem("nodes"), JArray)
                        Dim pointList As New JArray()

                        ' Für jeden Node-Verweis → Koordinate suchen
                        For Each nodeRef In nodeRefs
                            ' References to nodes absent from the OSM data are skipped. For
                            ' example, a way listing five nodes of which three are present yields
                            ' a three-point line.
                            If nodeMap.ContainsKey(CLng(nodeRef)) Then
                                Dim node = nodeMap(CLng(nodeRef))
                                ' GeoJSON coordinate order is longitude first, then latitude.
                                pointList.Add(New JArray(node("lon"), node("lat")))
                            End If
                        Next

                        ' Nur LineStrings mit mindestens 2 Punkten hinzufügen
                        If pointList.Count >= 2 Then
                            Dim lineFeature As New JObject()
                            lineFeature("type") = "Feature"
                            Dim lineProps As New JObject()
                            lineProps("aeroway") = aeroway
                            ' When the tag is absent the property is still written, holding a JSON
                            ' null value.
                            lineProps("ref") = tags?("ref")?.ToString()
                            lineProps("oneway") = tags?("oneway")?.ToString()
                            ' The "OSM_Way" source sets these lines apart from the "OSM_Node"
                            ' points added in the first pass.
                            lineProps("source") = "OSM_Way"

                            lineFeature("properties") = lineProps
                            lineFeature("geometry") = New JObject From {
                            {"type", "LineString"},
                            {"coordinates", pointList}
                        }

                            features.Add(lineFeature)
                        End If
                    End If
                End If
            Next

            Return airportGeoJson
        Catch ex As Exception

            ' Features appended before the exception stay in the array, because the additions were
            ' made in place.
            Return airportGeoJson ' Fallback
        End Try
    End Function
    ''' <summary>
    ''' Builds a GeoJSON Point feature whose aeroway property takes the type argument; the caller
    ''' passes "gate".
    ''' </summary>
    Private Function CreatePointFeature(lat As Object, lon As Object, type As String, ref As String) As JObject
        Dim feature As New JObject From {
        {"type", "Feature"}
    }
        feature.Add("properties", New JObject From {
        {"aeroway", type},
        {"ref", ref},
        {"source", "OSM_Node"}
    })
        feature.Add("geometry", New JObject From {
            {"type", "Point"}
        })
        ' Coordinates are stored as [lon, lat] to match the line features built in
        ' MergeOSMwithIvao.
        CType(feature("geometry"), JObject).Add("coordinates", New JArray() From {lon, lat})
        Return feature
    End Function

    ' Thread-sichere Methode zum Updaten des Status-Textes in der StatusBar
    Public Sub UpdateStatusText(lstrText As String)
        ' Calls from another thread are re-dispatched through Invoke, which waits until the UI
        ' thread has run the update. On the UI thread the second call takes the Else branch.
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Sub() UpdateStatusText(lstrText)))
        Else
            ToolStripStatusLabel.Text = $"[System] {lstrText}"
        End If
    End Sub
    ''' <summary>
    ''' Opens the menu through a simulator variable, then reads the menu file once and forwards its
    ''' text to the tablet bridge.
    ''' </summary>
    Private Sub cmdTaxi_Click(sender As Object, e As EventArgs)
        Try
            ' Nothing is sent unless the SimConnect flag is set.
            If Not gbolSimConnect Then Exit Sub
            Try
                ' A failure to set the variable is ignored, so the file is still read and
                ' forwarded.
                SetGsxLVar(DEFINITIONS.GSX_LVAR_MENU_OPEN, 1)
            Catch ex As Exception
            End Try
            ' Blocks the calling thread for 250 ms before reading, giving the file time to be
            ' written after the menu opens.
            System.Threading.Thread.Sleep(250)
            If Not String.IsNullOrEmpty(gstrGSXMenuPath) AndAlso File.Exists(gstrGSXMenuPath) Then
                Dim gsxSubmenu As String = ""
                ' FileShare.ReadWrite lets the read succeed while another process still has the
                ' file open for writing.
                Using fs As New FileStream(gstrGSXMenuPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Using sr As New StreamReader(fs, System.Text.Encoding.UTF8)
                        gsxSubmenu = sr.ReadToEnd().Trim()
                    End Using
                End Using
                ' An empty or whitespace-only file (it is trimmed first) is reported as "CLOSED"
                ' rather than as an empty menu.
                If String.IsNullOrEmpty(gsxSubmenu) Then
                    GSXBridge.SendData("GSX_MENU", "CLOSED")
                Else
                    GSXBridge.SendData("GSX_MENU", gsxSubmenu)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shows the loaded airport's node, path and gate counts with the source label in a modal
    ''' message box.
    ''' </summary>
    Private Sub ZeigeAirportInfo(ap As TaxiRoute.AirportData, quelle As String)
        Dim info As String = $"Airport {ap.ICAO} geladen!" & vbCrLf &
                             $"Quelle: {quelle}" & vbCrLf & vbCrLf &
                             $"Nodes: {ap.TaxiNodes.Count}" & vbCrLf &
                             $"Paths: {ap.TaxiPaths.Count}" & vbCrLf &
                             $"Gates: {ap.Gates.Count}"

        MessageBox.Show(info, "Erfolg", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
    ''' <summary>
    ''' Only checks whether the DLL file exists in the application folder or the fixed Program Files
    ''' (x86) path; it does not load the DLL. The resulting flag decides whether ProcessTelemetry
    ''' applies the air camera shake.
    ''' </summary>
    Private Sub InitializeTrackIR()
        Try
            Dim strPathLocal As String = System.IO.Path.Combine(Application.StartupPath, "NPClient64.dll")
            Dim strPathIR As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "NaturalPoint\TrackIR5\NPClient64.dll")

            If System.IO.File.Exists(strPathLocal) OrElse System.IO.File.Exists(strPathIR) Then

                ' One existing file is enough; the local copy is tested first.
                fbolTrackIRConnected = True
                WriteLog("TrackIR Virtual Bridge successfully activated for camera vibration!")
            Else
                WriteLog("The TrackIR DLL is completely missing. Please create the Dummy-NPClient64.dll file in the bin directory!")
                fbolTrackIRConnected = False
            End If
        Catch ex As Exception
            WriteLog("Error during Virtual-TrackIR-Init: " & ex.Message)
            fbolTrackIRConnected = False
        End Try
    End Sub

    ' Event für die Lautstärke-Regelung (Multiplikator für das Bumps-WAV)
    Private Sub trkVibrationVolume_Scroll(sender As Object, e As EventArgs) Handles trkVibrationVolume.Scroll
        Try
            ' Turns the slider percent into a multiplier, for example 75 → 0.75. The field keeps
            ' the value even when no vibManager exists yet.
            fdblVibrationVolume = trkVibrationVolume.Value / 100.0
            If vibManager IsNot Nothing Then
                vibManager.fsngTaxiAudioMultiplier = CSng(fdblVibrationVolume)
            End If
            lblVibrationVolume.Text = "Rolling Sound Volume: " & trkVibrationVolume.Value.ToString() & " %"
        Catch ex As Exception

        End Try
    End Sub

    ' Event für die Intensität der Kamera-Rüttlung im VR-Cockpit
    Private Sub trkVibrationCamera_Scroll(sender As Object, e As EventArgs) Handles trkVibrationCamera.Scroll
        Try
            ' Same percent-to-factor conversion as the volume slider, for example 40 → 0.4, passed
            ' on as a Double.
            fdblVibrationCamera = trkVibrationCamera.Value / 100.0

            If vibManager IsNot Nothing Then
                vibManager.fdblCameraIntensityMultiplier = fdblVibrationCamera
            End If
            lblVibrationCamera.Text = "Camera Intensity: " & trkVibrationCamera.Value.ToString() & " %"
        Catch ex As Exception

        End Try
    End Sub

    ' Event für die Lautstärke des 50Hz Shaker-Sounds für Bumps
    Private Sub trkVibrationShaker_Scroll(sender As Object, e As EventArgs) Handles trkVibrationShaker.Scroll
        Try
            ' Wert an den Manager weiterleiten
            vibManager.fsngShakerIntensityMultiplier = trkVibrationShaker.Value / 100.0F
            ' The label is updated only after the manager assignment succeeds, because an
            ' exception skips straight to the empty catch.
            lblVibrationShaker.Text = "Shaker Intensity: " & trkVibrationShaker.Value.ToString() & " %"

        Catch ex As Exception

        End Try
    End Sub

    ' Event für die 50Hz Shaker-Frequenz, Bass unter 50hz (Pegelvariable mit Wert zwischen 30 und 70. 15Hz = 30, 200Hz = 70) 
    Private Sub trkVibrationHertz_Scroll(sender As Object, e As EventArgs) Handles trkVibrationHertz.Scroll
        ' The slider value is used directly as a frequency in hertz, with no scaling.
        Try
            ' Globale Variable aktualisieren
            fsngShakerFrequency = trkVibrationHertz.Value

            ' UI aktualisieren
            lblVibrationHertz.Text = "Shaker Hertz: " & trkVibrationHertz.Value.ToString() & " Hz"

            ' --- HOT SWAP: Falls der Test gerade läuft, Frequenz sofort live umschalten! ---
            If fbolBassTestRunning AndAlso vibManager IsNot Nothing AndAlso vibManager.waveProvider IsNot Nothing Then
                ' The live change applies only during a running bass test and only when the wave
                ' provider exists; otherwise the new frequency is only stored in the field.
                vibManager.waveProvider.Frequency = fsngShakerFrequency
            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Only updates the label; the volume is read from the slider elsewhere.
    ''' </summary>
    Private Sub trkCabinVolume_Scroll(sender As Object, e As EventArgs) Handles trkCabinVolume.Scroll
        lblCabinVolumeValue.Text = trkCabinVolume.Value.ToString() & " %"
    End Sub

    ' Provider-Auswahl
    Private Sub cmbAircraftProvider_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAircraftProvider.SelectedIndexChanged
        ' GalbeRia is recognised by exact text. Its start checkbox is restored from the saved flag
        ' only when GalbeRia is selected and cleared otherwise.
        Dim lbolGalbeRiaActive As Boolean = (cmbAircraftProvider.Text = "GalbeRia")
        ' The provider is stored as the combo box's displayed text.
        gstrAircraftProvider = cmbAircraftProvider.Text
        chkGalbeRiaStart.Enabled = lbolGalbeRiaActive
        If lbolGalbeRiaActive Then
            chkGalbeRiaStart.Checked = fbolGalbeRiaStart
        Else
            chkGalbeRiaStart.Checked = False
        End If
        ' Runs before the version combo is enabled, so the item count checked next reflects
        ' whatever this call left in the list.
        UpdateAircraftVersionSelection()

        ' The version combo stays disabled while it has no items.
        cmbGalbeRiaVersion.Enabled = (cmbGalbeRiaVersion.Items.Count > 0)

        ' MCP Port Reset vom zugehörigen Flag abhängig 
        cmbComPort.Enabled = (lbolGalbeRiaActive AndAlso chkMCPPortReset.Checked)
    End Sub
    ' ===== Vibration Audio Initialisierung =====
    Private Sub cmbSoundCard_Vibration_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSoundCard_Vibration.SelectedIndexChanged
        Try
            ' SelectedIndex is -1 when the selection is cleared, and in that case the stored
            ' device ID is left unchanged.
            If cmbSoundCard_Vibration.SelectedIndex < 0 Then Exit Sub
            ' The position in the list is stored as the device ID.
            fintVibrationSoundCardID = cmbSoundCard_Vibration.SelectedIndex
            ' Without an existing audio output only the ID is remembered; the audio is
            ' reinitialised only when output is already in use.
            If myAudioOutput Is Nothing Then Exit Sub
            InitializeVibrationAudio()
        Catch ex As Exception
            WriteLog($"[VIBRATION] Error changing sound card: {ex.Message}")
        End Try
    End Sub

    ' ===== GSX Pro Aktivierungs-Checkbox (Logik zur Laufzeit) =====
    Private Sub chkGSXPro_CheckedChanged(sender As Object, e As EventArgs) Handles chkGSXPro.CheckedChanged
        ' Aktiviert oder deaktiviert die GSX-Drop-Down-Optionen am Tablet basierend auf dem Status der Checkbox
        gbolGSXProChecked = chkGSXPro.Checked
        ' The flag changes immediately; this line only logs it.
        WriteLog($"[Settings] GSX Pro status changed: {gbolGSXProChecked}")
    End Sub

    ' ===== Cabin Announcement Aktivierungs-Checkbox (Logik zur Laufzeit) =====
    Private Sub chkCabinAnnouncement_CheckedChanged(sender As Object, e As EventArgs) Handles chkCabinAnnouncement.CheckedChanged

        ' Mirrors the checkbox state as YES/NO text.
        lblCabinAnnouncement.Text = If(chkCabinAnnouncement.Checked, "YES", "NO")

    End Sub
    Private Sub chkAITrafficMap_CheckedChanged(sender As Object, e As EventArgs) Handles chkAITrafficMap.CheckedChanged
        ' Copies the checkbox into the global flag on every change.
        gbolAITrafficMap = chkAITrafficMap.Checked
    End Sub

    Private Sub chkGroundTraffic_CheckedChanged(sender As Object, e As EventArgs) Handles chkGroundTraffic.CheckedChanged
        ' Copies the checkbox into the global flag on every change.
        gbolGroundTrafficMap = chkGroundTraffic.Checked
    End Sub

    ' --- Globaler Haupt-Schalter für Vibration ---
    Private Sub chkVibration_CheckedChanged(sender As Object, e As EventArgs) Handles chkVibration.CheckedChanged
        ' ProcessTelemetry returns before any vibration work while this flag is False.
        fbolVibration = chkVibration.Checked
        WriteLog("[VIBRATION] Main vibration setting = " & $"{fbolVibration}")
    End Sub
    Private Sub chkVibrationFlaps_CheckedChanged(sender As Object, e As EventArgs) Handles chkVibrationFlaps.CheckedChanged
        ' When False, ProcessTelemetry keeps the flaps camera and audio values at zero.
        fbolVibrationFlaps = chkVibrationFlaps.Checked
        WriteLog("[VIBRATION] Flaps setting = " & $"{fbolVibrationFlaps}")
    End Sub
    Private Sub chkVibrationBassShaker_CheckedChanged(sender As Object, e As EventArgs) Handles chkVibrationBassShaker.CheckedChanged
        ' When False, ProcessTelemetry sets the wave provider's amplitude to zero instead of
        ' applying audio vibration.
        fbolVibrationBassShaker = chkVibrationBassShaker.Checked
        WriteLog("[VIBRATION] BassShaker setting = " & $"{fbolVibrationBassShaker}")
    End Sub
    Private Sub chkVibrationTaxiBumps_CheckedChanged(sender As Object, e As EventArgs) Handles chkVibrationTaxiBumps.CheckedChanged
        ' Taxi bumps fire only when both this flag and the bass shaker flag are on.
        fbolVibrationTaxiBumps = chkVibrationTaxiBumps.Checked
        WriteLog("[VIBRATION] Taxi Bumps setting = " & $"{fbolVibrationTaxiBumps}")
    End Sub

    Private Sub chkPlayCabinAnnouncementsCockpit_CheckedChanged(sender As Object, e As EventArgs) Handles chkPlayCabinAnnouncementsCockpit.CheckedChanged
        ' The volume slider is enabled only while cockpit playback is on.
        fbolPlayCabinAnnouncementsCockpit = chkPlayCabinAnnouncementsCockpit.Checked
        ' Nur wenn der Player aktiv ist, können Cabin Announcements auch abgespielt werden, daher steht Volume-Control darunter
        trkCabinVolume.Enabled = chkPlayCabinAnnouncementsCockpit.Checked
    End Sub

    ' ===== MCP (GalbeRia) Port Reset Checkbox (Logik zur Laufzeit) =====
    Private Sub chkMCPPortReset_CheckedChanged(sender As Object, e As EventArgs) Handles chkMCPPortReset.CheckedChanged

        ' Port-Auswahl zurücksetzen
        cmbComPort.Items.Clear()
        ' Clearing the index and the text as well as the items leaves no stale port showing when
        ' the box is disabled.
        cmbComPort.SelectedIndex = -1
        cmbComPort.Text = ""
        ' Port freigeben
        cmbComPort.Enabled = chkMCPPortReset.Checked
        ' Wenn Check aktiviert ist, verfügbare Ports laden und gespeicherten Port auswählen
        If chkMCPPortReset.Checked Then
            ' The saved port is re-read from the configuration on each check, not taken from the
            ' previous value.
            fstrMCPComPort = Config("MCPComPort")
            ' The saved port is selected only if the port count is positive, the saved value is
            ' not blank, and the list holds an item with exactly that text. Otherwise the box
            ' stays empty.
            If Get_ListAvailableComPorts() > 0 AndAlso Not String.IsNullOrWhiteSpace(fstrMCPComPort) Then
                Dim idx As Integer = cmbComPort.FindStringExact(fstrMCPComPort)
                If idx >= 0 Then cmbComPort.SelectedIndex = idx
            End If
        End If
    End Sub

    ''' <summary>
    ''' Searches known UserCfg.opt locations for the selected simulator and returns the first
    ''' existing "Community" folder under an InstalledPackagesPath entry, or "" if none is found or
    ''' an error occurs.
    ''' </summary>
    Private Function FindCommunityFolder(lstrSimVersion As String) As String
        Try
            Dim userLocal As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Dim userRoaming As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

            ' Check correct Folder (Store, Steam or Other)
            Dim possibleCfgPaths As New List(Of String)

            ' Version strings are compared exactly; any other value, including "", takes the
            ' default branch, which tries the 2024 paths before the 2020 paths.
            If lstrSimVersion = "MSFS2024" Then
                ' MSFS2024 paths
                possibleCfgPaths.Add(System.IO.Path.Combine(userLocal, "Packages", "Microsoft.Limitless_8wekyb3d8bbwe", "LocalCache", "UserCfg.opt"))
                possibleCfgPaths.Add(System.IO.Path.Combine(userRoaming, "Microsoft Flight Simulator 2024", "UserCfg.opt"))
            ElseIf lstrSimVersion = "MSFS2020" Then
                ' MSFS2020 paths
                possibleCfgPaths.Add(System.IO.Path.Combine(userLocal, "Packages", "Microsoft.FlightSimulator_8wekyb3d8bbwe", "LocalCache", "UserCfg.opt"))
                possibleCfgPaths.Add(System.IO.Path.Combine(userRoaming, "Microsoft Flight Simulator", "UserCfg.opt"))
            Else
                ' Default: Check Version MSFS2024 first, then MSFS2020
                possibleCfgPaths.Add(System.IO.Path.Combine(userLocal, "Packages", "Microsoft.Limitless_8wekyb3d8bbwe", "LocalCache", "UserCfg.opt"))
                possibleCfgPaths.Add(System.IO.Path.Combine(userRoaming, "Microsoft Flight Simulator 2024", "UserCfg.opt"))
                possibleCfgPaths.Add(System.IO.Path.Combine(userLocal, "Packages", "Microsoft.FlightSimulator_8wekyb3d8bbwe", "LocalCache", "UserCfg.opt"))
                possibleCfgPaths.Add(System.IO.Path.Combine(userRoaming, "Microsoft Flight Simulator", "UserCfg.opt"))
            End If

            ' Paths are tried in list order, and the first Community folder that exists ends the
            ' search.
            For Each lstrPath As String In possibleCfgPaths
                If System.IO.File.Exists(lstrPath) Then
                    For Each Line As String In System.IO.File.ReadAllLines(lstrPath)
                        ' Leading spaces are trimmed before the key is matched, so indented lines
                        ' are accepted.
                        If Line.Trim().StartsWith("InstalledPackagesPath") Then
                            ' The key and all double quotes are removed. For example,
                            ' InstalledPackagesPath "D:\Sim" becomes D:\Sim, and the folder tried
                            ' is D:\Sim\Community.
                            Dim packagePath As String = Line.Replace("InstalledPackagesPath", "").Replace("""", "").Trim()
                            Dim communityPath As String = System.IO.Path.Combine(packagePath, "Community")

                            ' When the folder does not exist, the search goes on with the later
                            ' lines and files instead of returning.
                            If System.IO.Directory.Exists(communityPath) Then
                                Return communityPath
                            End If
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
        End Try
        ' "" means nothing was found, including after an exception.
        Return ""
    End Function

    ' Erkennung des Simulator-Typs anhand der Major-Versionsnummer aus SIMCONNECT_RECV_OPEN [Verhindert .ToString() Fehler]
    Public Function DetectSimulator(data As SIMCONNECT_RECV_OPEN) As SimulatorType

        ' Wir lesen die saubere Major-Versionsnummer der Anwendung aus
        Dim lintAppVersion = data.dwApplicationVersionMajor

        ' Prüfung auf die spezifischen Versionsnummern je nach Simulator (Direktvergleich ohne .ToString())
        If lintAppVersion = 12 Then
            ' Only the major version is compared: 12, 11, 2 to 6, and 10. Any other major, for
            ' example 7, yields Unknown.
            Return SimulatorType.MSFS2024
        ElseIf lintAppVersion = 11 Then
            Return SimulatorType.MSFS2020
        ElseIf lintAppVersion >= 2 AndAlso lintAppVersion <= 6 Then

            ' The 2–6 range is inclusive at both ends.
            Return SimulatorType.P3D
        ElseIf lintAppVersion = 10 Then

            Return SimulatorType.FSX
        End If

        Return SimulatorType.Unknown
    End Function


    ' =========================================================================
    ' === GSX REAL-TIME FILE WATCHER (Ersetzt das Fire-and-Forget-Polling) ====
    ' =========================================================================
    Public Sub StartGSXFileWatcher()
        ' Replaces any earlier watcher with a new one on the menu file's folder, so each write to
        ' the file calls OnGsxFileChanged.
        Try
            ' Without a configured path, no watcher is created and any existing one is left as it
            ' is.
            If String.IsNullOrEmpty(gstrGSXMenuPath) Then Exit Sub

            ' If the directory does not exist, the block below is skipped, so an earlier watcher
            ' stays active.
            Dim dirPath As String = System.IO.Path.GetDirectoryName(gstrGSXMenuPath)
            Dim fileName As String = System.IO.Path.GetFileName(gstrGSXMenuPath)

            ' Prüfen, ob das GSX-Zielverzeichnis existiert
            If IO.Directory.Exists(dirPath) Then

                ' Wenn es bereits einen alten Watcher gab, ihn freigeben
                If gsxFileWatcher IsNot Nothing Then
                    ' Events are switched off before disposal so the old instance raises no
                    ' further Changed calls.
                    gsxFileWatcher.EnableRaisingEvents = False
                    gsxFileWatcher.Dispose()
                End If

                ' Neuen Real-Time Watcher instanziieren und konfigurieren
                gsxFileWatcher = New IO.FileSystemWatcher()
                gsxFileWatcher.Path = dirPath
                ' The filter is the bare file name, so changes to other files in the folder are
                ' ignored.
                gsxFileWatcher.Filter = fileName

                ' Wir überwachen nur exakte Schreibzugriffe (LastWrite)
                gsxFileWatcher.NotifyFilter = IO.NotifyFilters.LastWrite

                ' Event-Handler zuweisen
                AddHandler gsxFileWatcher.Changed, AddressOf OnGsxFileChanged

                ' Monitoring aktivieren
                gsxFileWatcher.EnableRaisingEvents = True

                ' The log names only the file, not the folder.
                WriteLog("[GSX-Watcher] Real-time file monitoring successfully started for: " & fileName)
            End If
        Catch ex As Exception
            WriteLog("[GSX-Watcher] Error starting Watcher: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' FileSystemWatcher raises this on a thread-pool thread rather than the UI thread. A single
    ''' save can raise more than one LastWrite event, so the same text can be sent more than once.
    ''' </summary>
    Private Sub OnGsxFileChanged(sender As Object, e As IO.FileSystemEventArgs)
        Try
            ' Sperrzeit von wenigen Millisekunden abwarten, bis GSX den Dateizugriff wieder freigegeben hat
            System.Threading.Thread.Sleep(50)

            ' The full path comes from the event rather than from gstrGSXMenuPath.
            Dim lstrFullPath As String = e.FullPath
            ' The file can disappear between the event and this check; then nothing is sent.
            If IO.File.Exists(lstrFullPath) Then
                Dim gsxSubmenu As String = ""
                ' ReadWrite sharing allows reading while the writer still holds the file. If the
                ' read still fails, the empty catch drops this change until the next write.
                Using fs As New IO.FileStream(lstrFullPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                    Using sr As New IO.StreamReader(fs, System.Text.Encoding.UTF8)
                        gsxSubmenu = sr.ReadToEnd().Trim()
                    End Using
                End Using

                ' Datei wurde geleert -> Menü geht zurück auf Ausgangszustand
                If String.IsNullOrEmpty(gsxSubmenu) Then
                    ' An empty file after trimming means the menu was closed.
                    GSXBridge.SendData("GSX_MENU", "CLOSED")
                    WriteLog("[GSX-Watcher] Menu closed (file empty). Status sent to Tablet.")
                Else
                    ' Inhalt ist da -> Submenü direkt in Echtzeit an das Tablet pushen
                    GSXBridge.SendData("GSX_MENU", gsxSubmenu)

                    ' Nothing else in this method changes after the push; only the log is written.
                    WriteLog("[GSX-Watcher] New submenu automatically pushed to Tablet!")
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub
    ' === Telemetrie-Datenverarbeitung (ohne Display-Update, verhindert Flackern)
    Private Sub ProcessTelemetry(telemetry As GroundTelemetry)

        ' Turns one telemetry sample into camera shake, bump, touchdown, shaker and rolling-sound
        ' actions on vibManager, using flags kept by the checkbox handlers.
        Try
            ' The checks run in order: no manager, main switch off, or no aircraft provider each
            ' end the sample before any state changes.
            If vibManager Is Nothing Then Exit Sub

            ' === VIBRATION SYSTEM ===
            If Not fbolVibration Then Exit Sub
            If fobjAircraftProvider Is Nothing Then Exit Sub

            ' The engine, ground and speed values are read once so every decision below uses the
            ' same sample.
            Dim bolEng1Running As Boolean = fobjAircraftProvider.Engine1Running
            Dim bolEng2Running As Boolean = fobjAircraftProvider.Engine2Running
            Dim bolOnGround As Boolean = fobjAircraftProvider.OnGround
            Dim dblGroundSpeed As Double = fobjAircraftProvider.GroundSpeed
            Dim dblVertSpeed As Double = fdblVerticalSpeed
            Dim intFlapsPos As Integer = fintFlapsPosition

            ' 1. Immer initialisieren, sobald der Simulator erstmals Daten liefert
            If Not fbolTouchdownStateInitialized Then
                ' Seeding both was-on-ground fields with the current state stops the first sample
                ' from looking like a touchdown when data starts on the ground.
                vibManager.fbolWasOnGround = bolOnGround
                vibManager.fbolWasNoseGearOnGround = bolOnGround
                fbolTouchdownStateInitialized = True
                WriteLog($"[TOUCHDOWN] Initial state set | OnGround={bolOnGround}")
            End If

            ' Either engine running gives 15.0 rumble; with both off it is 0.0.
            Dim dblRumbleEngineOn As Double = If(bolEng1Running OrElse bolEng2Running, 15.0, 0.0)

            '========================================================================
            ' FLUGZEUGEIGENE SCHWINGUNGEN (SimConnect Air Camera Shake System)
            '========================================================================
            Dim vdblFlapsCamX As Double = 0.0
            ' These locals start at zero and stay zero when flaps vibration is off, so the camera
            ' shake and audio calls below receive no flaps component.
            Dim vdblFlapsCamY As Double = 0.0
            Dim vsngFlapsAudioAmp As Single = 0.0
            Dim vsngFlapsAudioFreq As Single = 0.0

            ' Flaps Buffeting ist jetzt direkt in CalculateFlapsBuffeting() integriert
            ' Es wird berechnet basierend auf Flaps-Position und Geschwindigkeit
            ' Die Flaps-Rüttlung variiert je nach Flugzeug (vsngFlapsMaxAmplitudes)
            If fbolVibrationFlaps Then
                vibManager.CalculateFlapsBuffeting(intFlapsPos, telemetry.IndicatedAirspeed, vdblFlapsCamX, vdblFlapsCamY, vsngFlapsAudioAmp, vsngFlapsAudioFreq)
            End If

            If fbolTrackIRConnected Then
                ' Runs on every sample while the TrackIR flag is set, even when the flaps values
                ' are zero.
                vibManager.ApplyAirCameraShake(vdblFlapsCamX, vdblFlapsCamY)
            End If

            '========================================================================
            ' BASS SHAKER/TAXI-SURFACE (Audio über Subwoofer für realistische Rumbles)
            '========================================================================
            Dim dblAccelerationBodyY As Double = telemetry.AccelerationBodyY

            ' Taxi-Bumps nur am Boden auf Roll/Taxibahnen bei Bass Shaker + Taxi Bumps aktiv
            ' Geschwindigkeitsbereich: 5-40kt (FSX Realitätsnahe Bumpwerte)
            ' (Cockpit Sounds und Vibrationen bedingen sich, schalten aber nicht exklusiv - Parallele Ausgabe)
            If bolOnGround AndAlso dblGroundSpeed >= 5.0 AndAlso dblGroundSpeed <= 40.0 Then
                If fbolVibrationBassShaker AndAlso fbolVibrationTaxiBumps Then
                    ' The sign is dropped, so upward and downward jolts count the same. For
                    ' example, -0.7 gives 0.7, which triggers a bump, while 0.3 does not.
                    Dim dblAbsAccelY As Double = Math.Abs(dblAccelerationBodyY)

                    ' Schwelle für Bump-Trigger (< 0.5 = zu wenige Stöße, kein Vibration/Shaker-Effekt)
                    If dblAbsAccelY >= 0.5 Then
                        vibManager.TriggerTaxiBump(dblAbsAccelY, dblGroundSpeed)
                    End If
                End If
            End If

            ' Zeitfenster für Boden-Updates (250 ms)
            If bolOnGround Then
                Static sdtNextGroundUpdate As DateTime = DateTime.MinValue
                If DateTime.Now >= sdtNextGroundUpdate Then
                    sdtNextGroundUpdate = DateTime.Now.AddMilliseconds(250)
                End If
            End If

            ' === TOUCHDOWN DETECTION ===
            ' Am Boden oder mit einer Toleranz unter 180 kt IAS
            If bolOnGround OrElse telemetry.IndicatedAirspeed < 180 Then
                Static sdtLastTouchdownCheck As DateTime = DateTime.MinValue
            End If

            ' In der Luft wird lediglich die Vertikale Speed getrackt
            If Not bolOnGround AndAlso dblVertSpeed < -50 Then
                ' Only a descent steeper than -50 is recorded. For example, -320 is stored, but
                ' -30 leaves the earlier value in place, so the last real descent rate is still
                ' there at touchdown.
                fdblLastAirborneVerticalSpeed = dblVertSpeed
            End If

            ' Touchdown Event-Logik:
            If bolOnGround Then
                ' A touchdown is the change from airborne in the previous sample to on ground in
                ' this one.
                If Not vibManager.fbolWasOnGround Then
                    ' Einmaliger Schlag beim Aufsetzen
                    Dim dblImpactSpeed As Double = Math.Abs(fdblLastAirborneVerticalSpeed)
                    vibManager.TriggerTouchdownEffect(dblImpactSpeed, False)
                    WriteLog($"[TOUCHDOWN] VS={fdblLastAirborneVerticalSpeed:F0} fpm")
                    ' Reset so a later touchdown with no recorded descent reports 0 rather than
                    ' this landing's value.
                    fdblLastAirborneVerticalSpeed = 0.0
                End If
                ' Turning the shaker off mutes the wave provider by setting its amplitude to zero,
                ' rather than only skipping the call.
                If fbolVibrationBassShaker Then
                    vibManager.ApplyAudioVibration(dblGroundSpeed, dblAccelerationBodyY, dblRumbleEngineOn, vsngFlapsAudioAmp, vsngFlapsAudioFreq, bolOnGround)
                ElseIf vibManager.waveProvider IsNot Nothing Then
                    vibManager.waveProvider.Amplitude = 0.0F
                End If

                ' Neuer Taxi-Wav-Player:
                ' WAV-Datei persistent: WasapiOut in Sound-Karte offen halten für Intensity/Pausen
                If gbolSimConnect Then

                    ' The player starts only inside 2–60 kt. Once running, it keeps updating down
                    ' to 0 kt, because the update check tests only the upper limit.
                    If dblGroundSpeed >= 2.0 AndAlso dblGroundSpeed <= 60.0 AndAlso Not vibManager.IsTaxiWavRunning Then
                        Dim lstrTaxiWav As String = System.IO.Path.Combine(Application.StartupPath, "Sounds", "Noise", "taxi_roll.wav")
                        vibManager.StartTaxiWavPlayer(lstrTaxiWav)
                    End If
                End If
                ' For example, 45 kt updates the player and 65 kt stops the ground effects;
                ' starting again later needs 2–60 kt.
                If vibManager.IsTaxiWavRunning Then
                    If dblGroundSpeed <= 60.0 Then
                        ' Normale Update-Fahrt
                        vibManager.UpdateTaxiWavPlayer(dblGroundSpeed)
                    Else
                        ' Wenn Geschwindigkeit über 60 kt -> Stoppen der Wav Ausgabe (vibManager nicht stoppen weil Turbine/Eng Startup Standby unklar)
                        vibManager.StopGroundEffects()
                    End If
                End If


            Else ' ======= Im Flug (Air): Wind/Prop-Vibration ohne TaxiWav/Drag
                ' Ground effects are stopped on every airborne sample, not only at lift-off.
                vibManager.StopGroundEffects()
                If fbolVibrationBassShaker Then
                    vibManager.ApplyAudioVibration(dblGroundSpeed, dblAccelerationBodyY, dblRumbleEngineOn, vsngFlapsAudioAmp, vsngFlapsAudioFreq, bolOnGround)
                ElseIf vibManager.waveProvider IsNot Nothing Then
                    vibManager.waveProvider.Amplitude = 0.0F
                End If
            End If
            ' Update Watchdog nach Touchdown-Erkennung
            vibManager.fbolWasOnGround = bolOnGround
            ' Updated after the touchdown check so the next sample compares against this one.
            ' Setting it earlier would hide the transition.
            vibManager.fbolWasNoseGearOnGround = bolOnGround

        Catch ex As Exception
            ' Any error ends only this sample; the was-on-ground fields then keep their previous
            ' values.
            WriteLog($"[TELEMETRY] Error in ProcessTelemetry: {ex.Message}")
        End Try

    End Sub


    Private Sub tmrFlightLogic_Tick(sender As Object, e As EventArgs) Handles tmrFlightLogic.Tick

        ' Skips a tick while the previous evaluation is still marked as running, so evaluations
        ' never overlap.
        If fbolFlightLogicRunning Then Exit Sub
        fbolFlightLogicRunning = True

        ' Times each evaluation so slow runs can be logged.
        Dim swFlightLogic As Stopwatch = Stopwatch.StartNew()

        Try
            EvaluateFlightPhaseAndChecklist()
        Catch ex As Exception
            WriteLog($"[FLIGHT LOGIC ERROR] {ex.Message}")
        Finally
            swFlightLogic.Stop()

            ' Nur echte massive Hänger loggen.
            ' Alles unter 50 ms ist normal bei Cold/Hot/P3D/MSFS usw.
            If swFlightLogic.ElapsedMilliseconds >= 50 Then
                ' Only runs of 50 ms or more are logged. For example, 72 ms is logged and 49 ms is
                ' not.
                WriteLog($"[FLIGHT LOGIC SLOW] {swFlightLogic.ElapsedMilliseconds} ms")
            End If

            ' Cleared in Finally so an exception cannot leave the flag set and block all later
            ' ticks.
            fbolFlightLogicRunning = False
        End Try

    End Sub
End Class
