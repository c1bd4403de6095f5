' Loads airport city, country and coordinate data into shared dictionaries keyed by code,
' downloading the source file once if no local copy exists. InitializeAsync awaits
' LoadDatabaseAsync, which caches the file when it is absent, splits each line with ParseCsvLine
' and fills both dictionaries. GetCityByICAO and GetCountryByICAO read only AirportsNames, so they
' return their fallback values until loading has finished.
Imports System.Net.Http
Imports System.Threading.Tasks
Imports System.IO
Imports System.Windows.Forms

Public NotInheritable Class AirportDatabase
    ' OpenFlights CSV-Endpoint
    Private Const fstrCSVUrl As String = "https://raw.githubusercontent.com/jpatokal/openflights/master/data/airports.dat"
    ''' <summary>
    ''' Both dictionaries ignore case, so "lszh" and "LSZH" find the same entry.
    ''' </summary>
    Private Shared AirportsNames As New Dictionary(Of String, (City As String, Country As String))(StringComparer.OrdinalIgnoreCase)
    Public Shared AirportCoordinates As New Dictionary(Of String, LatLon)(StringComparer.OrdinalIgnoreCase)
    Private Shared fstrCSVFile As String = Path.Combine(Application.StartupPath, "Data\airports.dat")

    ''' <summary>
    ''' An unknown code is returned unchanged, so the caller still has text to show in place of a
    ''' city.
    ''' </summary>
    Public Shared Function GetCityByICAO(lstrIcao As String) As String
        If AirportsNames.ContainsKey(lstrIcao) Then
            Return AirportsNames(lstrIcao).City
        End If
        Return lstrIcao
    End Function

    Public Shared Function GetCountryByICAO(lstrIcao As String) As String
        If AirportsNames.ContainsKey(lstrIcao) Then
            Return AirportsNames(lstrIcao).Country
        End If
        Return ""
    End Function

    Private Shared Function ParseCsvLine(line As String) As String()
        Dim result As New List(Of String)
        Dim inQuotes As Boolean = False
        Dim field As String = ""

        For Each c As Char In line
            If c = """"c Then
                inQuotes = Not inQuotes
            ElseIf c = ","c AndAlso Not inQuotes Then
                result.Add(field)
                field = ""
            Else
                field &= c
            End If
        Next
        result.Add(field) ' Add last
        Return result.ToArray()
    End Function

    Public Async Function InitializeAsync() As Task
        ' Download (if missing) and parse the airport database
        Await LoadDatabaseAsync()
    End Function

    Private Shared Async Function LoadDatabaseAsync() As Task
        Try
            ' Download only if file doesn't exist
            If Not File.Exists(fstrCSVFile) Then
                Using handler As New HttpClientHandler() With {
                    .AutomaticDecompression = Net.DecompressionMethods.GZip Or Net.DecompressionMethods.Deflate
                }
                    Using client As New HttpClient(handler)
                        ' A download that fails or takes longer than 15 seconds throws into the
                        ' Catch below before any file is written, so the next run tries again.
                        client.Timeout = TimeSpan.FromSeconds(15)
                        Dim fileContent As String = Await client.GetStringAsync(fstrCSVUrl)
                        ' The file is written on a thread-pool thread, so the awaiting caller is
                        ' not blocked by disk I/O.
                        Await Task.Run(Sub() File.WriteAllText(fstrCSVFile, fileContent))
                    End Using
                End Using
            End If
            ' else: File already exists, use cached CSV

            Dim lines() As String = File.ReadAllLines(fstrCSVFile)
            For Each rawLine As String In lines
                Dim fields As String() = ParseCsvLine(rawLine)
                ' Columns used are 2 for city, 3 for country, 5 for code, and 6 and 7 for latitude
                ' and longitude; shorter lines are skipped.
                If fields.Length >= 6 Then
                    Dim city As String = fields(2).Trim(""""c)
                    Dim country As String = fields(3).Trim(""""c)
                    Dim code As String = fields(5).Trim(""""c)
                    ' For names the first line with a code wins, but coordinates below are
                    ' overwritten, so a duplicated code keeps the last line's position.
                    If Not String.IsNullOrWhiteSpace(code) AndAlso Not AirportsNames.ContainsKey(code) Then
                        AirportsNames(code) = (city, country)
                    End If

                    ' Parse Airport Coordinates
                    Dim lat, lon As Double
                    ' The invariant culture reads "47.46" as 47.46 even where the system uses a
                    ' comma as decimal separator. A line whose coordinates fail to parse still
                    ' keeps its name entry.
                    If fields.Length >= 8 AndAlso
                       Double.TryParse(fields(6), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, lat) AndAlso
                       Double.TryParse(fields(7), System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, lon) Then
                        If Not String.IsNullOrEmpty(code) Then
                            AirportCoordinates(code) = New LatLon With {.Latitude = lat, .Longitude = lon}
                        End If
                    End If
                End If
            Next

            ' The count covers name entries only, so the coordinate count can differ.
            WriteLog("Airport database loaded: " & (AirportsNames.Count).ToString() & " entries.")

        Catch ex As Exception
            WriteLog("Error loading Airport database line: " & ex.Message)
        End Try
    End Function

    Structure LatLon
        Public Latitude As Double
        Public Longitude As Double
    End Structure
End Class
