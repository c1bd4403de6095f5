' Maps one taxi point from a Beyond ATC airport JSON file onto properties, using the JSON key
' names given in the JsonProperty attributes.
Imports Newtonsoft.Json

''' <summary>
''' Unterstützt das Einlesen von Beyond ATC-Airports
''' </summary>
Public Class BeyondATCTaxiPoint

    <JsonProperty("guid")>
    Public Property Guid As String

    <JsonProperty("isTerminus")>
    Public Property IsTerminus As Boolean

    <JsonProperty("pointType")>
    Public Property PointType As Integer

    <JsonProperty("orientation")>
    Public Property Orientation As Integer

    <JsonProperty("biasX")>
    Public Property BiasX As Double

    <JsonProperty("biasZ")>
    Public Property BiasZ As Double

    ''' <summary>
    ''' Is Nothing when the JSON has no connections key, until BeyondATCParser.ValidateAirport
    ''' replaces it with an empty list.
    ''' </summary>
    <JsonProperty("connections")>
    Public Property Connections As List(Of BeyondATCConnection)

End Class
