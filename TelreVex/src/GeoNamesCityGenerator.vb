' Builds a semicolon-separated table of city names in a fixed set of languages from two
' tab-separated GeoNames text files. Generate first collects the city IDs from the first column of
' the cities file. It then scans the alternate-names file and keeps only rows for those IDs and
' listed languages, holding one name per city and language. Finally it writes a header and one row
' per city, sorted by ID. GenerateIfMissing calls Generate only when the output file does not
' exist yet.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Collections.Generic

Public Class GeoNamesCityGenerator
    ''' <summary>
    ''' The order of this array fixes the column order of both header and data rows; codes are
    ''' compared in lowercase against the language column of the alternate names.
    ''' </summary>
    Private ReadOnly _languages As String()

    Public Sub New()
        _languages =
        {
            "en", "de", "fr", "it", "es", "pt",
            "nl", "pl", "cs", "sk", "hu",
            "ro", "bg", "hr", "sl", "sr",
            "el", "da", "sv", "no", "fi",
            "tr", "ja", "ko", "zh"
        }
    End Sub

    Public Sub GenerateIfMissing(citiesFile As String,
                                 alternateNamesFile As String,
                                 outputFile As String)

        ' An existing output file is kept even if the input files have changed.
        If Not File.Exists(outputFile) Then
            Generate(citiesFile, alternateNamesFile, outputFile)
        End If

    End Sub

    Public Sub Generate(citiesFile As String,
                        alternateNamesFile As String,
                        outputFile As String)

        If Not File.Exists(citiesFile) Then
            Throw New FileNotFoundException("cities15000.txt wurde nicht gefunden.", citiesFile)
        End If

        If Not File.Exists(alternateNamesFile) Then
            Throw New FileNotFoundException("alternateNamesV2.txt wurde nicht gefunden.", alternateNamesFile)
        End If

        Dim validGeoNameIds As New HashSet(Of Integer)

        For Each line As String In File.ReadLines(citiesFile)

            Dim parts As String() =
                line.Split(ControlChars.Tab)

            ' Lines with fewer than two tab fields or a non-numeric first field are skipped, and
            ' repeated IDs collapse in the set.
            If parts.Length < 2 Then Continue For

            Dim id As Integer

            If Integer.TryParse(parts(0), id) Then
                validGeoNameIds.Add(id)
            End If
        Next

        ' Creating an empty, case-insensitive map for every ID up front lets the lookup below
        ' index cities directly without a missing-key check.
        Dim cities As New Dictionary(Of Integer, Dictionary(Of String, String))

        For Each geoNameId In validGeoNameIds
            cities(geoNameId) =
                New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Next

        For Each line As String In File.ReadLines(alternateNamesFile)

            Dim parts As String() =
                line.Split(ControlChars.Tab)

            ' Rows need at least four fields: field 1 is the referenced city ID, field 2 the
            ' language and field 3 the name.
            If parts.Length < 4 Then Continue For

            Dim geoNameId As Integer

            If Not Integer.TryParse(
                parts(1),
                geoNameId) Then

                Continue For

            End If

            If Not validGeoNameIds.Contains(geoNameId) Then
                Continue For
            End If

            Dim language =
                parts(2).Trim().ToLowerInvariant()

            If Not _languages.Contains(language) Then
                Continue For
            End If

            Dim value = parts(3).Trim()

            If String.IsNullOrWhiteSpace(value) Then
                Continue For
            End If

            Dim isPreferred = False

            If parts.Length > 4 Then
                isPreferred = (parts(4).Trim() = "1")
            End If

            Dim target = cities(geoNameId)

            ' The first name seen for a language is kept unless a later row is marked preferred.
            ' For example, an unmarked "A" is stored, a later unmarked "B" is skipped, and a
            ' preferred "C" replaces it; among several preferred rows the last one wins.
            If target.ContainsKey(language) AndAlso
                Not isPreferred Then
                Continue For
            End If

            target(language) = value

        Next

        Dim outputDirectory = Path.GetDirectoryName(outputFile)

        ' A bare file name yields an empty directory, so nothing is created and the file is
        ' written relative to the current directory.
        If Not String.IsNullOrWhiteSpace(outputDirectory) Then
            Directory.CreateDirectory(outputDirectory)
        End If

        ' False overwrites any existing file, and the encoding writes a UTF-8 byte order mark.
        Using writer As New StreamWriter(
            outputFile,
            False,
            New UTF8Encoding(True))

            writer.WriteLine(
                "GeoNameId;" &
                String.Join(";", _languages.Select(Function(lang) lang.ToUpperInvariant())))

            For Each city In cities.OrderBy(Function(x) x.Key)

                ' Cities without an English name are left out entirely, even if names in other
                ' languages exist.
                If Not city.Value.ContainsKey("en") Then
                    Continue For
                End If

                Dim values As New List(Of String)

                values.Add(city.Key.ToString())

                For Each language In _languages

                    Dim value As String = ""

                    If city.Value.TryGetValue(language, value) Then
                        values.Add(EscapeCsv(value))
                    Else
                        ' Missing languages become empty fields, so every row has as many columns
                        ' as the header.
                        values.Add("")
                    End If

                Next

                writer.WriteLine(String.Join(";", values))

            Next

        End Using

    End Sub

    Private Function EscapeCsv(value As String) As String

        If value Is Nothing Then
            Return ""
        End If

        ' Values containing the separator, a quote or a line break are wrapped in quotes with
        ' inner quotes doubled, so a name containing a quoted word "x" is written with that word
        ' as ""x"" inside the outer quotes.
        If value.Contains(";") OrElse
           value.Contains("""") OrElse
           value.Contains(ControlChars.Cr) OrElse
           value.Contains(ControlChars.Lf) Then

            Return """" &
                   value.Replace("""", """""") &
                   """"
        End If

        Return value

    End Function

End Class
