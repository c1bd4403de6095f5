' Plays an MP3 or WAV file cut to its first durationSeconds by capping Length and clamping each
' Read. This class owns the underlying reader and disposes it.
Imports System
Imports NAudio.Wave

Public Class TrimAudioFileReader
    Inherits WaveStream

    Private ReadOnly source As WaveStream
    Private ReadOnly maxBytes As Long

    Public Sub New(sourceFile As String, durationSeconds As Double)
        ' The extension check ignores case, and any file not ending in ".mp3" is opened as WAV.
        If sourceFile.ToLower.EndsWith(".mp3") Then
            Me.source = New Mp3FileReader(sourceFile)
        Else
            Me.source = New WaveFileReader(sourceFile)
        End If

        ' For 44.1 kHz 16-bit stereo, AverageBytesPerSecond is 176400, so 2.5 s gives a limit of
        ' 441000 bytes.
        Me.maxBytes = CLng(Me.source.WaveFormat.AverageBytesPerSecond * durationSeconds)
    End Sub

    Public Overrides ReadOnly Property WaveFormat As WaveFormat
        Get
            Return source.WaveFormat
        End Get
    End Property

    Public Overrides ReadOnly Property Length As Long
        Get
            Return Math.Min(source.Length, maxBytes)
        End Get
    End Property

    Public Overrides Property Position As Long
        Get
            Return source.Position
        End Get
        Set(value As Long)
            source.Position = value
        End Set
    End Property

    Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
        ' Once Position reaches Length, the read count drops to zero, which ends the stream for
        ' callers.
        Dim bytesRemaining As Long = Length - Position
        Dim bytesToRead As Long = Math.Min(CLng(count), bytesRemaining)
        Return source.Read(buffer, offset, CInt(bytesToRead))
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        source.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
