''' <summary>
''' Aircraft-Data-Provider für GalbeRia. Liest die Zeichen wie IniBuildsAircraftProvider über die
''' übergebenen Delegates (Seatbelt/Smoking aus dem GalbeRia-Listener des CabinManager).
''' </summary>
Public Class GalbeRiaAircraftProvider
	Inherits IniBuildsAircraftProvider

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
		MyBase.New(isAvailable, seatbelt, smoking, navLights, parkingBrake, onGround, groundSpeed, flapsPosition, engine1Running, engine2Running)
	End Sub

	Public Overrides ReadOnly Property ProviderName As String
		Get
			Return "GalbeRia"
		End Get
	End Property

End Class
