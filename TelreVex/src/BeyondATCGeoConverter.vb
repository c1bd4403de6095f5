' Converts between local planar offsets in metres and latitude/longitude, using a flat-earth
' approximation around a fixed origin. Positive biasZ moves north and positive biasX moves east.
' Longitude is scaled by the cosine of the origin latitude only, so accuracy falls off with
' distance from the origin. Distance projects both points into this plane and returns the
' straight-line distance in metres.
Imports System

Public Class BeyondATCGeoConverter

    Private ReadOnly _originLat As Double
    Private ReadOnly _originLon As Double

    Private Const EarthRadius As Double = 6378137.0 ' mètres

    Public Sub New(originLatitude As Double, originLongitude As Double)
        _originLat = originLatitude
        _originLon = originLongitude
    End Sub

    Public Function BiasToLatLon(biasX As Double, biasZ As Double) As (Latitude As Double, Longitude As Double)

        ' Approximation locale WGS84
        Dim dLat As Double = biasZ / EarthRadius
        ' At an origin latitude of 60°, the cosine is 0.5, so biasX = 1000 m gives 1000 /
        ' 3189068.5 ≈ 3.1357e-4 rad, which is about 0.01797° of longitude.
        Dim dLon As Double = biasX / (EarthRadius * Math.Cos(_originLat * Math.PI / 180.0))

        Dim lat As Double = _originLat + (dLat * 180.0 / Math.PI)
        Dim lon As Double = _originLon + (dLon * 180.0 / Math.PI)

        Return New ValueTuple(Of Double, Double)(lat, lon)
    End Function

    Public Function LatLonToBias(latitude As Double, longitude As Double) As ValueTuple(Of Double, Double)

        Dim dLat As Double = (latitude - _originLat) * Math.PI / 180.0
        Dim dLon As Double = (longitude - _originLon) * Math.PI / 180.0

        Dim biasZ As Double = dLat * EarthRadius
        Dim biasX As Double = dLon * EarthRadius * Math.Cos(_originLat * Math.PI / 180.0)

        Return New ValueTuple(Of Double, Double)(biasX, biasZ)
    End Function

    ''' <summary>
    ''' The origin cancels out in the differences, but the origin-latitude cosine still scales the
    ''' east-west part.
    ''' </summary>
    Public Function Distance(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Double

        Dim A = LatLonToBias(lat1, lon1)
        Dim B = LatLonToBias(lat2, lon2)

        Dim dx As Double = A.Item1 - B.Item1
        Dim dz As Double = A.Item2 - B.Item2

        Return Math.Sqrt(dx * dx + dz * dz)
    End Function

End Class
