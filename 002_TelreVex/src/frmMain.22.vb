Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Informace o povoleni k pojizdeni
    ''' </summary>
    Class TaxiClearanceInfo
        ''' <summary>
        ''' Brana
        ''' </summary>
        Public Property Gate As String

        ''' <summary>
        ''' Drahe
        ''' </summary>
        Public Property Runway As String

        ''' <summary>
        ''' Cekaci body drahy obsazeni
        ''' </summary>
        Public Property HoldingPoint As String

        ''' <summary>
        ''' Drahy s kterymi se kriyzuje
        ''' </summary>
        Public Property CrossingRunway As String
        ''' <summary>
        ''' Pojezdove drahy s kterymi se letadlo kriyzuje
        ''' </summary>
        Public Property CrossingTaxiway As String
        ''' <summary>
        ''' callsign TWR
        ''' </summary>
        Public Property Callsign As String
        ''' <summary>
        ''' Pojezdove drahy
        ''' </summary>
        Public Property Taxiways As List(Of String)

    End Class

    ''' <summary>
    ''' Value type: assigning it or reading it from a list gives a copy, so changes must be stored
    ''' back to take effect. A new instance has zero numbers and Nothing for VehicleTitle and
    ''' VehicleType, so check the strings before use.
    ''' </summary>
    Structure GroundVehicleInfo
        Public Property ObjectID As UInt32
        Public Property Latitude As Double
        Public Property Longitude As Double
        Public Property Heading As Double
        Public Property GroundSpeed As Double
        Public Property VehicleTitle As String
        Public Property VehicleType As String
    End Structure

End Class
