''' <summary>
''' Builds the spoken text of a cabin announcement from a flight plan. It settles on a language,
''' fetches the template for the given key in that language and fills in the greeting. It then
''' resolves the destination city name in that language and turns the plan's flight time into words.
''' The formatter performs the final placeholder substitution. Failure at the plan or template stage
''' returns an empty string rather than throwing.
''' </summary>
Public Class CabinAnnouncementBuilder

    Public Shared Function BuildAnnouncement(
                        lstrKey As String,
                        plan As SimBriefClient.SimBriefFlightPlan,
                        lstrAirlineName As String,
                        lstrCabinName As String,
                        Optional lstrLanguageOverride As String = Nothing
                    ) As String

        ' Without a plan there is no destination or time to insert, so no announcement is
        ' produced.
        If plan Is Nothing Then
            Return String.Empty
        End If

        Dim lstrLanguage As String
        ' Language priority is the override, then the plan's airline language, then "en"; "  DE "
        ' becomes "de", and a whitespace-only airline language falls through to "en" below.
        If Not String.IsNullOrWhiteSpace(lstrLanguageOverride) Then
            lstrLanguage = lstrLanguageOverride.Trim().ToLowerInvariant()
        Else
            lstrLanguage = If(plan.AirlineLanguage, "en").Trim().ToLowerInvariant()
        End If

        If String.IsNullOrWhiteSpace(lstrLanguage) Then
            lstrLanguage = "en"
        End If

        ' The database falls back to English when the language has no text, so an empty template
        ' means the key itself is unknown or unusable.
        Dim lstrTemplate As String = CabinAnnouncementDatabase.GetText(lstrKey, lstrLanguage)
        If String.IsNullOrWhiteSpace(lstrTemplate) Then
            Return String.Empty
        End If

        ' {GREETING} is substituted here because the formatter handles only the airline,
        ' destination, flight-time and cabin-name tokens.
        Dim lstrGreeting As String = PilotPAEngine.GetGreeting(lstrLanguage, Nothing)

        lstrTemplate = lstrTemplate.Replace("{GREETING}", lstrGreeting)

        ' When the city database has no localised name, the English destination name from the plan
        ' is spoken instead.
        Dim lstrDestinationName As String =
            CityNameDatabase.GetName(plan.DestinationNameEN, lstrLanguage)

        If String.IsNullOrWhiteSpace(lstrDestinationName) Then
            lstrDestinationName = plan.DestinationNameEN
        End If

        ' The time is converted to words in the same language as the template so that both read
        ' consistently.
        Dim lstrFlightTime As String = FormatFlightTime(plan.FlightTime, lstrLanguage)

        Return CabinAnnouncementFormatter.FormatText(
            lstrTemplate,
            lstrAirlineName,
            lstrDestinationName,
            lstrFlightTime,
            lstrCabinName
        )

    End Function

    ''' <summary>
    ''' Expects "H:MM"; anything else that is not blank comes back trimmed but unchanged, e.g.
    ''' "1:30:00" has three parts and is returned as written, while blank input gives an empty
    ''' string.
    ''' </summary>
    Private Shared Function FormatFlightTime(
                            lstrFlightTime As String,
                            lstrLanguage As String
                        ) As String

        If String.IsNullOrWhiteSpace(lstrFlightTime) Then
            Return String.Empty
        End If

        Dim s As String = lstrFlightTime.Trim()
        Dim parts() As String = s.Split(":"c)

        If parts.Length <> 2 Then
            Return s
        End If

        Dim intHours As Integer
        ' Integer.TryParse tolerates leading zeros, so "02:05" yields hours 2 and minutes 5.
        If Not Integer.TryParse(parts(0), intHours) Then
            Return s
        End If

        Dim intMinutes As Integer
        If Not Integer.TryParse(parts(1), intMinutes) Then
            Return s
        End If

        Return FormatDuration(intHours, intMinutes, lstrLanguage)

    End Function
    ''' <summary>
    ''' Spells out a duration for de, fr, it and en, with a singular form only for exactly one hour;
    ''' e.g. de 1 h 30 min gives "1 Stunde und 30 Minuten", and en 2 h 0 min gives "2 hours".
    ''' </summary>
    Private Shared Function FormatDuration(
                            lintHours As Integer,
                            lintMinutes As Integer,
                            lstrLanguage As String
                        ) As String

        ' The comparison is exact, so the caller must pass a lower-cased code; "DE" would fall to
        ' the clock-time branch.
        Select Case lstrLanguage

            Case "de"
                ' Zero hours reports minutes alone, so "0:00" reads as "0 Minuten" rather than an
                ' empty phrase.
                If lintHours = 0 Then
                    Return String.Format("{0} Minuten", lintMinutes)

                ElseIf lintMinutes = 0 Then
                    If lintHours = 1 Then
                        Return "1 Stunde"
                    Else
                        Return String.Format("{0} Stunden", lintHours)
                    End If

                Else
                    If lintHours = 1 Then
                        Return String.Format("1 Stunde und {0} Minuten", lintMinutes)
                    Else
                        Return String.Format("{0} Stunden und {1} Minuten", lintHours, lintMinutes)
                    End If
                End If

            Case "fr"
                If lintHours = 0 Then
                    Return String.Format("{0} minutes", lintMinutes)

                ElseIf lintMinutes = 0 Then
                    If lintHours = 1 Then
                        Return "1 heure"
                    Else
                        Return String.Format("{0} heures", lintHours)
                    End If

                Else
                    If lintHours = 1 Then
                        Return String.Format("1 heure et {0} minutes", lintMinutes)
                    Else
                        Return String.Format("{0} heures et {1} minutes", lintHours, lintMinutes)
                    End If
                End If

            Case "it"
                If lintHours = 0 Then
                    Return String.Format("{0} minuti", lintMinutes)

                ElseIf lintMinutes = 0 Then
                    If lintHours = 1 Then
                        Return "1 ora"
                    Else
                        Return String.Format("{0} ore", lintHours)
                    End If

                Else
                    If lintHours = 1 Then
                        Return String.Format("1 ora e {0} minuti", lintMinutes)
                    Else
                        Return String.Format("{0} ore e {1} minuti", lintHours, lintMinutes)
                    End If
                End If

            Case "en"
                If lintHours = 0 Then
                    Return String.Format("{0} minutes", lintMinutes)

                ElseIf lintMinutes = 0 Then
                    If lintHours = 1 Then
                        Return "1 hour"
                    Else
                        Return String.Format("{0} hours", lintHours)
                    End If

                Else
                    If lintHours = 1 Then
                        Return String.Format("1 hour and {0} minutes", lintMinutes)
                    Else
                        Return String.Format("{0} hours and {1} minutes", lintHours, lintMinutes)
                    End If
                End If

            ' Languages without a wording get a numeric form instead, e.g. "es" with 2 h 5 min
            ' gives "2:05".
            Case Else
                Return FormatClockTime(lintHours, lintMinutes)
        End Select

    End Function


    Private Shared Function FormatClockTime(
                        lintHours As Integer,
                        lintMinutes As Integer
                    ) As String

        ' Minutes are padded to two digits while hours are not, so 9 h 7 min gives "9:07".
        Return String.Format("{0}:{1:00}", lintHours, lintMinutes)

    End Function

End Class
