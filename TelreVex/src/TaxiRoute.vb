' Reads an airport's gates, taxi nodes and taxi paths, either from an XML description or from
' binary .bgl scenery files, and stores the result as JSON in a cache folder next to the
' executable. To find the files, it reads a simulator's UserCfg.opt for the installed-packages
' folder, then matches ICAO codes against .bgl file names. GetAirportOffset or
' FindAirportOffsetSDK turns a file and ICAO into a byte offset by scanning for a 0x3C 0x00 marker
' followed by the ICAO. LoadGates, LoadTaxiNodes and LoadTaxiPaths take that offset, read the
' pointer table at offset + 16 and jump to the section they need. Each reader opens its own
' stream, and LogLock is the only shared field.
Imports System.Text
Imports System.Text.Json
Imports System.IO
Imports System.Xml.Linq

Public Class TaxiRoute
    ' Ein Lock-Objekt, um sicherzustellen, dass nur ein Thread gleichzeitig auf die Datei schreibt
    Private Shared ReadOnly LogLock As New Object()

    ''' <summary>
    ''' A taxiway point. Index is its position in the point list, and paths refer to points by this
    ''' number.
    ''' </summary>
    Public Class TaxiNode
        Public Property Index As Integer
        Public Property Latitude As Double
        Public Property Longitude As Double
    End Class

    ''' <summary>
    ''' A taxiway segment between two TaxiNode indices. The XML and binary loaders fill only the
    ''' start, end and Name, so Type and NameIndex stay 0.
    ''' </summary>
    Public Class TaxiPath
        Public Property StartNodeIndex As Integer
        Public Property EndNodeIndex As Integer
        Public Property Type As Integer
        Public Property NameIndex As Integer
        Public Property Name As String
    End Class

    ''' <summary>
    ''' A parking spot. The XML loader fills it from attributes, and LoadGates fills it from the raw
    ''' parking bytes.
    ''' </summary>
    Public Class GateInfo
        Public Property Name As String
        Public Property Number As String
        Public Property Latitude As Double
        Public Property Longitude As Double
        ''' <summary>
        ''' Computed on every read and never stored, so after a JSON round trip it is rebuilt from
        ''' Name and Number. For example, Name "GATE" and Number "12" give "GATE 12".
        ''' </summary>
        Public ReadOnly Property FullName As String
            Get
                Return $"{Name} {Number}"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The unit that is cached. SaveToCache writes one file per ICAO, and LoadFromCache reads it
    ''' back into this shape.
    ''' </summary>
    Public Class AirportData
        Public Property ICAO As String
        Public Property Gates As New List(Of GateInfo)
        Public Property TaxiNodes As New List(Of TaxiNode)
        Public Property TaxiPaths As New List(Of TaxiPath)
    End Class

    ''' <summary>
    ''' Returns Nothing when no Airport element has a matching ident. Otherwise it returns a fresh
    ''' AirportData whose lists hold, in document order, every parking spot, point and path found
    ''' under that airport.
    ''' </summary>
    Public Function ParseAirportXml(xmlPath As String, targetIcao As String) As AirportData
        Dim airport As New AirportData With {.ICAO = targetIcao}

        Dim doc As XDocument = XDocument.Load(xmlPath)
        ' The ident comparison is exact and case-sensitive, and only the first matching Airport
        ' element is used.
        Dim xAirport = doc.Descendants("Airport").FirstOrDefault(Function(n) n.Attribute("ident")?.Value = targetIcao)
        If xAirport Is Nothing Then Return Nothing

        ' 1. Gates laden
        For Each g In xAirport.Descendants("TaxiwayParking")
            Dim gate As New GateInfo With {
            .Name = g.Attribute("name")?.Value,
            .Number = g.Attribute("number")?.Value,
            .Latitude = Double.Parse(g.Attribute("lat")?.Value, Globalization.CultureInfo.InvariantCulture),
            .Longitude = Double.Parse(g.Attribute("lon")?.Value, Globalization.CultureInfo.InvariantCulture)
        }
            airport.Gates.Add(gate)
        Next

        ' 2. Punkte laden
        For Each p In xAirport.Descendants("TaxiwayPoint")
            ' Points are stored at their own index, not in reading order. The list is padded with
            ' Nothing up to that index, so indices 0 and 3 alone give a list of four entries with
            ' slots 1 and 2 left Nothing.
            Dim idx = Integer.Parse(p.Attribute("index").Value)
            While airport.TaxiNodes.Count <= idx
                airport.TaxiNodes.Add(Nothing)
            End While
            airport.TaxiNodes(idx) = New TaxiNode With {
            .Index = idx,
            .Latitude = Double.Parse(p.Attribute("lat").Value, Globalization.CultureInfo.InvariantCulture),
            .Longitude = Double.Parse(p.Attribute("lon").Value, Globalization.CultureInfo.InvariantCulture)
        }
        Next

        ' 3. Pfade laden
        For Each pt In xAirport.Descendants("TaxiwayPath")
            ' start and end are read as point indices into TaxiNodes. The name attribute may be
            ' missing, which leaves Name as Nothing.
            airport.TaxiPaths.Add(New TaxiPath With {
            .StartNodeIndex = Integer.Parse(pt.Attribute("start").Value),
            .EndNodeIndex = Integer.Parse(pt.Attribute("end").Value),
            .Name = pt.Attribute("name")?.Value
        })
        Next

        Return airport
    End Function

    ' Holt alle im System registrierten Pfade für einen Simulator
    Public Shared Function GetPackagePaths(simName As String) As List(Of String)
        ' Simulator names with no case of their own, including the last listed name, return this
        ' empty list.
        Dim paths As New List(Of String)

        Select Case simName
            Case "MSFS 2020"
                paths = GetMSFSPaths("2020")
            Case "MSFS 2024"
                paths = GetMSFSPaths("2024")
            Case "X-Plane 12"
                ' X-Plane 12 schreibt ihre nativen Daten direkt in die apt.dat (meist in Custom Scenery)
                ' Hier suchen wir nur die standardmäßige apt.dat als Fallback, 
                ' um den Airport zu identifizieren.
                Dim xplanePath = "C:\X-Plane 12\Resources\default scenery\default apt.dat"
                ' The path is added only if the file exists, so a missing installation gives an
                ' empty list rather than a wrong path.
                If File.Exists(xplanePath) Then paths.Add(xplanePath)
            Case "Prepar3D v5"
        End Select

        Return paths
    End Function

    ''' <summary>
    ''' Returns the existing package subfolders for the given version. Any version other than "2020"
    ''' or "2024" leaves optPath empty, so the user gets a message box and an empty list.
    ''' </summary>
    Private Shared Function GetMSFSPaths(version As String) As List(Of String)
        Dim paths As New List(Of String)
        Dim localAppData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim roamingAppData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        Dim optPath = ""

        ' Da in Version2020 UserCfg.opt sowohl im Roaming und im LokalAPPDATA verwendet werden kann
        ' hier die Ermittlung: zuerst Store, sonst Steam
        If version = "2020" Then
            ' For "2020" the LocalApplicationData package path is preferred, and the roaming path
            ' is taken without checking that it exists. The File.Exists test below then catches
            ' the case where neither is present.
            Dim store = Path.Combine(localAppData, "Packages\Microsoft.FlightSimulator_8wekyb3d8bbwe\LocalCache\UserCfg.opt")
            Dim steam = Path.Combine(roamingAppData, "Microsoft Flight Simulator\UserCfg.opt")
            If File.Exists(store) Then
                optPath = store
            Else
                optPath = steam
            End If
        ElseIf version = "2024" Then
            Dim steamPath = Path.Combine(roamingAppData, "Microsoft Flight Simulator 2024\UserCfg.opt")
            Dim storePath = Path.Combine(localAppData, "Packages\Microsoft.Limitless_8wekyb3d8bbwe\LocalCache\UserCfg.opt")
            Dim alternatePath = Path.Combine(roamingAppData, "Microsoft.Limitless\UserCfg.opt")

            ' The three candidates are tried in this order, and the first existing one wins. Each
            ' hit is logged so the chosen location can be seen in taxi_log.txt.
            If File.Exists(steamPath) Then
                optPath = steamPath
                WriteTaxiLog("MSFS 2024 Steam Pfad erkannt.")
            ElseIf File.Exists(storePath) Then
                optPath = storePath
                WriteTaxiLog("MSFS 2024 Store Pfad erkannt.")
            ElseIf File.Exists(alternatePath) Then
                optPath = alternatePath
                WriteTaxiLog("MSFS 2024 Alternativer Pfad erkannt.")
            End If
        End If

        If String.IsNullOrEmpty(optPath) OrElse Not File.Exists(optPath) Then
            MessageBox.Show($"UserCfg.opt für {version} wurde nicht gefunden!")
            Return paths
        End If

        WriteTaxiLog($"Finale Suche der UserCfg.opt unter: {optPath}")

        ' 1. Haupt-Installationspfade aus der UserCfg.opt extrahieren
        Dim mainInstalledPath As String = ""
        Try
            Dim lines = File.ReadAllLines(optPath)
            For Each line In lines
                ' Only the first line whose trimmed text starts with the key is used, because the
                ' loop exits after it even if that line has no quoted value.
                If line.Trim().StartsWith("InstalledPackagesPath") Then
                    ' Splitting on double quotes puts the quoted value in parts(1). For example,
                    ' InstalledPackagesPath "D:\Pkgs\" gives D:\Pkgs\, and the TrimEnd makes it
                    ' D:\Pkgs.
                    Dim parts = line.Split(""""c)
                    If parts.Length > 1 Then
                        mainInstalledPath = parts(1).TrimEnd("\"c)
                        WriteTaxiLog($"Erfolg: Installationsverzeichnis ist {mainInstalledPath}")

                        ' Wir definieren die Unterordner, die MSFS scannt.
                        ' Bei 2024 muss man oft "Official" und "Community" prüfen.
                        Dim subFolders As New List(Of String) From {"Community", "Official"}

                        ' Version "2024" checks four subfolders instead of two. Each one is added
                        ' only if the directory exists, so the list can be shorter than the
                        ' candidate list.
                        If version = "2024" Then
                            subFolders.Add("Official2020") ' Mögliche neue Struktur
                            subFolders.Add("Official2024")
                        End If

                        For Each sub_ In subFolders
                            Dim fullPath = Path.Combine(mainInstalledPath, sub_)
                            If Directory.Exists(fullPath) Then
                                paths.Add(fullPath)
                                WriteTaxiLog($"Pfad hinzugefügt: {fullPath}")
                            End If
                        Next
                    End If
                    Exit For
                End If
            Next
        Catch ex As Exception
            ' A read error is logged and not rethrown, so the caller gets whatever paths were
            ' collected before the failure, possibly none.
            WriteTaxiLog($"Fehler beim Lesen: {ex.Message}")
        End Try

        WriteTaxiLog($"Suche initialisiert. Anzahl der Paket-Quellpfade: {paths.Count}")
        Return paths
    End Function
    ''' <summary>
    ''' Returns the Community folder under the installed-packages path, or "" when no UserCfg.opt is
    ''' found, the folder does not exist or any exception occurs. Only the two paths that
    ''' GetMSFSPaths uses for "2020" are checked here.
    ''' </summary>
    Public Function GetMSFSCommunityPath() As String
        Try
            ' 1. UserCfg.opt Pfad finden (Store oder Steam)
            Dim localAppData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Dim roamingAppData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            Dim optPath = ""

            Dim storeOpt = Path.Combine(localAppData, "Packages\Microsoft.FlightSimulator_8wekyb3d8bbwe\LocalCache\UserCfg.opt")
            Dim steamOpt = Path.Combine(roamingAppData, "Microsoft Flight Simulator\UserCfg.opt")

            If File.Exists(storeOpt) Then
                optPath = storeOpt
            ElseIf File.Exists(steamOpt) Then
                optPath = steamOpt
            End If

            If String.IsNullOrEmpty(optPath) Then Return ""

            ' 2. Den InstalledPackagesPath aus der Datei auslesen
            Dim lines = File.ReadAllLines(optPath)
            ' Unlike GetMSFSPaths, this takes the last matching line and does not trim it first,
            ' so an indented key line is not found.
            Dim installPathLine = lines.LastOrDefault(Function(l) l.StartsWith("InstalledPackagesPath"))

            If installPathLine IsNot Nothing Then
                ' The key is removed, the rest trimmed and all quotes stripped. For example,
                ' InstalledPackagesPath "D:\Pkgs" becomes D:\Pkgs\Community.
                Dim communityPath = Path.Combine(installPathLine.Replace("InstalledPackagesPath", "").Trim().Replace("""", ""), "Community")
                If Directory.Exists(communityPath) Then
                    Return communityPath
                End If
            End If
        Catch ex As Exception
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Maps each ICAO to the first .bgl file whose upper-cased file name contains it. Found codes
    ''' are removed from the caller's list, so when it returns, that list holds only the codes that
    ''' were not found.
    ''' </summary>
    Public Function FindSpecificAirportBgls(icaos As List(Of String)) As Dictionary(Of String, String)
        Dim results As New Dictionary(Of String, String)
        Dim communityPath = GetMSFSCommunityPath()

        If String.IsNullOrEmpty(communityPath) Then
            Return results
        End If

        ' Wir suchen rekursiv nach BGL-Dateien in allen Unterverzeichnissen
        Dim allBgls = IO.Directory.EnumerateFiles(communityPath, "*.bgl", SearchOption.AllDirectories)

        ' Files are enumerated lazily, so the walk over the folder tree stops as soon as every
        ' code has been found.
        For Each bglFile In allBgls
            ' Optimierung: Suche erst im Dateinamen, da Scenery-BGLs oft nach dem Airport benannt sind
            Dim fileName = Path.GetFileName(bglFile).ToUpper()

            ' Iterating over a copy lets icaos.Remove run inside the loop without breaking the
            ' enumeration. Because a found code is removed, later files cannot overwrite its
            ' result.
            For Each icao In icaos.ToList() ' ToList(), da die Liste in der Schleife verändert wird
                If fileName.Contains(icao.ToUpper()) Then
                    results(icao) = bglFile
                    icaos.Remove(icao) ' Wenn gefunden, nicht weiter suchen
                End If
            Next

            ' With an empty input list this exits after the first file, and the dictionary comes
            ' back empty.
            If icaos.Count = 0 Then Exit For ' Alle gefunden? Abbruch!
        Next

        Return results
    End Function
    ''' <summary>
    ''' Returns True if the ICAO's upper-case ASCII bytes appear within the first 50000 bytes of the
    ''' file. Any I/O error gives False.
    ''' </summary>
    Private Function VerifyIcaoInBgl(filePath As String, targetIcao As String) As Boolean
        Try
            Using fs = New FileStream(filePath, FileMode.Open, FileAccess.Read)
                Using br = New BinaryReader(fs)
                    ' Wir lesen nur einen Teil der Datei (z.B. die ersten 50KB), 
                    ' da die Header-Infos und der ICAO-Name sehr weit vorne stehen.
                    Dim sizeToRead = Math.Min(fs.Length, 50000)
                    ' Math.Min keeps a small file from being over-read. For example, a 12000-byte
                    ' file is read whole, and a larger file stops at 50000 bytes.
                    Dim data = br.ReadBytes(CInt(sizeToRead))

                    Dim searchPattern = Encoding.ASCII.GetBytes(targetIcao.ToUpper())

                    Return ContainsPattern(data, searchPattern)
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function
    ' Hilfsfunktion zur Byte-Suche
    Private Function ContainsPattern(data As Byte(), pattern As Byte()) As Boolean
        ' An empty pattern matches as soon as the null and length checks pass, because the inner
        ' loop never runs and found stays True.
        If data Is Nothing OrElse pattern Is Nothing OrElse data.Length < pattern.Length Then Return False
        ' Plain sliding comparison. For data {1,2,3} and pattern {2,3}, i runs from 0 to 1: at 0
        ' the first byte differs, and at 1 both bytes match.
        For i As Integer = 0 To data.Length - pattern.Length
            Dim found As Boolean = True
            For j As Integer = 0 To pattern.Length - 1
                If data(i + j) <> pattern(j) Then
                    found = False
                    Exit For
                End If
            Next
            If found Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Returns a status string rather than throwing. targetIcao is used only in the message text,
    ''' and the coordinates come from the first type-60 entry in the section table.
    ''' </summary>
    Public Function TestReadAirport(filePath As String, targetIcao As String) As String
        Try
            Using fs = New FileStream(filePath, FileMode.Open, FileAccess.Read)
                Using br = New BinaryReader(fs)
                    ' BGL Header Parsing (SectionTable beginnt meistens bei Offset 20)
                    fs.Seek(20, SeekOrigin.Begin)
                    ' Each table entry is four Int32 values (type, version, offset, size), so the
                    ' loop advances 16 bytes per entry until it finds type 60.
                    Dim numSections As Integer = br.ReadInt32()
                    Dim airportOffset As Integer = 0

                    For i = 0 To numSections - 1
                        Dim sType As Integer = br.ReadInt32()
                        Dim dataVersion As Integer = br.ReadInt32()
                        Dim offset As Integer = br.ReadInt32()
                        Dim size As Integer = br.ReadInt32()

                        If sType = 60 Then ' 0x3C = AIRPORT_SECTION_ID
                            airportOffset = offset
                            Exit For
                        End If
                    Next

                    ' An offset of 0 stands for not found, both when no type-60 entry exists and
                    ' when the table is empty.
                    If airportOffset = 0 Then Return "Kein Airport-Record in dieser BGL gefunden."

                    ' Navigation zum Airport-Record
                    fs.Seek(airportOffset, SeekOrigin.Begin)

                    fs.Seek(airportOffset + 12, SeekOrigin.Begin)

                    ' Two consecutive Int32 values at record offset + 12 are taken as latitude,
                    ' then longitude.
                    Dim latRaw As Integer = br.ReadInt32()
                    Dim lonRaw As Integer = br.ReadInt32()
                    ' Here the raw value is signed and has no offset. For example, a raw value of
                    ' 2^30 gives a latitude of 45 and a longitude of 90.
                    Dim latitude As Double = latRaw * (180.0 / 4294967296.0)
                    Dim longitude As Double = lonRaw * (360.0 / 4294967296.0)

                    ' The message shows longitude before latitude, each to four decimal places.
                    Return $"Erfolg! Airport {targetIcao} gefunden bei: {longitude:F4}, {latitude:F4}"
                End Using
            End Using
        Catch ex As Exception
            Return "Fehler beim Lesen: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Needs an airport offset from GetAirportOffset or FindAirportOffsetSDK. It has no Try, so I/O
    ''' errors and reads past the end of the file reach the caller.
    ''' </summary>
    Public Function LoadTaxiPaths(filePath As String, airportOffset As Integer) As List(Of TaxiPath)
        Dim paths As New List(Of TaxiPath)()

        Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read)
            Using br As New BinaryReader(fs)
                ' 1. Zum Airport-Record navigieren
                fs.Seek(airportOffset + 16, SeekOrigin.Begin) ' 16 Bytes Header-Offset
                ' The record's pointer table starts at airport offset + 16. Each entry is three
                ' Int32 values (type, size, offset), unlike the four-value entries of the file's
                ' section table.
                Dim pointerCount As Integer = br.ReadInt32()

                Dim pathOffset As Integer = 0
                Dim pathCount As Integer = 0

                ' 2. Den Pointer für Type 22 (TYPE_PATH) suchen
                ' Die Pointer-Tabelle beginnt nach dem Header
                For i As Integer = 0 To pointerCount - 1
                    Dim pType As Integer = br.ReadInt32()
                    Dim pSize As Integer = br.ReadInt32()
                    Dim pOffset As Integer = br.ReadInt32()

                    If pType = 22 Then ' 0x16 = TYPE_PATH
                        pathOffset = pOffset ' Dies ist der absolute Offset relativ zur Datei
                        ' CInt rounds the quotient to the nearest even integer. For example, a
                        ' size of 80 gives 10 entries, and a size of 20 gives 2.
                        pathCount = CInt(pSize / 8) ' 8 Bytes pro Pfad-Eintrag
                        Exit For
                    End If
                Next

                ' No type-22 pointer gives an empty list, not Nothing.
                If pathOffset = 0 Then Return paths

                ' 3. Zur Pfad-Sektion navigieren
                fs.Seek(pathOffset, SeekOrigin.Begin)

                For i As Integer = 0 To pathCount - 1
                    ' One entry is 2+2+1+1+2 = 8 bytes, which matches the divisor above, so the
                    ' reads stay aligned without seeking. segType and numPoints are read only to
                    ' keep that alignment.
                    Dim startIdx As Integer = br.ReadUInt16()
                    Dim endIdx As Integer = br.ReadUInt16()
                    Dim segType As Byte = br.ReadByte() ' Type (8-Bit)
                    Dim nameIdx As Byte = br.ReadByte() ' Name Index (8-Bit)
                    Dim numPoints As Int16 = br.ReadInt16() ' Anzahl der Zwischenpunkte

                    ' Name holds the raw name byte as text, for example "ID: 5", because no name
                    ' table is resolved here.
                    Dim newPath As New TaxiPath With {
                    .StartNodeIndex = startIdx,
                    .EndNodeIndex = endIdx,
                        .Name = "ID: " & nameIdx
                }
                    paths.Add(newPath)
                Next
            End Using
        End Using

        Return paths
    End Function
    ''' <summary>
    ''' Same pointer-table walk as LoadTaxiPaths, here for type 21. Index is the position within the
    ''' section, so it matches the start and end indices that LoadTaxiPaths reads.
    ''' </summary>
    Public Function LoadTaxiNodes(filePath As String, airportOffset As Integer) As List(Of TaxiNode)
        Dim nodes As New List(Of TaxiNode)()

        Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read)
            Using br As New BinaryReader(fs)
                ' 1. Zum Airport-Record springen (Offset + 16 für Header)
                fs.Seek(airportOffset + 16, SeekOrigin.Begin)
                Dim pointerCount As Integer = br.ReadInt32()

                Dim nodeOffset As Integer = 0
                Dim nodeCount As Integer = 0

                ' 2. Pointer für TYPE_POINT (Type 21 / 0x15) suchen
                For i As Integer = 0 To pointerCount - 1
                    Dim pType As Integer = br.ReadInt32()
                    Dim pSize As Integer = br.ReadInt32()
                    Dim pOffset As Integer = br.ReadInt32()

                    If pType = 21 Then ' TYPE_POINT = 0x15
                        nodeOffset = pOffset
                        ' With 12 bytes per node, a section size of 36 gives three nodes.
                        nodeCount = CInt(pSize / 12) ' Jeder Node ist 12 Bytes (3x Int32)
                        Exit For
                    End If
                Next

                If nodeOffset = 0 Then Return nodes

                ' 3. Zur Node-Sektion navigieren und lesen
                fs.Seek(nodeOffset, SeekOrigin.Begin)

                ' The three reads per node consume exactly 12 bytes, so no extra seek is needed
                ' between nodes. heightRaw is not stored.
                For i As Integer = 0 To nodeCount - 1
                    ' MSFS 2020 BGL Format: Longitude, Latitude
                    Dim lonRaw As UInt32 = br.ReadUInt32()
                    Dim latRaw As UInt32 = br.ReadUInt32()
                    Dim heightRaw As Integer = br.ReadInt32() ' Meist 0 oder Flag

                    ' Longitude: Raw / 2^32 * 360 - 180, Latitude: Raw / 2^32 * 180 - 90
                    Dim longitude As Double = (lonRaw * (360.0 / 4294967296.0)) - 180.0
                    ' Worked values: a raw longitude of 2^31 gives 180 - 180 = 0, and a raw
                    ' latitude of 0 gives -90.
                    Dim latitude As Double = (latRaw * (180.0 / 4294967296.0)) - 90.0

                    Dim newNode As New TaxiNode With {
                    .Index = i,
                    .Latitude = latitude,
                    .Longitude = longitude
                }
                    nodes.Add(newNode)
                Next
            End Using
        End Using

        Return nodes
    End Function
    ''' <summary>
    ''' Haversine great-circle distance in meters on a sphere of radius 6371000 m. Two nodes 0.001
    ''' degrees of latitude apart give dLat ≈ 1.745e-5 rad and a result of about 111.2 m.
    ''' </summary>
    Public Function CalculateDistance(n1 As TaxiNode, n2 As TaxiNode) As Double
        Dim R As Double = 6371000 ' Erdradius in Metern
        Dim dLat As Double = (n2.Latitude - n1.Latitude) * Math.PI / 180.0
        Dim dLon As Double = (n2.Longitude - n1.Longitude) * Math.PI / 180.0
        Dim a As Double = Math.Sin(dLat / 2) * Math.Sin(dLat / 2) +
                      Math.Cos(n1.Latitude * Math.PI / 180.0) * Math.Cos(n2.Latitude * Math.PI / 180.0) *
                      Math.Sin(dLon / 2) * Math.Sin(dLon / 2)
        ' Atan2 keeps the angle in range even when a is very close to 0 or 1.
        Dim c As Double = 2 * Math.Atan2(Math.Sqrt(a), Math.Sqrt(1 - a))
        Return R * c
    End Function

    ''' <summary>
    ''' Shared, unlike the other two loaders, but it uses the same airport-offset contract and the
    ''' same three-Int32 pointer table, here looking for type 18.
    ''' </summary>
    Shared Function LoadGates(filePath As String, airportOffset As Integer) As List(Of GateInfo)
        Dim gates As New List(Of GateInfo)

        ' Öffnen der Datei und Springen zum Offset
        Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read)
            Using br As New BinaryReader(fs)
                fs.Seek(airportOffset + 16, SeekOrigin.Begin)

                ' Jetzt sind wir im Airport-Record (nachdem Offset + Header-Länge)
                Dim pointerCount As Integer = br.ReadInt32()
                Dim gateOffset As Integer = 0
                Dim gateCount As Integer = 0

                ' Pointer-Tabelle durchsuchen nach TYPE_PARKING (18)
                For i As Integer = 0 To pointerCount - 1
                    Dim pType As Integer = br.ReadInt32()
                    Dim pSize As Integer = br.ReadInt32()
                    Dim pOffset As Integer = br.ReadInt32()

                    If pType = 18 Then ' TYPE_PARKING = 0x12
                        gateOffset = pOffset
                        ' A section size of 104 gives two entries.
                        gateCount = CInt(pSize / 52) ' Jeder Parking-Eintrag ist 52 Bytes
                        Exit For
                    End If
                Next

                ' Wenn wir den Offset gefunden haben, springen wir dorthin
                If gateOffset > 0 Then
                    fs.Seek(gateOffset, SeekOrigin.Begin)
                    ' After each entry the stream is moved to gateOffset + (i + 1) * 52, so the
                    ' next entry starts on its 52-byte boundary no matter how many bytes were
                    ' read.
                    For i As Integer = 0 To gateCount - 1
                        Dim pType As Byte = br.ReadByte()        ' 1 Byte
                        Dim tWith As Byte = br.ReadByte()        ' 1 Byte (Type with/airline)
                        ' Name receives the byte read into tWith, and Number receives this Int32
                        ' as text, for example "Parking Index 3" and "7".
                        Dim name As Integer = br.ReadInt32()     ' 4 Bytes
                        ' Skip bearing etc... wir springen direkt zu Lat/Long
                        fs.Seek(fs.Position + 10, SeekOrigin.Begin) ' 10 Bytes überspringen

                        ' 1 + 1 + 4 + 10 bytes put longitude at byte 16 of the entry, with
                        ' latitude right after it. Both use the same unsigned formula as
                        ' LoadTaxiNodes.
                        Dim lonRaw As UInt32 = br.ReadUInt32()   ' 4 Bytes
                        Dim latRaw As UInt32 = br.ReadUInt32()   ' 4 Bytes

                        Dim longitude As Double = (lonRaw * (360.0 / 4294967296.0)) - 180.0
                        Dim latitude As Double = (latRaw * (180.0 / 4294967296.0)) - 90.0

                        gates.Add(New GateInfo With {
                        .Name = "Parking Index " & tWith,
                        .Number = name.ToString(),
                        .Latitude = latitude,
                        .Longitude = longitude
                    })

                        ' Springen zum nächsten Eintrag (52 Bytes gesamt)
                        fs.Seek(gateOffset + (i + 1) * 52, SeekOrigin.Begin)
                    Next
                End If
            End Using
        End Using

        Return gates
    End Function

    ''' <summary>
    ''' Returns the absolute file offset of the first 0x3C 0x00 byte pair whose ICAO bytes sit 12
    ''' bytes later, or 0 when nothing matches or any exception occurs.
    ''' </summary>
    Shared Function GetAirportOffset(filePath As String, icao As String) As Integer
        Try
            ' The code is padded to four bytes with NUL, so "EDD" is compared as E, D, D, 0. Only
            ' the first four bytes of a longer code take part in the comparison.
            Dim icaoBytes = System.Text.Encoding.ASCII.GetBytes(icao.PadRight(4, Chr(0)))

            Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim bufferSize As Integer = 512 * 1024 ' 512 KB Puffer
                Dim buffer(bufferSize - 1) As Byte
                Dim bytesRead As Integer

                Dim globalOffset As Integer = 0

                While InlineAssignHelper(bytesRead, fs.Read(buffer, 0, bufferSize)) > 0
                    ' Suche im aktuellen Puffer
                    ' Wir suchen nach [0x3C 0x00] gefolgt vom ICAO (4 Bytes) an Offset +12
                    For i As Integer = 0 To bytesRead - 16
                        ' The loop stops at bytesRead - 16, so the last ICAO byte read, at i + 15,
                        ' is still inside the bytes filled by this read.
                        If buffer(i) = &H3C AndAlso buffer(i + 1) = &H0 Then
                            ' Präziser Vergleich der ICAO-Bytes
                            Dim match As Boolean = True
                            For j As Integer = 0 To 3
                                If buffer(i + 12 + j) <> icaoBytes(j) Then
                                    match = False
                                    Exit For
                                End If
                            Next
                            ' globalOffset is the file position of buffer(0), so adding i gives an
                            ' absolute offset.
                            If match Then Return globalOffset + i
                        End If
                    Next

                    ' Puffer verschieben (mit 15 Bytes Überlappung für Sicherheit)
                    globalOffset += bytesRead
                    ' Stops after the last chunk so the 15-byte step-back below cannot reread the
                    ' end of the file forever.
                    If fs.Position >= fs.Length Then Exit While
                    ' The next read starts 15 bytes early so that a marker split across two chunks
                    ' is seen again. globalOffset is pulled back by the same 15 bytes so that
                    ' returned offsets stay absolute.
                    If fs.Position > 15 Then
                        fs.Position -= 15
                        globalOffset -= 15
                    End If
                End While
            End Using
        Catch ex As Exception
            ' Errors are not logged here. Callers see 0, the same value as not found.
            Return 0
        End Try

        Return 0
    End Function
    ''' <summary>
    ''' In VB an assignment cannot be used as an expression, so this stores the read count in
    ''' bytesRead and returns it for the While test in the same step.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function
    ''' <summary>
    ''' Returns Nothing when no cache file exists for this ICAO. The file name is the ICAO as
    ''' passed, so the lookup depends on the name's letter case wherever the file system does.
    ''' </summary>
    Public Shared Function LoadFromCache(icao As String) As AirportData
        Dim cachePath As String = Path.Combine(Application.StartupPath, "Cache", $"{icao}.json")
        If File.Exists(cachePath) Then
            Dim json = File.ReadAllText(cachePath)
            ' Deserialization errors from malformed JSON are not caught and reach the caller.
            Return JsonSerializer.Deserialize(Of AirportData)(json)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Creates the Cache folder on first use and overwrites any earlier file for the same ICAO.
    ''' </summary>
    Public Shared Sub SaveToCache(airport As AirportData)
        Dim cacheDir As String = Path.Combine(Application.StartupPath, "Cache")
        If Not Directory.Exists(cacheDir) Then Directory.CreateDirectory(cacheDir)

        Dim cachePath As String = Path.Combine(cacheDir, $"{airport.ICAO}.json")
        Dim options As New JsonSerializerOptions With {.WriteIndented = True}
        Dim json As String = JsonSerializer.Serialize(airport, options)
        ' Writes the whole file at once, so the next LoadFromCache for this ICAO reads this
        ' version.
        File.WriteAllText(cachePath, json)
    End Sub
    ''' <summary>
    ''' Appends one timestamped line per call to taxi_log.txt next to the executable. Failures, such
    ''' as a locked file, are swallowed so that logging never stops the caller.
    ''' </summary>
    Public Shared Sub WriteTaxiLog(message As String)
        ' Lock verhindert, dass zwei Threads gleichzeitig in die Datei schreiben
        SyncLock LogLock
            Try
                Dim logPath = Path.Combine(Application.StartupPath, "taxi_log.txt")
                ' ",True" an StreamWriter bedeutet: Anhängen (Append)
                Using sw As New StreamWriter(logPath, True)
                    ' Each call opens and closes the file, so every line is flushed before the
                    ' lock is released.
                    sw.WriteLine($"{DateTime.Now:yyyy-MM-dd HH:mm:ss} - {message}")
                End Using
            Catch
                ' Falls die Datei gesperrt ist, ignorieren wir den Log-Eintrag
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Like GetAirportOffset, but it reads 1 MB chunks and checks for the ICAO at every start
    ''' position from 12 to 18 bytes after the marker. It logs the hit and returns a Long offset, or
    ''' 0 when not found or on error.
    ''' </summary>
    Public Shared Function FindAirportOffsetSDK(filePath As String, icaoToSearch As String) As Long
        Try
            Dim searchBytes = System.Text.Encoding.ASCII.GetBytes(icaoToSearch.ToUpper())

            Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim fileLength As Long = fs.Length
                Dim bufferSize As Integer = 1024 * 1024 ' 1 MB Puffer
                Dim buffer(bufferSize - 1) As Byte
                Dim bytesRead As Integer
                Dim currentOffset As Long = 0

                While InlineAssignHelper(bytesRead, fs.Read(buffer, 0, bufferSize)) > 0
                    ' Wir suchen nach der Section-ID und dem ICAO-String dahinter.
                    For i As Integer = 0 To bytesRead - 25 ' 25 wegen möglicher Offset-Zone
                        ' 1. Finde Section ID 0x3C (60)
                        If buffer(i) = &H3C AndAlso buffer(i + 1) = &H0 Then
                            ' 2. Prüfe auf ICAO an Offset 12 - 18
                            ' (Manchmal ist es auch weiter vorn, wir prüfen ein paar Positionen)
                            For pos = 12 To 18
                                ' The bound check keeps the 4-byte window inside the bytes filled
                                ' by this read.
                                Dim checkIdx = i + pos
                                If checkIdx + 4 <= bytesRead Then
                                    Dim foundIcao = System.Text.Encoding.ASCII.GetString(buffer, checkIdx, 4)
                                    ' The four bytes are compared with icaoToSearch as passed, so
                                    ' only a four-character code in matching letter case can
                                    ' match.
                                    If foundIcao = icaoToSearch Then
                                        Dim finalOffset As Long = currentOffset + i
                                        WriteTaxiLog($"Airport {icaoToSearch} gefunden bei globalem Offset: {finalOffset}")
                                        Return finalOffset
                                    End If
                                End If
                            Next
                        End If
                    Next

                    ' Ends once the chunk just read reaches the end of the file.
                    If currentOffset + bytesRead >= fileLength Then Exit While
                    ' Each new read starts 100 bytes before the end of the previous one. For
                    ' example, after a full 1048576-byte chunk the next read starts at 1048476.
                    ' This also covers the positions skipped by the bytesRead - 25 loop bound.
                    currentOffset += (bytesRead - 100) ' 100 Bytes Overlap sicherheitshalber
                    If currentOffset >= fileLength Then Exit While
                    fs.Position = currentOffset
                End While
            End Using
        Catch ex As Exception
            WriteTaxiLog("Fehler beim Full-Scan: " & ex.Message)
        End Try

        Return 0
    End Function
    ''' <summary>
    ''' Holds a section's type, offset and size as three Int32 fields.
    ''' </summary>
    Private Structure BglSection
        Public Type As Integer
        Public Offset As Integer
        Public Size As Integer
    End Structure

End Class
