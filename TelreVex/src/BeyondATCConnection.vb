Imports Newtonsoft.Json

''' <summary>
''' Ein Bereich, um Daten aus Beyond ATC zu lesen
''' </summary>
Public Class BeyondATCConnection

    ''' <summary>
    ''' Mapped from the JSON key icao. Renaming the property keeps that key.
    ''' </summary>
    <JsonProperty("icao")>
    Public Property Taxiway As String

    <JsonProperty("isGate")>
    Public Property IsGate As Boolean

    <JsonProperty("widthFeet")>
    Public Property WidthFeet As Double

    <JsonProperty("pathType")>
    Public Property PathType As Integer

    ''' <summary>
    ''' Matches a BeyondATCTaxiPoint.Guid.
    ''' </summary>
    <JsonProperty("taxiPointGuid")>
    Public Property TaxiPointGuid As String

End Class
