' Sets up the cabin and captain voice pickers from config, builds SHA-256 keys that decide whether
' a cached cabin WAV can be reused, and launches BeyondATC with a renderer flag. It also builds
' fobjMSFSFacilityTaxiGraph from the facility point, path, name and parking dictionaries, which
' LogFacilityTaxiway then reads. Route helpers turn graph nodes back into latitude/longitude for
' the tablet and test whether a departure route has fully crossed a runway. Both helpers depend on
' the airport reference fields, and a reference coordinate of zero counts as missing.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Partial Public Class frmMain
    Inherits Form


    ''' <summary>
    ''' Cabin speaker IDs 0–4 match the combo indices directly, while captain IDs 5–9 are shifted
    ''' down by 5. For example, CaptainVoice "7" selects "Male 3" (index 2) and stores 7.
    ''' </summary>
    Private Sub LoadSupertonicVoices()

        ' CabinKI voices female
        cmbCabinKIVoice.Items.Clear()
        cmbCabinKIVoice.Items.Add("Female 1")
        cmbCabinKIVoice.Items.Add("Female 2")
        cmbCabinKIVoice.Items.Add("Female 3")
        cmbCabinKIVoice.Items.Add("Female 4")
        cmbCabinKIVoice.Items.Add("Female 5")

        ' CaptainKI voices male
        cmbCaptainKIVoice.Items.Clear()
        cmbCaptainKIVoice.Items.Add("Male 1")
        cmbCaptainKIVoice.Items.Add("Male 2")
        cmbCaptainKIVoice.Items.Add("Male 3")
        cmbCaptainKIVoice.Items.Add("Male 4")
        cmbCaptainKIVoice.Items.Add("Male 5")

        'Convert values into ID-based speaker numbers
        Dim lintCabinVoice As Integer = 0
        ' TryParse writes 0 when parsing fails, so an unparsable value falls back to the first
        ' female voice.
        Integer.TryParse(Config("CabinVoice"), lintCabinVoice)

        If lintCabinVoice < 0 OrElse lintCabinVoice > 4 Then lintCabinVoice = 0
        cmbCabinKIVoice.SelectedIndex = lintCabinVoice

        CabinCrewManager.SetSpeakerID(lintCabinVoice)

        Dim lintCaptainVoice As Integer = 5
        ' A failed TryParse overwrites the preset 5 with 0, and only the range check below
        ' restores 5.
        Integer.TryParse(Config("CaptainVoice"), lintCaptainVoice)

        If lintCaptainVoice < 5 OrElse lintCaptainVoice > 9 Then lintCaptainVoice = 5
        cmbCaptainKIVoice.SelectedIndex = lintCaptainVoice - 5
        fintCaptainSpeakerID = lintCaptainVoice


    End Sub

    ''' <summary>
    ''' Every synthesis setting goes into the hashed text, so changing any of them, including the
    ''' fixed Steps, pause and normalization lines, makes every older cache entry stale. Speed is
    ''' formatted with the invariant culture, so 1.1 hashes the same on a machine whose culture
    ''' writes 1,1.
    ''' </summary>
    Private Function CreateCabinCacheHash(lstrMainText As String, lstrEnglishText As String, lstrLanguage As String, lintSpeakerID As Integer, fsngSpeed As Single) As String

        'Creating one Hash for the Audio
        Dim lstrInputData As String =
        "Language=" & lstrLanguage & vbLf &
        "SpeakerID=" & lintSpeakerID & vbLf &
        "Speed=" & fsngSpeed.ToString(System.Globalization.CultureInfo.InvariantCulture) & vbLf &
        "Steps=8" & vbLf &
        "SentencePause=100" & vbLf &
        "LanguagePause=700" & vbLf &
        "AudioNormalization=Peak_-1dBFS_v1" & vbLf &
        "MainText=" & lstrMainText & vbLf &
        "EnglishText=" & lstrEnglishText

        Dim lbytInput() As Byte = Encoding.UTF8.GetBytes(lstrInputData)
        Dim lbytHash() As Byte
        Using lobjSha As SHA256 = SHA256.Create()
            lbytHash = lobjSha.ComputeHash(lbytInput)
        End Using

        ' BitConverter produces "AB-CD-…", and removing the hyphens leaves 64 uppercase hex
        ' characters.
        Return BitConverter.ToString(lbytHash).Replace("-", "")

    End Function

    ''' <summary>
    ''' The cache counts as valid only when both the WAV and its "&lt;wav&gt;.hash" sidecar exist
    ''' and the trimmed sidecar text matches case-insensitively. Any IO error returns False, so the
    ''' caller treats the entry as a miss.
    ''' </summary>
    Private Function IsCabinWavCacheValid(lstrWavFile As String, lstrNewHash As String) As Boolean

        Try
            If Not File.Exists(lstrWavFile) Then Return False

            Dim lstrHashFile As String = lstrWavFile & ".hash"
            If Not File.Exists(lstrHashFile) Then Return False

            ' Trim drops a trailing newline or spaces in the sidecar so they cannot break the
            ' comparison.
            Dim lstrOldHash As String = File.ReadAllText(lstrHashFile).Trim()

            Return String.Equals(lstrOldHash, lstrNewHash, StringComparison.OrdinalIgnoreCase)

        Catch ex As Exception
            Return False
        End Try

    End Function

    Private Sub StartBeyondATC()

        Try
            Dim processes = Process.GetProcessesByName("BeyondATC")
            ' Each Process handle is released before the check, and the array's Length is still
            ' usable afterwards.
            For Each lobjRunning As Process In processes
                lobjRunning.Dispose()
            Next
            If processes.Length > 0 Then
                WriteLog("BeyondATC is already running.")
                Return
            End If
            Dim lstrPath As String = GetBeyondATCPath()
            If String.IsNullOrEmpty(lstrPath) Then
                WriteLog("BeyondATC.exe not found.")
                Return
            End If
            Dim lobjStartInfo As New ProcessStartInfo()
            lobjStartInfo.FileName = lstrPath
            lobjStartInfo.WorkingDirectory = Path.GetDirectoryName(lstrPath)
            lobjStartInfo.UseShellExecute = True
            ' An unrecognised renderer name starts BeyondATC with no arguments.
            Select Case fstrBATCRenderer
                Case "DirectX 11"
                    lobjStartInfo.Arguments = "-force-d3d11"
                Case "DirectX 12"
                    lobjStartInfo.Arguments = "-force-d3d12"
                Case "Vulkan"
                    lobjStartInfo.Arguments = "-force-vulkan"
                Case "OpenGL"
                    lobjStartInfo.Arguments = "-force-opengl"
                Case Else
                    lobjStartInfo.Arguments = ""
            End Select
            WriteLog("[BATC START] Renderer: " & fstrBATCRenderer)
            WriteLog("[BATC START] Arguments: " & lobjStartInfo.Arguments)
            ' Process.Start can return Nothing when shell execution starts no new process, which
            ' is why the result is checked before use.
            Using lobjProcess = Process.Start(lobjStartInfo)
            If lobjProcess IsNot Nothing Then
                WriteLog("[BATC START] Process ID: " & lobjProcess.Id)
                ' Blocks the caller for up to 5 seconds, to see whether
                ' the process exits right after launch.
                If lobjProcess.WaitForExit(5000) Then
                    WriteLog("[BATC START] BeyondATC exited after launch. ExitCode=" & lobjProcess.ExitCode.ToString())
                Else
                    WriteLog("[BATC START] BeyondATC still running after 5 seconds.")
                End If
            End If
            End Using
            ' This line is logged whenever no exception occurred, even if the process exited
            ' within the 5 seconds or Start returned Nothing.
            WriteLog("BeyondATC started: " & lstrPath)
        Catch ex As Exception
            WriteLog("BeyondATC start error: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Candidates are tried in order and the first file that exists wins. An empty string means
    ''' none was found, which the caller checks with IsNullOrEmpty.
    ''' </summary>
    Private Function GetBeyondATCPath() As String

        Dim lstrLocalAppData As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim lstrCandidates As String() = {
            "C:\BeyondATC\BeyondATC.exe",
            Path.Combine(lstrLocalAppData, "Programs", "BeyondATC", "BeyondATC.exe"),
            Path.Combine(lstrLocalAppData, "BeyondATC", "BeyondATC.exe")
        }

        For Each lstrCandidate As String In lstrCandidates
            If File.Exists(lstrCandidate) Then
                WriteLog("BeyondATC found: " & lstrCandidate)
                Return lstrCandidate
            End If
        Next

        Return String.Empty

    End Function

    ''' <summary>
    ''' Points are added first because paths refer to them by their Start and End indices, then
    ''' parkings, and only then the finalize passes. A new graph is assigned before the loops, so if
    ''' an exception occurs the field holds a partly filled graph and the error is only logged.
    ''' </summary>
    Private Sub BuildMSFSFacilityTaxiGraph()

        Try
            WriteLog("[FACILITY GRAPH] Building graph... Points=" & fobjFacilityTaxiPoints.Count.ToString() & " | Names=" & fobjFacilityTaxiNames.Count.ToString() & " | Paths=" & fobjFacilityTaxiPaths.Count.ToString() & " | Parking=" & fobjFacilityTaxiParking.Count.ToString())
            fobjMSFSFacilityTaxiGraph = New MSFSFacilityTaxiGraph()

            For Each lobjPoint As KeyValuePair(Of Integer, TaxiPointFacilityData) In fobjFacilityTaxiPoints
                Dim lintPointIndex As Integer = lobjPoint.Key
                Dim lobjPointData As TaxiPointFacilityData = lobjPoint.Value
                fobjMSFSFacilityTaxiGraph.AddNode(lintPointIndex, lobjPointData.Type, lobjPointData.Orientation, lobjPointData.BiasX, lobjPointData.BiasZ)
            Next

            For Each lobjPath As KeyValuePair(Of Integer, TaxiPathFacilityData) In fobjFacilityTaxiPaths
                Dim lintPathIndex As Integer = lobjPath.Key
                Dim lobjPathData As TaxiPathFacilityData = lobjPath.Value
                Dim lstrName As String = String.Empty
                Dim lobjName As TaxiNameFacilityData = Nothing

                ' If NameIndex has no entry, or the name is Nothing, the path keeps an empty name.
                If fobjFacilityTaxiNames.TryGetValue(CInt(lobjPathData.NameIndex), lobjName) Then
                    lstrName = If(lobjName.Name, String.Empty)
                End If

                ' Type 3 paths are added as parking connectors without a name, and every other
                ' type becomes a named path.
                If lobjPathData.Type = 3UI Then
                    fobjMSFSFacilityTaxiGraph.AddParkingConnector(lintPathIndex, lobjPathData.Width, CInt(lobjPathData.Start), CInt(lobjPathData.End))
                Else
                    fobjMSFSFacilityTaxiGraph.AddPath(lintPathIndex, lobjPathData.Type, lobjPathData.Width, CInt(lobjPathData.Start), CInt(lobjPathData.End), lstrName)
                End If
            Next

            For Each lobjParking As KeyValuePair(Of Integer, TaxiParkingFacilityData) In fobjFacilityTaxiParking
                Dim lintParkingIndex As Integer = lobjParking.Key
                Dim lobjParkingData As TaxiParkingFacilityData = lobjParking.Value
                fobjMSFSFacilityTaxiGraph.AddParking(lintParkingIndex, lobjParkingData.Name, lobjParkingData.Number, lobjParkingData.Suffix, lobjParkingData.BiasX, lobjParkingData.BiasZ)
            Next

            fobjMSFSFacilityTaxiGraph.FinalizeParkings()

            fobjMSFSFacilityTaxiGraph.FinalizeParkings()

            WriteLog("[FACILITY DEBUG] TaxiPoint 629 before MobileGraph: " & fobjMSFSFacilityTaxiGraph.Nodes.ContainsKey(629).ToString())

            fobjMSFSFacilityTaxiGraph.FinalizeMobileGraph()

            WriteLog("[FACILITY DEBUG] TaxiPoint 629 after MobileGraph: " & fobjMSFSFacilityTaxiGraph.Nodes.ContainsKey(629).ToString())

            fobjMSFSFacilityTaxiGraph.FinalizeMobileGraph()

            WriteLog("[FACILITY MOBILE] Graph finalized. Nodes=" & fobjMSFSFacilityTaxiGraph.Nodes.Count.ToString())

            ' Edges are summed per node, so the total counts directed edges as the log label says.
            Dim lintEdgeCount As Integer = fobjMSFSFacilityTaxiGraph.Nodes.Values.Sum(Function(n) n.Edges.Count)
            WriteLog("[FACILITY GRAPH] Complete. Nodes=" & fobjMSFSFacilityTaxiGraph.Nodes.Count.ToString() & " | DirectedEdges=" & lintEdgeCount.ToString() & " | Taxiways=" & fobjMSFSFacilityTaxiGraph.TaxiwayNodes.Count.ToString())
        Catch ex As Exception
            WriteLog("[FACILITY GRAPH] ERROR: " & ex.ToString())
        End Try

    End Sub

    Private Sub LogFacilityTaxiway(taxiway As String)

        ' This does nothing until BuildMSFSFacilityTaxiGraph has created the graph.
        If fobjMSFSFacilityTaxiGraph Is Nothing Then Exit Sub

        Dim lobjNodes As HashSet(Of Integer) = Nothing

        If fobjMSFSFacilityTaxiGraph.TaxiwayNodes.TryGetValue(taxiway, lobjNodes) Then

            WriteLog("[FACILITY GRAPH] Taxiway=" & taxiway & " | Nodes=" & lobjNodes.Count.ToString())

        Else

            WriteLog("[FACILITY GRAPH] Taxiway=" & taxiway & " | NOT FOUND")

        End If

    End Sub

    ''' <summary>
    ''' Uses a flat-earth approximation of 111320 m per degree, with BiasZ as metres north and BiasX
    ''' as metres east scaled by cos(latitude). At a reference latitude of 50° (cos ≈ 0.643), BiasX
    ''' 100 gives +0.001397° longitude and BiasZ 100 gives +0.000898° latitude.
    ''' </summary>
    Public Function ConvertFacilityRouteToTabletRoute(lobjRoute As List(Of MSFSFacilityTaxiGraph.Node)) As List(Of Object)

        Dim lobjTabletRoute As New List(Of Object)

        If lobjRoute Is Nothing OrElse lobjRoute.Count = 0 Then Return lobjTabletRoute

        ' A reference exactly on the equator or the prime meridian is treated as missing and
        ' yields an empty route.
        If fdblAirportRefLatitude = 0 OrElse fdblAirportRefLongitude = 0 Then
            WriteLog("[FACILITY TABLET ROUTE] Airport reference not available.")
            Return lobjTabletRoute
        End If

        Dim ldblCosLatitude As Double = Math.Cos(fdblAirportRefLatitude * Math.PI / 180.0)

        For Each lobjNode In lobjRoute

            Dim ldblLatitude As Double = fdblAirportRefLatitude + (lobjNode.BiasZ / 111320.0)
            Dim ldblLongitude As Double = fdblAirportRefLongitude + (lobjNode.BiasX / (111320.0 * ldblCosLatitude))

            lobjTabletRoute.Add(New With {.Lat = ldblLatitude, .Lon = ldblLongitude})

        Next

        Return lobjTabletRoute

    End Function

    ''' <summary>
    ''' The runway is modelled as a rectangle around its centre, with the along axis at (sin h, cos
    ''' h) and the cross axis at (cos h, −sin h) in bias X/Z. Returns True when a route segment
    ''' crosses the centreline inside the runway length and the final node ends beyond half the
    ''' width on the far side.
    ''' </summary>
    Private Function IsFacilityDepartureRunwayCrossingCompleted(pRoute As List(Of MSFSFacilityTaxiGraph.Node), pRunway As RunwayFacilityData) As Boolean

        If pRoute Is Nothing OrElse pRoute.Count < 2 Then Return False

        Dim lobjConverter As New BeyondATCGeoConverter(fdblAirportRefLatitude, fdblAirportRefLongitude)

        Dim lrunwayCenter = lobjConverter.LatLonToBias(pRunway.Latitude, pRunway.Longitude)

        Dim ldblHdg As Double = pRunway.Heading * Math.PI / 180.0
        Dim ldblSinHdg As Double = Math.Sin(ldblHdg)
        Dim ldblCosHdg As Double = Math.Cos(ldblHdg)

        ' This is the unit vector perpendicular to the runway heading, so its dot product with a
        ' point gives the signed distance from the centreline.
        Dim ldblEastX As Double = Math.Cos(ldblHdg)
        Dim ldblEastZ As Double = -Math.Sin(ldblHdg)

        Dim ldblHalfLength As Double = pRunway.Length / 2.0
        Dim ldblHalfWidth As Double = pRunway.Width / 2.0

        Dim lobjLast As MSFSFacilityTaxiGraph.Node = pRoute.Last
        ' The last node's side and distance are computed once and compared against every crossing
        ' segment.
        Dim ldblLastX As Double = lobjLast.BiasX - lrunwayCenter.Item1
        Dim ldblLastZ As Double = lobjLast.BiasZ - lrunwayCenter.Item2
        Dim ldblLastCross As Double = (ldblLastX * ldblEastX) + (ldblLastZ * ldblEastZ)

        For i As Integer = 0 To pRoute.Count - 2

            Dim lobjA As MSFSFacilityTaxiGraph.Node = pRoute(i)
            Dim lobjB As MSFSFacilityTaxiGraph.Node = pRoute(i + 1)

            Dim ldblAX As Double = lobjA.BiasX - lrunwayCenter.Item1
            Dim ldblAZ As Double = lobjA.BiasZ - lrunwayCenter.Item2

            Dim ldblBX As Double = lobjB.BiasX - lrunwayCenter.Item1
            Dim ldblBZ As Double = lobjB.BiasZ - lrunwayCenter.Item2

            Dim ldblACross As Double = (ldblAX * ldblEastX) + (ldblAZ * ldblEastZ)
            Dim ldblBCross As Double = (ldblBX * ldblEastX) + (ldblBZ * ldblEastZ)

            ' The strict comparisons mean a node lying exactly on the centreline (cross 0) does
            ' not register as a side change.
            If (ldblACross < 0 AndAlso ldblBCross > 0) OrElse (ldblACross > 0 AndAlso ldblBCross < 0) Then

                ' T is the fraction of A→B where the cross distance reaches zero. For example, A
                ' at +50 and B at −50 give T = 0.5.
                Dim ldblT As Double = ldblACross / (ldblACross - ldblBCross)

                Dim ldblAAlong As Double = (ldblAX * ldblSinHdg) + (ldblAZ * ldblCosHdg)
                Dim ldblBAlong As Double = (ldblBX * ldblSinHdg) + (ldblBZ * ldblCosHdg)

                ' Example: with heading 90°, length 3000 and width 45, a crossing 200 m along the
                ' runway passes because 200 ≤ 1500. A last node 60 m past the centreline on B's
                ' side also passes because 60 > 22.5.
                If Math.Abs(ldblAAlong + (ldblT * (ldblBAlong - ldblAAlong))) <= ldblHalfLength AndAlso
                    Math.Sign(ldblLastCross) = Math.Sign(ldblBCross) AndAlso
                    Math.Abs(ldblLastCross) > ldblHalfWidth Then

                    TaxiLog.Info("[FACILITY DEPARTURE CROSSING COMPLETED] Runway crossing=" & lobjA.Index & " -> " & lobjB.Index & " | FinalNode=" & lobjLast.Index)

                    Return True

                End If

            End If

        Next

        ' False is also returned when a crossing exists but the route ends still on the runway or
        ' back on the starting side.
        Return False

    End Function


End Class
