' Holds an in-memory list of airlines read from a comma-separated file and answers lookups by ICAO
' code. LoadAirlines must run first: it empties the shared list and refills it. Every lookup then
' scans that list for the first active entry whose upper-cased code matches the normalized input.
' The name, callsign and country lookups differ only in the field they return and their miss
' value, while the cabin-name lookup checks a fixed override table before the list.
' GetLanguageByICAO builds on the country lookup and maps the country name to a two-letter
' language code.
Imports System.Text
Imports Microsoft.VisualBasic.FileIO

Module AirlineDatabase
    ''' <summary>
    ''' One parsed row; ICAO is stored upper-cased so lookups can compare with plain equality once
    ''' their input is normalized the same way.
    ''' </summary>
    Public Class Airline
        Public Property Name As String
        Public Property ShortName As String
        Public Property IATA As String
        Public Property ICAO As String
        Public Property Callsign As String
        Public Property Country As String
        Public Property Active As Boolean
    End Class

    ''' <summary>
    ''' Shared by every lookup and refilled only by LoadAirlines, so any lookup made before loading
    ''' misses.
    ''' </summary>
    Dim Airlines As New List(Of Airline)()

    ''' <summary>
    ''' Clearing first makes a reload replace the list rather than append to it. If parsing throws
    ''' midway, rows added before the error stay in the list and only the log reports the failure.
    ''' </summary>
    Sub LoadAirlines(lstrFilePath As String)
        Dim lint As Integer = 0
        Try
            Airlines.Clear()
            ' Quoted-field support keeps a value such as "Foo, Inc." as one field instead of
            ' splitting it at its comma.
            Using lobjParser As New TextFieldParser(lstrFilePath, Encoding.UTF8)
                lobjParser.TextFieldType = FieldType.Delimited
                lobjParser.SetDelimiters(",")
                lobjParser.HasFieldsEnclosedInQuotes = True

                While Not lobjParser.EndOfData
                    Dim fields() As String = lobjParser.ReadFields()

                    ' Rows with fewer than eight fields are skipped and not counted, and field 0
                    ' is never stored.
                    If fields.Length >= 8 Then
                        ' Active is true only for an exact, case-sensitive "Y" in column 7; "y" or
                        ' " Y" gives False, which hides the row from every lookup.
                        Dim newAirline = New Airline With {
                            .Name = fields(1).Trim(),
                            .ShortName = fields(2).Trim(),
                            .IATA = fields(3).Trim(),
                            .ICAO = fields(4).Trim().ToUpperInvariant(),
                            .Callsign = fields(5).Trim(),
                            .Country = fields(6).Trim(),
                            .Active = (fields(7) = "Y")
                        }
                        Airlines.Add(newAirline)
                        lint += 1
                    End If
                End While

                WriteLog("Airline database loaded: " & lint & " entries.")
            End Using

        Catch ex As Exception
            WriteLog("Error loading Airline database entries: " & ex.Message)
        End Try
    End Sub

    Function GetAirlineNameByICAO(icao As String) As String
        ' Blank or null input returns an empty string, not the Unknown text.
        If String.IsNullOrWhiteSpace(icao) Then Return ""

        icao = icao.Trim().ToUpperInvariant()

        ' Inactive rows never match, and when several active rows share a code the first in file
        ' order wins.
        Dim result = Airlines.FirstOrDefault(Function(x) x.ICAO = icao AndAlso x.Active)

        If result IsNot Nothing Then
            Return result.Name
        Else
            ' The message shows the normalized code, so " swr " reports as "Unknown (SWR)".
            Return $"Unknown ({icao})"
        End If
    End Function

    Function GetCallSignByICAO(icao As String) As String
        If String.IsNullOrWhiteSpace(icao) Then Return ""

        icao = icao.Trim().ToUpperInvariant()

        Dim result = Airlines.FirstOrDefault(Function(x) x.ICAO = icao AndAlso x.Active)

        If result IsNot Nothing Then
            Return result.Callsign 
        Else
            Return $"Unknown ({icao})"
        End If
    End Function

    Function GetCabinAirlineNameByICAO(icao As String) As String
        If String.IsNullOrWhiteSpace(icao) Then Return ""

        icao = icao.Trim().ToUpperInvariant()

        ' These fixed names are returned before the list is searched, so they apply even when the
        ' code is absent or inactive in the file.
        Select Case icao
            Case "SWR" : Return "SWISS"
            Case "SAS" : Return "SAS"
            Case "PIA" : Return "PIA"
            Case "TAP" : Return "TAP Air Portugal"
            Case "VRN" : Return "Varig"
            Case "BOV" : Return "BoA"
            Case "CCB" : Return "CARICOM Airways"
            Case "AIC" : Return "Air India"
            Case "GLG" : Return "Aerogal"
            
        End Select

        Dim result = Airlines.FirstOrDefault(Function(x) x.ICAO = icao AndAlso x.Active)

        If result IsNot Nothing Then
            Return result.Name.Trim()
        Else
            Return $"Unknown ({icao})"
        End If
    End Function

    Function GetCountryByICAO(icao As String) As String
        If String.IsNullOrWhiteSpace(icao) Then Return ""

        icao = icao.Trim().ToUpperInvariant()

        Dim result = Airlines.FirstOrDefault(Function(x) x.ICAO = icao AndAlso x.Active)

        If result IsNot Nothing Then
            Return result.Country
        Else
            ' Unlike the other lookups, a miss returns an empty string, which sends
            ' GetLanguageByICAO to its English fallback.
            Return ""
        End If
    End Function
    Public Function GetLanguageByICAO(icao As String) As String
        ' Lower-casing makes the match ignore the file's capitalisation: "Czechia" becomes
        ' "czechia" and yields "cs", and an unknown code gives "" and ends in Case Else.
        Dim country As String = GetCountryByICAO(icao).Trim().ToLowerInvariant()
        Dim lang As String
        Select Case country
            ' --- German ---
            Case "switzerland", "germany", "austria"
                lang = "de"

            ' --- French ---
            Case "france"
                lang = "fr"

            ' --- Italian ---
            Case "italy"
                lang = "it"

            ' --- Spanish ---
            Case "spain"
                lang = "es"

            ' --- Portuguese ---
            Case "portugal"
                lang = "pt"

            ' --- Dutch ---
            Case "netherlands"
                lang = "nl"

            ' --- Polish ---
            Case "poland"
                lang = "pl"

            ' --- Czech ---
            Case "czech republic", "czechia"
                lang = "cs"

            ' --- Slovak ---
            Case "slovakia"
                lang = "sk"

            ' --- Hungarian ---
            Case "hungary"
                lang = "hu"

            ' --- Romanian ---
            Case "romania"
                lang = "ro"

            ' --- Bulgarian ---
            Case "bulgaria"
                lang = "bg"

            ' --- Croatian ---
            Case "croatia"
                lang = "hr"

            ' --- Slovenian ---
            Case "slovenia"
                lang = "sl"

            ' --- Serbian ---
            Case "serbia"
                lang = "sr"

            ' --- Greek ---
            Case "greece"
                lang = "el"

            ' --- Danish ---
            Case "denmark"
                lang = "da"

            ' --- Swedish ---
            Case "sweden"
                lang = "sv"

            ' --- Norwegian ---
            Case "norway"
                lang = "no"

            ' --- Finnish ---
            Case "finland"
                lang = "fi"

            ' --- Turkish ---
            Case "turkey"
                lang = "tr"

            ' --- English (default for UK, Ireland, US, Canada, Australia, NZ) ---
            Case "united kingdom", "ireland", "united states", "canada", "australia", "new zealand"
                lang = "en"

            ' --- Default fallback ---
            Case Else
                ' Any country not listed, including an empty one, maps to "en", so every path
                ' assigns a non-empty code.
                lang = "en"
        End Select

        Return lang
    End Function
    Private Function SplitCSVLine(line As String) As String()
        Dim result As New List(Of String)
        Dim sb As New StringBuilder()
        Dim inQuotes = False

        For Each ch As Char In line
            If ch = ControlChars.Quote Then
                inQuotes = Not inQuotes
            ElseIf ch = ","c AndAlso Not inQuotes Then
                result.Add(sb.ToString())
                sb.Clear()
            Else
                sb.Append(ch)
            End If
        Next

        result.Add(sb.ToString())
        Return result.ToArray()
    End Function

End Module
