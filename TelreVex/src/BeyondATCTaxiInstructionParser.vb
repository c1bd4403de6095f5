Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Parsed clearance. String properties default to empty strings, not Nothing, so callers can test
''' them with IsNullOrWhiteSpace.
''' </summary>
Public Class BeyondATCTaxiInstruction
    Public Property Runway As String = ""
    Public Property HoldingPoint As String = ""
    Public Property HoldShortRunway As String = ""
    Public Property IsPilotDiscretion As Boolean
    Public Property TargetStand As String = ""
    Public Property IsArrival As Boolean = False
    Public Property IsDeparture As Boolean = False
    Public Property Taxiways As New List(Of String)
    Public Property CrossRunways As New List(Of String)

    Public Overrides Function ToString() As String

        Dim lsrResult As New StringBuilder

        lsrResult.AppendLine("Runway        : " & Runway)
        lsrResult.AppendLine("Holding Point : " & HoldingPoint)
        lsrResult.AppendLine("Target Stand  : " & TargetStand)
        lsrResult.AppendLine("Arrival       : " & IsArrival)
        lsrResult.AppendLine("Departure     : " & IsDeparture)
        lsrResult.AppendLine()
        lsrResult.AppendLine("Taxiways:")

        For Each taxiway In Taxiways
            lsrResult.AppendLine("  - " & taxiway)
        Next

        If CrossRunways.Count > 0 Then
            lsrResult.AppendLine()
            lsrResult.AppendLine("Cross Runways:")

            For Each runway As String In CrossRunways
                lsrResult.AppendLine("  - " & runway)
            Next
        End If

        Return lsrResult.ToString()

    End Function

End Class

Public Class BeyondATCTaxiInstructionParser

    ''' <summary>
    ''' Never returns Nothing. On any exception the error is shown and an empty instruction is
    ''' returned. That instruction has both IsArrival and IsDeparture False, so BuildRoute then
    ''' returns Nothing.
    ''' </summary>
    Public Function Parse(lstrATCText As String, lbolIsArrival As Boolean) As BeyondATCTaxiInstruction

        Try

            Dim lobjResult As New BeyondATCTaxiInstruction
            lobjResult.IsArrival = lbolIsArrival
            lobjResult.IsDeparture = Not lbolIsArrival

            ' Blank text yields an instruction with only the direction flags set.
            If String.IsNullOrWhiteSpace(lstrATCText) Then Return lobjResult

            '========================================================================
            ' Pilot discretion
            '========================================================================
            lobjResult.IsPilotDiscretion = Regex.IsMatch(lstrATCText, "\b(?:at\s+pilot'?s\s+discretion|at\s+your\s+discretion|my\s+discretion|taxi\s+at\s+discretion)\b", RegexOptions.IgnoreCase)


            ' ================================================================
            ' TARGET STAND
            ' Beispiel:
            '   switching to DLH945 Ground, stand D4, taxi to holding point ...
            ' ================================================================
            Dim lobjMatchStand = Regex.Match(lstrATCText, "\b(?:stand|gate|ramp|parking|apron|bay|position)\s+([A-Z]?\d+[A-Z]?)", RegexOptions.IgnoreCase)

            If lobjMatchStand.Success Then
                lobjResult.TargetStand = lobjMatchStand.Groups(1).Value.Trim.ToUpper
            End If

            ' ================================================================
            ' HOLDING POINT
            ' Beispiel:
            '   Taxi to holding point E. Holding point A6.
            '   Taxi to holding point A.
            '   Taxi to holding point Z.
            ' ================================================================
            Dim lobjMatchHoldingPoint = Regex.Match(lstrATCText, "\bholding\s+point\s+(?!runway\b)([A-Z0-9]+)", RegexOptions.IgnoreCase)

            If lobjMatchHoldingPoint.Success Then
                lobjResult.HoldingPoint = lobjMatchHoldingPoint.Groups(1).Value.Trim.ToUpperInvariant
            Else
                lobjResult.HoldingPoint = ""
            End If

            ' ================================================================
            ' HOLD SHORT OF RUNWAY
            ' Beispiel:
            '   Taxi to holding point E via Delta, November and Hold short of runway 07R.
            ' ================================================================
            Dim lobjMatchHoldShortRunway = Regex.Match(lstrATCText, "\bhold\s+short\s+of\s+runway\s+([0-9]{1,2}[LRC]?)", RegexOptions.IgnoreCase)

            If lobjMatchHoldShortRunway.Success Then
                lobjResult.HoldShortRunway = NormalizeRunway(lobjMatchHoldShortRunway.Groups(1).Value)
            End If

            ' ================================================================
            ' CROSS RUNWAY LIST
            ' Beispiel:
            '   via ..., and cross runway 21L, cross runway 03R ...
            '   in der Regel nach der Cross Runways ist die Startbahn
            ' ================================================================
            For Each lobjMatch As Match In Regex.Matches(lstrATCText, "\bcross\s+runway\s+([0-9]{1,2}[LRC]?)", RegexOptions.IgnoreCase)

                Dim lstrCrossRunway As String = NormalizeRunway(lobjMatch.Groups(1).Value)

                If Not lobjResult.CrossRunways.Contains(lstrCrossRunway) Then
                    lobjResult.CrossRunways.Add(lstrCrossRunway)
                End If

            Next

            ' --------------------------------------------------------------
            ' RUNWAY
            '
            ' Wichtig:
            '   Es gibt im E/TMA1 mehrere naheliegende Runways / Parallelbahnen.
            '   Beispiel:
            '       holding point D8, cross runway 21L, cross runway 03R
            '
            '   Dort UND beim Hold-Short-Satz kommen immer zuerst nahe Runways vor,
            '   danach aber erst die eigentliche Startbahn.
            '
            ' --------------------------------------------------------------
            ' Deshalb gilt:
            '   Die erste Runway, die nicht nach "hold short of" oder "cross"
            '   steht, ist die Startbahn.
            ' --------------------------------------------------------------
            For Each lobjMatch As Match In Regex.Matches(lstrATCText, "\brunway\s+([0-9]{1,2}[LRC]?)", RegexOptions.IgnoreCase)

                Dim lstrRunway = NormalizeRunway(lobjMatch.Groups(1).Value)
                ' Looks at up to 25 characters before "runway". That is enough for "hold short of
                ' " (14 characters) and "cross " (6 characters) with spacing to spare.
                Dim lintContextStart = Math.Max(0, lobjMatch.Index - 25)
                Dim lintContextLength = lobjMatch.Index - lintContextStart
                Dim lstrContext = lstrATCText.Substring(lintContextStart, lintContextLength)

                Dim lbolIsHoldShortContext = Regex.IsMatch(lstrContext, "hold\s+short\s+of\s*$", RegexOptions.IgnoreCase)
                Dim lbolIsCrossRunwayContext = Regex.IsMatch(lstrContext, "cross\s*$", RegexOptions.IgnoreCase)

                If Not lbolIsHoldShortContext AndAlso Not lbolIsCrossRunwayContext Then

                    lobjResult.Runway = lstrRunway
                    Exit For

                End If

            Next

            ' ================================================================
            ' TAXIWAYS
            ' Beispiel:
            '   Taxi to holding point M1 via Bravo, November, November and Tango link.
            ' ================================================================
            Dim lobjVia As MatchCollection = Regex.Matches(lstrATCText, "\bvia\b", RegexOptions.IgnoreCase)

            If lobjVia.Count > 0 Then
                '
                ' Bei mehreren "via" wird der Text nach dem letzten "via" verwendet, z.B:
                '   Taxi and cross runway 21R via Alpha, Alpha and Bravo.
                '
                Dim lobjMatch As Match = lobjVia(lobjVia.Count - 1)

                Dim lstrTaxiwayPart As String = lstrATCText.Substring(lobjMatch.Index + lobjMatch.Length).Trim
                ' Nur den Satz mit der Taxiway-Liste verwenden (Frequenzen wie 123.150 bleiben unberührt).
                lstrTaxiwayPart = Regex.Replace(lstrTaxiwayPart, "\.\s.*$", "", RegexOptions.Singleline)

                ' "hold short of runway ..." und "cross runway ..." bereinigen z.B
                ' von Taxi to holding point D8 via Delta, Hotel, Lima and Lima, and cross runway 21L. Contact ... on 123.150 ...
                ' -> "Delta, Hotel, Lima and Lima"
                lstrTaxiwayPart = Regex.Replace(lstrTaxiwayPart, ",?\s*hold\s+short\s+of\s+runway\s+[0-9]{1,2}[LRC]?.*$", "", RegexOptions.IgnoreCase)
                lstrTaxiwayPart = Regex.Replace(lstrTaxiwayPart, ",?\s*cross\s+runway\s+[0-9]{1,2}[LRC]?.*$", "", RegexOptions.IgnoreCase)

                ' Splits on commas and on "and", so "Lima and Lima" gives LIMA twice and the filter below keeps one.
                For Each lstrRaw In Regex.Split(lstrTaxiwayPart, ",|\band\b", RegexOptions.IgnoreCase)

                    Dim lstrTaxiway = lstrRaw.Trim.TrimEnd("."c).ToUpper

                    If String.IsNullOrWhiteSpace(lstrTaxiway) Then Continue For

                    '======================================================. 
                    ' Ein "via" ist ein Taxiway, wenn es kein Name ist:
                    '======================================================. 
                    ' "LINK 11" ist ein Taxiway ...
                    ' "APRON WEST 27" ist kein Taxiway
                    ' z.B:
                    '   i, and cross runway 03R via Alpha, Alpha, Bravo and Bravo.
                    Dim lbolLooksLikePlatformName = Regex.IsMatch(lstrTaxiway, "^[A-Z]{2,}(?:\s+[A-Z]+)*\s+\d+[A-Z]?$", RegexOptions.IgnoreCase)
                    ' "LINK 11" and "LINK11" are the exception and are kept as taxiways.
                    Dim lbolIsTaxiwayWithLINK = Regex.IsMatch(lstrTaxiway, "^LINK\s*\d+[A-Z]?$", RegexOptions.IgnoreCase)

                    If lbolLooksLikePlatformName AndAlso Not lbolIsTaxiwayWithLINK Then
                        Continue For
                    End If

                    ' Keine offensichtlichen Nicht-Taxiway-Phrasen übernehmen.
                    If lstrTaxiway.StartsWith("RUNWAY ") OrElse
                       lstrTaxiway.StartsWith("CROSS RUNWAY ") OrElse
                       lstrTaxiway.StartsWith("HOLD SHORT ") OrElse
                       lstrTaxiway.StartsWith("TAXI TO ") Then
                        Continue For
                    End If

                    ' ----------------------------------------------------------------
                    ' DOPPELTE TAXIWAYS FILTERN
                    ' Beispiel:
                    '   taxi via Alpha, Alpha, Bravo
                    ' Ergebnis:
                    '   Alpha, Bravo
                    ' Hintergrund:
                    '   In manchen ATC-Texten kommen direkt zwei gleiche Taxiways
                    '   hintereinander vor, z.B. "Alpha, Alpha". Das ist für die
                    '   Taxiway-Liste und für weitere Logik irrelevant und muss
                    '   daher nur einmal übernommen werden.
                    ' ----------------------------------------------------------------
                    Dim lstrLastTaxiway As String = If(lobjResult.Taxiways.Count > 0, lobjResult.Taxiways(lobjResult.Taxiways.Count - 1), Nothing)

                    If lstrLastTaxiway IsNot Nothing AndAlso
                        String.Equals(lstrLastTaxiway, lstrTaxiway, StringComparison.OrdinalIgnoreCase) Then
                        ' Exakt derselbe Taxiway direkt davor vorhanden -> Dublette
                        Continue For
                    End If

                    lobjResult.Taxiways.Add(lstrTaxiway)

                Next

            End If


            TaxiLog.Info("")
            TaxiLog.Info("========================================")
            TaxiLog.Info("TaxiInstructionParser")
            TaxiLog.Info("========================================")
            TaxiLog.Info("Arrival          : " & lobjResult.IsArrival)
            TaxiLog.Info("Departure        : " & lobjResult.IsDeparture)
            TaxiLog.Info("Runway           : " & lobjResult.Runway)
            TaxiLog.Info("HoldShort Runway : " & lobjResult.HoldShortRunway)
            TaxiLog.Info("Holding Point    : " & lobjResult.HoldingPoint)
            TaxiLog.Info("Target Stand     : " & lobjResult.TargetStand)
            TaxiLog.Info("Cross Runways    : " & lobjResult.CrossRunways.Count)
            TaxiLog.Info("Pilot Discretion : " & lobjResult.IsPilotDiscretion)

            For Each LstrResult In lobjResult.CrossRunways
                TaxiLog.Info("   " & LstrResult)
            Next

            TaxiLog.Info("Taxiways         : " & lobjResult.Taxiways.Count)

            For i = 0 To lobjResult.Taxiways.Count - 1
                TaxiLog.Info($"   {i + 1}. {lobjResult.Taxiways(i)}")
            Next

            TaxiLog.Info("========================================")
            Return lobjResult

        Catch ex As Exception
            ' Blocks the calling thread until the message box is closed.
            MessageBox.Show(ex.ToString)
            Return New BeyondATCTaxiInstruction()

        End Try

    End Function

    ''' <summary>
    ''' Pads the number to two digits and keeps the L, R or C suffix. For example, "4l" becomes
    ''' "04L" and "7" becomes "07". Text that is not a runway designator comes back trimmed and
    ''' upper-cased. Blank input returns "".
    ''' </summary>
    Private Shared Function NormalizeRunway(value As String) As String

        If String.IsNullOrWhiteSpace(value) Then Return ""

        Dim lstrResult As String = value.Trim.ToUpper
        '----------------------------------------------------------------------------------
        ' Einheitlich zweistellig mit führender Null z.B. 4L -> 04L
        '----------------------------------------------------------------------------------
        Dim lobjMatch As Match = Regex.Match(lstrResult, "^([0-9]{1,2})([LRC]?)$")
        If Not lobjMatch.Success Then Return lstrResult

        Dim lstrNumber = lobjMatch.Groups(1).Value.PadLeft(2, "0"c)
        Dim lstrLetter = lobjMatch.Groups(2).Value

        Return lstrNumber & lstrLetter

    End Function

    ''' <summary>
    ''' Differs from Parse: runway numbers need two digits and are not normalized. The runway is the
    ''' first "runway NN" anywhere, even after "cross". Cross runways and repeated taxiways are not
    ''' deduplicated, and pilot discretion and hold-short are not read.
    ''' </summary>
    Public Function Parse_V1(atcText As String, isArrival As Boolean) As BeyondATCTaxiInstruction

        Dim Result As New BeyondATCTaxiInstruction

        Result.IsArrival = isArrival
        Result.IsDeparture = Not isArrival

        If String.IsNullOrWhiteSpace(atcText) Then Return Result

        ' ------------------------------------------------------------
        ' Stand
        ' ------------------------------------------------------------
        Dim standMatch = Regex.Match(
            atcText,
            "\b(?:stand|gate|ramp|parking|apron|bay|position)\s+([A-Z]?\d+[A-Z]?)",
            RegexOptions.IgnoreCase)

        If standMatch.Success Then
            Result.TargetStand = standMatch.Groups(1).Value.ToUpper
        End If

        ' ------------------------------------------------------------
        ' HoldingPoint
        ' ------------------------------------------------------------
        Dim lobjMatch As Match = Regex.Match(atcText, "\bholding\s+point\s+(?!runway\b)([A-Z0-9]+)", RegexOptions.IgnoreCase)

        If lobjMatch.Success Then
            Result.HoldingPoint = lobjMatch.Groups(1).Value.Trim.ToUpperInvariant
        Else
            Result.HoldingPoint = ""
        End If

        ' ------------------------------------------------------------
        ' Runway
        ' ------------------------------------------------------------
        Dim runwayMatch = Regex.Match(atcText, "runway\s+([0-9]{2}[LRC]?)", RegexOptions.IgnoreCase)

        If runwayMatch.Success Then
            Result.Runway = runwayMatch.Groups(1).Value.ToUpper
        End If

        For Each m As Match In Regex.Matches(atcText,
            "cross runway\s+([0-9]{2}[LRC]?)",
            RegexOptions.IgnoreCase)

            Result.CrossRunways.Add(m.Groups(1).Value.ToUpper)

        Next

        ' ------------------------------------------------------------
        ' Taxiways
        ' ------------------------------------------------------------
        Dim matches = Regex.Matches(atcText, "\bvia\b", RegexOptions.IgnoreCase)

        If matches.Count > 0 Then

            Dim lastMatch = matches(matches.Count - 1)

            Dim taxiwayPart =
                atcText.Substring(lastMatch.Index + lastMatch.Length).Trim
            taxiwayPart = Regex.Replace(taxiwayPart, "\.\s.*$", "", RegexOptions.Singleline)

            For Each raw In Regex.Split(taxiwayPart, ",|\band\b", RegexOptions.IgnoreCase)

                Dim taxiway = raw.Trim.ToUpper

                If taxiway = "" Then Continue For

                ' --------------------------------------------------------
                ' Hier kann eine Platform o.ä. gefunden werden, darum
                ' solche Einträge per Muster herausfiltern.
                ' --------------------------------------------------------
                If Regex.IsMatch(taxiway, "^[A-Z]{2,}\s+\d+$") Then Continue For

                If taxiway.StartsWith("RUNWAY") OrElse
               taxiway.StartsWith("CROSS RUNWAY") OrElse
               taxiway.StartsWith("TAXI TO") Then Continue For

                Result.Taxiways.Add(taxiway)

            Next

        End If

        TaxiLog.Info("")
        TaxiLog.Info("========================================")
        TaxiLog.Info("TaxiInstructionParser")
        TaxiLog.Info("========================================")
        TaxiLog.Info("Arrival       : " & Result.IsArrival)
        TaxiLog.Info("Departure     : " & Result.IsDeparture)
        TaxiLog.Info("Runway        : " & Result.Runway)
        TaxiLog.Info("Holding Point : " & Result.HoldingPoint)
        TaxiLog.Info("Target Stand  : " & Result.TargetStand)
        TaxiLog.Info("Taxiways      : " & Result.Taxiways.Count)

        For i = 0 To Result.Taxiways.Count - 1
            TaxiLog.Info($"   {i + 1}. {Result.Taxiways(i)}")
        Next

        TaxiLog.Info("========================================")

        Return Result

    End Function

End Class
