''' <summary>
''' Fills the announcement placeholders for airline, destination, flight time and cabin name with
''' trimmed values, and trims the result. Missing values become empty text, and any other braces are
''' left untouched.
''' </summary>
Public Class CabinAnnouncementFormatter

    Public Shared Function FormatText(
                            lstrText As String,
                            lstrAirline As String,
                            lstrDestination As String,
                            lstrFlightTime As String,
                            lstrCabinName As String
                        ) As String

        If String.IsNullOrWhiteSpace(lstrText) Then
            Return String.Empty
        End If

        Dim lstrResult As String = lstrText

        ' Each token is replaced everywhere it occurs, and a blank value removes the token, so
        ' "Welcome to {AIRLINE}" with no airline becomes "Welcome to".
        lstrResult = lstrResult.Replace("{AIRLINE}", SafeValue(lstrAirline))
        lstrResult = lstrResult.Replace("{DESTINATION}", SafeValue(lstrDestination))
        lstrResult = lstrResult.Replace("{FLIGHT_TIME}", SafeValue(lstrFlightTime))
        lstrResult = lstrResult.Replace("{CABIN_NAME}", SafeValue(lstrCabinName))

        Return lstrResult.Trim()

    End Function

    Private Shared Function SafeValue(lstrValue As String) As String

        If String.IsNullOrWhiteSpace(lstrValue) Then
            Return String.Empty
        End If

        Return lstrValue.Trim()

    End Function

End Class
