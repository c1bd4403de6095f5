' ===============================================================================
' PMDGAircraftProvider - Aircraft systems provider for PMDG aircraft
' -------------------------------------------------------------------------------
' Exposes PMDG systems (seatbelt/smoking signs, lights, parking brake, etc.)
' through supplied value functions, implementing IAircraftProvider.
' ===============================================================================
Public Class PMDGAircraftProvider
    Implements IAircraftProvider

    ''' <summary>
    ''' Each field holds a delegate passed to the constructor and may be Nothing. Every property
    ''' below checks its delegate before calling it and falls back to False or zero. Nothing is
    ''' cached, so each read calls the source again.
    ''' </summary>
    Private ReadOnly ffuncIsAvailable As Func(Of Boolean)
    Private ReadOnly ffuncSeatbelt As Func(Of Integer)
    Private ReadOnly ffuncSmoking As Func(Of Integer)
    Private ReadOnly ffuncNavLights As Func(Of Boolean)
    Private ReadOnly ffuncParkingBrake As Func(Of Boolean)
    Private ReadOnly ffuncOnGround As Func(Of Boolean)
    Private ReadOnly ffuncGroundSpeed As Func(Of Single)
    Private ReadOnly ffuncFlapsPosition As Func(Of Integer)
    Private ReadOnly ffuncEngine1Running As Func(Of Boolean)
    Private ReadOnly ffuncEngine2Running As Func(Of Boolean)

    ''' <summary>
    ''' Initializes provider functions so values can be fetched from the active
    ''' data source without hard-binding to a specific class.
    ''' </summary>
    Public Sub New(isAvailable As Func(Of Boolean),
                   seatbelt As Func(Of Integer),
                   smoking As Func(Of Integer),
                   navLights As Func(Of Boolean),
                   parkingBrake As Func(Of Boolean),
                   onGround As Func(Of Boolean),
                   groundSpeed As Func(Of Single),
                   flapsPosition As Func(Of Integer),
                   engine1Running As Func(Of Boolean),
                   engine2Running As Func(Of Boolean))
        ' Delegates are stored exactly as passed, without validation, so Nothing is allowed for
        ' any of them and only makes the matching property return its default.
        ffuncIsAvailable = isAvailable
        ffuncSeatbelt = seatbelt
        ffuncSmoking = smoking
        ffuncNavLights = navLights
        ffuncParkingBrake = parkingBrake
        ffuncOnGround = onGround
        ffuncGroundSpeed = groundSpeed
        ffuncFlapsPosition = flapsPosition
        ffuncEngine1Running = engine1Running
        ffuncEngine2Running = engine2Running
    End Sub

    ' -------------------------------------------------------------------------------
    ' Section: Public Implementation (IAircraftProvider)
    ' Purpose: Implements cabin/flight systems using the supplied values
    ' -------------------------------------------------------------------------------
    Public ReadOnly Property ProviderName As String Implements IAircraftProvider.ProviderName
        Get
            Return "PMDG"
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean Implements IAircraftProvider.IsConnected
        Get
            ' Reads False when no availability delegate was supplied. Otherwise the delegate is
            ' invoked on every read, and the two sign properties also call this first.
            Return ffuncIsAvailable IsNot Nothing AndAlso ffuncIsAvailable.Invoke()
        End Get
    End Property

    Public ReadOnly Property SeatbeltSign As Boolean Implements IAircraftProvider.SeatbeltSign
        Get
            ' Unlike the lights, brake, ground and engine properties, the signs are gated by
            ' IsConnected. They read False whenever the source reports unavailable, even if the
            ' seatbelt delegate would return a value.
            If Not IsConnected OrElse ffuncSeatbelt Is Nothing Then Return False
            ' The raw integer counts as on only when it equals 2; 0, 1 and any other value give
            ' False.
            Return ffuncSeatbelt.Invoke() = 2
        End Get
    End Property

    Public ReadOnly Property SmokingSign As Boolean Implements IAircraftProvider.SmokingSign
        Get
            If Not IsConnected OrElse ffuncSmoking Is Nothing Then Return False
            ' Here the match is 1 rather than 2, so a raw 2 from the smoking delegate reads as
            ' False.
            Return ffuncSmoking.Invoke() = 1
        End Get
    End Property

    Public ReadOnly Property NavLights As Boolean Implements IAircraftProvider.NavLights
        Get
            ' Not gated by IsConnected: this delegate is invoked even when the source reports
            ' unavailable, and the same holds for every property below.
            Return ffuncNavLights IsNot Nothing AndAlso ffuncNavLights.Invoke()
        End Get
    End Property

    Public ReadOnly Property ParkingBrake As Boolean Implements IAircraftProvider.ParkingBrake
        Get
            Return ffuncParkingBrake IsNot Nothing AndAlso ffuncParkingBrake.Invoke()
        End Get
    End Property

    Public ReadOnly Property OnGround As Boolean Implements IAircraftProvider.OnGround
        Get
            Return ffuncOnGround IsNot Nothing AndAlso ffuncOnGround.Invoke()
        End Get
    End Property

    Public ReadOnly Property GroundSpeed As Single Implements IAircraftProvider.GroundSpeed
        Get
            ' A missing delegate yields 0.0F, so a caller cannot tell an absent source from a
            ' stationary aircraft.
            Return If(ffuncGroundSpeed IsNot Nothing, ffuncGroundSpeed.Invoke(), 0.0F)
        End Get
    End Property

    Public ReadOnly Property FlapsPosition As Integer Implements IAircraftProvider.FlapsPosition
        Get
            Return If(ffuncFlapsPosition IsNot Nothing, ffuncFlapsPosition.Invoke(), 0)
        End Get
    End Property

    Public ReadOnly Property Engine1Running As Boolean Implements IAircraftProvider.Engine1Running
        Get
            Return ffuncEngine1Running IsNot Nothing AndAlso ffuncEngine1Running.Invoke()
        End Get
    End Property

    Public ReadOnly Property Engine2Running As Boolean Implements IAircraftProvider.Engine2Running
        Get
            Return ffuncEngine2Running IsNot Nothing AndAlso ffuncEngine2Running.Invoke()
        End Get
    End Property

End Class
