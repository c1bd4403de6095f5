' Plays a CachedSound by copying its preloaded samples into NAudio's buffer. A read position lets
' each Read continue where the last one stopped. Read returns fewer than count near the end and 0
' afterwards. The position is never rewound, so each instance plays the sound once.
Imports NAudio.Wave

Public Class CachedSoundSampleProvider
    Implements ISampleProvider

    Private ReadOnly _cachedSound As CachedSound
    Private _position As Integer

    Public Sub New(ByVal cachedSound As CachedSound)
        _cachedSound = cachedSound
    End Sub

    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return _cachedSound.WaveFormat
        End Get
    End Property

    Public Function Read(ByVal buffer As Single(), ByVal offset As Integer, ByVal count As Integer) As Integer Implements ISampleProvider.Read
        Dim availableSamples = _cachedSound.AudioData.Length - _position
        Dim samplesToRead = Math.Min(availableSamples, count)

        For n = 0 To samplesToRead - 1
            buffer(offset + n) = _cachedSound.AudioData(_position + n)
        Next

        _position += samplesToRead
        Return samplesToRead
    End Function
End Class
