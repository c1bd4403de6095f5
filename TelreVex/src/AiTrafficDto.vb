''' <summary>
''' Turns a raw AI traffic record from frmMain.AiTrafficStruct into a display-ready object.
''' Position, heading and ground state are copied, and the three text fields are cleaned. A single
''' label is then chosen for showing the aircraft: a usable ATC id first, then the airline, then a
''' shortened aircraft title, then a fixed text.
''' </summary>
Public Class AiTrafficDto
    Public Property AtcId As String
    Public Property AircraftTitle As String
    Public Property AtcAirline As String
    Public Property DisplayLabel As String
    Public Property Latitude As Double
    Public Property Longitude As Double
    Public Property Altitude As Double
    Public Property Heading As Double
    Public Property IsOnGround As Boolean

    Public Sub New(s As frmMain.AiTrafficStruct)
        Me.Latitude = s.Latitude
        Me.Longitude = s.Longitude
        Me.Altitude = s.Altitude
        Me.Heading = s.Heading
        Me.IsOnGround = (s.OnGround <> 0)

        ' NUL characters are stripped and the id and airline are uppercased. A field that is
        ' Nothing becomes an empty string.
        Dim airline As String = If(s.AtcAirline IsNot Nothing, s.AtcAirline.Replace(ChrW(0), "").Trim().ToUpper(), "")
        Dim atcId As String = If(s.AtcId IsNot Nothing, s.AtcId.Replace(ChrW(0), "").Trim().ToUpper(), "")
        Dim aircraftTitle As String = If(s.AircraftTitle IsNot Nothing, s.AircraftTitle.Replace(ChrW(0), "").Trim(), "")

        ' A string that still starts with a control character after trimming is treated as junk
        ' and blanked.
        If airline.Length > 0 AndAlso airline(0) < " "c Then airline = ""
        If atcId.Length > 0 AndAlso atcId(0) < " "c Then atcId = ""
        If aircraftTitle.Length > 0 AndAlso aircraftTitle(0) < " "c Then aircraftTitle = ""

        Dim displayLabel As String = ""

        ' An id counts only if it is longer than three characters and has no hyphen. For example,
        ' N123AB is used, while D-ABCD falls through to the airline.
        If Not String.IsNullOrEmpty(atcId) AndAlso atcId.Length > 3 AndAlso Not atcId.Contains("-") Then
            displayLabel = atcId
        ElseIf Not String.IsNullOrEmpty(airline) Then
            displayLabel = airline & " (AI)"
        ElseIf Not String.IsNullOrEmpty(aircraftTitle) Then
            If aircraftTitle.Contains("_") Then
                Dim parts As String() = aircraftTitle.Split("_"c)
                ' For a title with three or more underscore parts, such as X_a320_abc, the result
                ' is "a320 ABC". Two parts, such as Foo_Bar, give just "Foo".
                If parts.Length >= 3 Then
                    displayLabel = parts(1) & " " & parts(2).ToUpper()
                Else
                    displayLabel = parts(0)
                End If
            Else
                displayLabel = If(aircraftTitle.Length > 15, aircraftTitle.Substring(0, 15), aircraftTitle)
            End If
        Else
            displayLabel = "AI TRAFFIC"
        End If

        Me.AtcAirline = airline
        Me.AircraftTitle = aircraftTitle
        Me.DisplayLabel = displayLabel

        ' AtcId ends up equal to DisplayLabel, not the cleaned id.
        Me.AtcId = displayLabel
    End Sub
End Class
