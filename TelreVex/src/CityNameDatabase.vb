' Translates English city names into other languages using a semicolon-separated table in the Data
' folder beside the application. The header row names a language for each column, and column 1
' holds the English name used as the lookup key. GetName loads the table on first use and returns
' the English input when no translation exists.
Imports System.IO
Imports Microsoft.VisualBasic.FileIO

Public Class CityNameDatabase

    Private Shared ReadOnly _cities As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Set only after a complete parse, so an empty file or a short header leaves it False and the
    ''' next GetName call tries Load again.
    ''' </summary>
    Private Shared _loaded As Boolean = False

    Public Shared Sub Load()
        If _loaded Then Return

        Dim filePath = Path.Combine(AppContext.BaseDirectory, "Data", "citynames.csv")
        If Not File.Exists(filePath) Then
            Throw New FileNotFoundException("citynames.csv wurde nicht gefunden.", filePath)
        End If

        Using parser As New TextFieldParser(filePath)
            parser.TextFieldType = FieldType.Delimited
            parser.SetDelimiters(";")
            parser.HasFieldsEnclosedInQuotes = True

            If parser.EndOfData Then Return

            Dim headers As String() = parser.ReadFields()
            If headers Is Nothing OrElse headers.Length < 2 Then Return

            While Not parser.EndOfData
                Dim fields = parser.ReadFields()
                If fields Is Nothing OrElse fields.Length < 2 Then Continue While

                Dim englishName = fields(1).Trim()

                If String.IsNullOrWhiteSpace(englishName) Then Continue While

                Dim dict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

                ' Alle Sprachspalten einlesen
                For i = 1 To Math.Min(headers.Length, fields.Length) - 1
                    ' Column 0 is never read, and the English column is stored under its own
                    ' header too; headers "x;en;de" with row "1;Rome;Rom" give en=Rome, de=Rom.
                    Dim lang = headers(i).Trim().ToLowerInvariant()
                    Dim val = fields(i).Trim()
                    If Not String.IsNullOrWhiteSpace(val) Then dict(lang) = val
                Next

                ' For duplicate English names, the first row wins.
                If Not _cities.ContainsKey(englishName) Then
                    _cities.Add(englishName, dict)
                End If
            End While
        End Using

        _loaded = True
    End Sub

    Public Shared Function GetName(lstrEnglishName As String, lstrLanguage As String) As String
        If String.IsNullOrWhiteSpace(lstrEnglishName) Then Return String.Empty
        If Not _loaded Then Load()

        ' "en" returns the input untrimmed without a lookup.
        If String.Equals(lstrLanguage, "en", StringComparison.OrdinalIgnoreCase) Then
            Return lstrEnglishName
        End If

        Dim langDict As Dictionary(Of String, String) = Nothing
        If _cities.TryGetValue(lstrEnglishName.Trim(), langDict) Then
            Dim translatedName As String = Nothing
            If langDict.TryGetValue(lstrLanguage, translatedName) AndAlso Not String.IsNullOrWhiteSpace(translatedName) Then
                Return translatedName
            End If
        End If

        ' Unknown cities and missing or blank translations both fall back to the input.
        Return lstrEnglishName
    End Function

End Class
