' Stands in for the sound cards behind NAudio.WinMM (WaveOutEvent, WaveOut, WaveOutCapabilities) and
' NAudio.Wasapi (MMDeviceEnumerator, MMDeviceCollection, MMDevice, DataFlow, DeviceState): one output
' device. WaveOutEvent plays its provider in real time and, where the environment variable
' TELREVEX_AUDIO_OUT names a folder, writes what it played there as one WAV file per playback, named
' by start time and a counter so the names sort in play order.
Imports System.IO
Imports System.Threading
Imports NAudio.Wave.SampleProviders

Namespace NAudio.Wave

    Public Class WaveOutEvent
        Implements IDisposable

        Private Shared fintPlaybackCount As Integer
        Private ReadOnly fobjSyncContext As SynchronizationContext = SynchronizationContext.Current
        Private fobjProvider As IWaveProvider
        Private fobjThread As Thread

        Public Property DeviceNumber As Integer
        Public Property PlaybackState As PlaybackState = PlaybackState.Stopped
        Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs)

        ''' <summary>
        ''' Takes an IWaveProvider, or an ISampleProvider, which is played as IEEE float.
        ''' </summary>
        Public Sub Init(provider As Object)
            fobjProvider = If(TryCast(provider, IWaveProvider), New SampleToWaveProvider(DirectCast(provider, ISampleProvider)))
        End Sub

        Public Sub Play()
            PlaybackState = PlaybackState.Playing
            If fobjThread Is Nothing Then
                fobjThread = New Thread(AddressOf PlayLoop) With {.IsBackground = True}
                fobjThread.Start()
            End If
        End Sub

        Public Sub [Stop]()
            PlaybackState = PlaybackState.Stopped
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub

        ''' <summary>
        ''' Reads the provider in 100 ms blocks, each read when the one before has been played,
        ''' until it returns no more bytes or Stop is called.
        ''' </summary>
        Private Sub PlayLoop()
            Dim lobjFormat = fobjProvider.WaveFormat
            Dim lbytBuffer(Math.Max(lobjFormat.BlockAlign, lobjFormat.AverageBytesPerSecond \ 10 \ lobjFormat.BlockAlign * lobjFormat.BlockAlign) - 1) As Byte
            Dim lstrFolder = Environment.GetEnvironmentVariable("TELREVEX_AUDIO_OUT")
            Dim lobjWriter As WaveFileWriter = Nothing
            Dim lobjError As Exception = Nothing
            Dim lobjClock = Stopwatch.StartNew()
            Dim ldblPlayedMs As Double = 0

            Try
                If Not String.IsNullOrEmpty(lstrFolder) Then
                    lobjWriter = New WaveFileWriter(Path.Combine(lstrFolder, $"{DateTime.Now:yyyyMMdd-HHmmss-fff}-{Interlocked.Increment(fintPlaybackCount):D5}.wav"), lobjFormat)
                End If
                While PlaybackState = PlaybackState.Playing
                    Dim lintRead = fobjProvider.Read(lbytBuffer, 0, lbytBuffer.Length)
                    If lintRead = 0 Then Exit While
                    lobjWriter?.Write(lbytBuffer, 0, lintRead)
                    ldblPlayedMs += lintRead * 1000.0 / lobjFormat.AverageBytesPerSecond
                    Thread.Sleep(CInt(Math.Max(0, ldblPlayedMs - lobjClock.ElapsedMilliseconds)))
                End While
            Catch ex As Exception
                lobjError = ex
            Finally
                lobjWriter?.Dispose()
            End Try

            PlaybackState = PlaybackState.Stopped
            fobjThread = Nothing
            Dim lobjArgs As New StoppedEventArgs(lobjError)
            If fobjSyncContext Is Nothing Then
                RaiseEvent PlaybackStopped(Me, lobjArgs)
            Else
                fobjSyncContext.Post(Sub(state) RaiseEvent PlaybackStopped(Me, lobjArgs), Nothing)
            End If
        End Sub
    End Class

    Public Class WaveOut
        Friend Const DeviceName As String = "Speakers (Virtual Audio Output)"

        Public Shared ReadOnly Property DeviceCount As Integer = 1

        Public Shared Function GetCapabilities(devNumber As Integer) As WaveOutCapabilities
            Return New WaveOutCapabilities With {.ProductName = DeviceName}
        End Function
    End Class

    Public Structure WaveOutCapabilities
        Public Property ProductName As String
    End Structure

End Namespace

Namespace NAudio.CoreAudioApi

    Public Enum DataFlow
        Render = 0
    End Enum

    Public Enum DeviceState
        Active = 1
    End Enum

    Public Class MMDevice
        Public ReadOnly Property FriendlyName As String = NAudio.Wave.WaveOut.DeviceName
    End Class

    Public Class MMDeviceCollection
        Inherits ObjectModel.ReadOnlyCollection(Of MMDevice)

        Friend Sub New(devices As IList(Of MMDevice))
            MyBase.New(devices)
        End Sub
    End Class

    Public Class MMDeviceEnumerator
        Implements IDisposable

        Public Function EnumerateAudioEndPoints(dataFlow As DataFlow, dwStateMask As DeviceState) As MMDeviceCollection
            Return New MMDeviceCollection({New MMDevice()})
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
