Imports NAudio.Wave

''' <summary>
''' Decodes a whole sound file into memory once, so it can be replayed without reading the file
''' again.
''' </summary>
Public Class CachedSound
    Public ReadOnly Property AudioData As Single()
        Get
            Return _AudioData
        End Get
    End Property

    Private _AudioData As Single()

    Public ReadOnly Property WaveFormat As WaveFormat
        Get
            Return _WaveFormat
        End Get
    End Property

    Private _WaveFormat As WaveFormat

    Public Sub New(ByVal filePath As String)
        ' Using a temporary AudioFileReader to load the file and extract samples
        Using reader = New AudioFileReader(filePath)
            ' Cache the WaveFormat from the reader
            _WaveFormat = reader.WaveFormat

            ' Read all the samples into memory
            Dim samples = New List(Of Single)()
            Dim buffer(1023) As Single  ' A buffer to read chunks of samples
            Dim samplesRead As Integer

            ' Read samples into the buffer until all samples are read
            Do
                ' Samples are interleaved float values across channels. The loop ends when Read
                ' returns 0.
                samplesRead = reader.Read(buffer, 0, buffer.Length)
                If samplesRead > 0 Then
                    samples.AddRange(buffer.Take(samplesRead))
                End If
            Loop While samplesRead > 0

            ' Store the audio data
            _AudioData = samples.ToArray()
        End Using
    End Sub
End Class
