' Converts taxi routes into GeoJSON text. Each public export projects route points from the
' airport's local X/Z bias plane to latitude and longitude, using a BeyondATCGeoConverter built on
' the airport reference position, and wraps them as one LineString Feature in a FeatureCollection.
' The BeyondATC route first passes through BuildRoundedPoints, which replaces interior corners
' with sampled quadratic Bezier arcs, and also collects taxiway names. The two MSFS facility
' exports keep node positions unrounded and put the parking position first for departures or last
' for arrivals.
Imports Newtonsoft.Json.Linq

Public Class BeyondATCGeoJsonExporter
    ''' <summary>
    ''' Mutable X/Z pair that the rounding helpers produce and the export passes to BiasToLatLon.
    ''' </summary>
    Private Class RoutePoint
        Public Property X As Double
        Public Property Z As Double
    End Class

    Public Shared Function ExportRouteToGeoJson(route As BeyondATCTaxiRoute, airport As BeyondATCAirport) As String
        ' A null or node-less route gives an empty string rather than an empty FeatureCollection,
        ' so callers must check for it before parsing.
        If route Is Nothing OrElse route.Nodes.Count = 0 Then Return ""

        Dim geoConv = New BeyondATCGeoConverter(airport.Latitude, airport.Longitude)
        Dim arr As New JArray()

        ' Corners use a radius of at most 35 bias units and 6 steps, so each rounded interior node
        ' becomes 7 points: the two tangent points plus 5 curve samples.
        Dim roundedPts = BuildRoundedPoints(route.Nodes, 35.0, 6)
        For Each p In roundedPts
            Dim geo = geoConv.BiasToLatLon(p.X, p.Z)
            ' GeoJSON positions are ordered [longitude, latitude], the reverse of the usual
            ' lat/lon order.
            arr.Add(New JArray(geo.Longitude, geo.Latitude))
        Next

        ' Names come from every edge listed on each route node and skip blanks; the set ignores
        ' case, so "A" and "a" appear once.
        Dim taxiways As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each node In route.Nodes
            For Each edge In node.Edges
                If Not String.IsNullOrWhiteSpace(edge.Taxiway) Then
                    taxiways.Add(edge.Taxiway)
                End If
            Next
        Next

        ' The route's Length is copied as given and not recomputed from the rounded points.
        Dim feature As New JObject From {
            {"type", "Feature"},
            {"properties", New JObject From {
                {"length", route.Length},
                {"taxiways", New JArray(taxiways)}
            }},
            {"geometry", New JObject From {
                {"type", "LineString"},
                {"coordinates", arr}
            }}
        }
        Return (New JObject From {
            {"type", "FeatureCollection"},
            {"features", New JArray(feature)}
        }).ToString()
    End Function

    ''' <summary>
    ''' Builds the departure line from the parking position, then each node in list order, with no
    ''' corner rounding; "nodes" counts only route nodes, so the line has nodes + 1 positions.
    ''' </summary>
    Public Shared Function ExportFacilityDepartureRouteToGeoJson(route As List(Of MSFSFacilityTaxiGraph.Node),
                                                                 airportLatitude As Double,
                                                                 airportLongitude As Double,
                                                                 parkingBiasX As Double,
                                                                 parkingBiasZ As Double) As String
        If route Is Nothing OrElse route.Count = 0 Then Return ""

        Dim geoConv = New BeyondATCGeoConverter(airportLatitude, airportLongitude)
        Dim arr As New JArray()

        ' Start the line at the parking spot.
        Dim parkingGeo = geoConv.BiasToLatLon(parkingBiasX, parkingBiasZ)
        arr.Add(New JArray(parkingGeo.Longitude, parkingGeo.Latitude))

        For Each n In route
            Dim geo = geoConv.BiasToLatLon(n.BiasX, n.BiasZ)
            arr.Add(New JArray(geo.Longitude, geo.Latitude))
        Next

        Dim feature As New JObject From {
            {"type", "Feature"},
            {"properties", New JObject From {
                {"source", "MSFS Facility Mobile"},
                {"nodes", route.Count}
            }},
            {"geometry", New JObject From {
                {"type", "LineString"},
                {"coordinates", arr}
            }}
        }

        Return (New JObject From {
            {"type", "FeatureCollection"},
            {"features", New JArray(feature)}
        }).ToString()
    End Function

    ''' <summary>
    ''' Builds the arrival line as the mirror of the departure export: nodes in list order, then the
    ''' parking position last, with no rounding.
    ''' </summary>
    Public Shared Function ExportFacilityArrivalRouteToGeoJson(route As List(Of MSFSFacilityTaxiGraph.Node),
                                                               airportLatitude As Double,
                                                               airportLongitude As Double,
                                                               parkingBiasX As Double,
                                                               parkingBiasZ As Double) As String
        If route Is Nothing OrElse route.Count = 0 Then Return ""

        Dim geoConv = New BeyondATCGeoConverter(airportLatitude, airportLongitude)
        Dim arr As New JArray()

        ' Route nodes come first.
        For Each n In route
            Dim geo = geoConv.BiasToLatLon(n.BiasX, n.BiasZ)
            arr.Add(New JArray(geo.Longitude, geo.Latitude))
        Next

        ' End the line at the parking spot.
        Dim parkingGeo = geoConv.BiasToLatLon(parkingBiasX, parkingBiasZ)
        arr.Add(New JArray(parkingGeo.Longitude, parkingGeo.Latitude))

        Dim feature As New JObject From {
            {"type", "Feature"},
            {"properties", New JObject From {
                {"source", "MSFS Facility Arrival"},
                {"nodes", route.Count}
            }},
            {"geometry", New JObject From {
                {"type", "LineString"},
                {"coordinates", arr}
            }}
        }

        Return (New JObject From {
            {"type", "FeatureCollection"},
            {"features", New JArray(feature)}
        }).ToString()
    End Function

    Private Shared Function BuildRoundedPoints(nodes As List(Of BeyondATCTaxiGraph.TaxiNode),
                                               radius As Double,
                                               steps As Integer) As List(Of RoutePoint)
        Dim pts As New List(Of RoutePoint)

        ' With fewer than three nodes there is no interior corner, so positions are copied
        ' unchanged; an empty list returns an empty list.
        If nodes.Count < 3 Then
            For Each n In nodes
                pts.Add(New RoutePoint With {.X = n.BiasX, .Z = n.BiasZ})
            Next
            Return pts
        End If

        ' Keep the first node.
        pts.Add(New RoutePoint With {.X = nodes(0).BiasX, .Z = nodes(0).BiasZ})

        ' Only indices 1 to Count - 2 are rounded, so the first and last nodes keep their exact
        ' positions.
        For i = 1 To nodes.Count - 2
            Dim prevNode = nodes(i - 1)
            Dim curNode = nodes(i)
            Dim nextNode = nodes(i + 1)

            ' Example: segments of 50 and 200 units give r = min(35, 50 * 0.4) = 20, while 100 and
            ' 200 give 40, which is capped to 35. Two corners sharing a segment use at most 80% of
            ' it, so their tangent points never cross.
            Dim distPrev = Distance(prevNode.BiasX, prevNode.BiasZ, curNode.BiasX, curNode.BiasZ)
            Dim distNext = Distance(curNode.BiasX, curNode.BiasZ, nextNode.BiasX, nextNode.BiasZ)

            ' Bound the curve inside both adjacent segments.
            Dim r = Math.Min(radius, Math.Min(distPrev, distNext) * 0.4)
            ' Segments shorter than 2.5 units (2.5 * 0.4 = 1), including repeated nodes at one
            ' spot, keep the node as a single sharp point.
            If r <= 1 Then
                pts.Add(New RoutePoint With {.X = curNode.BiasX, .Z = curNode.BiasZ})
                Continue For
            End If

            ' p1 lies r back along the incoming segment and p2 lies r forward along the outgoing
            ' one, inside both segments because r is at most 0.4 of each length.
            Dim p1 = PointAlong(curNode.BiasX, curNode.BiasZ, prevNode.BiasX, prevNode.BiasZ, r)
            Dim p2 = PointAlong(curNode.BiasX, curNode.BiasZ, nextNode.BiasX, nextNode.BiasZ, r)

            ' Sample the quadratic Bezier for this corner.
            pts.Add(p1)
            ' VB's / gives a Double, so tt runs from 1/6 to 5/6; the end values are left out
            ' because p1 and p2 are added separately. With the corner node as control point, the
            ' arc misses the node: at tt = 0.5 it is 0.25·p1 + 0.5·node + 0.25·p2.
            For t = 1 To steps - 1
                Dim tt = t / steps
                pts.Add(QuadraticBezier(p1, New RoutePoint With {.X = curNode.BiasX, .Z = curNode.BiasZ}, p2, tt))
            Next
            pts.Add(p2)
        Next

        ' Keep the last node.
        Dim last = nodes(nodes.Count - 1)
        pts.Add(New RoutePoint With {.X = last.BiasX, .Z = last.BiasZ})
        Return pts
    End Function

    Private Shared Function BuildRoundedFacilityPoints(nodes As List(Of MSFSFacilityTaxiGraph.Node),
                                                       radius As Double,
                                                       steps As Integer) As List(Of RoutePoint)
        Dim pts As New List(Of RoutePoint)

        If nodes Is Nothing OrElse nodes.Count = 0 Then Return pts

        If nodes.Count < 3 Then
            For Each n In nodes
                pts.Add(New RoutePoint With {.X = n.BiasX, .Z = n.BiasZ})
            Next
            Return pts
        End If

        ' Keep the first node.
        pts.Add(New RoutePoint With {.X = nodes(0).BiasX, .Z = nodes(0).BiasZ})

        For i = 1 To nodes.Count - 2
            Dim prevNode = nodes(i - 1)
            Dim curNode = nodes(i)
            Dim nextNode = nodes(i + 1)

            Dim distPrev = Distance(prevNode.BiasX, prevNode.BiasZ, curNode.BiasX, curNode.BiasZ)
            Dim distNext = Distance(curNode.BiasX, curNode.BiasZ, nextNode.BiasX, nextNode.BiasZ)

            Dim r = Math.Min(radius, Math.Min(distPrev, distNext) * 0.4)
            If r <= 1 Then
                pts.Add(New RoutePoint With {.X = curNode.BiasX, .Z = curNode.BiasZ})
                Continue For
            End If

            Dim p1 = PointAlong(curNode.BiasX, curNode.BiasZ, prevNode.BiasX, prevNode.BiasZ, r)
            Dim p2 = PointAlong(curNode.BiasX, curNode.BiasZ, nextNode.BiasX, nextNode.BiasZ, r)

            pts.Add(p1)
            For t = 1 To steps - 1
                Dim tt = t / steps
                pts.Add(QuadraticBezier(p1, New RoutePoint With {.X = curNode.BiasX, .Z = curNode.BiasZ}, p2, tt))
            Next
            pts.Add(p2)
        Next

        Dim last = nodes(nodes.Count - 1)
        pts.Add(New RoutePoint With {.X = last.BiasX, .Z = last.BiasZ})
        Return pts
    End Function

    ''' <summary>
    ''' Moves dist units from (x1, z1) toward (x2, z2); dist is not clamped to the segment length.
    ''' Coincident points have no direction, so the start point is returned.
    ''' </summary>
    Private Shared Function PointAlong(x1 As Double, z1 As Double,
                                       x2 As Double, z2 As Double,
                                       dist As Double) As RoutePoint
        Dim dx = x2 - x1
        Dim dz = z2 - z1
        Dim len = Math.Sqrt(dx * dx + dz * dz)
        If len = 0 Then Return New RoutePoint With {.X = x1, .Z = z1}
        Return New RoutePoint With {
            .X = x1 + dx / len * dist,
            .Z = z1 + dz / len * dist
        }
    End Function

    ''' <summary>
    ''' Evaluates (1-t)²·p0 + 2(1-t)t·p1 + t²·p2 on each axis; t = 0 gives p0 and t = 1 gives p2.
    ''' </summary>
    Private Shared Function QuadraticBezier(p0 As RoutePoint,
                                            p1 As RoutePoint,
                                            p2 As RoutePoint,
                                            t As Double) As RoutePoint
        Dim mt = 1 - t
        Return New RoutePoint With {
            .X = mt * mt * p0.X + 2 * mt * t * p1.X + t * t * p2.X,
            .Z = mt * mt * p0.Z + 2 * mt * t * p1.Z + t * t * p2.Z
        }
    End Function

    ''' <summary>
    ''' Straight-line distance in the X/Z plane, used to size the corner radii.
    ''' </summary>
    Private Shared Function Distance(x1 As Double, z1 As Double, x2 As Double, z2 As Double) As Double
        Dim dx = x2 - x1
        Dim dz = z2 - z1
        Return Math.Sqrt(dx * dx + dz * dz)
    End Function

End Class
