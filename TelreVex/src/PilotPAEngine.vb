' Builds spoken cabin announcements from a SimBrief flight plan and plays them through NAudio. The
' BuildText_* functions each assemble one language's welcome text from a greeting, a role-and-name
' sentence and the destination. GetGreeting picks the greeting from the hour of day, and
' BuildTextByLanguage dispatches to a builder by language code. PlayFlightAnnouncement reads a
' voice id from the main form and builds the English captain text. It then has the TTS manager
' write it to a WAV file under Sounds\Generated and plays that file over a quieter cabin ambience,
' completing only when the captain audio ends. Every member is Shared; the only shared mutable
' state is the ActivePlayers list, used by the fire-and-forget PlaySound.
Imports System.IO
Imports NAudio.Wave
Public Class PilotPAEngine

    ''' <summary>
    ''' Volume factor that StartCabinNoise passes to PlaySound, which applies it to
    ''' AudioFileReader.Volume, where 1.0 is the file's own level; 0.25 plays the ambience at a
    ''' quarter of that level.
    ''' </summary>
    Private Shared fsngBackgroundVolume As Single = 0.25
    ''' <summary>
    ''' Holds the players started by PlaySound that have not yet raised PlaybackStopped, so each
    ''' WaveOutEvent stays referenced while it plays. Every access is wrapped in SyncLock on the
    ''' list itself, because additions happen on thread-pool tasks and removals happen in NAudio's
    ''' stop callback.
    ''' </summary>
    Private Shared ActivePlayers As New List(Of WaveOutEvent)()

    ''' <summary>
    ''' Returns as soon as PlaySound has queued its background task. A missing or unreadable file is
    ''' only written to the console inside PlaySound, so the caller never sees an error. The path is
    ''' built by plain concatenation onto the application base directory, using a "Cabin" subfolder.
    ''' </summary>
    Public Shared Sub StartCabinNoise()
        PlaySound(AppContext.BaseDirectory.ToString & "Cabin\cabinambientloop.wav", fsngBackgroundVolume)

    End Sub


    ''' <summary>
    ''' Takes the plan, the role and a language code; any exception raised inside the Try block is
    ''' written to the console rather than passed to the caller.
    ''' </summary>
    Private Shared Sub SetVoice(ByVal plan As SimBriefClient.SimBriefFlightPlan,
                              ByVal role As PilotRole,
                              ByVal lstrLanguageCode As String)


        ' Flughafen koren oder an abfliegen
        Dim lstrICAO = plan.Origin
        ' Or evaluates both StartsWith calls. This line sits outside the Try, so a Nothing plan,
        ' Origin or Destination throws to the caller instead of being logged.
        Dim lbolIsGermany As Boolean = lstrICAO.StartsWith("ED") Or plan.Destination.StartsWith("ED")


        Try
            ' A Nothing language code makes ToLower throw here, inside the Try, so it ends up in
            ' the console message of the Catch.
            Select Case lstrLanguageCode.ToLower()
                Case "de"
                    If role = PilotRole.Captain Then

                    Else

                    End If

                Case "en"
                    If role = PilotRole.Captain Then

                    Else

                    End If

            End Select

        Catch ex As Exception
            Console.WriteLine("Stimme nicht gefunden: " & ex.Message)

        End Try

    End Sub


    '' LANG VERSION
    Public Shared Function BuildText_DE_V1(plan As SimBriefClient.SimBriefFlightPlan,
                                    role As PilotRole,
                                    lstrName As String) As String

        ' Without a plan, a fixed German welcome is returned. Unlike BuildText_DE, this long
        ' version always says "Guten Tag", whatever the hour.
        If plan Is Nothing Then
            Return "Guten Tag meine Damen und Herren. Willkommen an Bord."
        End If

        Dim lstrRole As String
        ' Any role other than Captain takes the first-officer sentence. The name is concatenated
        ' without a blank check, so an empty name leaves "Flugkapitän . " in the text.
        If role = PilotRole.Captain Then
            lstrRole = "Hier spricht Ihr Flugkapitän " & lstrName & ". "
        Else
            lstrRole = "Hier spricht Ihr erster Offizier " & lstrName & ". "
        End If

        ' Five sentences joined with &. Flight time and arrival time go through
        ' FormatDurationForTTS and FormatTimeForTTS with "de". CallSign, FlightNumber and
        ' CruiseAltitude are inserted in their plain string form, so an altitude of 35000 appears
        ' as "35000 Fuß" and the flight number is not spelled digit by digit.
        Dim lstrText As String =
        $"Guten Tag, meine Damen und Herren, herzlich willkommen an Bord von Flug {plan.CallSign} {plan.FlightNumber} nach {plan.DestinationNameDE}. {lstrRole} " &
        $"Unsere Flugzeit beträgt heute voraussichtlich {FormatDurationForTTS(plan.FlightTime, "de")}. " &
        $"Wir erwarten eine pünktliche Ankunft um {FormatTimeForTTS(plan.ArrivalTime, "de")} Ortszeit. " &
        $"Wir fliegen in einer Höhe von {plan.CruiseAltitude} Fuß und erwarten einen ruhigen Flug. " &
        "Wir wünschen Ihnen einen angenehmen Aufenthalt an Bord."

        Return lstrText

    End Function

    ''' <summary>
    ''' English counterpart of BuildText_DE_V1, with the same sentence order, null-plan fallback and
    ''' role handling; its greeting is fixed at "Good afternoon".
    ''' </summary>
    Public Shared Function BuildText_EN_V1(plan As SimBriefClient.SimBriefFlightPlan,
                                    role As PilotRole,
                                    lstrName As String) As String


        If plan Is Nothing Then
            Return "Good afternoon, ladies and gentlemen. Welcome aboard."
        End If

        Dim lstrRole As String
        If role = PilotRole.Captain Then
            lstrRole = "This is your captain speaking. My name is " & lstrName & ". "
        Else
            lstrRole = "This is your first officer speaking. My name is " & lstrName & ". "
        End If

        ' The destination comes from DestinationNameEN; a Nothing property value becomes an empty
        ' string in the interpolation rather than throwing.
        Dim lstrText As String =
        $"Good afternoon, ladies and gentlemen, welcome aboard flight {plan.CallSign} {plan.FlightNumber} to {plan.DestinationNameEN}. {lstrRole} " &
        $"Our flight time today is expected to be {FormatDurationForTTS(plan.FlightTime, "en")}. " &
        $"We anticipate arriving on time at {FormatTimeForTTS(plan.ArrivalTime, "en")} local time. " &
        $"We are cruising at an altitude of {plan.CruiseAltitude} feet and expect a smooth flight. " &
        "We wish you a pleasant flight."

        Return lstrText

    End Function

    ''' <summary>
    ''' Short German welcome: the greeting for the current hour from GetGreeting, then the
    ''' role-and-name sentence, then the destination from DestinationNameDE. The greeting is
    ''' computed before the null check, so it also opens the fallback text.
    ''' </summary>
    Public Shared Function BuildText_DE(ByVal plan As SimBriefClient.SimBriefFlightPlan,
                                    ByVal role As PilotRole,
                                    ByVal lstrName As String) As String

        Dim lstrGreeting As String = GetGreeting("de")

        If plan Is Nothing Then
            Return $"{lstrGreeting}, meine Damen und Herren. Willkommen an Bord."
        End If

        Dim lstrNamePart As String
        If role = PilotRole.Captain Then
            ' A Nothing or whitespace-only name is left out, so the sentence stays grammatical,
            ' for example "Ich bin Ihr Flugkapitän" with no trailing blank.
            If String.IsNullOrWhiteSpace(lstrName) Then
                lstrNamePart = "Ich bin Ihr Flugkapitän"
            Else
                lstrNamePart = $"Ich bin Ihr Flugkapitän {lstrName}"
            End If
        Else
            If String.IsNullOrWhiteSpace(lstrName) Then
                lstrNamePart = "Ich bin Ihr erster Offizier"
            Else
                lstrNamePart = $"Ich bin Ihr erster Offizier {lstrName}"
            End If
        End If

        ' Example at 09:15, captain, no name, DestinationNameDE "Palma": "Guten Morgen, meine
        ' Damen und Herren. Ich bin Ihr Flugkapitän und begrüße Sie … nach Palma." followed by the
        ' fixed closing sentence.
        Dim lstrText As String =
        $"{lstrGreeting}, meine Damen und Herren. " &
        $"{lstrNamePart} und begrüße Sie im Namen der gesamten Besatzung herzlich an Bord auf unserem Flug nach {plan.DestinationNameDE}. " &
        "Wir wünschen Ihnen aus dem Cockpit einen angenehmen Flug und eine schöne Zeit bei uns an Bord."

        Return lstrText

    End Function

    ''' <summary>
    ''' English short welcome. It is also the text BuildTextByLanguage returns for every code
    ''' without its own builder, and the text PlayFlightAnnouncement sends to speech synthesis.
    ''' </summary>
    Public Shared Function BuildText_EN(ByVal plan As SimBriefClient.SimBriefFlightPlan,
                                    ByVal role As PilotRole,
                                    ByVal lstrName As String,
                                Optional ByVal lbolShortVersion As Boolean = False) As String

        Dim lstrGreeting As String = GetGreeting("en")

        If plan Is Nothing Then
            Return $"{lstrGreeting}, ladies and gentlemen. Welcome aboard."
        End If

        Dim lstrNamePart As String
        If role = PilotRole.Captain Then
            If String.IsNullOrWhiteSpace(lstrName) Then
                lstrNamePart = "I am your captain"
            Else
                lstrNamePart = $"I am your captain, {lstrName}"
            End If
        Else
            If String.IsNullOrWhiteSpace(lstrName) Then
                lstrNamePart = "I am your first officer"
            Else
                lstrNamePart = $"I am your first officer, {lstrName}"
            End If
        End If

        Dim lstrText As String =
        $"{lstrGreeting}, ladies and gentlemen. " &
        $"{lstrNamePart}, and on behalf of the entire crew I would like to warmly welcome you aboard our flight to {plan.DestinationNameEN}. " &
        "From all of us here in the cockpit, we wish you a pleasant flight and an enjoyable time on board."

        Return lstrText
    End Function

    ''' <summary>
    ''' French short welcome, built like BuildText_DE with the destination from DestinationNameFR.
    ''' GetGreeting gives only two French forms, so the text opens with "Bonjour" until 17:59 and
    ''' with "Bonsoir" from 18:00 on.
    ''' </summary>
    Public Shared Function BuildText_FR(ByVal plan As SimBriefClient.SimBriefFlightPlan,
                                    ByVal role As PilotRole,
                                    ByVal lstrName As String) As String

        Dim lstrGreeting As String = GetGreeting("fr")

        If plan Is Nothing Then
            Return $"{lstrGreeting}, mesdames et messieurs. Bienvenue à bord."
        End If

        Dim lstrNamePart As String
        If role = PilotRole.Captain Then
            If String.IsNullOrWhiteSpace(lstrName) Then
                lstrNamePart = "Je suis votre commandant de bord"
            Else
                lstrNamePart = $"Je suis votre commandant de bord, {lstrName}"
            End If
        Else
            If String.IsNullOrWhiteSpace(lstrName) Then
                lstrNamePart = "Je suis votre copilote"
            Else
                lstrNamePart = $"Je suis votre copilote, {lstrName}"
            End If
        End If

        Dim lstrText As String =
        $"{lstrGreeting}, mesdames et messieurs. " &
        $"{lstrNamePart}, et au nom de tout l’équipage, je vous souhaite la bienvenue à bord de notre vol à destination de {plan.DestinationNameFR}. " &
        "Depuis le cockpit, nous vous souhaitons un agréable vol et un excellent moment à bord."

        Return lstrText

    End Function

    ''' <summary>
    ''' Italian short welcome, built like BuildText_DE. The destination comes from
    ''' DestinationNameIT, and the greeting has three forms by hour.
    ''' </summary>
    Public Shared Function BuildText_IT(ByVal plan As SimBriefClient.SimBriefFlightPlan,
                                    ByVal role As PilotRole,
                                    ByVal lstrName As String) As String

        Dim lstrGreeting As String = GetGreeting("it")

        If plan Is Nothing Then
            Return $"{lstrGreeting}, signore e signori. Benvenuti a bordo."
        End If

        Dim lstrNamePart As String
        If role = PilotRole.Captain Then
            If String.IsNullOrWhiteSpace(lstrName) Then
                lstrNamePart = "Sono il vostro comandante"
            Else
                lstrNamePart = $"Sono il vostro comandante, {lstrName}"
            End If
        Else
            If String.IsNullOrWhiteSpace(lstrName) Then
                lstrNamePart = "Sono il vostro primo ufficiale"
            Else
                lstrNamePart = $"Sono il vostro primo ufficiale, {lstrName}"
            End If
        End If

        Dim lstrText As String =
        $"{lstrGreeting}, signore e signori. " &
        $"{lstrNamePart} e, a nome di tutto l’equipaggio, vi do il benvenuto a bordo del nostro volo per {plan.DestinationNameIT}. " &
        "Dal cockpit vi auguriamo un piacevole volo e una splendida permanenza a bordo."

        Return lstrText

    End Function

    ''' <summary>
    ''' Spanish short welcome, built like BuildText_DE with the destination from DestinationNameES.
    ''' From 18:00 until 04:59 the greeting is "Buenas noches".
    ''' </summary>
    Public Shared Function BuildText_ES(ByVal plan As SimBriefClient.SimBriefFlightPlan,
                                    ByVal role As PilotRole,
                                    ByVal lstrName As String) As String

        Dim lstrGreeting As String = GetGreeting("es")

        If plan Is Nothing Then
            Return $"{lstrGreeting}, señoras y señores. Bienvenidos a bordo."
        End If

        Dim lstrNamePart As String
        If role = PilotRole.Captain Then
            If String.IsNullOrWhiteSpace(lstrName) Then
                lstrNamePart = "Soy su capitán"
            Else
                lstrNamePart = $"Soy su capitán, {lstrName}"
            End If
        Else
            If String.IsNullOrWhiteSpace(lstrName) Then
                lstrNamePart = "Soy su primer oficial"
            Else
                lstrNamePart = $"Soy su primer oficial, {lstrName}"
            End If
        End If

        Dim lstrText As String =
        $"{lstrGreeting}, señoras y señores. " &
        $"{lstrNamePart} y, en nombre de toda la tripulación, les doy una cordial bienvenida a bordo de nuestro vuelo con destino a {plan.DestinationNameES}. " &
        "Desde la cabina de mando les deseamos un vuelo agradable y una estancia muy agradable a bordo."

        Return lstrText

    End Function

    ''' <summary>
    ''' Portuguese short welcome, built like BuildText_DE with the destination from
    ''' DestinationNamePT.
    ''' </summary>
    Public Shared Function BuildText_PT(ByVal plan As SimBriefClient.SimBriefFlightPlan,
                                    ByVal role As PilotRole,
                                    ByVal lstrName As String) As String

        Dim lstrGreeting As String = GetGreeting("pt")

        If plan Is Nothing Then
            Return $"{lstrGreeting}, senhoras e senhores. Bem-vindos a bordo."
        End If

        Dim lstrNamePart As String
        If role = PilotRole.Captain Then
            If String.IsNullOrWhiteSpace(lstrName) Then
                lstrNamePart = "Sou o seu comandante"
            Else
                lstrNamePart = $"Sou o seu comandante, {lstrName}"
            End If
        Else
            If String.IsNullOrWhiteSpace(lstrName) Then
                lstrNamePart = "Sou o seu primeiro oficial"
            Else
                lstrNamePart = $"Sou o seu primeiro oficial, {lstrName}"
            End If
        End If

        Dim lstrText As String =
        $"{lstrGreeting}, senhoras e senhores. " &
        $"{lstrNamePart} e, em nome de toda a tripulação, dou-lhes as boas-vindas a bordo do nosso voo com destino a {plan.DestinationNamePT}. " &
        "Da cabine de comando, desejamos-lhes um voo agradável e uma excelente permanência a bordo."

        Return lstrText

    End Function

    ''' <summary>
    ''' Polish short welcome. Unlike the DE to PT builders, the destination is not a plan property:
    ''' it is looked up through GetDestinationName with "pl".
    ''' </summary>
    Public Shared Function BuildText_PL(ByVal plan As SimBriefClient.SimBriefFlightPlan,
                                    ByVal role As PilotRole,
                                    ByVal lstrName As String) As String

        Dim lstrGreeting As String = GetGreeting("pl")

        If plan Is Nothing Then
            Return $"{lstrGreeting}, szanowni państwo. Witamy na pokładzie."
        End If

        ' Reached only with a non-null plan, so GetDestinationName's own empty-string branch never
        ' applies here; the result rests on DestinationNameEN and the city database.
        Dim lstrDestination = GetDestinationName(plan, "pl")
        Dim lstrNamePart As String
        If role = PilotRole.Captain Then
            If String.IsNullOrWhiteSpace(lstrName) Then
                lstrNamePart = "Jestem państwa kapitanem"
            Else
                lstrNamePart = $"Jestem państwa kapitanem, {lstrName}"
            End If
        Else
            If String.IsNullOrWhiteSpace(lstrName) Then
                lstrNamePart = "Jestem państwa pierwszym oficerem"
            Else
                lstrNamePart = $"Jestem państwa pierwszym oficerem, {lstrName}"
            End If
        End If

        Dim lstrText As String =
        $"{lstrGreeting}, szanowni państwo. " &
        $"{lstrNamePart} i w imieniu całej załogi serdecznie witam państwa na pokładzie naszego lotu do {lstrDestination}. " &
        "Z kokpitu życzymy państwu przyjemnego lotu i miłego pobytu na pokładzie."

        Return lstrText

    End Function

    ''' <summary>
    ''' Dutch short welcome; like the Polish one, it gets the destination by lookup rather than from
    ''' a plan property.
    ''' </summary>
    Public Shared Function BuildText_NL(ByVal plan As SimBriefClient.SimBriefFlightPlan,
                                    ByVal role As PilotRole,
                                    ByVal lstrName As String) As String

        Dim lstrGreeting As String = GetGreeting("nl")

        If plan Is Nothing Then
            Return $"{lstrGreeting}, dames en heren. Welkom aan boord."
        End If

        ' The English destination name is translated through GetDestinationName with "nl".
        Dim lstrDestination = GetDestinationName(plan, "nl")

        Dim lstrNamePart As String
        If role = PilotRole.Captain Then
            If String.IsNullOrWhiteSpace(lstrName) Then
                lstrNamePart = "Ik ben uw gezagvoerder"
            Else
                lstrNamePart = $"Ik ben uw gezagvoerder, {lstrName}"
            End If
        Else
            If String.IsNullOrWhiteSpace(lstrName) Then
                lstrNamePart = "Ik ben uw eerste officier"
            Else
                lstrNamePart = $"Ik ben uw eerste officier, {lstrName}"
            End If
        End If

        Dim lstrText As String =
        $"{lstrGreeting}, dames en heren. " &
        $"{lstrNamePart} en namens de hele bemanning heet ik u van harte welkom aan boord van onze vlucht naar {lstrDestination}. " &
        "Vanuit de cockpit wensen wij u een prettige vlucht en een aangename tijd bij ons aan boord."

        Return lstrText


    End Function

    ''' <summary>
    ''' Returns an empty string for a null plan. Otherwise the English destination name is the
    ''' lookup key for CityNameDatabase.GetName, so the translated name depends on DestinationNameEN
    ''' being filled.
    ''' </summary>
    Private Shared Function GetDestinationName(ByVal plan As SimBriefClient.SimBriefFlightPlan, ByVal lstrLanguage As String) As String
        If plan Is Nothing Then
            Return ""
        End If

        Return CityNameDatabase.GetName(plan.DestinationNameEN, lstrLanguage)

    End Function

    ''' <summary>
    ''' Fire-and-forget: the Sub returns at once, and the reader and player live on a thread-pool
    ''' task. The volume scales the reader's samples; the default 1.0 leaves them unchanged.
    ''' </summary>
    Private Shared Sub PlaySound(ByVal path As String, Optional ByVal volume As Single = 1.0F)
        Task.Run(Sub()
                     Dim reader As AudioFileReader = Nothing
                     Dim player As WaveOutEvent = Nothing

                     Try
                         ' The file is opened before the player is created; if opening throws,
                         ' both variables are still Nothing and the Catch only logs.
                         reader = New AudioFileReader(path)
                         reader.Volume = volume

                         player = New WaveOutEvent()
                         player.Init(reader)

                         ' Registered before Play. On normal completion this handler is what ends
                         ' the lifetime of both objects: it removes the player from the list and
                         ' disposes the player and the reader captured by the closure.
                         AddHandler player.PlaybackStopped, Sub(sender, args)
                                                                SyncLock ActivePlayers
                                                                    ActivePlayers.Remove(player)
                                                                End SyncLock
                                                                player.Dispose()
                                                                reader.Dispose()
                                                            End Sub

                         ' Added under the lock before Play, so the stop handler always finds the
                         ' player to remove.
                         SyncLock ActivePlayers
                             ActivePlayers.Add(player)
                         End SyncLock

                         player.Play()

                     Catch ex As Exception
                         Console.WriteLine("Audio-Fehler " & ex.Message.ToString)
                         ' Cleans up failures that happen after creation, for example Init
                         ' rejecting the format, the same way the stop handler does. Remove does
                         ' nothing when the player was never added.
                         If player IsNot Nothing Then
                             SyncLock ActivePlayers
                                 ActivePlayers.Remove(player)
                             End SyncLock
                             player.Dispose()
                         End If
                         If reader IsNot Nothing Then reader.Dispose()

                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' Adds 5 to the selected index of the captain voice combo box on frmMain, so indexes 0 to 4
    ''' give 5 to 9. No selection (-1) or any index above 4 is replaced by 1 and yields 6.
    ''' </summary>
    Private Shared Function GetSelectedCaptainVoiceID() As Integer
        Dim index As Integer = frmMain.cmbCaptainKIVoice.SelectedIndex

        If index < 0 OrElse index > 4 Then
            index = 1 ' F1 als Fallback
        End If

        Return index + 5
    End Function

    ''' <summary>
    ''' A null plan gives String.Empty here, although each builder would return its own generic
    ''' welcome, so callers must treat an empty result as nothing to announce.
    ''' </summary>
    Public Shared Function BuildTextByLanguage(ByVal plan As SimBriefClient.SimBriefFlightPlan,
                                           ByVal lstrLanguage As String,
                                           ByVal role As PilotRole,
                                           ByVal lstrName As String) As String

        If plan Is Nothing Then Return String.Empty

        ' Nothing becomes "en" and " DE " becomes "de", so the Select matches regardless of
        ' spacing and case.
        lstrLanguage = If(lstrLanguage, "en").Trim().ToLowerInvariant()

        Select Case lstrLanguage

            Case "de"
                Return BuildText_DE(plan, role, lstrName)

            Case "en"
                Return BuildText_EN(plan, role, lstrName)

            Case "fr"
                Return BuildText_FR(plan, role, lstrName)

            Case "it"
                Return BuildText_IT(plan, role, lstrName)

            Case "es"
                Return BuildText_ES(plan, role, lstrName)

            Case "pt"
                Return BuildText_PT(plan, role, lstrName)

            Case "pl"
                Return BuildText_PL(plan, role, lstrName)

            Case "nl"
                Return BuildText_NL(plan, role, lstrName)

            ' These codes have greetings in GetGreeting but no builder. Because BuildText_EN
            ' always asks GetGreeting for "en", the whole text, greeting included, comes out in
            ' English.
            Case "cs", "sk", "hu", "ro", "bg", "hr", "sl", "sr", "el"
                ' Noch keine Übersetzung → Fallback Englisch
                Return BuildText_EN(plan, role, lstrName)

            ' "no" also has no case in GetGreeting, so its fallback would be English even if a
            ' builder asked for its greeting.
            Case "da", "sv", "no", "fi", "tr"
                ' Noch keine Übersetzung → Fallback Englisch
                Return BuildText_EN(plan, role, lstrName)

            Case Else
                ' Absolute Notsicherung → Englisch
                Return BuildText_EN(plan, role, lstrName)

        End Select

    End Function

    ''' <summary>
    ''' Maps a language code and an hour to a greeting phrase. Passing ldatTime replaces
    ''' DateTime.Now, so the result can be produced for any hour; only the Hour component is used,
    ''' minutes are ignored.
    ''' </summary>
    Public Shared Function GetGreeting(ByVal lstrLanguage As String, Optional ByVal ldatTime As DateTime? = Nothing) As String

        Dim ltmeTime As DateTime

        If ldatTime Is Nothing Then
            ltmeTime = DateTime.Now
        Else
            ltmeTime = ldatTime
        End If

        Dim lintHour As Integer = ltmeTime.Hour
        Dim lstrTimeOFDay As String

        ' Buckets: 05 to 11 is morning, 12 to 17 is afternoon, and everything else, 18 through 04,
        ' is evening. For example, 04:59 is still evening and 12:00 is afternoon.
        If lintHour >= 5 AndAlso lintHour < 12 Then
            lstrTimeOFDay = "morning"
        ElseIf lintHour >= 12 AndAlso lintHour < 18 Then
            lstrTimeOFDay = "afternoon"
        Else
            lstrTimeOFDay = "evening"
        End If


        ' Sprache sicher normalisieren
        lstrLanguage = If(lstrLanguage, "en").Trim().ToLowerInvariant()

        ' "en" itself has no case and lands in Case Else, together with any unknown or empty code.
        Select Case lstrLanguage

            Case "de"
                If lstrTimeOFDay = "morning" Then
                    Return "Guten Morgen"
                ElseIf lstrTimeOFDay = "afternoon" Then
                    Return "Guten Tag"
                Else
                    Return "Guten Abend"
                End If

            ' French, Polish and Greek return two forms only: morning and afternoon share one
            ' greeting.
            Case "fr"
                If lstrTimeOFDay = "morning" OrElse lstrTimeOFDay = "afternoon" Then
                    Return "Bonjour"
                Else
                    Return "Bonsoir"
                End If

            Case "it"
                If lstrTimeOFDay = "morning" Then
                    Return "Buongiorno"
                ElseIf lstrTimeOFDay = "afternoon" Then
                    Return "Buon pomeriggio"
                Else
                    Return "Buonasera"
                End If

            Case "es"
                If lstrTimeOFDay = "morning" Then
                    Return "Buenos días"
                ElseIf lstrTimeOFDay = "afternoon" Then
                    Return "Buenas tardes"
                Else
                    Return "Buenas noches"
                End If

            Case "pt"
                If lstrTimeOFDay = "morning" Then
                    Return "Bom dia"
                ElseIf lstrTimeOFDay = "afternoon" Then
                    Return "Boa tarde"
                Else
                    Return "Boa noite"
                End If

            Case "pl"
                If lstrTimeOFDay = "morning" OrElse lstrTimeOFDay = "afternoon" Then
                    Return "Dzień dobry"
                Else
                    Return "Dobry wieczór"
                End If

            Case "nl"
                If lstrTimeOFDay = "morning" Then
                    Return "Goedemorgen"
                ElseIf lstrTimeOFDay = "afternoon" Then
                    Return "Goedemiddag"
                Else
                    Return "Goedenavond"
                End If

            Case "cs"
                If lstrTimeOFDay = "morning" Then
                    Return "Dobré ráno"
                ElseIf lstrTimeOFDay = "afternoon" Then
                    Return "Dobrý den"
                Else
                    Return "Dobrý večer"
                End If

            Case "sk"
                If lstrTimeOFDay = "morning" Then
                    Return "Dobré ráno"
                ElseIf lstrTimeOFDay = "afternoon" Then
                    Return "Dobrý deň"
                Else
                    Return "Dobrý večer"
                End If

            Case "hu"
                If lstrTimeOFDay = "morning" Then
                    Return "Jó reggelt"
                ElseIf lstrTimeOFDay = "afternoon" Then
                    Return "Jó napot"
                Else
                    Return "Jó estét"
                End If

            Case "ro"
                If lstrTimeOFDay = "morning" Then
                    Return "Bună dimineața"
                ElseIf lstrTimeOFDay = "afternoon" Then
                    Return "Bună ziua"
                Else
                    Return "Bună seara"
                End If

            Case "bg"
                If lstrTimeOFDay = "morning" Then
                    Return "Добро утро"
                ElseIf lstrTimeOFDay = "afternoon" Then
                    Return "Добър ден"
                Else
                    Return "Добър вечер"
                End If

            Case "hr"
                If lstrTimeOFDay = "morning" Then
                    Return "Dobro jutro"
                ElseIf lstrTimeOFDay = "afternoon" Then
                    Return "Dobar dan"
                Else
                    Return "Dobra večer"
                End If

            Case "sl"
                If lstrTimeOFDay = "morning" Then
                    Return "Dobro jutro"
                ElseIf lstrTimeOFDay = "afternoon" Then
                    Return "Dober dan"
                Else
                    Return "Dober večer"
                End If

            Case "el"
                If lstrTimeOFDay = "morning" OrElse lstrTimeOFDay = "afternoon" Then
                    Return "Καλημέρα"
                Else
                    Return "Καλησπέρα"
                End If

            Case "da"
                If lstrTimeOFDay = "morning" Then
                    Return "Godmorgen"
                ElseIf lstrTimeOFDay = "afternoon" Then
                    Return "Goddag"
                Else
                    Return "Godaften"
                End If

            Case "sv"
                If lstrTimeOFDay = "morning" Then
                    Return "God morgon"
                ElseIf lstrTimeOFDay = "afternoon" Then
                    Return "God dag"
                Else
                    Return "God kväll"
                End If

            Case "fi"
                If lstrTimeOFDay = "morning" Then
                    Return "Hyvää huomenta"
                ElseIf lstrTimeOFDay = "afternoon" Then
                    Return "Hyvää päivää"
                Else
                    Return "Hyvää iltaa"
                End If

            Case "tr"
                If lstrTimeOFDay = "morning" Then
                    Return "Günaydın"
                ElseIf lstrTimeOFDay = "afternoon" Then
                    Return "İyi günler"
                Else
                    Return "İyi akşamlar"
                End If

            Case Else
                ' EN Fallback
                If lstrTimeOFDay = "morning" Then
                    Return "Good morning"
                ElseIf lstrTimeOFDay = "afternoon" Then
                    Return "Good afternoon"
                Else
                    Return "Good evening"
                End If

        End Select

    End Function

    ''' <summary>
    ''' Builds a spoken flight designation: the call sign plus the flight number read digit by
    ''' digit, with the word order and the word for "flight" set per language. Example: CallSign
    ''' "DLH", FlightNumber "4U12", "de" gives "DLH Flug vier eins zwei".
    ''' </summary>
    Private Shared Function FormatFlightForTTS(ByVal plan As SimBriefClient.SimBriefFlightPlan,
                                           ByVal lstrLanguage As String) As String

        If plan Is Nothing Then Return ""

        ' If(…, "") turns Nothing into an empty string, so Trim cannot fail on missing plan
        ' values.
        Dim lstrCallSign As String = If(plan.CallSign, "").Trim()
        Dim lstrNumber As String = If(plan.FlightNumber, "").Trim()

        ' With no number, the call sign is returned as it stands, before the language is
        ' normalized or checked; with both values empty the result is an empty string.
        If String.IsNullOrWhiteSpace(lstrNumber) Then
            Return lstrCallSign  ' Fallback, wenn es keine Nummer gibt
        End If

        ' Sprache normalisieren
        lstrLanguage = If(lstrLanguage, "en").Trim().ToLowerInvariant()

        ' Ziffern einzeln vorlesen
        Dim lstrNumberPart As String = FormatFlightNumberForTTS(lstrNumber, lstrLanguage)

        ' --- Satzstruktur nach Sprache ---
        Select Case lstrLanguage

            ' German puts the call sign before "Flug"; the other listed languages put their word
            ' for "flight" first.
            Case "de"
                Return $"{lstrCallSign} Flug {lstrNumberPart}"

            Case "fr"
                Return $"vol {lstrCallSign} {lstrNumberPart}"

            Case "it"
                Return $"volo {lstrCallSign} {lstrNumberPart}"

            Case "es"
                Return $"vuelo {lstrCallSign} {lstrNumberPart}"

            Case "pt"
                Return $"voo {lstrCallSign} {lstrNumberPart}"

            Case "pl"
                Return $"lot {lstrCallSign} {lstrNumberPart}"

            Case "nl"
                Return $"vlucht {lstrCallSign} {lstrNumberPart}"

            Case Else ' EN fallback
                Return $"{lstrCallSign} flight {lstrNumberPart}"

        End Select

    End Function


    ''' <summary>
    ''' Drops every non-digit character, for example "4U12" with "en" gives "four one two". A number
    ''' containing no digits, such as "ABC", is returned as given. The language code arrives already
    ''' normalized from FormatFlightForTTS.
    ''' </summary>
    Private Shared Function FormatFlightNumberForTTS(ByVal lstrFlightNumber As String,
                                                 ByVal lstrLanguage As String) As String

        If String.IsNullOrWhiteSpace(lstrFlightNumber) Then Return ""

        '  Nur Ziffern extrahieren
        Dim lstrDigits As New List(Of String)()

        For Each [char] In lstrFlightNumber
            If Char.IsDigit([char]) Then
                ' Parsing the single character gives a value from 0 to 9, which is a valid index
                ' into the word arrays of GetDigitForTTS.
                Dim value As Integer = Integer.Parse([char].ToString())
                lstrDigits.Add(GetDigitForTTS(value, lstrLanguage))
            End If
        Next

        If lstrDigits.Count = 0 Then
            Return lstrFlightNumber ' Fallback: keine Ziffern → unverändert zurückgeben
        End If

        ' Digits mit Leerzeichen verbinden → TTS liest sie einzeln
        Return String.Join(" ", lstrDigits)

    End Function

    ''' <summary>
    ''' Precondition: lintDigit is 0 to 9, because it indexes ten-element arrays, and lstrLanguage
    ''' is not Nothing, because it is lowercased without a check. The arrays are rebuilt on every
    ''' call.
    ''' </summary>
    Private Shared Function GetDigitForTTS(ByVal lintDigit As Integer, ByVal lstrLanguage As String) As String

        Dim lstrDE As String() = {"null", "eins", "zwei", "drei", "vier",
                              "fünf", "sechs", "sieben", "acht", "neun"}

        Dim lstrFR As String() = {"zéro", "un", "deux", "trois", "quatre",
                              "cinq", "six", "sept", "huit", "neuf"}

        Dim lstrIT As String() = {"zero", "uno", "due", "tre", "quattro",
                              "cinque", "sei", "sette", "otto", "nove"}

        Dim lstrES As String() = {"cero", "uno", "dos", "tres", "cuatro",
                              "cinco", "seis", "siete", "ocho", "nueve"}

        Dim lstrPT As String() = {"zero", "um", "dois", "três", "quatro",
                              "cinco", "seis", "sete", "oito", "nove"}

        Dim lstrPL As String() = {"zero", "jeden", "dwa", "trzy", "cztery",
                              "pięć", "sześć", "siedem", "osiem", "dziewięć"}

        Dim lstrNL As String() = {"nul", "een", "twee", "drie", "vier",
                              "vijf", "zes", "zeven", "acht", "negen"}

        Dim lstrEN As String() = {"zero", "one", "two", "three", "four",
                              "five", "six", "seven", "eight", "nine"}

        ' Lowercases again but does not trim. Example: (3, "PL") gives "trzy"; (3, " pl") does not
        ' match and gives "three" from the English fallback.
        Select Case lstrLanguage.ToLowerInvariant()
            Case "de" : Return lstrDE(lintDigit)
            Case "fr" : Return lstrFR(lintDigit)
            Case "it" : Return lstrIT(lintDigit)
            Case "es" : Return lstrES(lintDigit)
            Case "pt" : Return lstrPT(lintDigit)
            Case "pl" : Return lstrPL(lintDigit)
            Case "nl" : Return lstrNL(lintDigit)
            Case Else : Return lstrEN(lintDigit)
        End Select

    End Function

    ''' <summary>
    ''' Completes only after PlayFlightAnnouncement has generated and played the announcement; a
    ''' null plan surfaces as the ArgumentNullException thrown there.
    ''' </summary>
    Public Shared Async Function SpeakAsync(ByVal plan As SimBriefClient.SimBriefFlightPlan,
                                            ByVal role As PilotRole,
                                            Optional ByVal volume As Integer = 100) As Task

        Dim lstrText As String = BuildText_DE(plan, role, frmMain.fstrCabinPilotName)
        Await PlayFlightAnnouncement(plan)

    End Function


    ''' <summary>
    ''' The steps must run in this order: text, file path, generation, playback. Playback fails with
    ''' FileNotFoundException if the generated WAV does not exist yet.
    ''' </summary>
    Public Shared Async Function PlayFlightAnnouncement(ByVal plan As SimBriefClient.SimBriefFlightPlan) As Task

        ' Checked before any other work, so no voice is generated and no file is written for a
        ' missing plan.
        If plan Is Nothing Then Throw New ArgumentNullException(NameOf(plan))

        ' The voice id is read first because it also goes into the file name, so different voices
        ' on the same route write to different files.
        Dim lintVoiceID As Integer = GetSelectedCaptainVoiceID()

        ' 1. Captain-Text erzeugen
        Dim lstrCaptainText As String =
        BuildText_EN(plan, PilotRole.Captain, frmMain.fstrCabinPilotName, False)

        ' 2. WAV-Datei VORBEREITEN
        Dim lstrCaptainFile As String =
        Path.Combine(AppContext.BaseDirectory, "Sounds", "Generated",
                     $"Captain_EN_SID{lintVoiceID}_{plan.DepartureICAO}_{plan.ArrivalICAO}.wav")

        ' 2b. BACKGROUND-Datei festlegen
        Dim lstrBackgroundFile As String =
        Path.Combine(AppContext.BaseDirectory, "Sounds", "Cabin", "cabinambientloop.wav")

        ' 3. Captain-WAV erzeugen
        Await GenerateCaptainKIVoiceAsync(lstrCaptainText, lstrCaptainFile, lintVoiceID)

        ' 4. Captain + Background abspielen
        Await PlayCaptainWithBackgroundAsync(lstrCaptainFile, lstrBackgroundFile)

    End Function

    ' ------------------------------------------------------------
    ' Captain und Background gleichzeitig abspielen
    ' ------------------------------------------------------------
    Public Shared Async Function PlayCaptainWithBackgroundAsync(ByVal lstrCaptainFile As String,
                                                      ByVal lstrBackgroundFile As String) As Task

        ' Inside an Async Function, this exception faults the returned task rather than escaping
        ' synchronously, so it reaches the caller at the Await.
        If Not File.Exists(lstrCaptainFile) Then
            Throw New FileNotFoundException("Captain WAV nicht gefunden.", lstrCaptainFile)
        End If

        ' The whole playback, including the wait for it to finish, runs on a thread-pool thread;
        ' awaiting this task is what ties completion to the end of the captain audio.
        Await Task.Run(Sub()
                           Using captainReader As New AudioFileReader(lstrCaptainFile)

                               ' A missing background file is not an error: the captain plays
                               ' alone and the lambda returns, so the task still completes when
                               ' the speech ends.
                               If Not File.Exists(lstrBackgroundFile) Then
                                   Using playerCaptain As New WaveOutEvent()
                                       playerCaptain.Init(captainReader)
                                       playerCaptain.Play()

                                       ' Polling every 50 ms blocks this worker thread until the
                                       ' player leaves the Playing state; only then does Using
                                       ' dispose the player and the reader.
                                       While playerCaptain.PlaybackState = PlaybackState.Playing
                                           Threading.Thread.Sleep(50)
                                       End While
                                   End Using

                                   Return
                               End If

                               Using backgroundReader As New AudioFileReader(lstrBackgroundFile)

                                   ' Hintergrund leiser machen
                                   backgroundReader.Volume = 0.18F

                                   Using playerBG As New WaveOutEvent(),
                                          playerCaptain As New WaveOutEvent()

                                       playerBG.Init(backgroundReader)
                                       playerCaptain.Init(captainReader)

                                       ' The background starts first, then the captain, each on
                                       ' its own WaveOutEvent output.
                                       playerBG.Play()
                                       playerCaptain.Play()

                                       ' Only the captain's state is watched, so the captain
                                       ' file's length alone decides when the loop ends.
                                       While playerCaptain.PlaybackState = PlaybackState.Playing
                                           Threading.Thread.Sleep(50)
                                       End While

                                       ' The background is stopped explicitly as soon as the
                                       ' captain ends; then the Using blocks dispose both players
                                       ' and afterwards the two readers.
                                       playerBG.Stop()
                                   End Using

                               End Using
                           End Using
                       End Sub)
    End Function

    ''' <summary>
    ''' Creates a new SupertonicTtsManager on every call and awaits InitializeAsync before
    ''' GenerateAsync. The language passed is always "en", whatever the text is, and the last two
    ''' arguments are fixed values.
    ''' </summary>
    Public Shared Async Function GenerateCaptainKIVoiceAsync(ByVal lstrText As String,
                                                             ByVal lstrOutputFile As String,
                                                             ByVal lintVoiceID As Integer) As Task

        Dim lobjTts As New SupertonicTtsManager()

        Await lobjTts.InitializeAsync()
        Await lobjTts.GenerateAsync(lstrText, lstrOutputFile, "en", lintVoiceID, 1.0F, 8)

    End Function

    ' ------------------------------------------------------------
    ' Captain-WAV mit Dispose-Handling abspielen
    ' ------------------------------------------------------------
    Private Shared Async Function PlayCaptainWavAsync(ByVal lstrFilePath As String) As Task

        ' Checked up front; as in PlayCaptainWithBackgroundAsync, the exception faults the
        ' returned task.
        If Not File.Exists(lstrFilePath) Then
            Throw New FileNotFoundException("Captain WAV nicht gefunden.", lstrFilePath)
        End If

        ' Plays a single file on a thread-pool thread and polls every 50 ms until playback stops;
        ' the Using block then disposes the player and the reader, so the task ends with the
        ' audio.
        Await Task.Run(Sub()
                           Using reader As New AudioFileReader(lstrFilePath),
                             player As New WaveOutEvent()
                               player.Init(reader)
                               player.Play()

                               While player.PlaybackState = PlaybackState.Playing
                                   Threading.Thread.Sleep(50)
                               End While
                           End Using

                       End Sub)

    End Function

End Class
