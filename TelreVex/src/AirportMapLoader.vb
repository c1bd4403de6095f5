Imports System.IO
Imports System.Text
Imports System.Threading.Tasks
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class AirportMapLoader
    ''' <summary>
    ''' Returns two hold-short LineStrings, one at each end of the runway's first-to-last node axis.
    ''' Precondition: geometry has at least one node, since First throws on an empty list.
    ''' </summary>
    Private Shared Function GenerateHoldShorts(runway As OverpassElement) As List(Of Feature)
        Dim lstFeatures As New List(Of Feature)
        Dim p1 = runway.geometry.First()
        Dim p2 = runway.geometry.Last()
        Dim holdShortOffset As Double = 0.0009

        Dim deltaX = p2.lon - p1.lon
        Dim deltaY = p2.lat - p1.lat
        ' Distance is taken in raw lon/lat units as a flat plane, with no latitude correction.
        Dim length = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
        ' A zero-length runway would make ratio infinite, so it yields no features.
        If length = 0 Then Return lstFeatures

        ' The offset along the axis is always 0.0009 coordinate units. For a delta of (0.03,
        ' 0.04), length is 0.05 and ratio is 0.018, giving an offset of (0.00054, 0.00072).
        Dim ratio = holdShortOffset / length
        Dim runwayRef = If(runway.tags IsNot Nothing AndAlso runway.tags.ContainsKey("ref"), runway.tags("ref"), "unknown")

        ' 起始延长
        Dim extStartLon = p1.lon + deltaX * ratio
        ' Moves inward from p1 toward p2, so the line runs from inside the runway to its start.
        Dim extStartLat = p1.lat + deltaY * ratio

        lstFeatures.Add(New Feature With {
            .type = "Feature",
            .properties = New Dictionary(Of String, String) From {
                {"aeroway", "hold_short"},
                {"ref", runwayRef & "_start"}
            },
            .geometry = New Geometry With {
                .type = "LineString",
                .coordinates = New Double()() {
                    New Double() {extStartLon, extStartLat},
                    New Double() {p1.lon, p1.lat}
                }
            }
        })

        ' 结尾延长
        Dim extEndLon = p2.lon - deltaX * ratio
        ' Moves inward from p2 toward p1, mirroring the start line.
        Dim extEndLat = p2.lat - deltaY * ratio

        lstFeatures.Add(New Feature With {
            .type = "Feature",
            .properties = New Dictionary(Of String, String) From {
                {"aeroway", "hold_short"},
                {"ref", runwayRef & "_end"}
            },
            .geometry = New Geometry With {
                .type = "LineString",
                .coordinates = New Double()() {
                    New Double() {extEndLon, extEndLat},
                    New Double() {p2.lon, p2.lat}
                }
            }
        })
        Return lstFeatures
    End Function

    ''' <summary>
    ''' Checks if a valid ICAO.geojson already exists in the webroot directory.
    ''' </summary>
    ''' <param name="lstrAirportIcao">Airport ICAO code, e.g., KJFK, UUEE.</param>
    ''' <returns>True if the file exists and contains a valid ICAO node; otherwise, False.</returns>
    Public Shared Function IsAirportGeoJsonValid(lstrAirportIcao As String, lstrWebRoot As String) As Boolean
        ' The file name is upper-cased, and a Nothing ICAO throws here, outside the Try.
        Dim lstrFilePath = Path.Combine(lstrWebRoot, $"{lstrAirportIcao.ToUpperInvariant()}.geojson")

        ' 如果文件不存在，视为无效
        If Not File.Exists(lstrFilePath) Then
            Return False
        End If

        Try
            ' 读取并反序列化 GeoJSON 文件
            Dim lstrFullText As String = File.ReadAllText(lstrFilePath, Encoding.UTF8)
            ' An empty file deserializes to Nothing. The later member access then throws and is
            ' caught as invalid.
            Dim lcol As FeatureCollection = JsonConvert.DeserializeObject(Of FeatureCollection)(lstrFullText)

            ' 检查是否存在包含 properties.icao 的节点
            If lcol.features IsNot Nothing AndAlso lcol.features.Count > 0 Then
                ' 取第一个包含 icao 字段的节点
                Dim colFirstNode = lcol.features.FirstOrDefault(Function(f) f.properties.ContainsKey("icao"))

                ' Only the first feature with an icao key is compared, and case is ignored.
                If colFirstNode IsNot Nothing Then
                    ' 验证第一个节点的 icao 是否匹配
                    If colFirstNode.properties("icao").ToString().Equals(lstrAirportIcao, StringComparison.InvariantCultureIgnoreCase) Then
                        Return True
                    End If
                End If
            End If

        Catch ex As Exception
            ' 如果 JSON 文件格式错误或发生异常，认为文件无效
            Return False
        End Try

        ' 默认情况下，返回无效
        Return False
    End Function

    ''' <summary>
    ''' Makes sure a valid GeoJSON file exists for the given airport ICAO, updating it otherwise.
    ''' </summary>
    ''' <param name="lstrIcao">The airport ICAO code (e.g., "KJFK").</param>
    Public Shared Async Function LoadAirportGeoJsonIfNeeded(lstrIcao As String) As Task
        ' Step 1: Check if the GeoJSON file already exists and is valid
        Dim lstrWebRoot As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "webroot")
        ' The map is fetched only when the local file is missing, unreadable or belongs to another
        ' airport.
        If IsAirportGeoJsonValid(lstrIcao, lstrWebRoot) Then
            Return
        End If

        ' Step 2: Update the GeoJSON file using UpdateGeoJson
        Await modNetwork.UpdateAirportGeoJson(lstrIcao)
    End Function

    ''' <summary>
    ''' Instance entry point that delegates to the shared loader.
    ''' </summary>
    Public Async Function InitAirportGeoJson(lstrIcao As String) As Task
        ' Step 1: Make sure the GeoJSON file is available
        Dim lstrWebRoot As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "webroot")
        Await AirportMapLoader.LoadAirportGeoJsonIfNeeded(lstrIcao)
    End Function
End Class
