' Turns simulator telemetry and ATC message text into a flight phase, a runway and a gate for the
' current flight. Runway and gate detection scan ATC text with regular expressions and ignore
' messages that lack the own callsign. Gate tokens are then refined against a per-airport GeoJSON
' file in the webroot folder. The GetEffectivePhase family is meant to run once per telemetry
' sample: it advances fstrCurrentFlightPhase, compares against the altitude kept from the previous
' call, and shares the airborne and go-around flags, callsign and cruise altitude with
' modFunction. ResetFlightPhase must run between flights, and CurrentAirportGates must be filled
' before position or name lookups can find gates.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports TelreVex.modFunction
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


''' <summary>
''' The instance carries state across calls: airports, remembered gates, current phase and last
''' altitude. ResetFlightPhase clears only the phase part; gate memory and airport codes survive it.
''' </summary>
Public Class FlightLogicProcessor


    ''' <summary>
    ''' A single named gate position in decimal degrees. LoadGatesFromGeoJson fills Longitude from
    ''' the first GeoJSON coordinate and Latitude from the second, because GeoJSON stores points as
    ''' longitude, latitude.
    ''' </summary>
    Public Class GateData
        Public Property Name As String
        Public Property Latitude As Double
        Public Property Longitude As Double
    End Class

    ' Findet das Gate in der Nähe einer gegebenen Koordinate
    Public Function GetNearestGate(currentLat As Double, currentLon As Double) As String
        ' Returns the "---" placeholder when no gate list is loaded; the detection methods in this
        ' class use the same placeholder for "nothing detected".
        If CurrentAirportGates Is Nothing OrElse CurrentAirportGates.Count = 0 Then Return "---"

        Dim nearestGate As String = "---"
        ' The running minimum starts at the 50 m search radius, so only gates strictly closer than
        ' 50 m can win, and each closer gate tightens the limit. Example: gates at 60 m, 30 m and
        ' 20 m give the 20 m gate; with only the 60 m gate the result stays "---".
        Dim minDistance As Double = 50.0 ' Suchradius in Metern (ca. 50m)

        For Each gate In CurrentAirportGates
            Dim dist = CalculateDistance(currentLat, currentLon, gate.Latitude, gate.Longitude)
            ' Strict less-than means that when two gates lie at exactly the same distance, the one
            ' earlier in the list is kept.
            If dist < minDistance Then
                minDistance = dist
                nearestGate = gate.Name
            End If
        Next

        Return nearestGate
    End Function

    ' Hilfsfunktion zur Distanzberechnung (Haversine-Formel)
    Private Function CalculateDistance(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Double
        ' Haversine great-circle distance on a sphere. Because R is in metres the result is in
        ' metres, which the 50 m radius in GetNearestGate relies on. Inputs are degrees and are
        ' converted to radians here.
        Dim R As Double = 6371000 ' Erdradius in Metern
        Dim phi1 As Double = lat1 * Math.PI / 180
        Dim phi2 As Double = lat2 * Math.PI / 180
        ' Example: two points 0.001 degrees of latitude apart give a deltaPhi of about 1.745e-5
        ' rad, and the formula returns roughly 111 m.
        Dim deltaPhi As Double = (lat2 - lat1) * Math.PI / 180
        Dim deltaLambda As Double = (lon2 - lon1) * Math.PI / 180

        Dim a As Double = Math.Sin(deltaPhi / 2) * Math.Sin(deltaPhi / 2) +
                      Math.Cos(phi1) * Math.Cos(phi2) *
                      Math.Sin(deltaLambda / 2) * Math.Sin(deltaLambda / 2)
        ' The Atan2 form stays well defined when a is 0 (identical points, distance 0) and when a
        ' is 1 (antipodal points).
        Return R * 2 * Math.Atan2(Math.Sqrt(a), Math.Sqrt(1 - a))
    End Function

    ' ──────────────────────────────── Felder ────────────────────────────────
    Private _DepartureICAO As String
    Private _ArrivalICAO As String
    Private _CurrentAirportICAO As String = ""
    ''' <summary>
    ''' Holds the altitude passed to the previous call of GetEffectivePhase and of its five-argument
    ''' _V1, _V2 and _V4 forms. A value of 0 means no sample yet, and GetEffectivePhase then skips
    ''' its altitude-trend descent test.
    ''' </summary>
    Private fdblLastAltitude As Double = 0

    ''' <summary>
    ''' Only the four-argument GetEffectivePhase_V1, GetEffectivePhase_alt and GetEffectivePhase_old
    ''' read or write Aircraft.HasBeenAirborne through this reference. It must therefore be assigned
    ''' before any of them is called.
    ''' </summary>
    Public myWebServer As WebServer

    ' ──────────────────────────────── Gate Persistence ────────────────────────────────
    ' Haelt das zuletzt erkannte Gate über den gesamten Flug hinweg,
    ' damit die Anzeige auch nach dem Ausrollen noch funktioniert.
    Private _PersistedGate As String = Nothing

    ' Speichert das Originalgate (vom Abflugflughafen) um zu erkennen,
    ' wann wir zum Zielflughafen gewechselt sind.
    Private _CurrentOriginGate As String = Nothing

    ''' <summary>
    ''' Highest altitude seen while airborne, used by GetEffectivePhase_alt and
    ''' GetEffectivePhase_old to recognise a descent. Both set it back to 0 when on the ground
    ''' before the aircraft has been airborne.
    ''' </summary>
    Private MaxAltitudeReached As Double = 0
    ''' <summary>
    ''' GetEffectivePhase_alt clears this flag while the aircraft is on the ground without having
    ''' been airborne; this class never sets it to True.
    ''' </summary>
    Public fbolArrivalMapLoaded As Boolean = False

    Private AirportMap As New AirportMapLoader

    ''' <summary>
    ''' Current state of the phase machine, read and written by every GetEffectivePhase variant
    ''' except GetEffectivePhase_old. The values these methods assign are DEPARTURE, CLIMB, CRUISE,
    ''' DESCENT and ARRIVAL.
    ''' </summary>
    Public fstrCurrentFlightPhase As String = "DEPARTURE"
    Public fstrCurrentAirportICAO As String = ""

    ''' <summary>
    ''' Departure, arrival and current airport codes are plain pass-through properties.
    ''' SetFlightPlan fills all three, with the current airport starting out equal to the departure
    ''' airport.
    ''' </summary>
    Public Property DepartureICAO As String
        Get
            Return _DepartureICAO
        End Get
        Set(value As String)
            _DepartureICAO = value
        End Set
    End Property

    Public Property ArrivalICAO As String
        Get
            Return _ArrivalICAO
        End Get
        Set(value As String)
            _ArrivalICAO = value
        End Set
    End Property

    Public Property CurrentAirportICAO As String
        Get
            Return _CurrentAirportICAO
        End Get
        Set(value As String)
            _CurrentAirportICAO = value
        End Set
    End Property

    ''' <summary>
    ''' Gate remembered across the whole flight. ProcessGateDetection writes it, and also passes it
    ''' to GetDetectedGate as the value to return when a message yields no new gate.
    ''' </summary>
    Public Property PersistedGate As String
        Get
            Return _PersistedGate
        End Get
        Set(value As String)
            _PersistedGate = value
        End Set
    End Property

    ''' <summary>
    ''' Gate at the departure airport. ProcessGateDetection refuses to store a detected gate equal
    ''' to it, so hearing the departure gate again is not taken as the arrival gate. Nothing in this
    ''' class assigns it.
    ''' </summary>
    Public Property CurrentOriginGate As String
        Get
            Return _CurrentOriginGate
        End Get
        Set(value As String)
            _CurrentOriginGate = value
        End Set
    End Property

    Public Shared Property CurrentPhase As String = "DEPARTURE"

    ' ──────────────────────────────── Gate-Daten im Speicher ────────────────────────────────
    ' Speichert die Gates des aktuellen Flughafens (aus GeoJSON).
    Public Property CurrentAirportGates As New List(Of GateData)


    ' ──────────────────────────────── Gate Utilities ────────────────────────────────

    Public Function GetDetectedRunway(lstrAtcText As String, Optional lstrMyCallsign As String = "") As String
        ' Any exception is logged and the method falls through to "---", so callers get either a
        ' runway designator or "---".
        Try
            If String.IsNullOrEmpty(lstrAtcText) Then Return "---"

            ' Lowercasing lets the pattern use lowercase keywords and the [lrc] suffix class; the
            ' accepted designator is uppercased again below.
            Dim atcLower As String = lstrAtcText.ToLower()

            ' 1. Callsign-Check: nur auswerten, wenn wir angesprochen werden
            If Not String.IsNullOrEmpty(lstrMyCallsign) Then
                ' Case-insensitive substring test. With an empty callsign every message is
                ' evaluated; otherwise messages for other aircraft return "---" at once.
                If Not atcLower.Contains(lstrMyCallsign.ToLower()) Then
                    Return "---"
                End If
            End If


            ' 2. Regex: Suche nach 'runway', 'rwy' etc. gefolgt von der Zahl.

            Dim pattern As String = "\b(?:runway|rwy)\s*(?:[\w\s]{0,20}?)\b(?<rwy>\d{1,2}[lrc]?)\b"

            ' (?<rwy>\d{1,2}[lrc]?)\b  > Pflicht: Zahl (1-2 Ziffern) + opt. L/R/C, Wortgrenze
            ' Ergebnis: "cleared to land on runway 28L" --- rwy="28L"

            Dim matches = Regex.Matches(atcLower, pattern)

            ' 3. Negative Verbs (Wörter die eine Bahn-Sperre bedeuten)
            Dim negativeVerbs = New String() {"cross", "across", "holding short", "hold short", "behind", "vacate", "exit"}

            ' Matches come in text order, and the first that passes both the range and context
            ' checks is returned. The filler between keyword and number is lazy, so the regex
            ' captures the first standalone one- or two-digit token after the keyword.
            For Each match As Match In matches

                ' Example: "cleared to land runway 7l" captures "7l", which becomes "7L" here and
                ' "07L" in the padding step.
                Dim rawRwy As String = match.Groups("rwy").Value.ToUpper()

                ' Einstellige Bahnnummern auf zwei Stellen auffüllen (7 -> 07, 7L -> 07L)
                If rawRwy.Length = 1 Then
                    ' A lone digit such as "7" becomes "07", so numeric designators always have
                    ' two digits.
                    rawRwy = "0" & rawRwy
                ElseIf rawRwy.Length = 2 AndAlso IsNumeric(rawRwy(0)) AndAlso Not IsNumeric(rawRwy(1)) Then
                    ' A digit plus a suffix letter, such as "9R", becomes "09R". "28" is left
                    ' alone because its second character is numeric.
                    rawRwy = "0" & rawRwy
                End If

                ' Validierung der Bahnnummer (1-36)
                Dim rwyNumber As Integer
                ' Only runway numbers 1 to 36 are accepted. A captured "0" (padded to "00") or a
                ' number such as "40" skips this match, and the loop tries the next one.
                If Not (Integer.TryParse(Regex.Match(rawRwy, "\d+").Value, rwyNumber) AndAlso rwyNumber >= 1 AndAlso rwyNumber <= 36) Then
                    Continue For
                End If

                ' Kontext-Check: Schauen wir in die letzten 30 Zeichen vor dem Treffer
                Dim startPos As Integer = Math.Max(0, match.Index - 30)
                ' Takes up to 30 characters ending just before the match. Because the match starts
                ' at the keyword, "hold short of " in front of "runway 28" falls inside this
                ' window. Example: a match at index 10 gives startPos 0 and a 10-character window;
                ' at index 50 the window covers indexes 20 to 49.
                Dim precedingText As String = atcLower.Substring(startPos, match.Index - startPos)

                Dim isNegative As Boolean = False
                For Each verb In negativeVerbs
                    ' Plain substring search, so a verb also counts inside longer words; for
                    ' example, "exit" is found inside "exiting".
                    If precedingText.Contains(verb) Then
                        isNegative = True
                        Exit For
                    End If
                Next

                If Not isNegative Then
                    ' The first match that passes both the range check and the context check wins;
                    ' later matches in the message are not examined.
                    Return rawRwy ' Verifizierter Treffer
                End If
            Next

        Catch ex As Exception
            WriteLog("Error in GetDetectedRunway: " & ex.Message)
        End Try
        ' Reached when nothing matched, when every match was rejected, or after a caught
        ' exception.
        Return "---"
    End Function

    ''' <summary>
    ''' Uses a wider keyword set that also reacts to ils, visual, takeoff, line up, wind and
    ''' pointing. It allows only an optional on, to or at between keyword and number. It does no
    ''' callsign check and no zero padding, so "7" is returned as "7".
    ''' </summary>
    Public Function GetDetectedRunway_old(lstrAtcText As String) As String
        Try
            If String.IsNullOrEmpty(lstrAtcText) Then Return "---"

            ' Text in Kleinbuchstaben für einfachere Suche
            Dim atcLower As String = lstrAtcText.ToLower()

            ' --- 1. Suchauftrag: Exakte Runway-Erkennung ---
            ' Kernidee: Suche nach relevanten Schlüsselwörtern gefolgt von einer Bahnenummer,
            ' die optional noch ein L, R oder C enthält (z.B. 07L, 28R)
            ' Die Keywords sind mit Wortgrenzen (\b) versehen, um Teilwörter auszuschließen.

            Dim pattern As String = "\b(runway|ils|visual|takeoff|take off|line up|wind|pointing)\s*(?:on|to|at)?\s*(\d{1,2}[lrc]?)\b"

            ' Group 2 holds the runway token; the keyword in group 1 is not used further.
            Dim matches = Regex.Matches(atcLower, pattern)

            ' 2. Suchauftrag: Negative Filterung
            ' "cross", "across", "hold short", "behind" und "vacate" dürfen nicht in den letzten 30 Zeichen stehen

            Dim negativeVerbs = New String() {"cross", "across", "hold short", "behind", "vacate"}

            For Each match As Match In matches
                ' Wir prüfen jeden gefundenen Match auf Gültigkeit
                Dim rawRwy As String = match.Groups(2).Value.ToUpper()

                ' Filtere nach realistischen Bahnenummern (1 bis 36)
                Dim numericPart As String = Regex.Match(rawRwy, "\d+").Value
                ' A number outside 1 to 36 skips the match. TryParse cannot fail here, because the
                ' digit pattern guarantees a numeric string.
                If Integer.TryParse(numericPart, Nothing) AndAlso (CInt(numericPart) < 1 OrElse CInt(numericPart) > 36) Then
                    Continue For ' Ungültige Nummer überspringen
                End If

                ' Kontext-Check: Schauen wir in die letzten 30 Zeichen vor dem Treffer
                Dim startPos As Integer = Math.Max(0, match.Index - 30)
                ' Same 30-character look-back as GetDetectedRunway, but with a shorter verb list
                ' that lacks "holding short" and "exit".
                Dim precedingText As String = atcLower.Substring(startPos, match.Index - startPos)

                Dim isNegative As Boolean = False
                For Each verb In negativeVerbs
                    If precedingText.Contains(verb) Then
                        isNegative = True
                        Exit For
                    End If
                Next

                If Not isNegative Then
                    Return rawRwy ' Verifizierter Treffer
                End If
            Next

        Catch ex As Exception
            ' Fehler werden ignoriert
        End Try
        ' Exceptions are swallowed without logging and end here with "---".
        Return "---"
    End Function

    ''' <summary>
    ''' Returns a gate name from an ATC message, or lstrCurrentGate unchanged when the message
    ''' carries no usable gate. Callers can therefore pass their remembered gate and assign the
    ''' result straight back.
    ''' </summary>
    Public Function GetDetectedGate(lstrAtcText As String, lstrCurrentGate As String, Optional lstrIcao As String = "", Optional lstrMyCallsign As String = "") As String
        Try
            If String.IsNullOrEmpty(lstrAtcText) Then Return lstrCurrentGate
            ' Uppercasing fits the uppercase trigger words; the IgnoreCase option on the match
            ' below makes the pattern case-insensitive in any case.
            Dim atcUpper As String = lstrAtcText.ToUpper()

            ' --- 1. Callsign-Check: nur auswerten, wenn wir angesprochen werden ---
            Dim safeCallsign As String = If(lstrMyCallsign, "").ToUpper()
            If Not String.IsNullOrEmpty(safeCallsign) Then
                If Not atcUpper.Contains(safeCallsign) Then
                    Return lstrCurrentGate
                End If
            End If

            ' --- 2. Striktes Gate-Muster ---
            ' Ein Trigger-Wort (GATE, STAND, POS, ...) muss vor der Gate-Bezeichnung stehen.
            Dim gatePattern As String = "\b(?:GATE|STAND|PARKING|RAMP|POS|POSITION)\s*[:]?\s*(?<gate>[A-Z]{1,2}[0-9]{1,3}[A-Z]?|[0-9]{1,3}[A-Z]?)\b"

            ' Only the first trigger word in the message is evaluated. The gate group accepts one
            ' or two letters followed by one to three digits and an optional letter (A12, B5R), or
            ' one to three digits with an optional letter (24, 7A).
            Dim match = Regex.Match(atcUpper, gatePattern, RegexOptions.IgnoreCase)

            If match.Success Then
                Dim detected As String = match.Groups("gate").Value.Trim()

                ' 3. Filter auf reine Ziffern (Kurs-/Distanz-Messages)
                If Integer.TryParse(detected, Nothing) AndAlso CInt(detected) > 200 Then
                    ' A purely numeric token above 200 is rejected: "POSITION 260" keeps the
                    ' current gate, while "STAND 180" is accepted.
                    Return lstrCurrentGate ' Es ist eher ein Radial (z.B. 260), als ein Gate
                End If

                detected = detected.Replace(",", "").Replace(".", "").Trim()

                ' 4. Abgleich mit dem GeoJSON des Flughafens
                If Not String.IsNullOrEmpty(lstrIcao) Then
                    ' Refinement runs only when an airport code is given. MatchGateWithGeoJson
                    ' returns its input when the file is missing or nothing matches, so the log
                    ' line may then show the detected token mapped to itself.
                    Dim matchedName As String = MatchGateWithGeoJson(detected, lstrIcao)
                    If Not String.IsNullOrEmpty(matchedName) AndAlso matchedName <> "---" Then
                        WriteLog($"[GATE-DETECTION] New Match: '{detected}' -> '{matchedName}'")
                        Return matchedName
                    End If
                End If

                WriteLog($"[GATE-DETECTION] Raw Match: '{detected}'")
                ' Reached without an airport code, or when the lookup returned empty or "---".
                Return detected ' Fallback: Gib die Rohzeichenfolge zurück
            End If
        Catch ex As Exception
            WriteLog("ERROR in GetDetectedGate: " & ex.Message)
        End Try

        ' Also reached after an exception, so a failure never clears the caller's gate.
        Return lstrCurrentGate
    End Function

    ''' <summary>
    ''' Same contract as GetDetectedGate, with two differences. The numeric cut-off is 150 instead
    ''' of 200. The pattern allows a space between letters and digits, so "GATE B 5" yields "B 5".
    ''' </summary>
    Public Function GetDetectedGate_V2(lstrAtcText As String, lstrCurrentGate As String, Optional lstrIcao As String = "", Optional lstrMyCallsign As String = "") As String
        Try
            If String.IsNullOrEmpty(lstrAtcText) Then Return lstrCurrentGate
            ' The lowercased copy serves only the callsign test; the pattern below runs on the
            ' original text with IgnoreCase.
            Dim atcLower As String = lstrAtcText.ToLower()

            ' --- 1. IDENTITÄT PRÜFEN ---
            If Not String.IsNullOrEmpty(lstrMyCallsign) Then
                ' Nur auswerten, wenn wir angesprochen werden
                If Not atcLower.Contains(lstrMyCallsign.ToLower()) Then
                    Return lstrCurrentGate
                End If
            End If

            ' --- 2. EXTREM STRIKTES MUSTER ---
            ' Muss ein "Trigger-Wort" davor stehen: GATE, STAND, POS, etc.
            Dim strictGatePattern As String = "\b(?:GATE|STAND|PARKING|RAMP|POS|POSITION)\s*[:]?\s*(?<gate>[A-Z]{1,2}\s?[0-9]{1,3}[A-Z]?|[0-9]{1,3}[A-Z]?)\b"

            Dim match = Regex.Match(lstrAtcText, strictGatePattern, RegexOptions.IgnoreCase)

            If match.Success Then
                Dim detected As String = match.Groups("gate").Value.ToUpper().Trim()


                ' --- Nummerischer Filter ---
                ' Prüfen, ob das Kern-Gate eine reine Zahl ist
                Dim detectedNumber As Integer
                ' Example: "STAND 151" returns the current gate, while "STAND 150" continues.
                ' Tokens that contain letters skip this filter.
                If Integer.TryParse(detected, detectedNumber) Then
                    ' Alles über 150 wird sofort ignoriert (z.B. Frequenzen, Höhen, VOR-Radiale)
                    If detectedNumber > 150 Then

                        Return lstrCurrentGate
                    End If


                End If

                ' --- 3. MAPPING MIT GEOJSON (Smart-Match) ---
                ' Nur wenn wir ein echtes Gate gefunden haben, gleichen wir es mit dem Flughafen ab
                If Not String.IsNullOrEmpty(lstrIcao) Then
                    Dim matchedName As String = MatchGateWithGeoJson(detected, lstrIcao)
                    If Not String.IsNullOrEmpty(matchedName) AndAlso matchedName <> "---" Then
                        WriteLog($"[GATE-DETECTION] New Match: '{detected}' -> '{matchedName}'")
                        Return matchedName
                    End If
                End If

                ' Fallback: Wenn GeoJSON kein Match bringt, nutzen wir das erkannte Kürzel (z.B. B 5)

                Return detected
            End If

        Catch ex As Exception
            WriteLog("ERROR in GetDetectedGate: " & ex.Message)
        End Try
        Return lstrCurrentGate
    End Function

    ''' <summary>
    ''' Variant without a current-gate parameter. Every failure path, including a missing callsign,
    ''' a number above 150 and an exception, returns "---".
    ''' </summary>
    Public Function GetDetectedGate_V1(lstrAtcText As String, Optional lstrIcao As String = "", Optional lstrMyCallsign As String = "") As String
        Try
            If String.IsNullOrEmpty(lstrAtcText) Then Return "---"
            Dim atcLower As String = lstrAtcText.ToLower()

            ' --- 1. IDENTITÄT PRÜFEN ---
            If Not String.IsNullOrEmpty(lstrMyCallsign) Then
                ' Nur auswerten, wenn wir angesprochen werden
                If Not atcLower.Contains(lstrMyCallsign.ToLower()) Then
                    Return "---"
                End If
            End If

            ' --- 2. EXTREM STRIKTES MUSTER ---
            ' Wir akzeptieren: GATE A5, B 12, STAND 4
            Dim strictGatePattern As String = "\b(?:GATE|STAND|PARKING|RAMP|POS|POSITION)\s*[:]?\s*(?<gate>[A-Z]{1,2}\s?[0-9]{1,3}[A-Z]?|[0-9]{1,3}[A-Z]?)\b"

            ' Same pattern as GetDetectedGate_V2, so "GATE B 5" is returned with its inner space
            ' unless the GeoJSON lookup maps it to something else.
            Dim match = Regex.Match(lstrAtcText, strictGatePattern, RegexOptions.IgnoreCase)

            If match.Success Then
                Dim detected As String = match.Groups("gate").Value.ToUpper().Trim()

                ' --- Nummerischer Filter ---
                ' Prüfen, ob das Kern-Gate eine reine Zahl ist
                Dim detectedNumber As Integer
                If Integer.TryParse(detected, detectedNumber) Then
                    ' Alles über 150 wird sofort ignoriert (z.B. Frequenzen, Höhen, VOR-Radiale)
                    If detectedNumber > 150 Then
                        Return "---"
                    End If

                End If

                ' --- 3. MAPPING MIT GEOJSON (Smart-Match) ---
                ' Nur wenn wir ein echtes Gate gefunden haben, gleichen wir es mit dem Flughafen ab
                If Not String.IsNullOrEmpty(lstrIcao) Then
                    Dim matchedName As String = MatchGateWithGeoJson(detected, lstrIcao)
                    If Not String.IsNullOrEmpty(matchedName) AndAlso matchedName <> "---" Then
                        WriteLog($"[GATE-DETECTION] Match found: '{detected}' -> '{matchedName}'")
                        Return matchedName
                    End If
                End If

                ' Fallback: Wenn GeoJSON kein Match bringt, nutzen wir das erkannte Kürzel (z.B. B 5)
                Return detected
            End If

        Catch ex As Exception
            WriteLog("ERROR in GetDetectedGate: " & ex.Message)
        End Try
        Return "---"
    End Function

    ' ──────────────────────────────── Gates nach Namen finden ────────────────────────────────
    Public Function FindGateByName(pstrGateName As String) As GateData
        ' Nothing signals "not found", both for a missing list and for a blank name.
        If CurrentAirportGates Is Nothing Then Return Nothing
        If String.IsNullOrWhiteSpace(pstrGateName) Then Return Nothing

        For Each _Gate In CurrentAirportGates
            ' Both sides are trimmed and compared ordinally, ignoring case. A gate whose name is
            ' Nothing yields Nothing from ?.Trim() and never matches. The first match in list
            ' order is returned.
            If String.Equals(_Gate.Name?.Trim(), pstrGateName.Trim(), StringComparison.OrdinalIgnoreCase) Then
                Return _Gate
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Advances the phase machine by at most one step per airborne call: DEPARTURE, CLIMB, CRUISE,
    ''' DESCENT, ARRIVAL, with the test chosen by the current phase. On the ground, the airborne
    ''' flag alone decides. The result is kept in fstrCurrentFlightPhase and mirrored to
    ''' gstrCurrentFlightPhase.
    ''' </summary>
    Public Function GetEffectivePhase(lbolIsOnGround As Boolean,
                                      ldblAltitudeAGL As Double,
                                      ldblAltitude As Double,
                                      ldblGroundSpeed As Double,
                                      lstrAtcText As String) As String
        ' Nothing-safe normalisation, so a missing message behaves like an empty one and every
        ' keyword test below can use lowercase.
        Dim lstrAtc As String = If(lstrAtcText, "").Trim().ToLowerInvariant()
        ' The old phase and go-around flag are captured before any change, so the log at the end
        ' fires only on a transition.
        Dim lstrOldPhase As String = If(fstrCurrentFlightPhase, "")
        Dim lbolOldGoAround As Boolean = gbolIsGoAround

        ' Runs only when the phase is blank. On the ground this gives DEPARTURE; in the air above
        ' 10000 ft it gives CRUISE, and lower than that CLIMB. Example: a start in the air at
        ' 12000 ft begins in CRUISE.
        If String.IsNullOrWhiteSpace(fstrCurrentFlightPhase) Then
            If lbolIsOnGround Then
                fstrCurrentFlightPhase = "DEPARTURE"
            Else
                fstrCurrentFlightPhase = If(ldblAltitude > 10000, "CRUISE", "CLIMB")
            End If
        End If

        ' Latches once the aircraft is more than 500 ft above ground. Within this class only
        ' ResetFlightPhase clears it, which is what lets a later touchdown become ARRIVAL instead
        ' of DEPARTURE.
        If Not lbolIsOnGround AndAlso ldblAltitudeAGL > 500 Then
            gbolHasBeenAirborne = True
        End If

        If lbolIsOnGround Then
            ' After having been airborne, ground contact below 50 kt means ARRIVAL and ends any
            ' go-around; at 50 kt or more the phase stays as it was. Before the first climb above
            ' 500 ft AGL, every ground sample forces DEPARTURE.
            If gbolHasBeenAirborne AndAlso ldblGroundSpeed < 50 Then
                fstrCurrentFlightPhase = "ARRIVAL"
                gbolIsGoAround = False
            ElseIf Not gbolHasBeenAirborne Then
                fstrCurrentFlightPhase = "DEPARTURE"
            End If
        Else

            ' A message counts as addressed to us only if it contains our callsign and not the
            ' word "request". Messages containing "request" therefore never trigger ATC-based
            ' transitions.
            Dim lstrMyCallsign As String = If(gstrCallsign, "").Trim().ToLowerInvariant()
            Dim lbolAtcAddressesUs As Boolean = Not String.IsNullOrWhiteSpace(lstrMyCallsign) _
                AndAlso lstrAtc.Contains(lstrMyCallsign) _
                AndAlso Not lstrAtc.Contains("request")
            ' Threshold for the CLIMB to CRUISE step: 1000 ft below the planned cruise altitude,
            ' but never below 5000 ft. Example: cruise 35000 gives 34000; cruise 4000, or an unset
            ' 0, gives 5000.
            Dim ldblCruiseSearchAltitudeFt As Double = Math.Max(5000.0, CDbl(gintCruiseAltitude) - 1000.0)

            ' The stored phase is trimmed and uppercased, so stray whitespace or case still
            ' selects a branch. An unknown value selects no branch, and the phase is kept.
            Select Case fstrCurrentFlightPhase.Trim().ToUpperInvariant()
                Case "DEPARTURE", ""
                    ' Either more than 100 ft altitude or more than 50 ft above ground moves
                    ' DEPARTURE to CLIMB.
                    If Not lbolIsOnGround AndAlso (ldblAltitude > 100 OrElse ldblAltitudeAGL > 50) Then
                        fstrCurrentFlightPhase = "CLIMB"
                    End If

                Case "CLIMB"
                    If ldblAltitude >= ldblCruiseSearchAltitudeFt Then
                        fstrCurrentFlightPhase = "CRUISE"
                    End If

                Case "CRUISE"
                    ' Below 5000 ft, this branch never changes a CRUISE phase.
                    If ldblAltitude > 5000 Then
                        Dim lbolDescentByAtc As Boolean = lbolAtcAddressesUs _
                                AndAlso (lstrAtc.Contains("descend") OrElse lstrAtc.Contains("descending"))

                        ' Altitude-based descent needs three things: a previous sample, an
                        ' altitude more than 1000 ft below the search altitude, and a drop of more
                        ' than 50 ft since the last call. Example: cruise 35000 gives search 34000
                        ' and limit 33000; 32900 after 33000 gives DESCENT, but 32900 after 32920
                        ' does not.
                        Dim lbolDescentByAltitude As Boolean = fdblLastAltitude > 0 _
                                AndAlso ldblAltitude < ldblCruiseSearchAltitudeFt - 1000 _
                                AndAlso ldblAltitude < fdblLastAltitude - 50

                        If lbolDescentByAtc OrElse lbolDescentByAltitude Then
                            fstrCurrentFlightPhase = "DESCENT"
                        End If
                    End If

                Case "DESCENT"
                    Dim lbolArrivalByAtc As Boolean = lbolAtcAddressesUs _
                            AndAlso lstrAtc.Contains("cleared") _
                            AndAlso (lstrAtc.Contains("approach") OrElse lstrAtc.Contains("ils") OrElse lstrAtc.Contains("land"))

                    ' Fallback when no clearance arrives: below 10000 ft and under 3500 ft above
                    ' ground. Example: 4000 ft over terrain at 1000 ft is 3000 AGL and switches;
                    ' 8000 ft at 5000 AGL does not.
                    Dim lbolArrivalByAltitude As Boolean = ldblAltitude < 10000 _
                            AndAlso ldblAltitudeAGL < 3500

                    ' Both branches set ARRIVAL; the order only decides which reason is logged.
                    If lbolArrivalByAtc Then
                        fstrCurrentFlightPhase = "ARRIVAL"
                        WriteLog("[PHASE] ARRIVAL through ATC Clearance.")
                    ElseIf lbolArrivalByAltitude Then
                        fstrCurrentFlightPhase = "ARRIVAL"
                        WriteLog("[PHASE] ARRIVAL via automatic safety system " _
                                 & $"(Alt: {ldblAltitude:F0}, " & $"AGL: {ldblAltitudeAGL:F0}).")
                    End If

                Case "ARRIVAL"
                    ' A go-around is a flag, not a phase. ARRIVAL is kept and only gbolIsGoAround
                    ' is set, and only for an addressed message. The ground branch above clears
                    ' the flag after the next landing below 50 kt.
                    Dim lbolGoAroundByAtc As Boolean = lstrAtc.Contains("go around") OrElse lstrAtc.Contains("missed approach")
                    If lbolAtcAddressesUs Then
                        If lbolGoAroundByAtc AndAlso Not gbolIsGoAround Then
                            gbolIsGoAround = True
                            WriteLog("[GO-AROUND] Activated through ATC. Phase remains ARRIVAL.")
                        End If
                    End If
            End Select
        End If

        ' Logs on a phase change or a go-around flag change; the go-around marker is added to the
        ' displayed text only.
        If lstrOldPhase <> fstrCurrentFlightPhase OrElse lbolOldGoAround <> gbolIsGoAround Then
            Dim lstrDisplayPhase As String = fstrCurrentFlightPhase
            If gbolIsGoAround Then
                lstrDisplayPhase &= " (GO-AROUND ACTIVE)"
            End If

            WriteLog($"[PHASE] {lstrOldPhase} -> {lstrDisplayPhase} " _
                     & $"(Alt: {ldblAltitude:F0}, " & $"AGL: {ldblAltitudeAGL:F0})")
        End If

        ' Updated on every call, ground samples included, so the first airborne trend test
        ' compares against the last ground altitude.
        fdblLastAltitude = ldblAltitude
        ' Mirrors the phase into modFunction; none of the other GetEffectivePhase variants write
        ' gstrCurrentFlightPhase.
        gstrCurrentFlightPhase = fstrCurrentFlightPhase
        Return fstrCurrentFlightPhase
    End Function


    ''' <summary>
    ''' Same phase machine as GetEffectivePhase, with these differences. The phase is selected
    ''' without trimming or uppercasing. The altitude descent test does not require a previous
    ''' sample. gstrCurrentFlightPhase is not written. A go-around is also flagged when the aircraft
    ''' climbs more than 50 ft since the last call while above 2000 ft AGL.
    ''' </summary>
    Public Function GetEffectivePhase_V2(lbolIsOnGround As Boolean,
                                 ldblAltitudeAGL As Double,
                                 ldblAltitude As Double,
                                 ldblGroundSpeed As Double,
                                 lstrAtcText As String) As String

        ' ToLower is called on lstrAtcText directly, so the caller must pass a string, not
        ' Nothing.
        Dim lstrATC As String = lstrAtcText.ToLower().Trim()
        Dim lstrOldPhase As String = fstrCurrentFlightPhase

        ' 0. Safety-Init: if phase is empty, set reasonable start-phase
        If String.IsNullOrEmpty(fstrCurrentFlightPhase) Then
            fstrCurrentFlightPhase = If(lbolIsOnGround, "DEPARTURE", If(ldblAltitude > 10000, "CRUISE", "CLIMB"))
        End If

        ' Airborne-Lock
        If Not lbolIsOnGround AndAlso ldblAltitudeAGL > 500 Then
            modFunction.gbolHasBeenAirborne = True
        End If

        ' --- PHASE: ON GROUND ---
        If lbolIsOnGround Then
            If modFunction.gbolHasBeenAirborne AndAlso ldblGroundSpeed < 50 Then
                fstrCurrentFlightPhase = "ARRIVAL"
                modFunction.gbolIsGoAround = False
            ElseIf Not modFunction.gbolHasBeenAirborne Then
                fstrCurrentFlightPhase = "DEPARTURE"
            End If
        Else

            ' --- PHASE: IN FLIGHT (Intelligence Layer) ---
            Dim lstrMyCallsign As String = modFunction.gstrCallsign.ToLower()
            Dim lbolAtcAddressesUs As Boolean = Not String.IsNullOrEmpty(lstrMyCallsign) AndAlso lstrATC.Contains(lstrMyCallsign) AndAlso Not lstrATC.Contains("request")
            Dim ldblCruiseSearchAltitudeFt As Double = Math.Max(5000, gintCruiseAltitude - 1000)

            Select Case fstrCurrentFlightPhase
                Case "DEPARTURE", ""
                    ' First flight moment: if climb happens
                    If Not lbolIsOnGround AndAlso (ldblAltitude > 100 OrElse ldblAltitudeAGL > 50) Then
                        fstrCurrentFlightPhase = "CLIMB"
                    End If

                Case "CLIMB"
                    ' we are climbing, from cruise search altitude upwards cruise phase
                    If ldblAltitude >= ldblCruiseSearchAltitudeFt Then
                        fstrCurrentFlightPhase = "CRUISE"
                    End If

                Case "CRUISE"
                    ' only above 5000 ft
                    If ldblAltitude > 5000 Then
                        ' 1. Strong-switch: descent instruction from ATC
                        If lbolAtcAddressesUs AndAlso (lstrATC.Contains("descend") OrElse lstrATC.Contains("descending")) Then
                            fstrCurrentFlightPhase = "DESCENT"
                        ElseIf ldblAltitude < (ldblCruiseSearchAltitudeFt - 1000) AndAlso ldblAltitude < (fdblLastAltitude - 50) Then
                            ' survival-switch: when leaving cruise altitude we change to descent
                            fstrCurrentFlightPhase = "DESCENT"
                        End If
                    End If

                Case "DESCENT"
                    ' 1. Strong-switch: ATC sends us to arrival
                    If lbolAtcAddressesUs AndAlso lstrATC.Contains("cleared") AndAlso (lstrATC.Contains("approach") OrElse lstrATC.Contains("ils") OrElse lstrATC.Contains("land")) Then
                        fstrCurrentFlightPhase = "ARRIVAL"
                        modFunction.WriteLog("[PHASE] ARRIVAL through ATC Clearance.")
                        ' 2. safety-switch: low flying autodetect approaching
                    ElseIf ldblAltitude < 10000 AndAlso ldblAltitudeAGL < 3500 Then
                        fstrCurrentFlightPhase = "ARRIVAL"
                        modFunction.WriteLog($"[PHASE] ARRIVAL via automatic safety system (Alt: {ldblAltitude:F0}, AGL: {ldblAltitudeAGL:F0}).")
                    End If


                Case "ARRIVAL"
                    ' --- GO-AROUND ---
                    Dim lbolGoAroundByAtc As Boolean = lstrATC.Contains("go around") OrElse lstrATC.Contains("missed approach")

                    ' Example for the altitude trigger: last call at 2100 ft, now 2200 ft at 2300
                    ' ft AGL, sets the go-around flag even without any ATC message.
                    If (lbolAtcAddressesUs AndAlso lbolGoAroundByAtc) OrElse (ldblAltitude > fdblLastAltitude + 50 AndAlso ldblAltitudeAGL > 2000) Then
                        ' lets keep phase on ARRIVAL, but setting GO-AROUND active
                        If Not modFunction.gbolIsGoAround Then
                            modFunction.gbolIsGoAround = True
                            modFunction.WriteLog("[GO-AROUND] Activated! Phase remains on ARRIVA.")
                        End If
                    End If

            End Select
        End If

        ' ------------------------------------------------------------------------
        ' Logging & Return
        ' ------------------------------------------------------------------------
        Dim lstrDisplayPhase As String = fstrCurrentFlightPhase
        ' The go-around marker goes into the displayed text only; fstrCurrentFlightPhase itself
        ' stays ARRIVAL.
        If gbolIsGoAround Then lstrDisplayPhase &= " (GO-AROUND ACTIVE)"

        If lstrOldPhase <> fstrCurrentFlightPhase OrElse (gbolIsGoAround And Not lstrOldPhase.Contains("GO-AROUND")) Then
            modFunction.WriteLog($"[PHASE] {lstrOldPhase} -> {lstrDisplayPhase} (Alt: {ldblAltitude:F0}, AGL: {ldblAltitudeAGL:F0})")
        End If

        ' Stored after the decision, so the next call compares against this sample.
        fdblLastAltitude = ldblAltitude
        Return fstrCurrentFlightPhase
    End Function

    ''' <summary>
    ''' Variant in which a go-around ends ARRIVAL and returns the phase to CLIMB, so the flight
    ''' passes through CRUISE and DESCENT again. Landing below 50 kt does not touch gbolIsGoAround
    ''' here.
    ''' </summary>
    Public Function GetEffectivePhase_V1(lbolIsOnGround As Boolean,
                                 ldblAltitudeAGL As Double,
                                 ldblAltitude As Double,
                                 ldblGroundSpeed As Double,
                                 lstrAtcText As String) As String

        Dim lstrATC As String = lstrAtcText.ToLower().Trim()
        Dim lstrOldPhase As String = fstrCurrentFlightPhase

        ' 0. Safety-Init: Wenn Phase leer, setzen wir eine sinnvolle Startphase
        If String.IsNullOrEmpty(fstrCurrentFlightPhase) Then
            fstrCurrentFlightPhase = If(lbolIsOnGround, "DEPARTURE", If(ldblAltitude > 10000, "CRUISE", "CLIMB"))
        End If

        ' Airborne-Lock
        If Not lbolIsOnGround AndAlso ldblAltitudeAGL > 500 Then
            modFunction.gbolHasBeenAirborne = True
        End If

        ' --- PHASE: ON GROUND ---
        If lbolIsOnGround Then
            If modFunction.gbolHasBeenAirborne AndAlso ldblGroundSpeed < 50 Then
                fstrCurrentFlightPhase = "ARRIVAL"
            ElseIf Not modFunction.gbolHasBeenAirborne Then
                fstrCurrentFlightPhase = "DEPARTURE"
            End If
        Else

            ' --- PHASE: IN FLIGHT (Intelligence Layer) ---
            Dim lstrMyCallsign As String = modFunction.gstrCallsign.ToLower()
            Dim lbolAtcAddressesUs As Boolean = Not String.IsNullOrEmpty(lstrMyCallsign) AndAlso lstrATC.Contains(lstrMyCallsign) AndAlso Not lstrATC.Contains("request")
            Dim ldblCruiseSearchAltitudeFt As Double = Math.Max(5000, gintCruiseAltitude - 1000)

            Select Case fstrCurrentFlightPhase
                ' Any airborne sample moves DEPARTURE to CLIMB here, with no altitude threshold.
                Case "DEPARTURE", ""
                    ' Wenn wir aus irgendeinem Grund in der Luft erwischt werden und noch auf Departure stehen:
                    If Not lbolIsOnGround Then fstrCurrentFlightPhase = "CLIMB"

                Case "CLIMB"
                    ' Wir steigen - Cruise bei oder über der Cruise-Suchhöhe
                    If ldblAltitude >= ldblCruiseSearchAltitudeFt Then
                        fstrCurrentFlightPhase = "CRUISE"
                    End If

                Case "CRUISE"
                    ' Erst ab 5000ft Descent prüfen
                    If ldblAltitude > 5000 Then
                        ' 1. Starker Switch: ATC Anweisung
                        If lbolAtcAddressesUs AndAlso (lstrATC.Contains("descend") OrElse lstrATC.Contains("descending")) Then
                            fstrCurrentFlightPhase = "DESCENT"
                        ElseIf ldblAltitude < (ldblCruiseSearchAltitudeFt - 1000) AndAlso ldblAltitude < (fdblLastAltitude - 50) Then
                            ' 2. Survival-Switch: Wenn wir Höhe verlieren und unter die Cruise-Suchhöhe fallen
                            fstrCurrentFlightPhase = "DESCENT"
                        End If
                    End If

                Case "DESCENT"
                    ' 1. Starker Switch: ATC bestätigt Freigabe zur Landung
                    If lbolAtcAddressesUs AndAlso lstrATC.Contains("cleared") AndAlso (lstrATC.Contains("approach") OrElse lstrATC.Contains("ils") OrElse lstrATC.Contains("land")) Then
                        fstrCurrentFlightPhase = "ARRIVAL"
                        modFunction.WriteLog("[PHASE] ARRIVAL through ATC Clearance.")
                        ' 2. Safety-Switch: Tiefflug-Autodetection für Sim-Anflüge
                    ElseIf ldblAltitude < 10000 AndAlso ldblAltitudeAGL < 3500 Then
                        fstrCurrentFlightPhase = "ARRIVAL"
                        modFunction.WriteLog($"[PHASE] ARRIVAL via automatic safety system (Alt: {ldblAltitude:F0}, AGL: {ldblAltitudeAGL:F0}).")
                    End If

                Case "ARRIVAL"
                    ' --- GO-AROUND ---
                    ' Nur noch via ATC oder wenn wir deutlich (>2000 agl) vom Boden weg steigen
                    If Not lbolIsOnGround Then
                        Dim lbolGoAroundByAtc As Boolean = lstrATC.Contains("go around") OrElse lstrATC.Contains("missed approach")
                        ' Example: previous sample 1800 ft, now 1900 ft at 2100 ft AGL, resets
                        ' ARRIVAL to CLIMB.
                        If (lbolAtcAddressesUs AndAlso lbolGoAroundByAtc) OrElse (ldblAltitude > fdblLastAltitude + 50 AndAlso ldblAltitudeAGL > 2000) Then
                            ' Phase hier nur resetten, wenn wir wirklich wie wild steigen
                            fstrCurrentFlightPhase = "CLIMB"
                        End If
                    End If

            End Select
        End If

        ' --- Log (ändert keine globale Phase) ---
        If lstrOldPhase <> fstrCurrentFlightPhase Then
            modFunction.WriteLog($"[PHASE] {lstrOldPhase} -> {fstrCurrentFlightPhase} (Alt: {ldblAltitude:F0}, AGL: {ldblAltitudeAGL:F0})")
        End If

        fdblLastAltitude = ldblAltitude
        Return fstrCurrentFlightPhase
    End Function

    ''' <summary>
    ''' Uses a chain of independent If blocks instead of one Select Case, so several transitions can
    ''' happen in a single call; each block sees the phase left by the block before it.
    ''' </summary>
    Public Function GetEffectivePhase_V4(lbolIsOnGround As Boolean,
                                 ldblAltitudeAGL As Double,
                                 ldblAltitude As Double,
                                 ldblGroundSpeed As Double,
                                 lstrAtcText As String) As String

        Dim lstrATC As String = lstrAtcText.ToLower().Trim()
        Dim lstrOldPhase As String = fstrCurrentFlightPhase

        ' 0. Safety-Init: Wenn Phase leer, setzen wir eine sinnvolle Startphase
        If String.IsNullOrEmpty(fstrCurrentFlightPhase) Then
            fstrCurrentFlightPhase = If(lbolIsOnGround, "DEPARTURE", If(ldblAltitude > 10000, "CRUISE", "CLIMB"))
        End If

        ' Airborne-Lock
        If Not lbolIsOnGround AndAlso ldblAltitudeAGL > 500 Then
            modFunction.gbolHasBeenAirborne = True
        End If

        If lbolIsOnGround Then
            ' --- PHASE: ON GROUND ---
            If modFunction.gbolHasBeenAirborne AndAlso ldblGroundSpeed < 50 Then
                fstrCurrentFlightPhase = "ARRIVAL"
            ElseIf Not modFunction.gbolHasBeenAirborne Then
                fstrCurrentFlightPhase = "DEPARTURE"
            End If
        Else

            ' --- PHASE: IN FLIGHT (Intelligence Layer) ---
            Dim lstrMyCallsign As String = modFunction.gstrCallsign.ToLower()
            Dim lbolAtcAddressesUs As Boolean = Not String.IsNullOrEmpty(lstrMyCallsign) AndAlso lstrATC.Contains(lstrMyCallsign) AndAlso Not lstrATC.Contains("request")
            Dim ldblCruiseSearchAltitudeFt As Double = Math.Max(5000, gintCruiseAltitude - 1000)

            ' 1. Wenn wir irgendwie ohne Variable komplett in der Luft starten
            If fstrCurrentFlightPhase = "DEPARTURE" AndAlso Not lbolIsOnGround Then
                fstrCurrentFlightPhase = "CLIMB"
            End If

            ' 2. Steigen bis zur Cruise-Suchhöhe
            If fstrCurrentFlightPhase = "CLIMB" AndAlso ldblAltitude >= ldblCruiseSearchAltitudeFt Then
                ' Example of chaining: an airborne start in DEPARTURE at 35000 ft with cruise
                ' 35000 becomes CLIMB and then CRUISE within the same call.
                fstrCurrentFlightPhase = "CRUISE"
            End If

            ' The descent tests also run in CLIMB, so an addressed "descend" message above 5000 ft
            ' can skip CRUISE entirely.
            If fstrCurrentFlightPhase = "CRUISE" OrElse fstrCurrentFlightPhase = "CLIMB" Then
                ' 3. Erst ab 5000ft Descent prüfen
                If ldblAltitude > 5000 Then
                    ' a. Starker Switch: ATC Anweisung
                    If lbolAtcAddressesUs AndAlso (lstrATC.Contains("descend") OrElse lstrATC.Contains("descending")) Then
                        fstrCurrentFlightPhase = "DESCENT"
                    End If

                    ' b. Survival-Switch: Wenn wir Höhe verlieren und 1000ft unter die Cruise-Suchhöhe fallen, DESCENT setzen
                    If ldblAltitude < (ldblCruiseSearchAltitudeFt - 1000) AndAlso ldblAltitude < (fdblLastAltitude - 50) Then
                        fstrCurrentFlightPhase = "DESCENT"
                    End If
                End If
            End If

            If fstrCurrentFlightPhase = "DESCENT" OrElse fstrCurrentFlightPhase = "CRUISE" Then
                ' 4. ATC Anweisung "Landung"
                If lbolAtcAddressesUs AndAlso lstrATC.Contains("cleared") Then
                    If lstrATC.Contains("approach") OrElse lstrATC.Contains("ils") OrElse lstrATC.Contains("land") Then
                        fstrCurrentFlightPhase = "ARRIVAL"
                    End If
                End If

                ' 5. Keine ATC Anweisung, aber Flieger ist niedriger als 3500ft AGL.
                If ldblAltitudeAGL < 3500 Then
                    ' Being under 3500 ft AGL is enough on its own, without the 10000 ft limit
                    ' used by GetEffectivePhase. With a low cruise altitude, a CRUISE reached
                    ' under 3500 ft AGL therefore becomes ARRIVAL in the same call.
                    fstrCurrentFlightPhase = "ARRIVAL"
                End If

            End If

            ' Checked last, so a go-around that sets CLIMB here is only evaluated again by the
            ' blocks above on the next call.
            If fstrCurrentFlightPhase = "ARRIVAL" Then
                ' 6. Go-Around
                ' Nur noch via ATC oder wenn wir deutlich (>2000 agl) vom Boden weg steigen
                If Not lbolIsOnGround Then
                    Dim lbolGoAroundByAtc As Boolean = lstrATC.Contains("go around") OrElse lstrATC.Contains("missed approach")
                    If (lbolAtcAddressesUs AndAlso lbolGoAroundByAtc) OrElse (ldblAltitude > fdblLastAltitude + 50 AndAlso ldblAltitudeAGL > 2000) Then
                        fstrCurrentFlightPhase = "CLIMB"
                    End If
                End If
            End If
        End If

        ' --- Log (ändert keine globale Phase) ---
        If lstrOldPhase <> fstrCurrentFlightPhase Then
            modFunction.WriteLog($"[PHASE] {lstrOldPhase} -> {fstrCurrentFlightPhase} (Alt: {ldblAltitude:F0}, AGL: {ldblAltitudeAGL:F0})")
        End If

        fdblLastAltitude = ldblAltitude
        Return fstrCurrentFlightPhase
    End Function

    ''' <summary>
    ''' Four-argument form without height above ground. The airborne latch uses 500 ft altitude, and
    ''' ground contact alone decides ARRIVAL or DEPARTURE whatever the speed. fdblLastAltitude is
    ''' neither read nor updated.
    ''' </summary>
    Public Function GetEffectivePhase_V3(lbolIsOnGround As Boolean,
                                 ldblAltitude As Double,
                                 ldblGroundSpeed As Double,
                                 lstrAtcText As String) As String

        Dim lstrATC As String = lstrAtcText.ToLower().Trim()
        Dim lstrOldPhase As String = fstrCurrentFlightPhase

        ' Airborne-Lock: Nur einmal prüfen und dann halten
        If Not lbolIsOnGround AndAlso ldblAltitude > 500 AndAlso Not modFunction.gbolHasBeenAirborne Then
            modFunction.gbolHasBeenAirborne = True
        End If

        ' --- PHASE 1: STURER TRIGGER (Am Boden) ---
        If lbolIsOnGround Then
            fstrCurrentFlightPhase = If(modFunction.gbolHasBeenAirborne, "ARRIVAL", "DEPARTURE")
        Else
            ' --- PHASE 0: DATEN-PRÜFUNG (Sind wir mit ATC in der Luft?) ---
            ' Wir prüfen, ob ATC wirklich Daten liefert, bevor wir Phasen-Logik fahren
            Dim lbolHasAtc As Boolean = (Not lstrATC.Contains("request")) AndAlso (Not lstrATC.StartsWith("[")) AndAlso (lstrATC <> "")

            ' --- PHASE 2: HÖHEN-ABHÄNGIGE VORGABEN ---
            Dim ldblTopOfDescent As Double = modFunction.gintCruiseAltitude - 1000

            ' Altitude bands come first. Below 10000 ft the phase is forced to CLIMB on every
            ' call, even from DESCENT or ARRIVAL, unless the ATC test further down sets ARRIVAL
            ' again in the same call. Between 10000 ft and the level 1000 ft below cruise, CRUISE,
            ' DESCENT and ARRIVAL are kept. At or above that level, CRUISE applies unless the
            ' phase is already DESCENT or ARRIVAL.
            If ldblAltitude < 10000 Then
                ' Unter 10000ft: Steigflug
                fstrCurrentFlightPhase = "CLIMB"
            ElseIf ldblAltitude < ldblTopOfDescent Then
                ' Zwischen 10000ft und Reiseflughöhe: CLIMB, sofern nicht schon Cruise, Descent oder Arrival
                If fstrCurrentFlightPhase <> "CRUISE" AndAlso fstrCurrentFlightPhase <> "DESCENT" AndAlso fstrCurrentFlightPhase <> "ARRIVAL" Then
                    fstrCurrentFlightPhase = "CLIMB"
                End If
                ' Reiseflug (ab 1000ft unter der Reiseflughöhe)
            ElseIf ldblAltitude >= ldblTopOfDescent AndAlso fstrCurrentFlightPhase <> "DESCENT" AndAlso fstrCurrentFlightPhase <> "ARRIVAL" Then
                fstrCurrentFlightPhase = "CRUISE"
            End If

            ' --- PHASE 3: ATC-GESTEUERTER ABSTIEG ---
            If lbolHasAtc AndAlso (lstrATC.Contains("descend") OrElse lstrATC.Contains("descending")) Then
                ' ATC counts only if the text is non-empty, lacks "request" and does not start
                ' with "["; no callsign test is made. A descend instruction switches only at or
                ' above 10000 ft, and never out of ARRIVAL.
                If (ldblAltitude >= 10000) AndAlso (fstrCurrentFlightPhase <> "ARRIVAL") Then
                    fstrCurrentFlightPhase = "DESCENT"
                End If
            End If

            ' --- PHASE 4: LANDUNG ---
            If lbolHasAtc AndAlso (lstrATC.Contains("cleared")) Then
                If lstrATC.Contains("approach") OrElse lstrATC.Contains("land") OrElse lstrATC.Contains("ils") Then
                    ' NUR als Landung werten, wenn wir unter 12.000ft sind
                    If ldblAltitude < 12000 Then
                        ' Approach, landing or ILS clearances give ARRIVAL only below 12000 ft.
                        fstrCurrentFlightPhase = "ARRIVAL"
                    End If
                End If
            End If
        End If

        If lstrOldPhase <> fstrCurrentFlightPhase Then
            ' The log line carries the whole lowercased ATC text that came with the change.
            modFunction.WriteLog($"[PHASE] {lstrOldPhase} -> {fstrCurrentFlightPhase} (Alt: {ldblAltitude}ft, ATC: {lstrATC})")
        End If

        Return fstrCurrentFlightPhase

    End Function

    ''' <summary>
    ''' Four-argument form in which ATC wording drives DESCENT and ARRIVAL, and altitude only
    ''' separates CLIMB from CRUISE. Once ARRIVAL is set in the air, only ground contact changes it.
    ''' </summary>
    Public Function GetEffectivePhase_V2(lbolIsOnGround As Boolean,
                                 ldblAltitude As Double,
                                 ldblGroundSpeed As Double,
                                 lstrAtcText As String) As String

        Dim lstrATC As String = lstrAtcText.ToLower().Trim()
        Dim lstrOldPhase As String = fstrCurrentFlightPhase

        ' --- PHASE 0: AIRBORNE-FLAG SETZEN ---
        If Not lbolIsOnGround AndAlso ldblAltitude > 500 AndAlso Not modFunction.gbolHasBeenAirborne Then
            modFunction.gbolHasBeenAirborne = True
            ' The latch test checks the flag itself, so this log line appears once per flight.
            modFunction.WriteLog("[STATUS] Airborne detected! Mode locked.")
        End If

        If lbolIsOnGround Then
            ' --- PHASE 1: STURER TRIGGER (Am Boden) ---
            If modFunction.gbolHasBeenAirborne Then
                fstrCurrentFlightPhase = "ARRIVAL"
            Else
                fstrCurrentFlightPhase = "DEPARTURE"
            End If
        Else
            ' --- PHASE 2 & FOLGE: ATC-GESTEUERTER ABSTIEG ---
            ' Wir prüfen, ob ATC wirklich Daten liefert, bevor wir Phasen-Logik fahren
            Dim lbolHasAtc As Boolean = (Not lstrATC.Contains("request")) AndAlso (Not lstrATC.StartsWith("[")) AndAlso (lstrATC <> "")

            ' 1. Prüfung auf "Descend"-Befehl (ab 5000ft)
            If lbolHasAtc AndAlso lstrATC.Contains("descend") Then
                ' Because the latch is set above 500 ft, any descend text with the flag set
                ' switches to DESCENT, even below 5000 ft; ARRIVAL is never left this way.
                If ldblAltitude > 5000 OrElse modFunction.gbolHasBeenAirborne Then
                    If fstrCurrentFlightPhase <> "ARRIVAL" Then
                        fstrCurrentFlightPhase = "DESCENT"
                    End If
                End If
            End If

            ' 2. Prüfung auf "Cleared"-Befehle (Landing)
            If lbolHasAtc AndAlso lstrATC.Contains("cleared") Then
                If lstrATC.Contains("approach") OrElse lstrATC.Contains("land") OrElse lstrATC.Contains("ils") Then
                    ' A clearance switches to ARRIVAL below 15000 ft, or at any altitude once the
                    ' phase is already DESCENT.
                    If ldblAltitude < 15000 OrElse fstrCurrentFlightPhase = "DESCENT" Then
                        fstrCurrentFlightPhase = "ARRIVAL"
                    End If
                End If
            End If

            ' Einmal ARRIVAL, bleibt es so!
            If fstrCurrentFlightPhase <> "ARRIVAL" Then
                Dim ldblTopOfDescent As Double = modFunction.gintCruiseAltitude - 1000
                ' Top of descent here is cruise minus 1000, with no 5000 ft floor. Example: cruise
                ' 35000 gives 34000, so 34500 ft turns CLIMB into CRUISE and logs it.
                If ldblAltitude >= ldblTopOfDescent Then
                    If fstrCurrentFlightPhase <> "CRUISE" AndAlso fstrCurrentFlightPhase <> "DESCENT" Then
                        fstrCurrentFlightPhase = "CRUISE"
                        modFunction.WriteLog($"[PHASE] Cruise reached: {modFunction.gintCruiseAltitude}ft")
                    End If
                Else
                    ' Below that level, anything but DESCENT becomes CLIMB. With cruise 35000, a
                    ' CRUISE that sinks to 33900 ft returns to CLIMB.
                    If fstrCurrentFlightPhase <> "DESCENT" Then
                        fstrCurrentFlightPhase = "CLIMB"
                    End If
                End If
            End If
        End If

        If lstrOldPhase <> fstrCurrentFlightPhase Then
            modFunction.WriteLog($"[PHASE] Change: {lstrOldPhase} -> {fstrCurrentFlightPhase} (Alt: {ldblAltitude})")
        End If

        Return fstrCurrentFlightPhase

    End Function

    ''' <summary>
    ''' Keeps the airborne flag on myWebServer.Aircraft instead of modFunction, set only above 500
    ''' ft and faster than 60 kt. ATC keywords are tested without any callsign check.
    ''' </summary>
    Public Function GetEffectivePhase_V1(lbolIsOnGround As Boolean,
                                 ldblAltitude As Double,
                                 ldblGroundSpeed As Double,
                                 lstrAtcText As String) As String

        Dim lstrATC As String = lstrAtcText.ToLower()
        Dim lstrOldPhase As String = fstrCurrentFlightPhase

        ' --- PHASE 0: AIRBORNE-FLAG SETZEN ---
        If Not lbolIsOnGround AndAlso ldblAltitude > 500 AndAlso ldblGroundSpeed > 60 Then
            myWebServer.Aircraft.HasBeenAirborne = True
        End If

        ' Ground logic applies only below 40 kt; on the ground at 40 kt or more, the airborne
        ' branch below runs instead. On the ground, ARRIVAL is never changed.
        If lbolIsOnGround AndAlso ldblGroundSpeed < 40 Then

            ' WICHTIG: Wenn wir schon auf ARRIVAL sind, dürfen wir die Phase am Boden NIE wieder auf DEPARTURE drehen!
            If fstrCurrentFlightPhase <> "ARRIVAL" Then
                If myWebServer.Aircraft.HasBeenAirborne Then
                    fstrCurrentFlightPhase = "ARRIVAL"
                Else
                    fstrCurrentFlightPhase = "DEPARTURE"
                End If
                If lstrOldPhase <> fstrCurrentFlightPhase Then modFunction.WriteLog($"[PHASE] Ground-Switch: {lstrOldPhase} -> {fstrCurrentFlightPhase} (Airborne-Flag: {myWebServer.Aircraft.HasBeenAirborne})")
            End If
            Return fstrCurrentFlightPhase
        Else

            ' --- PHASE 1: DEPARTURE SWITCH ---
            ' Wenn wir bereits in der Luft waren, darf DEPARTURE NIE WIEDER aktiv werden!
            If myWebServer.Aircraft.HasBeenAirborne Then
                ' After having been airborne, DEPARTURE, PREFLIGHT or an empty phase becomes
                ' CLIMB.
                If fstrCurrentFlightPhase = "DEPARTURE" OrElse fstrCurrentFlightPhase = "PREFLIGHT" OrElse fstrCurrentFlightPhase = "" Then
                    fstrCurrentFlightPhase = "CLIMB"
                End If
            End If

            ' --- PHASE 2: ATC-EINSTIEG ---
            ' Abläufe in der Luft
            If Not lstrATC.Contains("request") AndAlso (lstrATC.Contains("cleared")) Then
                ' The tests run in order and later ones overwrite earlier ones. For "cleared ils
                ' approach, descend 3000", the first test sets ARRIVAL and the descend test then
                ' sets DESCENT.
                If lstrATC.Contains("approach") OrElse lstrATC.Contains("land") OrElse lstrATC.Contains("ils") OrElse lstrATC.Contains("visual") Then
                    fstrCurrentFlightPhase = "ARRIVAL"
                End If
            End If

            If Not lstrATC.Contains("request") Then
                If lstrATC.Contains("descend") Then
                    fstrCurrentFlightPhase = "DESCENT"
                End If
                ' A climb instruction cannot undo DESCENT or ARRIVAL.
                If lstrATC.Contains("climb") AndAlso fstrCurrentFlightPhase <> "DESCENT" AndAlso fstrCurrentFlightPhase <> "ARRIVAL" Then
                    fstrCurrentFlightPhase = "CLIMB"
                End If
            End If

            ' Log
            If lstrOldPhase <> fstrCurrentFlightPhase Then
                modFunction.WriteLog($"[PHASE] In-Air Change: {lstrOldPhase} -> {fstrCurrentFlightPhase} (ALT: {ldblAltitude}ft, GS: {ldblGroundSpeed}kt)")
            End If

            Return fstrCurrentFlightPhase
        End If

    End Function

    ''' <summary>
    ''' Keyword-driven form with no callsign check and early returns in the priority order ARRIVAL,
    ''' DESCENT, CLIMB. Without a keyword, altitude decides. After a peak above 2000 ft, a loss of
    ''' more than 1000 ft gives DESCENT (peak 12000, now 10900). At 10000 ft or more, CRUISE applies
    ''' unless the phase is already DESCENT. DEPARTURE, or CLIMB below 10000 ft, gives CLIMB.
    ''' </summary>
    Public Function GetEffectivePhase_alt(lbolIsOnGround As Boolean,
                                      ldblAltitude As Double,
                                      ldblGroundSpeed As Double,
                                      lstrAtcText As String) As String

        Dim lstrATC As String = lstrAtcText.ToLower()

        ' --- PHASE 0: AIRBORNE-FLAG UPDATEN ---
        If Not lbolIsOnGround Then
            ' Wenn wir in der Luft sind, merken wir uns das Maximum
            If ldblAltitude > MaxAltitudeReached Then MaxAltitudeReached = ldblAltitude
            ' Wenn wir deutlich abheben (AGL ist hier schwer, also Altitude > 1000 und Speed > 80)
            If ldblAltitude > 1000 AndAlso ldblGroundSpeed > 80 Then
                ' The flag lives on myWebServer.Aircraft and is set above 1000 ft and faster than
                ' 80 kt.
                myWebServer.Aircraft.HasBeenAirborne = True
            End If
        End If

        ' --- PHASE 1: BODEN-LOGIK ---
        If lbolIsOnGround Then
            If myWebServer.Aircraft.HasBeenAirborne Then
                fstrCurrentFlightPhase = "ARRIVAL"
            Else
                ' Nur DEPARTURE setzen, wenn wir wirklich frisch am Gate sind
                fbolArrivalMapLoaded = False ' Reset
                ' Before the first flight, every ground sample clears the arrival-map flag and the
                ' recorded peak.
                MaxAltitudeReached = 0       ' Höhe vergessen
                fstrCurrentFlightPhase = "DEPARTURE"
            End If
            Return fstrCurrentFlightPhase
        End If

        ' --- PHASE 2: ATC-ANWEISUNGEN ---
        If lstrATC.Contains("cleared to land") OrElse lstrATC.Contains("ils") OrElse lstrATC.Contains("approach") Then
            ' "ils" or "approach" anywhere in the text is enough, even without a clearance.
            fstrCurrentFlightPhase = "ARRIVAL"
            Return fstrCurrentFlightPhase
        End If

        If lstrATC.Contains("descend") OrElse lstrATC.Contains("descent") Then
            fstrCurrentFlightPhase = "DESCENT"
            Return fstrCurrentFlightPhase
        End If

        If lstrATC.Contains("climb") Then
            fstrCurrentFlightPhase = "CLIMB"
            Return fstrCurrentFlightPhase
        End If

        ' --- PHASE 3: HÖHEN-KONTEXT (Der Reality-Check) ---
        If MaxAltitudeReached > 2000 AndAlso ldblAltitude < (MaxAltitudeReached - 1000) Then
            ' Wenn wir Höhe verloren haben und hoch geflogen sind -> DESCENT
            fstrCurrentFlightPhase = "DESCENT"
        ElseIf ldblAltitude >= 10000 AndAlso fstrCurrentFlightPhase <> "DESCENT" Then
            ' Oberhalb 10k und keine Abstiegs-Infos -> CRUISE (Reiseflughöhe)
            fstrCurrentFlightPhase = "CRUISE"
        ElseIf fstrCurrentFlightPhase = "DEPARTURE" OrElse (ldblAltitude < 10000 AndAlso fstrCurrentFlightPhase = "CLIMB") Then
            ' Nur hier darf CLIMB gesetzt werden
            fstrCurrentFlightPhase = "CLIMB"
        End If
        ' HINWEIS: Wenn wir 15.000ft haben, aber die Phase war DESCENT,
        ' wechselt sie NIE zu CLIMB.

        Return fstrCurrentFlightPhase
    End Function

    ''' <summary>
    ''' Classifies without storing the result in fstrCurrentFlightPhase; only MaxAltitudeReached and
    ''' the airborne flag on myWebServer.Aircraft carry state between calls. In the air with no
    ''' keyword, below 10000 ft and no descent, the final fallback reports CRUISE.
    ''' </summary>
    Public Function GetEffectivePhase_old(isOnGround As Boolean,
                                  altitude As Double,
                                  groundSpeed As Double,
                                  atcText As String) As String

        Dim atcLower As String = atcText.ToLower()

        ' --- SCHRITT 1: Automatischer Airborne-Check ---
        If Not isOnGround Then
            ' Maximale Höhe ermitteln
            If altitude > MaxAltitudeReached Then MaxAltitudeReached = altitude
            ' Flag setzen, sobald wir echtes Fliegen erkennen
            If altitude > 1000 AndAlso groundSpeed > 100 Then
                ' Needs more than 1000 ft and more than 100 kt.
                myWebServer.Aircraft.HasBeenAirborne = True
            End If
        End If

        ' --- SCHRITT 2: Am Boden ---
        ' Wir nutzen hier den Flag. Wenn Airborne: -> ARRIVAL
        If isOnGround Then
            If myWebServer.Aircraft.HasBeenAirborne Then
                Return "ARRIVAL"
            Else
                ' Nur hier setzen wir auf DEPARTURE und resetten die Historie
                MaxAltitudeReached = 0
                Return "DEPARTURE"
            End If
        End If

        ' --- SCHRITT 3: NUR FLIEGEN ---

        ' A) ATC Status (Action)
        If atcLower.Contains("cleared to land") OrElse atcLower.Contains("ils") OrElse atcLower.Contains("approach") Then
            Return "ARRIVAL"
        End If

        If atcLower.Contains("descend") OrElse atcLower.Contains("descent") Then
            Return "DESCENT"
        End If

        ' B) Höhen-Trend
        If altitude >= 10000 Then
            ' Tested before the peak check, so the altitude-based DESCENT can only apply below
            ' 10000 ft. Example: peak 15000 and now 9000 returns DESCENT; now 10500 returns
            ' CRUISE.
            Return "CRUISE" ' Über 10k ist es immer Reiseflug
        End If

        If MaxAltitudeReached > 10000 AndAlso altitude < (MaxAltitudeReached - 500) Then
            Return "DESCENT" ' Wir verlieren Höhe
        End If

        ' C) Steigen nach ATC-Anweisung
        If atcLower.Contains("climb") Then
            ' A climb instruction is only consulted below 10000 ft, when no descent was detected.
            Return "CLIMB"
        End If

        ' D) FAIL-SAFE: Wenn wir in der Luft sind und keiner was sagt
        Return "CRUISE"

    End Function

    ''' <summary>
    ''' Feeds each ATC message to GetDetectedGate with the remembered gate as fallback, stores
    ''' genuinely new gates in PersistedGate, and returns the gate to display for the given phase.
    ''' </summary>
    Public Function ProcessGateDetection(lstrAtcText As String, ByVal lstrCurrentPhase As String, lbolIsOnGround As Boolean, lstrICAO As String) As String
        Dim lstrDetectedGate As String = GetDetectedGate(lstrAtcText, PersistedGate, lstrICAO, gstrCallsign)

        ' GetDetectedGate returns PersistedGate when nothing new is found, so the inequality test
        ' below prevents rewrites and repeated log lines.
        If Not String.IsNullOrEmpty(lstrDetectedGate) AndAlso lstrDetectedGate <> "---" Then
            ' A gate equal to CurrentOriginGate, ignoring case, is never stored, so hearing the
            ' departure gate again does not replace the arrival gate.
            If Not String.Equals(lstrDetectedGate, CurrentOriginGate, StringComparison.OrdinalIgnoreCase) AndAlso PersistedGate <> lstrDetectedGate Then
                PersistedGate = lstrDetectedGate
                WriteLog($"[GATE-MEMORY] {lstrDetectedGate} successfully saved (Phase: {lstrCurrentPhase})")
            End If
        End If


        Dim lstrGate As String

        ' The gate is shown only in DEPARTURE, DESCENT, ARRIVAL and TAXILANDING. In CLIMB and
        ' CRUISE the result is "---", while PersistedGate keeps its value for later phases.
        If lstrCurrentPhase = "DEPARTURE" OrElse lstrCurrentPhase = "DESCENT" OrElse lstrCurrentPhase = "ARRIVAL" OrElse lstrCurrentPhase = "TAXILANDING" Then
            lstrGate = If(String.IsNullOrEmpty(PersistedGate), "---", PersistedGate)
        Else
            lstrGate = "---"
        End If
        Return lstrGate
    End Function

    ''' <summary>
    ''' Outside DESCENT, ARRIVAL, DEPARTURE and APPROACH, the message is ignored and the remembered
    ''' gate is returned. Detection here runs with no airport code and no callsign, so the raw token
    ''' is used and every message is evaluated.
    ''' </summary>
    Public Function ProcessGateDetection_old(atcText As String, currentPhase As String) As String

        If currentPhase <> "DESCENT" AndAlso currentPhase <> "ARRIVAL" AndAlso currentPhase <> "DEPARTURE" AndAlso currentPhase <> "APPROACH" Then
            Return PersistedGate
        End If

        ' Gate per GateDetector auslesen
        Dim lstrDetectedGate As String = GetDetectedGate(atcText, "", "", "")

        If lstrDetectedGate IsNot Nothing Then
            ' A detection equal to the departure gate leaves the memory unchanged.
            If CurrentOriginGate IsNot Nothing AndAlso lstrDetectedGate.Equals(CurrentOriginGate, StringComparison.OrdinalIgnoreCase) Then
                Return PersistedGate
            End If
            If lstrDetectedGate <> PersistedGate Then
                WriteLog("[GATE] Detected: " & lstrDetectedGate & " in phase: " & currentPhase)
                PersistedGate = lstrDetectedGate
            End If
        End If

        Return PersistedGate
    End Function

    ''' <summary>
    ''' Reads every Point feature of a GeoJSON file into GateData. A missing file gives an empty
    ''' list. Because the list is returned after the Catch, an exception part way through returns
    ''' the gates collected up to that point.
    ''' </summary>
    Public Function LoadGatesFromGeoJson(filePath As String) As List(Of GateData)
        Dim gates As New List(Of GateData)

        ' Wir erzwingen die englische Notation: Punkt statt Komma
        Dim culture As CultureInfo = CultureInfo.InvariantCulture

        Try
            If Not File.Exists(filePath) Then
                WriteLog("GeoJSON not found: " & filePath)
                Return gates
            End If

            ' Wir parsen das JSON-Dokument als Ganzes
            Dim json As JObject = JObject.Parse(File.ReadAllText(filePath))
            Dim features As JToken = json("features")

            If features IsNot Nothing Then

                For Each feature In features
                    ' Null-conditional access skips features without geometry or type, and only
                    ' Point geometries are taken.
                    Dim geometryType As String = feature("geometry")?("type")?.ToString()

                    If geometryType = "Point" Then
                        Dim props = feature("properties")

                        If props IsNot Nothing Then
                            ' Wir priorisieren die 'ref', dann 'name', dann 'label'
                            Dim lstrName As String = props("ref")?.ToString()
                            ' The name falls back from ref to name to label; a feature with none
                            ' of these is skipped below.
                            If String.IsNullOrEmpty(lstrName) Then lstrName = props("name")?.ToString()
                            If String.IsNullOrEmpty(lstrName) Then lstrName = props("label")?.ToString()


                            Dim coords = feature("geometry")("coordinates")
                            If coords IsNot Nothing AndAlso Not String.IsNullOrEmpty(lstrName) Then
                                ' GeoJSON points are [longitude, latitude]. ToString on a numeric
                                ' token can follow the current culture, so commas are replaced and
                                ' the text is parsed with the invariant culture; "8,55" and "8.55"
                                ' both become 8.55.
                                Dim lstrLongitude As String = coords(0).ToString().Replace(",", ".")
                                Dim lstrLatitude As String = coords(1).ToString().Replace(",", ".")
                                Dim gate As New GateData() With {
                                        .Name = lstrName,
                                        .Longitude = Double.Parse(lstrLongitude, culture),
                                        .Latitude = Double.Parse(lstrLatitude, culture)
                                    }
                                gates.Add(gate)
                            End If
                        End If
                    End If
                Next
            End If

            WriteLog($"[GATES] {gates.Count} features loaded from {Path.GetFileName(filePath)}")
        Catch ex As Exception
            WriteLog("Error loading Gates: " & ex.Message)
        End Try

        Return gates
    End Function

    ''' <summary>
    ''' Selects features whose properties "type" is gate, parking or stand, whatever their geometry,
    ''' and writes progress to the console instead of the log.
    ''' </summary>
    Public Function LoadGatesFromGeoJson_V1(filePath As String) As List(Of GateData)

        Dim gates As New List(Of GateData)

        Try
            If Not File.Exists(filePath) Then
                Console.WriteLine("?? GeoJSON nicht gefunden: " & filePath)
                Return gates
            End If

            Dim json = JObject.Parse(File.ReadAllText(filePath))
            Dim features = json("features")
            If features IsNot Nothing Then

                For Each feature In features

                    Dim props = feature("properties")
                    Dim lstrGateType As String = props("type")?.ToString().ToLower()
                    If lstrGateType = "gate" OrElse lstrGateType = "parking" OrElse lstrGateType = "stand" Then
                        Dim coords = feature("geometry")("coordinates")

                        ' Val reads the leading numeric part of a string and returns 0 when there
                        ' is none, so a malformed coordinate becomes 0 instead of throwing.
                        Dim gate As New GateData() With {
                            .Name = props("name")?.ToString(),
                            .Longitude = Val(coords(0).ToString().Replace(",", ".")),
                            .Latitude = Val(coords(1).ToString().Replace(",", "."))
                        }

                        gates.Add(gate)
                    End If
                Next
            End If

            Console.WriteLine($"{gates.Count} Gates successfully loaded from GeoJSON.")

        Catch ex As Exception
            Console.WriteLine("Error loading Gates: " & ex.Message)
        End Try

        Return gates
    End Function

    ''' <summary>
    ''' The current airport starts at the origin; this method does not switch it to the destination.
    ''' </summary>
    Public Sub SetFlightPlan(origin As String, destination As String)
        DepartureICAO = origin
        ArrivalICAO = destination
        CurrentAirportICAO = origin
    End Sub

    ''' <summary>
    ''' Text-based lookup: instead of parsing the GeoJSON, it scans the raw file for every "ref" or
    ''' "name" string value, so names of any feature type can match.
    ''' </summary>
    Private Function MatchGateWithGeoJson_old(foundGate As String, icao As String) As String
        Dim geoJsonPath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "webroot", $"{icao}.geojson")
        ' Without a file for the airport, the input is returned unchanged.
        If Not System.IO.File.Exists(geoJsonPath) Then Return foundGate

        Try
            Dim jsonContent As String = System.IO.File.ReadAllText(geoJsonPath)
            ' GeoJSON durchsuchen nach "name": oder "ref":
            Dim pattern As String = """(?:ref|name)""\s*:\s*""(?<value>[^""]+)"""
            Dim matches = Regex.Matches(jsonContent, pattern, RegexOptions.IgnoreCase)

            Dim lstrPartialMatch As String = ""

            For Each m As Match In matches
                ' Both sides are uppercased and trimmed, so any name returned is in uppercase.
                Dim geojsonName As String = m.Groups("value").Value.ToUpper().Trim()
                Dim searchName As String = foundGate.ToUpper().Trim()

                ' 1. Exakter Match
                If geojsonName = searchName Then Return geojsonName

                ' 2. Teil-Match (z.B. "24" findet "A 24")
                ' Wir merken uns den ersten Teil-Match als Kandidaten
                If geojsonName.EndsWith(searchName) AndAlso String.IsNullOrEmpty(lstrPartialMatch) Then
                    ' Only the first suffix match is remembered, and an exact match anywhere in
                    ' the file still wins because it returns from inside the loop. Example: "24"
                    ' finds "A 24" through EndsWith.
                    lstrPartialMatch = geojsonName
                End If
            Next

            ' Wenn kein exakter Treffer, aber ein logischer Teil-Treffer (z.B. 24 -> A 24)
            If Not String.IsNullOrEmpty(lstrPartialMatch) Then Return lstrPartialMatch

        Catch ex As Exception
            WriteLog("Error in MatchGateWithGeoJson: " & ex.Message)
        End Try
        ' Also returned after an exception or when nothing matched.
        Return foundGate
    End Function

    ''' <summary>
    ''' Maps a detected gate token to the ref of a feature in webroot/&lt;ICAO&gt;.geojson in two
    ''' passes. The first looks for an exact or near-exact ref across all features. The second
    ''' matches by number among gate, parking_position and stand features. The input comes back
    ''' unchanged when the file is missing, has no features or nothing matches, or when an exception
    ''' occurs.
    ''' </summary>
    Public Function MatchGateWithGeoJson(lstrSearchGate As String, lstrIcao As String) As String
        Try
            ' The airport code is uppercased to build the file name.
            Dim geoJsonPath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "webroot", lstrIcao.ToUpperInvariant() & ".geojson")
            If Not System.IO.File.Exists(geoJsonPath) Then Return lstrSearchGate

            ' 1. LESEN UND PARSEN
            Dim lstrJson As String = System.IO.File.ReadAllText(geoJsonPath)
            ' Deserialised into FeatureCollection, whose features carry a properties dictionary
            ' that is tested with ContainsKey.
            Dim geoData = Newtonsoft.Json.JsonConvert.DeserializeObject(Of FeatureCollection)(lstrJson)

            If geoData?.features Is Nothing Then Return lstrSearchGate

            ' 2. REINE ZAHL EXTRAHIEREN (wandelt "07" in "7" um)
            Dim lstrNumberMatch As Match = Regex.Match(lstrSearchGate, "\d+")
            ' The integer round trip drops leading zeros, so "07" and "B07" both give "7". A token
            ' without digits gives "" and skips the number pass. A digit run too long for Integer
            ' throws and ends in the Catch.
            Dim lstrNumberOnly As String = If(lstrNumberMatch.Success, Integer.Parse(lstrNumberMatch.Value).ToString(), "")

            Dim lstrSearchSpecific As String = lstrSearchGate.ToUpper().Trim()

            ' --- PHASE A: EXAKTER MATCH ---
            For Each feature In geoData.features
                ' A feature without ref compares as an empty string.
                Dim lstrGeoRef As String = If(feature.properties.ContainsKey("ref"), feature.properties("ref").ToString().ToUpper().Trim(), "")

                ' Accepts an equal ref, or a ref exactly one character longer that ends with the
                ' token: "5" matches "A5" or "05" but not "AB5". The first such feature in file
                ' order wins, and its ref is returned with its original case and spacing.
                If lstrGeoRef = lstrSearchSpecific OrElse (lstrGeoRef.EndsWith(lstrSearchSpecific) AndAlso lstrGeoRef.Length = lstrSearchSpecific.Length + 1) Then
                    Return feature.properties("ref").ToString()
                End If
            Next

            ' --- PHASE B: NUMMERISCHER MATCH ---
            ' Sucht gezielt nach der Zahl (sowohl "7" als auch "07" aus dem GeoJSON)
            If Not String.IsNullOrEmpty(lstrNumberOnly) Then

                Dim lstrGatePrefix As String = ""
                ' The leading letters of the token become a preferred prefix: "B12" gives "B",
                ' while "12" gives none.
                Dim lstrLetterMatch As Match = Regex.Match(lstrSearchSpecific, "^[A-Z]+")
                If lstrLetterMatch.Success Then lstrGatePrefix = lstrLetterMatch.Value

                ' nur gate/parking_position/stand berücksichtigen
                Dim lstrNumericTargets = geoData.features.Where(Function(f)
                                                                    ' Only features whose aeroway property is gate,
                                                                    ' parking_position or stand are candidates.
                                                                    Dim gateType = If(f.properties.ContainsKey("aeroway"), f.properties("aeroway").ToString(), "")
                                                                    Return gateType = "gate" OrElse gateType = "parking_position" OrElse gateType = "stand"
                                                                End Function).OrderByDescending(Function(f)
                                                                                                    ' SCHRITT 1: Gates mit passendem Buchstaben-Präfix zuerst
                                                                                                    Dim lstrGateName = If(f.properties.ContainsKey("ref"),
                                                                                                                          f.properties("ref").ToString().ToUpper(), "")

                                                                                                    ' Refs that start with the prefix sort first. Within
                                                                                                    ' equal rank, ThenBy puts non-gate features before
                                                                                                    ' gates; aeroway is guaranteed present by the
                                                                                                    ' filter. LINQ ordering is stable, so remaining ties
                                                                                                    ' keep file order.
                                                                                                    If lstrGatePrefix <> "" AndAlso lstrGateName.StartsWith(lstrGatePrefix) Then
                                                                                                        Return 1
                                                                                                    End If

                                                                                                    Return 0
                                                                                                End Function).ThenBy(Function(f)
                                                                                                                         ' SCHRITT 2: Bei Gleichstand kommen Nicht-Gates (Stands/Positionen) vor Gates
                                                                                                                         Return If(f.properties("aeroway").ToString() = "gate", 1, 0)
                                                                                                                     End Function)

                ' Suchen und Ausgeben (erster Match in der Prioritätsreihenfolge gewinnt)
                Dim matchFeature = lstrNumericTargets.FirstOrDefault(Function(f)
                                                                         ' Compares only the first digit run of each ref,
                                                                         ' after the same zero stripping. Example: token
                                                                         ' "B07" with candidates A7 (gate), B7 (gate) and B7
                                                                         ' (stand) orders them as B7 stand, B7 gate, A7, so
                                                                         ' the stand is returned.
                                                                         Dim geoRef As String = If(f.properties.ContainsKey("ref"), f.properties("ref").ToString().ToUpper(), "")
                                                                         Dim matchNumber As Match = Regex.Match(geoRef, "\d+")
                                                                         If matchNumber.Success Then
                                                                             Dim geoNumber As String = Integer.Parse(matchNumber.Value).ToString()
                                                                             Return geoNumber = lstrNumberOnly
                                                                         End If
                                                                         Return False
                                                                     End Function)

                If matchFeature IsNot Nothing Then
                    ' The ref is returned as stored in the file, not in normalised form.
                    Dim lstrResult As String = matchFeature.properties("ref").ToString()
                    ' --- Log
                    WriteLog($"[SMART-MATCH] Found '{lstrResult}' (Priority Match) for '{lstrSearchGate}'")
                    Return lstrResult
                End If

            End If

        Catch ex As Exception
            WriteLog($"[ERROR] MatchGateWithGeoJson failed: {ex.Message}")
        End Try
        Return lstrSearchGate
    End Function

    ' ──────────────────────────────── Reset Flugphase beim Flug-Reset ────────────────────────────────
    Public Sub ResetFlightPhase()
        ' Puts the phase machine back to its start state for a new flight; clearing
        ' gbolHasBeenAirborne is what stops the next ground sample from yielding ARRIVAL.
        ' PersistedGate, CurrentOriginGate, MaxAltitudeReached and the airborne flag on
        ' myWebServer.Aircraft are left untouched.
        fstrCurrentFlightPhase = "DEPARTURE"
        fdblLastAltitude = 0
        modFunction.gstrCurrentFlightPhase = "DEPARTURE"
        modFunction.gbolHasBeenAirborne = False
        modFunction.gbolIsGoAround = False
        WriteLog("[PHASE] Flight phase reset for new flight.")
    End Sub

End Class
