' Produces a mono float sine tone for NAudio, reading Frequency and Amplitude on each sample so
' changes apply mid-stream.
Imports NAudio.Wave

Public Class VibrationWaveProvider
    Implements ISampleProvider

    Public Property Frequency As Single = 20
    Public Property Amplitude As Single = 0.0F

    Private sampleRate As Integer = 44100
    Private phase As Double = 0

    ' 音频格式，指定为单通道的浮点型
    Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return WaveFormat.CreateIeeeFloatWaveFormat(sampleRate, 1)
        End Get
    End Property

    ' 生成音频数据
    Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        For n As Integer = 0 To count - 1
            buffer(offset + n) = Amplitude * Math.Sin(phase)
            ' Step is 2π·Frequency/sampleRate radians; 20 Hz at 44100 gives about 0.00285.
            phase += 2 * Math.PI * Frequency / sampleRate
            If phase > 2 * Math.PI Then
                phase -= 2 * Math.PI
            End If
        Next
        ' Reporting every requested sample as read means playback never reaches end of stream.
        Return count
    End Function
End Class
