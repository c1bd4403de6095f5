''' <summary>
''' Aircraft-Data-Provider für iniBuilds A350 (.ini Flugzeuge).
''' Liest Status über SimConnect-Variablen.
''' 
''' Verwendung:
''' SimConnect vs. RealMobiFlight
'''Beide Provider implementieren dasselbe IAircraftProvider-Interface.
'''In frmMain kann man dann schalten, welchen Provider man als Datenquelle für das Panel benutzen will:
'''RealMobiFlightProvider mit den RealMobi-Funktionen als Delegates.
'''IniBuildsAircraftProvider mit SimConnect-Variablen als Delegates.
'''So ist frmMain wirklich nur noch UI, während die Datenquelle austauschbar ist.
'''
'''m_provider = New RealMobiFlightProvider(
'''    Function() mobiLib.FsxGetVariable(“AIRLINER SEAT BELT SIGN”),
'''    Function() mobiLib.FsxGetVariable(“AIRLINER NO SMOKING SIGN”),
''')
'''Und für iniBuilds:
'''m_provider = New IniBuildsAircraftProvider(
'''    Function() Not my_SimConnect Is Nothing,
'''    Function() GetSimVar(”VC_PED_SEATBELTS_SIGN”) > 0,
'''    Function() GetSimVar(”VC_PED_SMOKING_SIGN”) > 0,
''')
''' </summary>

Public Class IniBuildsAircraftProvider
	Implements IAircraftProvider

	Private ReadOnly ffuncIsAvailable As Func(Of Boolean)
	Private ReadOnly ffuncSeatbelt As Func(Of Boolean)
	Private ReadOnly ffuncSmoking As Func(Of Boolean)
	Private ReadOnly ffuncNavLights As Func(Of Boolean)
	Private ReadOnly ffuncParkingBrake As Func(Of Boolean)
	Private ReadOnly ffuncOnGround As Func(Of Boolean)
	Private ReadOnly ffuncGroundSpeed As Func(Of Single)
	Private ReadOnly ffuncFlapsPosition As Func(Of Integer)
	Private ReadOnly ffuncEngine1Running As Func(Of Boolean)
	Private ReadOnly ffuncEngine2Running As Func(Of Boolean)

	Public Sub New(
		isAvailable As Func(Of Boolean),
		seatbelt As Func(Of Boolean),
		smoking As Func(Of Boolean),
		navLights As Func(Of Boolean),
		parkingBrake As Func(Of Boolean),
		onGround As Func(Of Boolean),
		groundSpeed As Func(Of Single),
		flapsPosition As Func(Of Integer),
		engine1Running As Func(Of Boolean),
		engine2Running As Func(Of Boolean))
		Me.ffuncIsAvailable = isAvailable
		Me.ffuncSeatbelt = seatbelt
		Me.ffuncSmoking = smoking
		Me.ffuncNavLights = navLights
		Me.ffuncParkingBrake = parkingBrake
		Me.ffuncOnGround = onGround
		Me.ffuncGroundSpeed = groundSpeed
		Me.ffuncFlapsPosition = flapsPosition
		Me.ffuncEngine1Running = engine1Running
		Me.ffuncEngine2Running = engine2Running
	End Sub

	Public Overridable ReadOnly Property ProviderName As String Implements IAircraftProvider.ProviderName
		Get
			Return "iniBuilds"
		End Get
	End Property

	Public ReadOnly Property IsConnected As Boolean Implements IAircraftProvider.IsConnected
		Get
			' MSFS muss laufen UND das Flugzeug muss ein ini-Build sein
			Return Me.ffuncIsAvailable IsNot Nothing AndAlso Me.ffuncIsAvailable()
		End Get
	End Property

	Public ReadOnly Property SeatbeltSign As Boolean Implements IAircraftProvider.SeatbeltSign
		Get
			Return Me.IsConnected AndAlso
				   Me.ffuncSeatbelt IsNot Nothing AndAlso Me.ffuncSeatbelt()
		End Get
	End Property

	Public ReadOnly Property SmokingSign As Boolean Implements IAircraftProvider.SmokingSign
		Get
			Return Me.IsConnected AndAlso
				   Me.ffuncSmoking IsNot Nothing AndAlso Me.ffuncSmoking()
		End Get
	End Property

	Public ReadOnly Property NavLights As Boolean Implements IAircraftProvider.NavLights
		Get
			Return Me.ffuncNavLights IsNot Nothing AndAlso Me.ffuncNavLights()
		End Get
	End Property

	Public ReadOnly Property ParkingBrake As Boolean Implements IAircraftProvider.ParkingBrake
		Get
			Return Me.ffuncParkingBrake IsNot Nothing AndAlso Me.ffuncParkingBrake()
		End Get
	End Property

	Public ReadOnly Property OnGround As Boolean Implements IAircraftProvider.OnGround
		Get
			Return Me.ffuncOnGround IsNot Nothing AndAlso Me.ffuncOnGround()
		End Get
	End Property

	Public ReadOnly Property GroundSpeed As Single Implements IAircraftProvider.GroundSpeed
		Get
			Return If(Me.ffuncGroundSpeed Is Nothing, 0!, Me.ffuncGroundSpeed())
		End Get
	End Property

	Public ReadOnly Property FlapsPosition As Integer Implements IAircraftProvider.FlapsPosition
		Get
			Return If(Me.ffuncFlapsPosition Is Nothing, 0, Me.ffuncFlapsPosition())
		End Get
	End Property

	Public ReadOnly Property Engine1Running As Boolean Implements IAircraftProvider.Engine1Running
		Get
			Return Me.ffuncEngine1Running IsNot Nothing AndAlso Me.ffuncEngine1Running()
		End Get
	End Property

	Public ReadOnly Property Engine2Running As Boolean Implements IAircraftProvider.Engine2Running
		Get
			Return Me.ffuncEngine2Running IsNot Nothing AndAlso Me.ffuncEngine2Running()
		End Get
	End Property

End Class
