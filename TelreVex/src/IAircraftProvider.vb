''' <summary>
''' Read-only view of one aircraft state source: its name, whether it is connected, the cabin signs,
''' lights, parking brake, ground state, ground speed, flaps position and two engines.
''' </summary>
Public Interface IAircraftProvider
   ReadOnly Property ProviderName As String
   ReadOnly Property IsConnected As Boolean
   ReadOnly Property SeatbeltSign As Boolean
   ReadOnly Property SmokingSign As Boolean
   ReadOnly Property NavLights As Boolean
   ReadOnly Property ParkingBrake As Boolean
   ReadOnly Property OnGround As Boolean
   ReadOnly Property GroundSpeed As Single
   ReadOnly Property FlapsPosition As Integer
   ReadOnly Property Engine1Running As Boolean
   ReadOnly Property Engine2Running As Boolean
End Interface
