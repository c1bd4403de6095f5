''' <summary>
''' Holds a device number and display name; ToString returns the display name, or Nothing if unset.
''' </summary>
Public Class SoundCardItem
    Public Property fintDeviceNumber As Integer
    Public Property fstrDisplayName As String
    Public Overrides Function ToString() As String
        Return Me.fstrDisplayName
    End Function
End Class
