' Plays audio files through NAudio's WaveOutEvent and returns a Task that completes when the
' device raises PlaybackStopped. Single-file WAV playback reads from a shared per-path cache of
' CachedSound objects. The mixer methods stream a main OGG or WAV plus an optional background WAV.
' The background is cut to the main track's length and converted to its sample rate and channel
' count, then both feed a MixingSampleProvider. Each call owns its output device and readers: a
' PlaybackStopped handler disposes them and completes a TaskCompletionSource, and a catch block
' disposes them before rethrowing if an exception escapes.
Imports System.IO
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports NVorbis

''' <summary>
''' Holds no state apart from the shared sound cache, and every member is Shared, so callers use it
''' without creating an instance.
''' </summary>
Public Class AudioService

    ''' <summary>
    ''' Pause added after mixer playback stops and before the returned task completes, so callers
    ''' that chain calls get at least this gap between sounds.
    ''' </summary>
    Private Const ShortDelayMs As Integer = 50
    ''' <summary>
    ''' Keyed by the exact path string, so one file reached through two different path spellings is
    ''' cached twice; entries are never removed, so each distinct path stays loaded for the life of
    ''' the process.
    ''' </summary>
    Private Shared _cachedSounds As New Dictionary(Of String, CachedSound)()

    ''' <summary>
    ''' Plays one cached file at the given volume. The task completes when playback stops, or faults
    ''' with the device's exception if playback stopped because of an error.
    ''' </summary>
    Public Shared Async Function PlayWavAsync(filePath As String, Optional wavVolume As Single = 1.0F) As Task
        Dim cached As CachedSound = Nothing
        ' The first call for a path builds the CachedSound, and later calls for the same path
        ' reuse it.
        If Not _cachedSounds.TryGetValue(filePath, cached) Then
            cached = New CachedSound(filePath)
            _cachedSounds(filePath) = cached
        End If

        ' RunContinuationsAsynchronously keeps the awaiting code from running inline inside the
        ' PlaybackStopped handler on the thread that raised the event.
        Dim tcs = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        Dim wo As New WaveOutEvent()
        Dim volumeProvider = New VolumeSampleProvider(New CachedSoundSampleProvider(cached)) With {.Volume = wavVolume}
        ' Declared before it is assigned so the lambda can refer to itself and unsubscribe.
        Dim handler As EventHandler(Of StoppedEventArgs) = Nothing
        handler = Sub(sender, e)
                      RemoveHandler wo.PlaybackStopped, handler
                      ' The Finally completes or faults the task even if Dispose throws; without
                      ' it, the await below would never finish.
                      Try
                          wo.Dispose()
                      Finally
                          If e.Exception IsNot Nothing Then
                              tcs.TrySetException(e.Exception)
                          Else
                              tcs.TrySetResult(True)
                          End If
                      End Try
                  End Sub
        AddHandler wo.PlaybackStopped, handler

        Try
            wo.Init(volumeProvider)
            wo.Play()
            ' ConfigureAwait(False) lets the method resume on a pool thread instead of the
            ' caller's captured context.
            Await tcs.Task.ConfigureAwait(False)
        Catch ex As Exception
            ' Reached if Init or Play throws, and also when the handler faults the task with a
            ' playback error, which is then rethrown to the caller.
            RemoveHandler wo.PlaybackStopped, handler
            wo.Dispose()
            Throw
        End Try
    End Function

    ' === _V1: Original WAV playback ===
    Public Shared Async Function PlayWavAsync_V1(filePath As String, Optional wavVolume As Single = 1.0F) As Task
        Dim cached As CachedSound = Nothing
        If Not _cachedSounds.TryGetValue(filePath, cached) Then
            cached = New CachedSound(filePath)
            _cachedSounds(filePath) = cached
        End If

        ' Created without RunContinuationsAsynchronously, so code awaiting this task may continue
        ' on the thread that raised PlaybackStopped.
        Dim tcs As New TaskCompletionSource(Of Boolean)()
        Dim wo As New WaveOutEvent()
        Dim volumeProvider = New VolumeSampleProvider(New CachedSoundSampleProvider(cached)) With {.Volume = wavVolume}
        wo.Init(volumeProvider)

        AddHandler wo.PlaybackStopped,
        Sub()
            RemoveHandler wo.PlaybackStopped, Nothing
            wo.Dispose()
            ' The event arguments are not examined, so this task completes successfully even when
            ' playback stopped on an error.
            tcs.TrySetResult(True)
        End Sub

        wo.Play()

        Await Task.Delay(10)
        Await tcs.Task
    End Function

    ' === _V1: Original OGG + background WAV mixing ===
    Public Shared Async Function PlayOggWithMixerAsync_V1(oggPath As String, Optional backgroundWavPath As String = Nothing,
                                                           Optional oggVolume As Single = 1.0F, Optional wavVolume As Single = 0.3F) As Task
        Dim tcs As New TaskCompletionSource(Of Boolean)()

        Dim output As New WaveOutEvent()
        Dim mixerInputs As New List(Of ISampleProvider)
        Dim oggStream As FileStream = Nothing
        Dim vorbisReader As VorbisReader = Nothing
        Dim backgroundReader As AudioFileReader = Nothing

        Try
            ' Prepare OGG
            oggStream = New FileStream(oggPath, FileMode.Open, FileAccess.Read)
            ' False tells NVorbis not to close oggStream when the reader is disposed, which is why
            ' the stream is also disposed on its own in both cleanup paths.
            vorbisReader = New VorbisReader(oggStream, False)
            Dim oggVolumeProvider = New VolumeSampleProvider(New VorbisSampleProvider(vorbisReader)) With {.Volume = oggVolume}
            mixerInputs.Add(oggVolumeProvider)

            ' Add background if needed
            If Not String.IsNullOrEmpty(backgroundWavPath) AndAlso File.Exists(backgroundWavPath) Then
                backgroundReader = New AudioFileReader(backgroundWavPath) With {.Volume = wavVolume}
                ' Take caps the background at the OGG's total time. With a 3-minute OGG and a
                ' 10-minute background, only the first 3 minutes of the background are read; a
                ' shorter background just ends early while the OGG continues.
                Dim looped As ISampleProvider = New OffsetSampleProvider(backgroundReader) With {.Take = vorbisReader.TotalTime}
                ' A second VorbisSampleProvider over the same reader is built here only to read
                ' the OGG's output format.
                Dim targetFormat = New VorbisSampleProvider(vorbisReader).WaveFormat

                ' Convert to match
                If looped.WaveFormat.SampleRate <> targetFormat.SampleRate Then
                    looped = New WdlResamplingSampleProvider(looped, targetFormat.SampleRate)
                End If

                ' Only 1-to-2 and 2-to-1 conversions are handled; any other channel count reaches
                ' the mixer unchanged, and the mixer needs every input to share one format.
                If looped.WaveFormat.Channels <> targetFormat.Channels Then
                    ' Convert mono to stereo or stereo to mono if needed
                    If looped.WaveFormat.Channels = 1 AndAlso targetFormat.Channels = 2 Then
                        looped = New MonoToStereoSampleProvider(looped)
                    ElseIf looped.WaveFormat.Channels = 2 AndAlso targetFormat.Channels = 1 Then
                        looped = New StereoToMonoSampleProvider(looped)
                    End If
                End If
                mixerInputs.Add(looped)
            End If

            ' Mix and play
            Dim mixer As New MixingSampleProvider(mixerInputs) With {.ReadFully = False}
            ' Because the mixer has ReadFully set to False, it stops returning samples once every
            ' input is exhausted, and that end of data is what makes the device stop and raise
            ' PlaybackStopped.
            output.Init(mixer)

            AddHandler output.PlaybackStopped,
            Sub()
                RemoveHandler output.PlaybackStopped, Nothing
                output.Dispose()
                vorbisReader.Dispose()
                oggStream.Dispose()
                backgroundReader?.Dispose()
                tcs.TrySetResult(True)
            End Sub

            output.Play()

            ' Wait for finish
            Await Task.Delay(10)
            Await tcs.Task
            Await Task.Delay(ShortDelayMs)

        Catch ex As Exception
            ' Each reader uses null-conditional disposal because the exception may have been
            ' thrown before that reader was created.
            output.Dispose()
            vorbisReader?.Dispose()
            oggStream?.Dispose()
            backgroundReader?.Dispose()
            Throw
        End Try
    End Function

    ' === Play OGG with direct WAV mixing ===
    Public Shared Async Function PlayOggWithMixerAsync(oggPath As String, Optional backgroundWavPath As String = Nothing,
                                                   Optional oggVolume As Single = 1.0F, Optional wavVolume As Single = 0.3F) As Task
        Dim tcs As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)

        Dim output As New WaveOutEvent()
        Dim oggStream As FileStream = Nothing
        Dim vorbisReader As VorbisReader = Nothing
        Dim backgroundReader As AudioFileReader = Nothing
        Dim handler As EventHandler(Of StoppedEventArgs) = Nothing

        Try
            Dim mixerInputs As New List(Of ISampleProvider)()

            ' IMPORTANT: Create VorbisReader and VorbisSampleProvider BEFORE background
            oggStream = New FileStream(oggPath, FileMode.Open, FileAccess.Read, FileShare.Read)
            vorbisReader = New VorbisReader(oggStream, False)
            ' This one provider is both mixed and queried for the format, so the OGG is decoded
            ' through a single provider.
            Dim vorbisProvider = New VorbisSampleProvider(vorbisReader)
            Dim oggVolumeProvider = New VolumeSampleProvider(vorbisProvider) With {.Volume = oggVolume}
            mixerInputs.Add(oggVolumeProvider)

            ' NOW check format and add background WAV for direct mixing
            Dim oggFormat = vorbisProvider.WaveFormat

            ' The background is optional: an empty path or a file that does not exist is skipped
            ' and does not raise an error.
            If Not String.IsNullOrEmpty(backgroundWavPath) AndAlso File.Exists(backgroundWavPath) Then
                backgroundReader = New AudioFileReader(backgroundWavPath) With {.Volume = wavVolume}
                Dim backgroundLooped = New OffsetSampleProvider(backgroundReader) With {.Take = vorbisReader.TotalTime}
                Dim backgroundProvider As ISampleProvider = backgroundLooped

                ' Resample if needed to match OGG
                If backgroundProvider.WaveFormat.SampleRate <> oggFormat.SampleRate Then
                    backgroundProvider = New WdlResamplingSampleProvider(backgroundProvider, oggFormat.SampleRate)
                End If

                ' Fix channel mismatch (mono to stereo, stereo to mono)
                If backgroundProvider.WaveFormat.Channels <> oggFormat.Channels Then
                    If backgroundProvider.WaveFormat.Channels = 1 AndAlso oggFormat.Channels = 2 Then
                        backgroundProvider = New MonoToStereoSampleProvider(backgroundProvider)
                    ElseIf backgroundProvider.WaveFormat.Channels = 2 AndAlso oggFormat.Channels = 1 Then
                        backgroundProvider = New StereoToMonoSampleProvider(backgroundProvider)
                    End If
                End If

                mixerInputs.Add(backgroundProvider)
            End If

            Dim mixer = New MixingSampleProvider(mixerInputs) With {.ReadFully = False}

            ' Assigned before AddHandler so the lambda can unsubscribe itself. Resources are
            ' disposed first, and the Finally still completes or faults the task if a Dispose call
            ' throws.
            handler = Sub(sender, e)
                          RemoveHandler output.PlaybackStopped, handler
                          Try
                              output.Dispose()
                              vorbisReader?.Dispose()
                              oggStream?.Dispose()
                              backgroundReader?.Dispose()
                          Finally
                              If e.Exception IsNot Nothing Then
                                  tcs.TrySetException(e.Exception)
                              Else
                                  tcs.TrySetResult(True)
                              End If
                          End Try
                      End Sub

            ' The handler is attached before Play, so a stop raised right after playback starts is
            ' still observed.
            AddHandler output.PlaybackStopped, handler
            output.Init(mixer)
            output.Play()

            Await tcs.Task.ConfigureAwait(False)
            ' The returned task completes ShortDelayMs after the stop event has been handled.
            Await Task.Delay(ShortDelayMs).ConfigureAwait(False)

        Catch ex As Exception
            ' Covers failures while opening files, building the chain, Init or Play, and also a
            ' playback error set by the handler, which the await rethrows.
            RemoveHandler output.PlaybackStopped, handler
            output.Dispose()
            vorbisReader?.Dispose()
            oggStream?.Dispose()
            backgroundReader?.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Uses the same mixing scheme as the OGG method, but the main track is an AudioFileReader
    ''' whose Volume property applies wavVolume directly, so no VolumeSampleProvider wraps it.
    ''' </summary>
    Public Shared Async Function PlayWavWithMixerAsync(wavPath As String, Optional backgroundWavPath As String = Nothing,
                                                   Optional wavVolume As Single = 1.0F, Optional backgroundVolume As Single = 0.3F) As Task
        Dim tcs As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)

        Dim output As New WaveOutEvent()
        Dim wavReader As AudioFileReader = Nothing
        Dim backgroundReader As AudioFileReader = Nothing
        Dim handler As EventHandler(Of StoppedEventArgs) = Nothing

        Try
            Dim mixerInputs As New List(Of ISampleProvider)()

            ' Create reader for main WAV
            wavReader = New AudioFileReader(wavPath) With {.Volume = wavVolume}
            Dim wavProvider As ISampleProvider = wavReader
            mixerInputs.Add(wavProvider)

            ' Get format from main WAV
            Dim mainFormat = wavProvider.WaveFormat

            ' Add background WAV if provided
            If Not String.IsNullOrEmpty(backgroundWavPath) AndAlso File.Exists(backgroundWavPath) Then
                backgroundReader = New AudioFileReader(backgroundWavPath) With {.Volume = backgroundVolume}
                ' Background length is capped at the main file's TotalTime, so a longer background
                ' is cut off when the main file ends.
                Dim backgroundLooped = New OffsetSampleProvider(backgroundReader) With {.Take = wavReader.TotalTime}
                Dim backgroundProvider As ISampleProvider = backgroundLooped

                ' Resample if needed to match main WAV
                If backgroundProvider.WaveFormat.SampleRate <> mainFormat.SampleRate Then
                    backgroundProvider = New WdlResamplingSampleProvider(backgroundProvider, mainFormat.SampleRate)
                End If

                ' Fix channel mismatch (mono to stereo, stereo to mono)
                If backgroundProvider.WaveFormat.Channels <> mainFormat.Channels Then
                    If backgroundProvider.WaveFormat.Channels = 1 AndAlso mainFormat.Channels = 2 Then
                        backgroundProvider = New MonoToStereoSampleProvider(backgroundProvider)
                    ElseIf backgroundProvider.WaveFormat.Channels = 2 AndAlso mainFormat.Channels = 1 Then
                        backgroundProvider = New StereoToMonoSampleProvider(backgroundProvider)
                    End If
                End If

                mixerInputs.Add(backgroundProvider)
            End If

            Dim mixer = New MixingSampleProvider(mixerInputs) With {.ReadFully = False}

            ' Disposes the device and both readers, then completes or faults the task from the
            ' event's Exception; the Finally guarantees the await below returns.
            handler = Sub(sender, e)
                          RemoveHandler output.PlaybackStopped, handler
                          Try
                              output.Dispose()
                              wavReader?.Dispose()
                              backgroundReader?.Dispose()
                          Finally
                              If e.Exception IsNot Nothing Then
                                  tcs.TrySetException(e.Exception)
                              Else
                                  tcs.TrySetResult(True)
                              End If
                          End Try
                      End Sub

            AddHandler output.PlaybackStopped, handler
            output.Init(mixer)
            output.Play()

            ' The main file and the background play together until the mixer runs out of input,
            ' which then raises PlaybackStopped.
            Await tcs.Task.ConfigureAwait(False)
            Await Task.Delay(ShortDelayMs).ConfigureAwait(False)

        Catch ex As Exception
            ' handler is still Nothing if the exception came from opening the files or building
            ' the chain, and in that case removal is skipped.
            If handler IsNot Nothing Then
                RemoveHandler output.PlaybackStopped, handler
            End If
            output.Dispose()
            wavReader?.Dispose()
            backgroundReader?.Dispose()
            Throw
        End Try
    End Function

End Class
