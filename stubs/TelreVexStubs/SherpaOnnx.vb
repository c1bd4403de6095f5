' Stands in for sherpa-onnx's offline text-to-speech: OfflineTts hands the text on to Debian's espeak-ng
' (a female voice for speakers 0-4, a male one for 5-9, in the language given as Extra("lang"), at the
' given speed) and returns the samples it spoke. The model files in the configuration are not read.
Imports System.Collections
Imports System.IO
Imports System.Text
Imports NAudio.Wave

Namespace SherpaOnnx

    Public Class OfflineTtsConfig
        Public Model As New OfflineTtsModelConfig()
    End Class

    Public Class OfflineTtsModelConfig
        Public Supertonic As New OfflineTtsSupertonicModelConfig()
        Public NumThreads As Integer
        Public Debug As Integer
        Public Provider As String
    End Class

    Public Class OfflineTtsSupertonicModelConfig
        Public DurationPredictor, TextEncoder, VectorEstimator, Vocoder, TtsJson, UnicodeIndexer, VoiceStyle As String
    End Class

    Public Class OfflineTtsGenerationConfig
        Public Sid As Integer
        Public NumSteps As Integer
        Public Speed As Single = 1.0F
        Public Extra As Hashtable
    End Class

    Public Class OfflineTts
        Private Const EspeakWordsPerMinute As Integer = 175

        Public Sub New(config As OfflineTtsConfig)
        End Sub

        ''' <summary>
        ''' espeak-ng reads the text from its standard input and writes a 16-bit mono WAV with a
        ''' 44-byte header to its standard output.
        ''' </summary>
        Public Function GenerateWithConfig(text As String, config As OfflineTtsGenerationConfig, Optional callback As [Delegate] = Nothing) As OfflineTtsGeneratedAudio
            Dim lstrLanguage = If(config.Extra?("lang"), "en")
            Dim lstrVoice = $"{lstrLanguage}+{If(config.Sid < 5, "f3", "m3")}"
            Dim lobjStart As New ProcessStartInfo("espeak-ng", $"--stdout --stdin -v {lstrVoice} -s {CInt(EspeakWordsPerMinute * config.Speed)}") With {
                .UseShellExecute = False,
                .RedirectStandardInput = True,
                .RedirectStandardOutput = True
            }
            Dim lbytWav As Byte()

            Using lobjProcess = Process.Start(lobjStart), lobjOutput As New MemoryStream()
                Dim lbytText = Encoding.UTF8.GetBytes(text)
                lobjProcess.StandardInput.BaseStream.Write(lbytText, 0, lbytText.Length)
                lobjProcess.StandardInput.Close()
                lobjProcess.StandardOutput.BaseStream.CopyTo(lobjOutput)
                lobjProcess.WaitForExit()
                lbytWav = lobjOutput.ToArray()
            End Using

            If lbytWav.Length < 44 Then
                Throw New InvalidOperationException($"espeak-ng produced no audio for voice {lstrVoice}.")
            End If

            Dim lsngSamples((lbytWav.Length - 44) \ 2 - 1) As Single
            For i = 0 To lsngSamples.Length - 1
                lsngSamples(i) = BitConverter.ToInt16(lbytWav, 44 + i * 2) / 32768.0F
            Next
            Return New OfflineTtsGeneratedAudio(lsngSamples, BitConverter.ToInt32(lbytWav, 24))
        End Function
    End Class

    Public Class OfflineTtsGeneratedAudio
        Public ReadOnly Property Samples As Single()
        Public ReadOnly Property SampleRate As Integer

        Friend Sub New(samples As Single(), sampleRate As Integer)
            Me.Samples = samples
            Me.SampleRate = sampleRate
        End Sub

        Public Function SaveToWaveFile(filename As String) As Boolean
            Using lobjWriter As New WaveFileWriter(filename, New WaveFormat(SampleRate, 16, 1))
                lobjWriter.WriteSamples(Samples, 0, Samples.Length)
            End Using
            Return True
        End Function
    End Class

End Namespace
