''' <summary>
''' Plain property classes that Newtonsoft.Json fills from JSON text: the Overpass classes hold
''' query elements, whose geometry lists nodes in order, and FeatureCollection, Feature and Geometry
''' model the GeoJSON that is deserialized and checked for a properties icao entry.
''' </summary>
Public Class OverpassResponse
    Public Property version As Double
    Public Property generator As String
    Public Property elements As List(Of OverpassElement)
End Class

Public Class OverpassElement
    Public Property type As String
    Public Property id As Long
    Public Property geometry As List(Of OverpassNode)
    Public Property tags As Dictionary(Of String, String)
    Public Property lat As Double
    Public Property lon As Double
End Class

Public Class OverpassNode
    Public Property lat As Double
    Public Property lon As Double
End Class

Public Class FeatureCollection
    Public Property type As String
    Public Property features As List(Of Feature)
End Class

Public Class Feature
    Public Property type As String
    Public Property properties As Dictionary(Of String, String)
    Public Property geometry As Geometry
End Class

Public Class Geometry
    Public Property type As String
    ''' <summary>
    ''' Typed as Object so a LineString can hold a jagged Double array of pairs, longitude first as
    ''' GeoJSON requires.
    ''' </summary>
    Public Property coordinates As Object ' 动态支持嵌套LineString结构
End Class
