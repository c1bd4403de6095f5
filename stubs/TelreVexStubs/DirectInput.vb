' Stands in for SharpDX.DirectInput and the joystick behind it: one virtual joystick. On each Poll its
' pressed buttons are read from the text file named by the environment variable TELREVEX_JOYSTICK
' (else joystick.txt in the working directory): button numbers as the program shows them, counted
' from 1, separated by spaces or line breaks. A missing or empty file means no button is pressed.
Imports System.IO

Namespace SharpDX.DirectInput

    Public Enum DeviceType
        Joystick = 20
    End Enum

    Public Enum DeviceClass
        GameControl = 4
    End Enum

    Public Enum DeviceEnumerationFlags
        AllDevices = 0
    End Enum

    Public Class DeviceInstance
        Public Property ProductName As String
        Public Property InstanceGuid As Guid
    End Class

    Public Class DirectInput
        Friend Shared ReadOnly VirtualJoystick As New DeviceInstance With {
            .ProductName = "Virtual Joystick",
            .InstanceGuid = New Guid("6f1d2b61-d5a0-11cf-bfc7-444553540000")
        }

        ''' <summary>
        ''' The virtual joystick is both a joystick and a game control, so either kind lists it.
        ''' </summary>
        Public Function GetDevices(deviceKind As [Enum], flags As DeviceEnumerationFlags) As IList(Of DeviceInstance)
            Return {VirtualJoystick}
        End Function
    End Class

    Public Class JoystickState
        Public ReadOnly Property Buttons As Boolean() = New Boolean(127) {}
    End Class

    Public Class Joystick
        Private fobjState As New JoystickState()

        Public ReadOnly Property Information As DeviceInstance = DirectInput.VirtualJoystick

        Public Sub New(directInput As DirectInput, deviceGuid As Guid)
        End Sub

        Public Sub Acquire()
        End Sub

        Public Sub Poll()
            Dim lstrFile = If(Environment.GetEnvironmentVariable("TELREVEX_JOYSTICK"), "joystick.txt")
            Dim lobjState As New JoystickState()
            If File.Exists(lstrFile) Then
                For Each lstrButton In File.ReadAllText(lstrFile).Split({" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                    lobjState.Buttons(CInt(lstrButton) - 1) = True
                Next
            End If
            fobjState = lobjState
        End Sub

        Public Function GetCurrentState() As JoystickState
            Return fobjState
        End Function
    End Class

End Namespace
