' Data classes that Newtonsoft.Json fills from airport JSON. Each JsonProperty attribute maps a
' camelCase key to a property, and nested lists hold the airport's gates, each gate's airlines,
' its runways and its raw taxi points. Keys missing from the JSON leave properties at their
' defaults: Nothing for strings and lists, 0 for numbers and False for Booleans.
Imports Newtonsoft.Json

Public Class BeyondATCAirport
    <JsonProperty("icaoId")>
    Public Property ICAO As String
    <JsonProperty("name")>
    Public Property Name As String
    <JsonProperty("areaCode")>
    Public Property AreaCode As String
    <JsonProperty("hasIfr")>
    Public Property HasIFR As Boolean
    ''' <summary>
    ''' The GeoJSON route export builds its BeyondATCGeoConverter from this Latitude and Longitude,
    ''' so route bias coordinates are projected around this point.
    ''' </summary>
    <JsonProperty("latitude")>
    Public Property Latitude As Double
    <JsonProperty("longitude")>
    Public Property Longitude As Double
    <JsonProperty("elevationFeet")>
    Public Property ElevationFeet As Double
    <JsonProperty("magneticVariation")>
    Public Property MagneticVariation As Double
    <JsonProperty("gates")>
    Public Property Gates As List(Of BeyondATCGate)
    <JsonProperty("runways")>
    Public Property Runways As List(Of BeyondATCRunway)
    <JsonProperty("rawTaxiPoints")>
    Public Property RawTaxiPoints As List(Of BeyondATCTaxiPoint)

End Class

Public Class BeyondATCGate
    <JsonProperty("gateType")>
    Public Property GateType As Integer

    <JsonProperty("gateName")>
    Public Property GateName As String

    <JsonProperty("gateNumber")>
    Public Property GateNumber As Integer

    <JsonProperty("gateSuffix")>
    Public Property GateSuffix As String

    <JsonProperty("radius")>
    Public Property Radius As Double

    <JsonProperty("biasX")>
    Public Property BiasX As Double

    <JsonProperty("biasZ")>
    Public Property BiasZ As Double

    <JsonProperty("heading")>
    Public Property Heading As Double

    <JsonProperty("pushback")>
    Public Property Pushback As Boolean

    <JsonProperty("airlines")>
    Public Property Airlines As List(Of BeyondATCAirline)

    ''' <summary>
    ''' Joins GateName and GateNumber with no separator and leaves out GateSuffix. Name "A" and
    ''' number 12 give "A12"; a missing name gives just "12", and a missing number reads as 0,
    ''' giving "A0".
    ''' </summary>
    Public ReadOnly Property FullName As String
        Get
            Return $"{GateName}{GateNumber}"
        End Get
    End Property
End Class

Public Class BeyondATCAirline
    <JsonProperty("airlineName")>
    Public Property AirlineName As String
End Class

Public Class BeyondATCRunway
    <JsonProperty("designation")>
    Public Property Designation As String

    <JsonProperty("primary")>
    Public Property Primary As String

    <JsonProperty("secondary")>
    Public Property Secondary As String

    <JsonProperty("widthFeet")>
    Public Property WidthFeet As Double

    <JsonProperty("lengthFeet")>
    Public Property LengthFeet As Double

    <JsonProperty("latitudeCenter")>
    Public Property LatitudeCenter As Double

    <JsonProperty("longitudeCenter")>
    Public Property LongitudeCenter As Double

    <JsonProperty("magneticBearingDegrees")>
    Public Property MagneticBearingDegrees As Double

    <JsonProperty("runwayIdentifier")>
    Public Property RunwayIdentifier As String

    <JsonProperty("reverseRunwayIdentifier")>
    Public Property ReverseRunwayIdentifier As String

    <JsonProperty("latitudeStart")>
    Public Property LatitudeStart As Double

    <JsonProperty("longitudeStart")>
    Public Property LongitudeStart As Double
End Class
