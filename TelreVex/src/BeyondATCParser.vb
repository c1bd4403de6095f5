Imports Newtonsoft.Json

''' <summary>
''' Parser für BeyondATC-Airportdaten.
''' </summary>
Public Class BeyondATCParser

    ''' <summary>
    ''' Liest eine BeyondATC-Airportdatei und parst sie nach BeyondATCAirport.
    ''' </summary>
    ''' <param name="jsonFile">Pfad zur JSON-Datei.</param>
    Public Function Load(jsonFile As String) As BeyondATCAirport

        ' Checked up front so a missing file raises FileNotFoundException with the path as its
        ' message.
        If Not IO.File.Exists(jsonFile) Then
            Throw New IO.FileNotFoundException(jsonFile)
        End If

        Return LoadFromString(IO.File.ReadAllText(jsonFile))

    End Function

    ''' <summary>
    ''' Parst die Daten aus einem JSON-String
    ''' </summary>
    ''' <param name="json">Die zu konvertieren JSON-Daten</param>
    Public Function LoadFromString(json As String) As BeyondATCAirport

        ' Malformed JSON throws here and is not caught. Unknown keys are ignored.
        Dim airport As BeyondATCAirport =
            JsonConvert.DeserializeObject(Of BeyondATCAirport)(json)

        ' The JSON literal null deserializes to Nothing.
        If airport Is Nothing Then
            Throw New Exception("BeyondATC-Datei konnte nicht gelesen werden.")
        End If

        ' Afterwards all lists, including each taxi point's Connections, are non-Nothing, so
        ' callers can iterate without checks.
        ValidateAirport(airport)

        Return airport

    End Function

    ''' <summary>
    ''' Stellt sicher, dass optionale Kategorien initialisiert sind.
    ''' Manche BeyondATC-Dateien enthalten nicht alle Bereiche.
    ''' </summary>
    ''' <param name="airport">BeyondATC-Airportdaten.</param>
    Private Sub ValidateAirport(airport As BeyondATCAirport)

        If airport.Gates Is Nothing Then
            airport.Gates = New List(Of BeyondATCGate)
        End If

        If airport.Runways Is Nothing Then
            airport.Runways = New List(Of BeyondATCRunway)
        End If

        If airport.RawTaxiPoints Is Nothing Then
            airport.RawTaxiPoints = New List(Of BeyondATCTaxiPoint)
        End If

        ' Runs after RawTaxiPoints is ensured, so the loop never sees Nothing.
        For Each taxiPoint As BeyondATCTaxiPoint In airport.RawTaxiPoints
            If taxiPoint.Connections Is Nothing Then
                taxiPoint.Connections = New List(Of BeyondATCConnection)
            End If
        Next

    End Sub

End Class
