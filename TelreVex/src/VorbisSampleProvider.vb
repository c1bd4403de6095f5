' Adapts an NVorbis reader to NAudio's ISampleProvider, returning interleaved float samples in the
' reader's own sample rate and channel count.
Imports System
Imports NAudio.Wave
Imports NVorbis

Public Class VorbisSampleProvider
    Implements ISampleProvider

    Private _reader As VorbisReader
    Private _waveFormat As WaveFormat

    Public Sub New(reader As VorbisReader)
        _reader = reader
        _waveFormat = WaveFormat.CreateIeeeFloatWaveFormat(_reader.SampleRate, _reader.Channels)
    End Sub

    Public ReadOnly Property WaveFormat() As WaveFormat Implements ISampleProvider.WaveFormat
        Get
            Return _waveFormat
        End Get
    End Property

    ''' <summary>
    ''' ReadSamples may return fewer samples than asked for, so the loop keeps reading until count
    ''' is met. A return of zero means end of stream, and only then can this method return less than
    ''' count.
    ''' </summary>
    Public Function Read(buffer As Single(), offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
        Dim totalSamplesRead As Integer = 0
        While totalSamplesRead < count
            Dim samplesRead As Integer = _reader.ReadSamples(buffer, offset + totalSamplesRead, count - totalSamplesRead)
            If samplesRead = 0 Then
                Exit While
            End If
            totalSamplesRead += samplesRead
        End While
        Return totalSamplesRead
    End Function
End Class
