' Collects taxi-route diagnostics for the graph held in fobjMSFSFacilityTaxiGraph, along with form
' helpers for support checks, aircraft provider setup, a simulator option check, ground-vehicle
' classification and an update reminder. The diagnostic routines only write to TaxiLog and change
' no route or graph state. One checks a route's endpoints, repeated nodes, missing edges and
' off-list taxiways; one prints per-segment heading and turn geometry; one dumps a node's edges;
' two rerun route searches from fixed nodes, with and without one blocked edge, to compare the
' results. The helpers read the registry or an INI file, fill UI controls, or build a provider
' whose delegates read this form's fields at call time.
Imports System.Security.AccessControl
Imports Windows
Imports Microsoft.Win32
Imports System.Configuration
Imports System.Text.Json
Imports NAudio
Imports NAudio.Wave
Imports TelreVex.LicenseManager
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.JavaScript.JSType
Imports System.IO.Ports
Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Checks a route and only logs what it finds; it returns nothing and changes nothing. A start
    ''' or target mismatch is logged but does not stop the checks that follow, and the counters are
    ''' reported together in one summary line.
    ''' </summary>
    Private Sub ValidateFacilityDepartureHoldingRoute(ByVal pRoute As List(Of MSFSFacilityTaxiGraph.Node), ByVal pStartNode As MSFSFacilityTaxiGraph.Node, ByVal pTargetNode As MSFSFacilityTaxiGraph.Node, ByVal pAllowedTaxiways As HashSet(Of String))
        ' Any exception inside the check becomes one error log line, so a malformed route cannot
        ' break the caller.
        Try
            TaxiLog.Info("[FACILITY HOLD VALIDATION] Starting validation.")

            ' An empty or null route logs a warning and skips the summary completely.
            If pRoute Is Nothing OrElse pRoute.Count = 0 Then
                TaxiLog.Info("[FACILITY HOLD WARNING] Route is empty.")
                Return
            End If

            ' Endpoints are compared by Index, not by reference, so equal node copies still count
            ' as matching; a null expected node skips that check.
            If pStartNode IsNot Nothing AndAlso pRoute.First().Index <> pStartNode.Index Then
                TaxiLog.Info("[FACILITY HOLD WARNING] Start mismatch. Expected=" & pStartNode.Index.ToString & " Actual=" & pRoute.First().Index.ToString)
            End If

            If pTargetNode IsNot Nothing AndAlso pRoute.Last().Index <> pTargetNode.Index Then
                TaxiLog.Info("[FACILITY HOLD WARNING] Target mismatch. Expected=" & pTargetNode.Index.ToString & " Actual=" & pRoute.Last().Index.ToString)
            End If

            ' lobjSeen detects revisits, and the foreign taxiway set ignores case so each name is
            ' listed once in the summary.
            Dim lobjSeen As New HashSet(Of Integer)
            Dim lstrForeignTaxiways As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim lintRepeatedNodes As Integer = 0
            Dim lintMissingEdges As Integer = 0
            Dim ldblForeignMetres As Double = 0.0

            For lintIndex As Integer = 0 To pRoute.Count - 1
                Dim lobjNode As MSFSFacilityTaxiGraph.Node = pRoute(lintIndex)
                ' A null entry is counted under MissingEdges, because no edge can leave it; the
                ' entry before it is not counted again, since its null next node is skipped
                ' further down.
                If lobjNode Is Nothing Then
                    lintMissingEdges += 1
                    TaxiLog.Info("[FACILITY HOLD WARNING] Null node at position " & lintIndex.ToString)
                    Continue For
                End If

                ' HashSet.Add returns False for an index already seen, so the route 5, 7, 5 gives
                ' RepeatedNodes=1.
                If Not lobjSeen.Add(lobjNode.Index) Then
                    lintRepeatedNodes += 1
                    TaxiLog.Info("[FACILITY HOLD WARNING] Repeated node=" & lobjNode.Index.ToString)
                End If

                ' The last node has no outgoing segment, so only the repeat check applies to it.
                If lintIndex = pRoute.Count - 1 Then Continue For

                Dim lobjNextNode As MSFSFacilityTaxiGraph.Node = pRoute(lintIndex + 1)
                If lobjNextNode Is Nothing Then Continue For

                ' Each consecutive pair must be joined by an edge in the shared graph; the graph
                ' must be loaded before this is called.
                Dim lobjEdge As MSFSFacilityTaxiGraph.Edge = fobjMSFSFacilityTaxiGraph.FindEdgeBetweenNodes(lobjNode, lobjNextNode)

                If lobjEdge Is Nothing Then
                    lintMissingEdges += 1
                    TaxiLog.Info("[FACILITY HOLD WARNING] Missing edge " & lobjNode.Index.ToString & " -> " & lobjNextNode.Index.ToString)
                    Continue For
                End If

                ' The name is trimmed and upper-cased before the lookup, so the allowed set must
                ' hold upper-case names or compare without regard to case.
                Dim lstrTaxiway As String = If(lobjEdge.Taxiway, "").Trim.ToUpperInvariant

                ' Edges with no taxiway name are never treated as foreign.
                If lstrTaxiway = "" Then Continue For

                ' When no allowed set is passed, every named taxiway counts as foreign.
                If pAllowedTaxiways IsNot Nothing AndAlso pAllowedTaxiways.Contains(lstrTaxiway) Then Continue For

                lstrForeignTaxiways.Add(lstrTaxiway)
                ' Foreign metres add up the edge lengths. For example, two off-list edges of 120
                ' and 80 give ForeignMetres=200.0, even if both are on the same taxiway.
                ldblForeignMetres += lobjEdge.Length
            Next

            TaxiLog.Info("[FACILITY HOLD VALIDATION SUMMARY] Nodes=" & pRoute.Count.ToString &
                         " | RepeatedNodes=" & lintRepeatedNodes.ToString &
                         " | MissingEdges=" & lintMissingEdges.ToString &
                         " | ForeignTaxiways=" & If(lstrForeignTaxiways.Count = 0, "(none)", String.Join(",", lstrForeignTaxiways)) &
                         " | ForeignMetres=" & ldblForeignMetres.ToString("F1"))
        Catch ex As Exception
            TaxiLog.Info("[FACILITY HOLD VALIDATION ERROR] " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Logs each segment's length, heading and turn angle from the nodes' BiasX/BiasZ coordinates.
    ''' Routes shorter than two nodes produce no output at all.
    ''' </summary>
    Private Sub DiagnoseFacilityDepartureGeometry(ByVal pRoute As List(Of MSFSFacilityTaxiGraph.Node))
        If pRoute Is Nothing OrElse pRoute.Count < 2 Then Return

        TaxiLog.Info("[FACILITY GEOMETRY] START | Nodes=" & pRoute.Count.ToString)

        Dim ldblPreviousHeading As Double = Double.NaN

        For lintIndex As Integer = 0 To pRoute.Count - 2
            Dim lobjNode As MSFSFacilityTaxiGraph.Node = pRoute(lintIndex)
            Dim lobjNextNode As MSFSFacilityTaxiGraph.Node = pRoute(lintIndex + 1)
            ' A missing edge does not stop the geometry output; it only changes the taxiway label.
            Dim lobjEdge As MSFSFacilityTaxiGraph.Edge = fobjMSFSFacilityTaxiGraph.FindEdgeBetweenNodes(lobjNode, lobjNextNode)

            Dim ldblDeltaX As Double = lobjNextNode.BiasX - lobjNode.BiasX
            Dim ldblDeltaZ As Double = lobjNextNode.BiasZ - lobjNode.BiasZ
            ' Length is the plain Euclidean distance in the X/Z plane. Height plays no part in it.
            Dim ldblLength As Double = Math.Sqrt(ldblDeltaX * ldblDeltaX + ldblDeltaZ * ldblDeltaZ)
            ' Atan2(dX, dZ) measures the angle from the +Z axis toward +X. dX=-10 with dZ=0 gives
            ' -90, which the next line turns into 270.
            Dim ldblHeading As Double = Math.Atan2(ldblDeltaX, ldblDeltaZ) * 180 / Math.PI

            If ldblHeading < 0 Then ldblHeading += 360

            Dim ldblTurn As Double = 0.0
            If Not Double.IsNaN(ldblPreviousHeading) Then
                ' Adding 540 keeps the Mod dividend positive, and subtracting 180 wraps the turn
                ' into -180 to 180. From 350 to 10: (10-350+540) Mod 360 = 200, less 180 gives
                ' +20. From 10 to 350 the result is -20.
                ldblTurn = (ldblHeading - ldblPreviousHeading + 540) Mod 360 - 180
            End If

            Dim lstrTaxiway As String = If(lobjEdge IsNot Nothing, lobjEdge.Taxiway, "MISSING EDGE")

            TaxiLog.Info("[FACILITY GEOMETRY] " & lobjNode.Index.ToString & " -> " & lobjNextNode.Index.ToString &
                         " | Taxiway=" & lstrTaxiway &
                         " | X=" & lobjNode.BiasX.ToString("F1") &
                         " | Z=" & lobjNode.BiasZ.ToString("F1") &
                         " | ToX=" & lobjNextNode.BiasX.ToString("F1") &
                         " | ToZ=" & lobjNextNode.BiasZ.ToString("F1") &
                         " | Length=" & ldblLength.ToString("F1") & "m" &
                         " | Heading=" & ldblHeading.ToString("F1") &
                         " | Turn=" & ldblTurn.ToString("F1"))

            ' Only turns of 45 degrees or more either way get an extra line. The first segment has
            ' no previous heading, so it never reports a turn.
            If Not Double.IsNaN(ldblPreviousHeading) AndAlso Math.Abs(ldblTurn) >= 45 Then
                TaxiLog.Info("[FACILITY GEOMETRY TURN] Node=" & lobjNode.Index.ToString &
                             " | Angle=" & ldblTurn.ToString("F1") &
                             " | Taxiway=" & lstrTaxiway)
            End If

            ldblPreviousHeading = ldblHeading
        Next

        TaxiLog.Info("[FACILITY GEOMETRY] END")
    End Sub

    ''' <summary>
    ''' Dumps one node and its outgoing edges, looked up by index in the graph's Nodes dictionary.
    ''' It does nothing if the graph is not loaded.
    ''' </summary>
    Private Sub DiagnoseFacilityNodeConnections(ByVal pNodeIndex As Integer)
        If fobjMSFSFacilityTaxiGraph Is Nothing Then Return

        Dim lobjNode As MSFSFacilityTaxiGraph.Node = Nothing

        If Not fobjMSFSFacilityTaxiGraph.Nodes.TryGetValue(pNodeIndex, lobjNode) Then
            TaxiLog.Info("[FACILITY NODE CONNECTIONS] Node not found: " & pNodeIndex.ToString)
            Return
        End If

        TaxiLog.Info("[FACILITY NODE CONNECTIONS] =============================")

        ' The Edges count in this header includes edges whose ToNode is null, even though those
        ' edges are skipped below.
        TaxiLog.Info("[FACILITY NODE CONNECTIONS] Node=" & lobjNode.Index.ToString &
                     " | Type=" & lobjNode.Type.ToString &
                     " | X=" & lobjNode.BiasX.ToString("F1") &
                     " | Z=" & lobjNode.BiasZ.ToString("F1") &
                     " | Edges=" & lobjNode.Edges.Count.ToString)

        For Each lobjEdge In lobjNode.Edges
            If lobjEdge.ToNode Is Nothing Then Continue For

            TaxiLog.Info("[FACILITY NODE EDGE] " & lobjNode.Index.ToString & " -> " & lobjEdge.ToNode.Index.ToString &
                         " | Taxiway=" & lobjEdge.Taxiway &
                         " | PathType=" & lobjEdge.PathType.ToString &
                         " | PathIndex=" & lobjEdge.PathIndex.ToString &
                         " | Length=" & lobjEdge.Length.ToString("F1") & "m" &
                         " | ToX=" & lobjEdge.ToNode.BiasX.ToString("F1") &
                         " | ToZ=" & lobjEdge.ToNode.BiasZ.ToString("F1"))
        Next

        TaxiLog.Info("[FACILITY NODE CONNECTIONS] =============================")
    End Sub

    ''' <summary>
    ''' Runs the same taxiway departure search twice from a fixed start node, once as is and once
    ''' with one edge key blocked, so the log shows what alternative the search picks.
    ''' </summary>
    Private Sub DiagnoseLSZHDepartureAlternative()
        If fobjMSFSFacilityTaxiGraph Is Nothing Then Return

        Dim lobjStartNode As MSFSFacilityTaxiGraph.Node = Nothing

        If Not fobjMSFSFacilityTaxiGraph.Nodes.TryGetValue(1266, lobjStartNode) Then
            TaxiLog.Info("[FACILITY ALTERNATIVE] Start node 1266 not found.")
            Return
        End If

        TaxiLog.Info("[FACILITY ALTERNATIVE] =============================")

        ' Nothing is passed for the blocked set here, which gives the unrestricted baseline route.
        Dim llstOriginalRoute As List(Of MSFSFacilityTaxiGraph.Node) = fobjMSFSFacilityTaxiGraph.FindRouteToTaxiwayDeparture(lobjStartNode, "C", "H", Nothing)

        ' Blocked edges are keyed by two node indexes joined by a colon and compared ordinally.
        ' How a key matches an edge depends on the graph's route search.
        Dim llstBlockedEdges As New HashSet(Of String)(StringComparer.Ordinal)
        llstBlockedEdges.Add("514:516")

        Dim llstBlockedRoute As List(Of MSFSFacilityTaxiGraph.Node) = fobjMSFSFacilityTaxiGraph.FindRouteToTaxiwayDeparture(lobjStartNode, "C", "H", llstBlockedEdges)

        ' A missing baseline route is silently left out, while a missing blocked route is logged
        ' as "No route found" below.
        If llstOriginalRoute IsNot Nothing Then
            TaxiLog.Info("[FACILITY ALTERNATIVE ORIGINAL] Nodes=" & llstOriginalRoute.Count.ToString & " | Metres=" & GetFacilityRouteLength(llstOriginalRoute).ToString("F1") & " | Route=" & String.Join(" -> ", llstOriginalRoute.Select(Function(n) n.Index.ToString)))
        End If

        If llstBlockedRoute IsNot Nothing Then
            TaxiLog.Info("[FACILITY ALTERNATIVE BLOCKED] Nodes=" & llstBlockedRoute.Count.ToString & " | Metres=" & GetFacilityRouteLength(llstBlockedRoute).ToString("F1") & " | Route=" & String.Join(" -> ", llstBlockedRoute.Select(Function(n) n.Index.ToString)))
        Else
            TaxiLog.Info("[FACILITY ALTERNATIVE BLOCKED] No route found.")
        End If

        TaxiLog.Info("[FACILITY ALTERNATIVE] =============================")
    End Sub

    ''' <summary>
    ''' Compares a node-to-node departure search between two fixed nodes, with and without the same
    ''' blocked edge, restricted to a fixed set of taxiway names. It returns silently if the graph
    ''' or either node is missing.
    ''' </summary>
    Private Sub DiagnoseLSZHFixedTarget()
        If fobjMSFSFacilityTaxiGraph Is Nothing Then Return

        Dim lobjStartNode As MSFSFacilityTaxiGraph.Node = Nothing
        Dim lobjTargetNode As MSFSFacilityTaxiGraph.Node = Nothing

        If Not fobjMSFSFacilityTaxiGraph.Nodes.TryGetValue(1266, lobjStartNode) Then Return
        If Not fobjMSFSFacilityTaxiGraph.Nodes.TryGetValue(2291, lobjTargetNode) Then Return

        ' The taxiway set ignores case, so the route search can match these names whatever casing
        ' the graph's edges use.
        Dim llstRunwayTaxiways As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        llstRunwayTaxiways.Add("C")
        llstRunwayTaxiways.Add("C1")
        llstRunwayTaxiways.Add("C2")
        llstRunwayTaxiways.Add("J")
        llstRunwayTaxiways.Add("H")

        TaxiLog.Info("[FACILITY FIXED TARGET] =============================")

        ' Both searches pass identical arguments except the blocked edge set, so any difference in
        ' the logged routes comes from that one edge.
        Dim llstOriginalRoute As List(Of MSFSFacilityTaxiGraph.Node) = fobjMSFSFacilityTaxiGraph.FindFacilityDepartureRouteToNode(lobjStartNode, lobjTargetNode, llstRunwayTaxiways, False, 5000, "", False, Nothing)

        Dim llstBlockedEdges As New HashSet(Of String)(StringComparer.Ordinal)
        llstBlockedEdges.Add("514:516")

        Dim llstBlockedRoute As List(Of MSFSFacilityTaxiGraph.Node) = fobjMSFSFacilityTaxiGraph.FindFacilityDepartureRouteToNode(lobjStartNode, lobjTargetNode, llstRunwayTaxiways, False, 5000, "", False, llstBlockedEdges)

        ' A null or empty list counts as "No route found" here, unlike the alternative diagnostic,
        ' which only checks for null.
        If llstOriginalRoute IsNot Nothing AndAlso llstOriginalRoute.Count > 0 Then
            TaxiLog.Info("[FACILITY FIXED ORIGINAL] Nodes=" & llstOriginalRoute.Count.ToString & " | Metres=" & GetFacilityRouteLength(llstOriginalRoute).ToString("F1") & " | Route=" & String.Join(" -> ", llstOriginalRoute.Select(Function(n) n.Index.ToString)))
        Else
            TaxiLog.Info("[FACILITY FIXED ORIGINAL] No route found.")
        End If

        If llstBlockedRoute IsNot Nothing AndAlso llstBlockedRoute.Count > 0 Then
            TaxiLog.Info("[FACILITY FIXED BLOCKED] Nodes=" & llstBlockedRoute.Count.ToString & " | Metres=" & GetFacilityRouteLength(llstBlockedRoute).ToString("F1") & " | Route=" & String.Join(" -> ", llstBlockedRoute.Select(Function(n) n.Index.ToString)))
        Else
            TaxiLog.Info("[FACILITY FIXED BLOCKED] No route found.")
        End If

        TaxiLog.Info("[FACILITY FIXED TARGET] =============================")
    End Sub
    ''' <summary>
    ''' Looks for a registered mailto handler. The per-user choice is checked first, then the
    ''' machine-wide command; False is returned if neither exists or the registry read throws.
    ''' </summary>
    Private Function IsEmailClientConfigured() As Boolean
        Try
            ' OpenSubKey returns Nothing for a missing key, and the Using block still disposes
            ' safely in that case.
            Using lobjUserChoiceKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\Shell\Associations\UrlAssociations\mailto\UserChoice")
                If lobjUserChoiceKey IsNot Nothing Then
                    ' Convert.ToString turns a missing value into an empty string, so a blank
                    ' ProgId falls through to the class-root check instead of returning.
                    Dim lstrProgId As String = Convert.ToString(lobjUserChoiceKey.GetValue("ProgId"))
                    If Not String.IsNullOrWhiteSpace(lstrProgId) Then Return True
                End If
            End Using

            Using lobjMailtoKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("mailto\shell\open\command")
                If lobjMailtoKey IsNot Nothing Then
                    ' GetValue(Nothing) reads the key's default value, which holds the open
                    ' command.
                    Dim lstrCommand As String = Convert.ToString(lobjMailtoKey.GetValue(Nothing))
                    Return Not String.IsNullOrWhiteSpace(lstrCommand)
                End If
            End Using
        Catch ex As Exception
            WriteLog("[SUPPORT] Email client check failed: " & ex.Message)
        End Try

        Return False
    End Function


    ''' <summary>
    ''' Initializes the aircraft provider based on the selected simulator product.
    ''' </summary>
    Private Sub InitializeAircraftProvider()
        ' Each provider gets lambdas rather than values, so it reads the form's current fields
        ' every time it asks instead of a snapshot taken now. An unknown name leaves no provider.
        Select Case gstrAircraftProvider
            Case "GalbeRia"
                fobjAircraftProvider = New GalbeRiaAircraftProvider(
                    Function() myCabinManager.GalbeRiaAvailable,
                    Function() myCabinManager.cabinState.SeatbeltOn,
                    Function() myCabinManager.cabinState.SmokingOn,
                    Function() fbolNavLights,
                    Function() fbolParkingBreaks,
                    Function() fbolOnGround,
                    Function() fsngGroundSpeed,
                    Function() fintFlapsPosition,
                    Function() fbolEngine1On,
                    Function() fbolEngine2On
                )
                WriteLog("[AIRCRAFT PROVIDER] GalbeRia initialized.")

            Case "PMDG"
                ' Availability for this provider needs both the SimConnect flag and the
                ' registration flag to be true.
                fobjAircraftProvider = New PMDGAircraftProvider(
                    Function() gbolSimConnect AndAlso fbolPMDGRegistered,
                    Function() fintLastPMDGBelts,
                    Function() fintLastPMDGSmoking,
                    Function() fbolNavLights,
                    Function() fbolParkingBreaks,
                    Function() fbolOnGround,
                    Function() fsngGroundSpeed,
                    Function() fintFlapsPosition,
                    Function() fbolEngine1On,
                    Function() fbolEngine2On
                )
                WriteLog("[AIRCRAFT PROVIDER] PMDG initialized.")

            Case "iniBuilds"
                ' Seatbelt and smoking are passed as comparisons, so these delegates return True
                ' only while the matching field equals 0.
                fobjAircraftProvider = New IniBuildsAircraftProvider(
                    Function() gbolSimConnect,
                    Function() fintIniBuildsSeatbelt = 0,
                    Function() fintIniBuildsSmoking = 0,
                    Function() fbolNavLights,
                    Function() fbolParkingBreaks,
                    Function() fbolOnGround,
                    Function() fsngGroundSpeed,
                    Function() fintFlapsPosition,
                    Function() fbolEngine1On,
                    Function() fbolEngine2On
                )
                WriteLog("[AIRCRAFT PROVIDER] iniBuilds A320/321neo V2 initialized.")

            Case Else
                fobjAircraftProvider = Nothing
        End Select
    End Sub

    ''' <summary>
    ''' Updates the aircraft version combo box and label based on the selected aircraft provider.
    ''' </summary>
    Private Sub UpdateAircraftVersionSelection()
        ' The item list is cleared first so switching products replaces the choices instead of
        ' adding to them.
        Dim lstrSelectedProduct As String = cmbAircraftProvider.Text.Trim()
        cmbGalbeRiaVersion.Items.Clear()

        Select Case lstrSelectedProduct
            Case "GalbeRia"
                lblAircraftVersion.Text = "GalbeRia Version:"
                cmbGalbeRiaVersion.Items.AddRange({"GalbeRia737NG", "GalbeRia737MAX", "GalbeRiaA320"})
            Case "PMDG"
                lblAircraftVersion.Text = "PMDG Version:"
                cmbGalbeRiaVersion.Items.AddRange({"PMDG 737-700", "PMDG 737-800", "PMDG 737-900"})
            Case "iniBuilds"
                lblAircraftVersion.Text = "iniBuilds Version:"
                cmbGalbeRiaVersion.Items.Add("Airbus A320neo V2")
        End Select

        ' For an unrecognised product the list stays empty, so the combo box is disabled and the
        ' label keeps its previous text.
        cmbGalbeRiaVersion.Enabled = cmbGalbeRiaVersion.Items.Count > 0

        If cmbGalbeRiaVersion.Items.Count > 0 Then
            ' Picking the first entry makes sure a version is always selected whenever choices
            ' exist.
            cmbGalbeRiaVersion.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Checks whether the PMDG SDK Data Broadcast option is enabled.
    ''' </summary>
    Private Function CheckPMDGDataBroadcast() As Boolean
        ' Reads an options INI under the user's roaming AppData and returns True only when
        ' EnableDataBroadcast in the [SDK] section equals "1". A missing file, a missing key or
        ' any error returns False.
        Try
            Dim lstrAppData As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            Dim lstrOptionsIniPath As String = IO.Path.Combine(lstrAppData, "Microsoft Flight Simulator 2024", "WASM", "MSFS2020", "pmdg-aircraft-738", "work", "737_Options.ini")

            If Not IO.File.Exists(lstrOptionsIniPath) Then
                WriteLog("[PMDG SDK] Options INI not found: " & lstrOptionsIniPath)
                Return False
            End If

            Dim lbolSdkSectionFound As Boolean = False

            ' ReadAllLines loads the whole file at once, and lines are scanned top to bottom with
            ' the current section kept in lbolSdkSectionFound.
            For Each lstrLine As String In IO.File.ReadAllLines(lstrOptionsIniPath)
                Dim lstrTrimmedLine As String = lstrLine.Trim()

                If lstrTrimmedLine.StartsWith(";") OrElse lstrTrimmedLine.StartsWith("#") OrElse lstrTrimmedLine = "" Then
                    Continue For
                End If

                ' Any section header resets the flag, so keys are read only while inside [SDK],
                ' matched case-insensitively.
                If lstrTrimmedLine.StartsWith("[") AndAlso lstrTrimmedLine.EndsWith("]") Then
                    lbolSdkSectionFound = lstrTrimmedLine.Equals("[SDK]", StringComparison.OrdinalIgnoreCase)
                    Continue For
                End If

                If lbolSdkSectionFound Then
                    Dim lintIndex As Integer = lstrTrimmedLine.IndexOf("="c)

                    If lintIndex >= 0 Then
                        Dim lstrKey As String = lstrTrimmedLine.Substring(0, lintIndex).Trim()
                        ' An inline comment after ';' is dropped. "EnableDataBroadcast = 1 ; on"
                        ' gives the key "EnableDataBroadcast" and the value "1".
                        Dim lstrValue As String = lstrTrimmedLine.Substring(lintIndex + 1).Split(";"c)(0).Trim()

                        ' The first matching key decides the result at once; later duplicates are
                        ' never read.
                        If lstrKey.Equals("EnableDataBroadcast", StringComparison.OrdinalIgnoreCase) Then
                            If lstrValue = "1" Then
                                WriteLog("[PMDG SDK] Data Broadcast enabled.")
                                Return True
                            Else
                                WriteLog("[PMDG SDK] Data Broadcast disabled: " & lstrValue)
                                Return False
                            End If
                        End If
                    End If
                End If
            Next

            WriteLog("[PMDG SDK] EnableDataBroadcast setting not found.")
            Return False

        Catch ex As Exception
            WriteLog("[PMDG SDK ERROR] " & ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts a SimObject title into an easy-to-read vehicle type.
    ''' </summary>
    Private Function GetGroundVehicleType(ByVal lstrTitle As String) As String
        ' Maps a lower-cased title to a short category, with "" meaning no category. Blank titles
        ' and the two listed prefixes return "" straight away.
        If String.IsNullOrWhiteSpace(lstrTitle) Then Return ""

        Dim lstrValue As String = lstrTitle.ToLowerInvariant()

        If lstrValue.StartsWith("fsdt_driver_") OrElse lstrValue.StartsWith("fsdt_catering_man_") Then
            Return ""
        End If

        ' Select Case True takes the first case that matches, so order matters:
        ' "pushback_catering" gives "pushback", and "baggage_cart_tug" gives "baggage_cart" rather
        ' than "baggage_tug".
        Select Case True
            Case lstrValue.Contains("pushback") OrElse lstrValue.StartsWith("fsdt_tpx_")
                Return "pushback"
            Case lstrValue.Contains("catering")
                Return "catering"
            Case lstrValue.Contains("fueltruck") OrElse
                 lstrValue.Contains("fuel_truck") OrElse
                 lstrValue.Contains("refuel") OrElse
                 lstrValue.Contains("fuel_tanker")
                Return "fuel"
            ' Towbar wagons are excluded here because the later "baggagewagon" test would
            ' otherwise classify them as baggage carts.
            Case lstrValue.Contains("baggagewagon_towbar")
                Return ""
            Case lstrValue.Contains("baggage_loader") OrElse
                 lstrValue.Contains("baggageloader") OrElse
                 lstrValue.Contains("beltloader")
                Return "baggage_loader"
            Case lstrValue.Contains("baggage_cart") OrElse
                 lstrValue.Contains("baggagecart") OrElse
                 lstrValue.Contains("baggagewagon")
                Return "baggage_cart"
            Case lstrValue.Contains("_tug")
                Return "baggage_tug"
            Case lstrValue.Contains("_gpu")
                Return "gpu"
            ' "passenger_business" titles are excluded before the bus tests run.
            Case lstrValue.Contains("passenger_business")
                Return ""
            Case lstrValue.Contains("passenger_bus_") OrElse
                 lstrValue.Contains("passengerbus") OrElse
                 lstrValue.EndsWith("_bus")
                Return "bus"
            Case lstrValue.Contains("followme") OrElse lstrValue.Contains("follow_me")
                Return "follow_me"
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Shows the renewal reminder dialog when ShouldShowUpdateReminder allows it, then saves the
    ''' day it was shown. Errors are logged and never reach the caller.
    ''' </summary>
    Private Sub ShowUpdateSubscriptionReminder()
        Try
            If Not ShouldShowUpdateReminder Then Exit Sub

            ' The date is taken before the modal dialog and formatted with the invariant culture,
            ' so the stored setting keeps one fixed yyyy-MM-dd format whatever the UI culture is.
            Dim lstrReminderDate As String = Date.Today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)

            Using lobjReminderForm As New frmUpdateReminder()
                ' The dialog copies this form's TopMost so a topmost main window cannot hide it.
                lobjReminderForm.TopMost = TopMost
                lobjReminderForm.StartPosition = FormStartPosition.CenterParent
                lobjReminderForm.ShowDialog(Me)
            End Using

            ' The setting is written only after the dialog closes normally; if showing it throws,
            ' the day is not recorded.
            UpdateAppSetting("UpdateReminderLastShown", lstrReminderDate)
            WriteLog("[UPDATE SUBSCRIPTION] Renewal reminder displayed.")
        Catch ex As Exception
            WriteLog("[UPDATE SUBSCRIPTION] Reminder error: " & ex.Message)
        End Try
    End Sub

    Partial Public Class TaxiClearanceInfo
        ''' <summary>
        ''' Holds the parts of a taxi clearance. Every string starts empty and the taxiway list
        ''' starts as an empty list, so new instances can be read without null checks.
        ''' </summary>
        Public Property Gate As String = ""
        Public Property Runway As String = ""
        Public Property HoldingPoint As String = ""
        Public Property CrossingRunway As String = ""
        Public Property CrossingTaxiway As String = ""
        Public Property Callsign As String = ""
        Public Property Taxiways As List(Of String) = New List(Of String)
    End Class
End Class
