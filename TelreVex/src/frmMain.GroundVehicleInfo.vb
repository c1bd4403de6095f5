' Extends the main form with a value type holding one ground vehicle's identifier, position,
' heading, speed, title and type.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' As a Structure it is copied on assignment, so changing a copy leaves the original unchanged.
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
