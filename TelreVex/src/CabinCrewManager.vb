''' <summary>
''' Holds the cabin crew member's name and the speaker ID used for cabin PAs, both as shared state.
''' A name is chosen either deterministically from the flight details or at random. Reading
''' CabinName picks a random one if none is set yet. Reset clears the name so that the next read or
''' explicit creation picks again.
''' </summary>
Public Class CabinCrewManager

    Private Shared ReadOnly fobjRandom As New Random()

    Private Shared ReadOnly flstCabinNames As List(Of String) =
        New List(Of String) From {
            "Sophie Martin", "Anna Keller", "Laura Rossi", "Emma Novak", "Sofia Laurent", "Marie Dubois",
            "Elena Moretti", "Julia Weber", "Nina Berger", "Clara Meyer", "Isabella Romano", "Emma Fischer",
            "Laura Morel", "Anna Novak", "Sofia Keller"
        }

    ''' <summary>
    ''' Shared by all callers; empty means no crew has been chosen since start-up or the last Reset.
    ''' </summary>
    Private Shared fstrCabinName As String = String.Empty
    Private Shared fintCabinSpeakerID As Integer = 0

    Public Shared Sub CreateNewCrew(
                        lstrAirline As String,
                        lstrFlightNumber As String,
                        lstrDepartureICAO As String,
                        lstrDestinationICAO As String,
                        ldatFlightDate As Date
                    )

        If flstCabinNames Is Nothing OrElse flstCabinNames.Count = 0 Then
            Exit Sub
        End If

        ' The key joins airline, flight number, both ICAO codes and the date, upper-cased, so the
        ' same flight on the same day always maps to the same name regardless of letter case; the
        ' yyyyMMdd format ignores time of day.
        Dim lstrKey As String =
            $"{lstrAirline}|" &
            $"{lstrFlightNumber}|" &
            $"{lstrDepartureICAO}|" &
            $"{lstrDestinationICAO}|" &
            $"{ldatFlightDate:yyyyMMdd}"

        lstrKey = lstrKey.ToUpperInvariant()

        ' Each character is XORed into the hash, which is then multiplied and masked back to 32
        ' bits; doing the multiply in ULong avoids overflow before the mask.
        Dim lintHash As UInteger = &H811C9DC5UI

        For Each lchrChar As Char In lstrKey
            lintHash = lintHash Xor CUInt(AscW(lchrChar))
            lintHash = CUInt((CULng(lintHash) * &H1000193UL) And &HFFFFFFFFUL)
        Next

        ' The remainder picks an index from 0 to Count minus 1, 0 to 14 for the fifteen names
        ' listed.
        Dim lintIndex As Integer = CInt(lintHash Mod CUInt(flstCabinNames.Count))
        fstrCabinName = flstCabinNames(lintIndex)

    End Sub


    Public Shared Sub CreateNewCrew()

        If flstCabinNames Is Nothing OrElse flstCabinNames.Count = 0 Then
            Exit Sub
        End If

        ' Random is not thread-safe, so draws are serialised on the instance itself; Next's upper
        ' bound is exclusive, so every index is reachable.
        SyncLock fobjRandom
            Dim lintIndex As Integer = fobjRandom.Next(0, flstCabinNames.Count)
            fstrCabinName = flstCabinNames(lintIndex)
        End SyncLock

    End Sub

    Public Shared Sub CreateNewCrew_V1()

        SyncLock fobjRandom
            Dim lintIndex As Integer = fobjRandom.Next(0, flstCabinNames.Count)
            fstrCabinName = flstCabinNames(lintIndex)
        End SyncLock

    End Sub

    ' --------------------------------------------------------
    ' Setzt die Speaker-ID für die Kabinen-PA
    ' --------------------------------------------------------
    Public Shared Sub SetSpeakerID(lintSpeakerID As Integer)

        ' IDs outside 0 to 4 fall back to 0, e.g. 7 becomes 0.
        If lintSpeakerID < 0 OrElse lintSpeakerID > 4 Then
            lintSpeakerID = 0
        End If

        ' Skipping unchanged values keeps the log free of repeated entries.
        If fintCabinSpeakerID = lintSpeakerID Then Exit Sub

        fintCabinSpeakerID = lintSpeakerID

        WriteLog($"[CABIN CREW] Speaker SID set to {fintCabinSpeakerID}")

    End Sub


    Public Shared ReadOnly Property CabinName As String
        Get
            ' Lazily picks a random name on first read, so a deterministic choice must be made
            ' before the first read to take effect.
            EnsureCrew()
            Return fstrCabinName
        End Get
    End Property

    Public Shared ReadOnly Property SpeakerID As Integer
        Get
            Return fintCabinSpeakerID
        End Get
    End Property

    Private Shared Sub EnsureCrew()

        If String.IsNullOrWhiteSpace(fstrCabinName) = True Then
            CreateNewCrew()
        End If

    End Sub

    ''' <summary>
    ''' Only the name is cleared; the speaker ID keeps its value.
    ''' </summary>
    Public Shared Sub Reset()
        fstrCabinName = String.Empty
    End Sub

End Class
