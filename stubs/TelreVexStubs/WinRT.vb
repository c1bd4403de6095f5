' Stands in for WinRT's Windows.Media.SpeechSynthesis.VoiceInformation: the type of one field, nothing more.
Namespace Windows.Media.SpeechSynthesis

    Public Class VoiceInformation
    End Class

End Namespace
