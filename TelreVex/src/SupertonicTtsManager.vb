' Turns text into speech WAV files with a sherpa-onnx Supertonic offline model loaded from the
' TTS\supertonic-3 folder beside the application binaries. Initialize builds one shared OfflineTts
' engine, and InitializeAsync hands every caller the same startup task; the generate methods await
' it before they synthesize. GenerateAsync renders one text into one WAV file on a worker thread.
' The cabin methods split longer text into sentences, render each into a temporary file and join
' the files with CombineCabinWavFiles, putting silence between the pieces; the bilingual method
' joins a main-language part and an English part the same way with a longer pause.
' NormalizeWavFile is a separate step that rescales an existing WAV to a target peak level.
Imports System.IO
Imports System.Security.Cryptography
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports SherpaOnnx
Imports System.Text.RegularExpressions

Public Class SupertonicTtsManager

    ''' <summary>
    ''' Silence placed between consecutive sentence WAVs of a multi-sentence cabin announcement;
    ''' WriteSilence turns it into bytes.
    ''' </summary>
    Private Const CABIN_SENTENCE_PAUSE_MS As Integer = 100
    ''' <summary>
    ''' Longer silence placed between the main-language part and the English part of a bilingual
    ''' announcement.
    ''' </summary>
    Private Const CABIN_LANGUAGE_PAUSE_MS As Integer = 700

    ''' <summary>
    ''' The single synthesis engine used by every generate method; it stays Nothing until Initialize
    ''' has finished.
    ''' </summary>
    Private _tts As OfflineTts = Nothing
    ''' <summary>
    ''' Set only after the engine has been built, so a failed Initialize leaves it False and a later
    ''' call tries again.
    ''' </summary>
    Private _initialized As Boolean = False

    ''' <summary>
    ''' Loads the model synchronously and returns at once if it is already loaded. The flag is read
    ''' without a lock; InitializeAsync is the path that serializes startup between threads.
    ''' </summary>
    Public Sub Initialize()
        If _initialized Then
            Exit Sub
        End If

        ' The folder is built from AppContext.BaseDirectory, so the lookup does not depend on the
        ' current working directory.
        Dim lstrModelDir = Path.Combine(AppContext.BaseDirectory, "TTS", "supertonic-3")

        Dim lstrDurationPredictor As String = Path.Combine(lstrModelDir, "duration_predictor.int8.onnx")
        Dim lstrTextEncoder As String = Path.Combine(lstrModelDir, "text_encoder.int8.onnx")
        Dim lstrVectorEstimator As String = Path.Combine(lstrModelDir, "vector_estimator.int8.onnx")
        Dim lstrVocoder As String = Path.Combine(lstrModelDir, "vocoder.int8.onnx")
        Dim lstrTtsJson As String = Path.Combine(lstrModelDir, "tts.json")
        Dim lstrUnicodeIndexer As String = Path.Combine(lstrModelDir, "unicode_indexer.bin")
        Dim lstrVoiceStyle As String = Path.Combine(lstrModelDir, "voice.bin")

        ' Each check throws on the first missing file, in this order, so one attempt reports only
        ' one missing file, and no engine object is created.
        CheckFile(lstrDurationPredictor, "Supertonic duration_predictor.int8.onnx nicht gefunden.")
        CheckFile(lstrTextEncoder, "Supertonic text_encoder.int8.onnx nicht gefunden.")
        CheckFile(lstrVectorEstimator, "Supertonic vector_estimator.int8.onnx nicht gefunden.")
        CheckFile(lstrVocoder, "Supertonic vocoder.int8.onnx nicht gefunden.")
        CheckFile(lstrTtsJson, "Supertonic tts.json nicht gefunden.")
        CheckFile(lstrUnicodeIndexer, "Supertonic unicode_indexer.bin nicht gefunden.")
        CheckFile(lstrVoiceStyle, "Supertonic voice.bin nicht gefunden.")

        Dim lobjConfig As New OfflineTtsConfig()
        lobjConfig.Model.Supertonic.DurationPredictor = lstrDurationPredictor
        lobjConfig.Model.Supertonic.TextEncoder = lstrTextEncoder
        lobjConfig.Model.Supertonic.VectorEstimator = lstrVectorEstimator
        lobjConfig.Model.Supertonic.Vocoder = lstrVocoder
        lobjConfig.Model.Supertonic.TtsJson = lstrTtsJson
        lobjConfig.Model.Supertonic.UnicodeIndexer = lstrUnicodeIndexer
        lobjConfig.Model.Supertonic.VoiceStyle = lstrVoiceStyle
        ' Inference runs on the CPU with two threads, and Debug 0 keeps the native library's debug
        ' output off.
        lobjConfig.Model.NumThreads = 2
        lobjConfig.Model.Debug = 0
        lobjConfig.Model.Provider = "cpu"

        ' The flag is set after construction, so an exception from the OfflineTts constructor
        ' leaves the manager uninitialized.
        _tts = New OfflineTts(lobjConfig)
        _initialized = True

    End Sub

    ''' <summary>
    ''' Startup task shared by all InitializeAsync callers; once created it is never reset.
    ''' </summary>
    Private fobjInitializeTask As Task = Nothing
    ''' <summary>
    ''' Guards creation of the startup task so two threads cannot each start their own Initialize.
    ''' </summary>
    Private ReadOnly fobjInitializeLock As New Object()

    ''' <summary>
    ''' Returns a completed task when the engine is loaded; otherwise it returns the one shared task
    ''' that runs Initialize on the thread pool. If that task faults, for example because a model
    ''' file is missing, the faulted task stays stored, and later awaits of InitializeAsync rethrow
    ''' the same exception unless Initialize has since succeeded.
    ''' </summary>
    Public Function InitializeAsync() As Task
        If _initialized Then
            Return Task.CompletedTask
        End If

        SyncLock fobjInitializeLock
            If fobjInitializeTask Is Nothing Then
                fobjInitializeTask = Task.Run(
                    Sub()
                        Initialize()
                    End Sub
                )
            End If

            Return fobjInitializeTask
        End SyncLock
    End Function

    ''' <summary>
    ''' Turns a missing file into a FileNotFoundException that carries both the readable message and
    ''' the path.
    ''' </summary>
    Private Sub CheckFile(lstrFile As String, lstrMessage As String)
        If Not File.Exists(lstrFile) Then
            Throw New FileNotFoundException(lstrMessage, lstrFile)
        End If
    End Sub

    ''' <summary>
    ''' Null or blank input gives an empty list. Example: "Welcome aboard.   Please sit! Gate 3.5
    ''' open" becomes "Welcome aboard.", "Please sit!" and "Gate 3.5 open", because the lookbehind
    ''' keeps each punctuation mark with its sentence and the dot in "3.5" has no whitespace after
    ''' it.
    ''' </summary>
    Private Function SplitTextIntoSentences(lstrText As String) As List(Of String)
        Dim llstSentences As New List(Of String)

        If String.IsNullOrWhiteSpace(lstrText) Then
            Return llstSentences
        End If

        ' Collapses every run of whitespace, including tabs and line breaks, into one space, so
        ' the split pattern only has to match one kind of gap.
        Dim lstrNormalized = Regex.Replace(lstrText.Trim(), "\s+", " ")

        ' Trennt nur nach "." "!" "?", wenn danach ein Leerzeichen kommt.
        ' Dadurch bleiben Dateinamen wie z.B. sentence_01.wav eher zusammen.
        Dim llstParts = Regex.Split(
            lstrNormalized,
            "(?<=[.!?])\s+"
        )

        ' Split can yield empty pieces; trimming and the blank check drop them, so every returned
        ' sentence has text.
        For Each lstrPart In llstParts
            Dim lstrTrimmed = lstrPart.Trim()

            If Not String.IsNullOrWhiteSpace(lstrTrimmed) Then
                llstSentences.Add(lstrTrimmed)
            End If
        Next

        Return llstSentences
    End Function

    ''' <summary>
    ''' Joins WAV files in list order into lstrOutputFile, with lintPauseMilliseconds of silence
    ''' between neighbours and none before the first or after the last, so three files get two
    ''' pauses. Raw sample bytes are copied without any conversion. Every file, the first included,
    ''' must match the first file's rate, bit depth, channel count and encoding, otherwise
    ''' InvalidOperationException is thrown.
    ''' </summary>
    Private Sub CombineCabinWavFiles(llstFiles As List(Of String), lstrOutputFile As String, lintPauseMilliseconds As Integer)
        If llstFiles Is Nothing OrElse llstFiles.Count = 0 Then
            Throw New ArgumentException("Keine WAV-Dateien zum Zusammenfügen vorhanden.")
        End If

        ' A bare file name gives an empty directory part, and the output then lands in the current
        ' directory.
        Dim lstrDirectory = Path.GetDirectoryName(lstrOutputFile)

        If Not String.IsNullOrWhiteSpace(lstrDirectory) Then
            Directory.CreateDirectory(lstrDirectory)
        End If

        ' This reader only supplies the output format; the loop opens the first file again at
        ' index 0 to copy its data.
        Using lobjFirstReader As New WaveFileReader(llstFiles(0))
            Dim lobjWaveFormat As WaveFormat = lobjFirstReader.WaveFormat

            Using lobjWriter As New WaveFileWriter(lstrOutputFile, lobjWaveFormat)
                For lintIndex = 0 To llstFiles.Count - 1
                    Using lobjReader As New WaveFileReader(llstFiles(lintIndex))
                        If lobjReader.WaveFormat.SampleRate <> lobjWaveFormat.SampleRate _
                            OrElse lobjReader.WaveFormat.BitsPerSample <> lobjWaveFormat.BitsPerSample _
                            OrElse lobjReader.WaveFormat.Channels <> lobjWaveFormat.Channels _
                            OrElse lobjReader.WaveFormat.Encoding <> lobjWaveFormat.Encoding Then

                            Throw New InvalidOperationException("Die erzeugten Cabin-WAV-Dateien haben unterschiedliche Audioformate.")
                        End If

                        ' 8 KB chunks; Read returns the number of bytes actually read and 0 at the
                        ' end of the data, which ends the loop.
                        Dim lbytBuffer(8191) As Byte
                        Dim lintRead As Integer

                        Do
                            lintRead = lobjReader.Read(lbytBuffer, 0, lbytBuffer.Length)

                            If lintRead > 0 Then
                                lobjWriter.Write(lbytBuffer, 0, lintRead)
                            End If
                        Loop While lintRead > 0
                    End Using

                    ' The pause follows every file except the last.
                    If lintIndex < llstFiles.Count - 1 Then
                        WriteSilence(lobjWriter, lobjWaveFormat, lintPauseMilliseconds)
                    End If
                Next
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Appends lintMilliseconds of zero bytes, which is silence for signed PCM and float samples;
    ''' zero or negative durations write nothing. The byte count is rounded down to whole blocks so
    ''' the data stays on sample-frame boundaries. Example: 11025 Hz mono 16-bit has 22050 bytes per
    ''' second, 100 ms gives 2205 bytes, and BlockAlign 2 trims that to 2204.
    ''' </summary>
    Private Sub WriteSilence(lobjWriter As WaveFileWriter, lobjWaveFormat As WaveFormat, lintMilliseconds As Integer)
        If lintMilliseconds <= 0 Then
            Exit Sub
        End If

        Dim lintByteCount = CInt(lobjWaveFormat.AverageBytesPerSecond * (lintMilliseconds / 1000.0))

        ' Sicherstellen, dass die Anzahl der Bytes blockausgerichtet ist.
        lintByteCount -= (lintByteCount Mod lobjWaveFormat.BlockAlign)

        ' A very short pause can round down to zero bytes, and then nothing is written.
        If lintByteCount <= 0 Then
            Exit Sub
        End If

        Dim lbytSilence(lintByteCount - 1) As Byte

        lobjWriter.Write(lbytSilence, 0, lbytSilence.Length)
    End Sub

    ''' <summary>
    ''' Rescales a WAV so its loudest sample reaches fsngTargetPeakDb dBFS, -1 dB by default. The
    ''' file is read twice: once to find the highest absolute sample and once to write the amplified
    ''' audio to a side file, which then replaces the original. Example: a peak of 0.5 with a -1 dB
    ''' target gives a gain of 10^(-1/20) / 0.5, about 0.891 / 0.5, or roughly 1.78. A missing file
    ''' is left alone, and exceptions are logged and not passed to the caller.
    ''' </summary>
    Public Sub NormalizeWavFile(lstrFilePath As String, Optional fsngTargetPeakDb As Single = -1.0F)
        If Not File.Exists(lstrFilePath) Then Exit Sub
        ' The temporary file sits beside the source, so the final move stays within the same
        ' folder.
        Dim lstrTmp As String = lstrFilePath & ".normalize.tmp.wav"

        Try
            Dim fsngPeak As Single = 0.0F
            Dim fsngGain As Single

            ' 1. Peak suchen
            Using lobjReader As New AudioFileReader(lstrFilePath)
                ' AudioFileReader delivers float samples, so the peak is measured on the -1 to 1
                ' scale whatever the file's bit depth.
                Dim lfltBuffer(4095) As Single
                Dim lintRead As Integer

                Do
                    lintRead = lobjReader.Read(lfltBuffer, 0, lfltBuffer.Length)

                    For i = 0 To lintRead - 1
                        Dim fsngAbs As Single = Math.Abs(lfltBuffer(i))
                        If fsngAbs > fsngPeak Then
                            fsngPeak = fsngAbs
                        End If
                    Next
                Loop While lintRead > 0
            End Using

            ' A zero peak means pure silence; dividing by it would make the gain infinite, so the
            ' file is kept as it is.
            If fsngPeak <= 0.0F Then Exit Sub

            ' Benötigte Verstärkung berechnen
            fsngGain = CSng(10 ^ (fsngTargetPeakDb / 20.0)) / fsngPeak

            ' 2. Normalisierte WAV-Datei schreiben
            Using lobjReader As New AudioFileReader(lstrFilePath)
                ' The VolumeSampleProvider multiplies every sample by the computed gain as it is
                ' read.
                Dim lobjSampleProvider As ISampleProvider = lobjReader.ToSampleProvider
                Dim lobjVolume As New VolumeSampleProvider(lobjSampleProvider)

                lobjVolume.Volume = fsngGain

                ' CreateWaveFile16 writes 16-bit PCM, so the normalized file is 16-bit even when
                ' the source used another sample format.
                WaveFileWriter.CreateWaveFile16(lstrTmp, lobjVolume)
            End Using

            ' The original is deleted only after the new file is fully written and its reader
            ' closed; File.Move does not overwrite, which is why the delete comes first.
            File.Delete(lstrFilePath)
            File.Move(lstrTmp, lstrFilePath)

        Catch ex As Exception
            ' The failure only goes to the log; the caller gets no return value or exception that
            ' shows it.
            WriteLog($"WAV normalization failed: {ex.Message}")

            If File.Exists(lstrTmp) Then
                File.Delete(lstrTmp)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Single-text synthesis variant. Like GenerateAsync it defaults and lowercases the language,
    ''' awaits initialization and creates the output folder. It passes no seed, checks the returned
    ''' sample array and sample rate before saving, and has no exception handler inside the worker,
    ''' so synthesis and save errors come out as exceptions from the awaited task.
    ''' </summary>
    Public Async Function GenerateAsync_V1(lstrText As String, lstrOutputFile As String, lstrLanguage As String, lintSpeakerID As Integer, Optional fsngSpeed As Single = 1.0F, Optional lintNumSteps As Integer = 8) As Task(Of Boolean)

        If String.IsNullOrWhiteSpace(lstrText) Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(lstrLanguage) Then
            lstrLanguage = "en"
        End If

        lstrLanguage = lstrLanguage.Trim().ToLowerInvariant()

        If Not _initialized Then
            Await InitializeAsync()
        End If

        Dim lstrOutputDirectory = Path.GetDirectoryName(lstrOutputFile)

        If Not String.IsNullOrWhiteSpace(lstrOutputDirectory) Then
            Directory.CreateDirectory(lstrOutputDirectory)
        End If

        Return Await Task.Run(
            Function()
                Dim lobjStopwatch As Stopwatch = Stopwatch.StartNew()

                ' The language travels in the Extra table under the "lang" key; Sid, NumSteps and
                ' Speed are passed straight through.
                Dim lobjConfig As OfflineTtsGenerationConfig = New OfflineTtsGenerationConfig()
                lobjConfig.Sid = lintSpeakerID
                lobjConfig.NumSteps = lintNumSteps
                lobjConfig.Speed = fsngSpeed
                lobjConfig.Extra = New Hashtable() From {
                    {"lang", lstrLanguage}
                }

                WriteLog(
                    "Supertonic Generate: " &
                    $"Language={lstrLanguage}, " &
                    $"SpeakerID={lintSpeakerID}, " &
                    $"TextLength={lstrText.Length}, " &
                    $"Text={lstrText}"
                )

                ' GenerateWithConfig runs synchronously, which is why the body is wrapped in
                ' Task.Run; the third argument is Nothing, so no callback is supplied.
                Dim lobjAudio As OfflineTtsGeneratedAudio = _tts.GenerateWithConfig(
                    lstrText,
                    lobjConfig,
                    Nothing
                )

                lobjStopwatch.Stop()

                ' The checks run from coarse to fine: no result, no sample array, an empty array,
                ' an invalid rate. Each one logs and returns False.
                If lobjAudio Is Nothing Then
                    WriteLog(
                        "Supertonic returned no audio. " &
                        $"Language={lstrLanguage}, " &
                        $"SpeakerID={lintSpeakerID}, " &
                        $"Text={lstrText}"
                    )
                    Return False
                End If

                If lobjAudio.Samples Is Nothing Then
                    WriteLog(
                        "Supertonic returned audio with Samples=Nothing. " &
                        $"Language={lstrLanguage}, " &
                        $"SpeakerID={lintSpeakerID}, " &
                        $"Text={lstrText}"
                    )
                    Return False
                End If

                If lobjAudio.Samples.Length = 0 Then
                    WriteLog(
                        "Supertonic returned 0 samples. " &
                        $"Language={lstrLanguage}, " &
                        $"SpeakerID={lintSpeakerID}, " &
                        $"Text={lstrText}"
                    )
                    Return False
                End If

                If lobjAudio.SampleRate <= 0 Then
                    WriteLog(
                        $"Supertonic invalid SampleRate={lobjAudio.SampleRate}. " &
                        $"Language={lstrLanguage}, " &
                        $"SpeakerID={lintSpeakerID}"
                    )
                    Return False
                End If

                Dim ldblDurationSeconds As Double = lobjAudio.Samples.Length / CDbl(lobjAudio.SampleRate)

                ' The Boolean from SaveToWaveFile becomes the method's result directly.
                Return lobjAudio.SaveToWaveFile(lstrOutputFile)
            End Function
        )
    End Function

    ''' <summary>
    ''' letztens verwendete Fkt
    ''' </summary>
    Public Async Function GenerateCabinAnnouncementAsync(lstrText As String, lstrOutputFile As String, lstrLanguage As String, lintSpeakerID As Integer, Optional fsngSpeed As Single = 1.0F, Optional lintNumSteps As Integer = 8) As Task(Of Boolean)
        ' Main cabin entry point. It logs the request and splits the text into sentences. A single
        ' sentence is rendered straight to the output file; more sentences are rendered one by one
        ' into temporary WAVs and joined with CABIN_SENTENCE_PAUSE_MS of silence. Any exception,
        ' including a failed model startup that GenerateAsync lets through, is caught, logged with
        ' its whole inner-exception chain and turned into False.
        Try
            WriteLog(
                "[SUPERTONIC CABIN START] " &
                $"Language={lstrLanguage} | " &
                $"SpeakerID={lintSpeakerID} | " &
                $"Speed={fsngSpeed:F2} | " &
                $"Steps={lintNumSteps} | " &
                $"Output={lstrOutputFile}"
            )

            ' The If() fallbacks keep this log call working when the text is Nothing, because the
            ' text has not been validated yet.
            WriteLog(
                "[SUPERTONIC CABIN INPUT] " &
                $"TextLength={If(lstrText Is Nothing, 0, lstrText.Length)} | " &
                $"Text={If(lstrText, "<NULL>")}"
            )

            If String.IsNullOrWhiteSpace(lstrText) Then
                WriteLog(
                    "[SUPERTONIC CABIN ERROR] " &
                    "Text ist leer oder Nothing."
                )

                Return False
            End If

            ' 1. Satz-für-Satz-Array erzeugen / splitten
            Dim llstSentences = SplitTextIntoSentences(lstrText)

            ' 2. Anzahl der Sätze im Log ausgeben
            WriteLog(
                "[SUPERTONIC CABIN SPLIT] " &
                $"SentenceCount={llstSentences.Count}"
            )

            ' After the blank check above, the split cannot produce an empty list for this input;
            ' this is a second guard.
            If llstSentences.Count = 0 Then
                WriteLog(
                    "[SUPERTONIC CABIN ERROR] " &
                    "SplitTextIntoSentences returned 0 sentences."
                )

                Return False
            End If

            ' A single sentence needs no joining, so it is written to the final path without any
            ' temporary folder.
            If llstSentences.Count = 1 Then
                WriteLog(
                    "[SUPERTONIC CABIN SINGLE] " &
                    "Calling GenerateAsync..."
                )

                Dim lblnResult = Await GenerateAsync(
                    llstSentences(0),
                    lstrOutputFile,
                    lstrLanguage,
                    lintSpeakerID,
                    fsngSpeed,
                    lintNumSteps
                )

                WriteLog(
                    "[SUPERTONIC CABIN SINGLE RESULT] " &
                    $"Success={lblnResult}"
                )

                Return lblnResult
            End If

            ' Each call gets its own GUID-named folder, so parallel announcements cannot overwrite
            ' each other's sentence files.
            Dim lstrTempDirectory As String = Path.Combine(
                Path.GetTempPath(),
                "TelreVex",
                "CabinTTS",
                Guid.NewGuid().ToString("N")
            )

            Directory.CreateDirectory(lstrTempDirectory)

            Dim llstTempWavFiles As New List(Of String)

            Try
                ' 3. Jeden Satz separat generieren
                For lintIndex = 0 To llstSentences.Count - 1

                    ' D2 gives sentence_00.wav, sentence_01.wav and so on; the join order comes
                    ' from the list, not from the file names.
                    Dim lstrTempWavFile = Path.Combine(
                        lstrTempDirectory,
                        $"sentence_{lintIndex:D2}.wav"
                    )

                    ' Sentences are rendered strictly one after another; each await finishes
                    ' before the next sentence starts, and all of them share the one engine.
                    Dim lblnResult = Await GenerateAsync(
                        llstSentences(lintIndex),
                        lstrTempWavFile,
                        lstrLanguage,
                        lintSpeakerID,
                        fsngSpeed,
                        lintNumSteps
                    )

                    ' The first failed sentence ends the whole announcement with False; the
                    ' Finally block still removes the temporary folder.
                    If Not lblnResult Then

                        WriteLog(
                            "[SUPERTONIC CABIN ERROR] " &
                            $"SentenceIndex={lintIndex} | " &
                            $"Language={lstrLanguage} | " &
                            $"SpeakerID={lintSpeakerID} | " &
                            $"Speed={fsngSpeed:F2} | " &
                            $"Output={lstrTempWavFile}"
                        )

                        WriteLog(
                            "[SUPERTONIC CABIN TEXT] " &
                            llstSentences(lintIndex)
                        )

                        Return False
                    End If

                    llstTempWavFiles.Add(lstrTempWavFile)
                Next

                ' 4. WAV-Dateien zusammenfügen + 100 ms Pause zwischen Sätzen
                CombineCabinWavFiles(
                    llstTempWavFiles,
                    lstrOutputFile,
                    CABIN_SENTENCE_PAUSE_MS
                )

                ' Success means the output file exists after the join.
                Return File.Exists(lstrOutputFile)

            Finally
                ' Cleanup errors are logged but not thrown, so they cannot replace the method's
                ' return value or pending exception.
                Try
                    If Directory.Exists(lstrTempDirectory) Then
                        Directory.Delete(lstrTempDirectory, True)
                    End If
                Catch lobjException As Exception
                    WriteLog(
                        "[SUPERTONIC CABIN CLEANUP] " &
                        $"{lobjException.GetType().FullName} | {lobjException.Message}"
                    )
                End Try
            End Try

        Catch lobjException As Exception
            WriteLog(
                "[SUPERTONIC CABIN ERROR] " &
                $"{lobjException.GetType().FullName} | {lobjException.Message}"
            )

            WriteLog(
                "[SUPERTONIC CABIN STACK] " &
                If(lobjException.StackTrace, "No StackTrace")
            )

            ' Walks the whole inner-exception chain, so errors wrapped by tasks or the native
            ' engine are logged as well.
            Dim lobjInner As Exception = lobjException.InnerException

            While lobjInner IsNot Nothing
                WriteLog(
                    "[SUPERTONIC CABIN INNER] " &
                    $"{lobjInner.GetType().FullName} | {lobjInner.Message}"
                )

                WriteLog(
                    "[SUPERTONIC CABIN INNER STACK] " &
                    If(lobjInner.StackTrace, "No StackTrace")
                )

                lobjInner = lobjInner.InnerException
            End While

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Variant of the cabin method with the same split, per-sentence rendering, join and cleanup,
    ''' but without the start, input and split logging; blank text returns False before the Try is
    ''' entered.
    ''' </summary>
    Public Async Function GenerateCabinAnnouncementAsync_V1(lstrText As String, lstrOutputFile As String, lstrLanguage As String, lintSpeakerID As Integer, Optional fsngSpeed As Single = 1.0F, Optional lintNumSteps As Integer = 8) As Task(Of Boolean)

        If String.IsNullOrWhiteSpace(lstrText) Then
            Return False
        End If

        Try
            Dim llstSentences = SplitTextIntoSentences(lstrText)

            If llstSentences.Count = 0 Then
                Return False
            End If

            If llstSentences.Count = 1 Then
                Return Await GenerateAsync(
                    llstSentences(0),
                    lstrOutputFile,
                    lstrLanguage,
                    lintSpeakerID,
                    fsngSpeed,
                    lintNumSteps
                )
            End If

            ' Uses the same per-call GUID folder scheme under CabinTTS as the main cabin method.
            Dim lstrTempDirectory = Path.Combine(
                Path.GetTempPath(),
                "TelreVex",
                "CabinTTS",
                Guid.NewGuid().ToString("N")
            )

            Directory.CreateDirectory(lstrTempDirectory)

            Dim llstTempWavFiles As New List(Of String)

            Try
                For lintIndex = 0 To llstSentences.Count - 1
                    Dim lstrTempWavFile = Path.Combine(
                        lstrTempDirectory,
                        $"sentence_{lintIndex:D2}.wav"
                    )

                    Dim lblnResult = Await GenerateAsync(
                        llstSentences(lintIndex),
                        lstrTempWavFile,
                        lstrLanguage,
                        lintSpeakerID,
                        fsngSpeed,
                        lintNumSteps
                    )

                    If Not lblnResult Then
                        WriteLog(
                            "[SUPERTONIC CABIN ERROR] " &
                            $"SentenceIndex={lintIndex} | " &
                            $"Language={lstrLanguage} | " &
                            $"SpeakerID={lintSpeakerID} | " &
                            $"Speed={fsngSpeed:F2} | " &
                            $"Output={lstrTempWavFile}"
                        )

                        WriteLog(
                            "[SUPERTONIC CABIN TEXT] " &
                            llstSentences(lintIndex)
                        )

                        Return False
                    End If

                    llstTempWavFiles.Add(lstrTempWavFile)
                Next

                ' Sentences are separated by CABIN_SENTENCE_PAUSE_MS of silence, as in the main
                ' cabin method.
                CombineCabinWavFiles(llstTempWavFiles, lstrOutputFile, CABIN_SENTENCE_PAUSE_MS)

                Return File.Exists(lstrOutputFile)

            Finally
                Try
                    If Directory.Exists(lstrTempDirectory) Then
                        Directory.Delete(lstrTempDirectory, True)
                    End If
                Catch ex As Exception
                    WriteLog(
                        "[SUPERTONIC CABIN CLEANUP] " &
                        $"{ex.GetType().FullName} | {ex.Message}"
                    )
                End Try
            End Try

        Catch ex As Exception
            WriteLog(
                "[SUPERTONIC CABIN ERROR] " &
                $"{ex.GetType().FullName} | {ex.Message}"
            )
            WriteLog(
                "[SUPERTONIC CABIN STACK] " &
                If(ex.StackTrace, "No StackTrace")
            )

            Dim lobjInner As Exception = ex.InnerException

            While lobjInner IsNot Nothing
                WriteLog(
                    "[SUPERTONIC CABIN INNER] " &
                    $"{lobjInner.GetType().FullName} | {lobjInner.Message}"
                )
                WriteLog(
                    "[SUPERTONIC CABIN INNER STACK] " &
                    If(lobjInner.StackTrace, "No StackTrace")
                )

                lobjInner = lobjInner.InnerException
            End While

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Produces an announcement in the main language followed by the English one. Each part goes
    ''' through GenerateCabinAnnouncementAsync into its own temporary file, so each can itself be
    ''' split into sentences, and the two files are joined with CABIN_LANGUAGE_PAUSE_MS of silence.
    ''' If the two parts came out in different WAV formats, the join would throw and the method
    ''' would return False. Errors are turned into False without any logging here.
    ''' </summary>
    Public Async Function GenerateCabinBilingualAnnouncementAsync(lstrMainText As String, lstrEnglishText As String, lstrOutputFile As String, lstrMainLanguage As String, lintSpeakerID As Integer, Optional fsngSpeed As Single = 1.0F, Optional lintNumSteps As Integer = 8) As Task(Of Boolean)

        If String.IsNullOrWhiteSpace(lstrMainText) Then
            Return False
        End If

        Try
            ' The language is normalized before the "en" comparison, and a blank value counts as
            ' English.
            If String.IsNullOrWhiteSpace(lstrMainLanguage) Then
                lstrMainLanguage = "en"
            End If

            lstrMainLanguage = lstrMainLanguage.Trim().ToLowerInvariant()

            ' Wenn die Grundsprache bereits Englisch ist, reicht die normale Cabin-Ansage.
            If lstrMainLanguage = "en" OrElse String.IsNullOrWhiteSpace(lstrEnglishText) Then
                ' When the main language is already English, or no English text is given, one
                ' cabin announcement is written directly to the output file.
                Return Await GenerateCabinAnnouncementAsync(
                    lstrMainText,
                    lstrOutputFile,
                    lstrMainLanguage,
                    lintSpeakerID,
                    fsngSpeed,
                    lintNumSteps
                )
            End If

            ' Separate CabinBilingual root; the nested cabin calls still create their own folders
            ' under CabinTTS.
            Dim lstrTempDirectory = Path.Combine(
                Path.GetTempPath(),
                "TelreVex",
                "CabinBilingual",
                Guid.NewGuid().ToString("N")
            )

            Directory.CreateDirectory(lstrTempDirectory)

            Dim lstrMainWavFile = Path.Combine(lstrTempDirectory, "main.wav")
            Dim lstrEnglishWavFile = Path.Combine(lstrTempDirectory, "english.wav")

            Try
                ' The main language comes first; if it fails, the English part is never generated.
                Dim lblnMainSuccess = Await GenerateCabinAnnouncementAsync(
                    lstrMainText,
                    lstrMainWavFile,
                    lstrMainLanguage,
                    lintSpeakerID,
                    fsngSpeed,
                    lintNumSteps
                )

                If Not lblnMainSuccess Then
                    Return False
                End If

                ' The English part is always rendered with the language "en", whatever the main
                ' language is.
                Dim lblnEnglishSuccess = Await GenerateCabinAnnouncementAsync(
                    lstrEnglishText,
                    lstrEnglishWavFile,
                    "en",
                    lintSpeakerID,
                    fsngSpeed,
                    lintNumSteps
                )

                If Not lblnEnglishSuccess Then
                    Return False
                End If

                ' Exactly two files, so exactly one 700 ms pause, between the main part and the
                ' English part.
                CombineCabinWavFiles(
                    New List(Of String) From {
                        lstrMainWavFile,
                        lstrEnglishWavFile
                    },
                    lstrOutputFile,
                    CABIN_LANGUAGE_PAUSE_MS
                )

                Return File.Exists(lstrOutputFile)

            Finally
                Try
                    If Directory.Exists(lstrTempDirectory) Then
                        Directory.Delete(lstrTempDirectory, True)
                    End If
                Catch
                    ' TEMP-Cleanup darf die Hauptfunktion nicht scheitern lassen.
                End Try
            End Try

        Catch
            ' Any exception, including a format mismatch in the join, ends as False with nothing
            ' logged.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Renders one text into one WAV file and returns True only when the file exists after saving.
    ''' Blank text returns False; a blank language becomes "en", and any language code is trimmed
    ''' and lowercased. Initialization is awaited outside the worker's handler, so a startup failure
    ''' comes out as an exception rather than False. Everything after it runs in Task.Run, and every
    ''' failure there is logged and returned as False.
    ''' </summary>
    Public Async Function GenerateAsync(lstrText As String, lstrOutputFile As String, lstrLanguage As String, lintSpeakerID As Integer, Optional fsngSpeed As Single = 1.0F, Optional lintNumSteps As Integer = 8) As Task(Of Boolean)

        If String.IsNullOrWhiteSpace(lstrText) Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(lstrLanguage) Then
            lstrLanguage = "en"
        End If

        lstrLanguage = lstrLanguage.Trim().ToLowerInvariant()

        If Not _initialized Then
            Await InitializeAsync()
        End If

        ' The folder is created on the calling thread before synthesis starts; a path with no
        ' folder part resolves against the current directory.
        Dim lstrOutputDirectory = Path.GetDirectoryName(lstrOutputFile)

        If Not String.IsNullOrWhiteSpace(lstrOutputDirectory) Then
            Directory.CreateDirectory(lstrOutputDirectory)
        End If

        Return Await Task.Run(
            Function()
                Try
                    Dim lobjStopwatch As Stopwatch = Stopwatch.StartNew()

                    ' Besides the language, Extra carries the same seed value, 1234, on every
                    ' call.
                    Dim lobjConfig As OfflineTtsGenerationConfig = New OfflineTtsGenerationConfig()
                    lobjConfig.Sid = lintSpeakerID
                    lobjConfig.NumSteps = lintNumSteps
                    lobjConfig.Speed = fsngSpeed
                    lobjConfig.Extra = New Hashtable() From {
                        {"lang", lstrLanguage},
                        {"seed", 1234}
                    }

                    ' Declared without a type, so the variable is Object and the later
                    ' SaveToWaveFile call is resolved at run time.
                    Dim lobjAudio = Nothing

                    ' Only the synthesis call is guarded here, so an engine error is logged
                    ' together with its text and parameters and returns False.
                    Try
                        WriteLog(
                            "[SUPERTONIC INPUT] " &
                            $"Text='{lstrText}' | " &
                            $"Length={lstrText.Length} | " &
                            $"Language={lstrLanguage} | " &
                            $"SID={lobjConfig.Sid} | " &
                            $"Speed={lobjConfig.Speed:F2} | " &
                            $"Steps={lobjConfig.NumSteps} | " &
                            $"File={Path.GetFileName(lstrOutputFile)}"
                        )

                        lobjAudio = _tts.GenerateWithConfig(
                            lstrText,
                            lobjConfig,
                            Nothing
                        )
                    Catch ex As Exception
                        WriteLog(
                            "Supertonic GenerateWithConfig Error: " &
                            $"Language={lstrLanguage}, " &
                            $"SpeakerID={lintSpeakerID}, " &
                            $"Text={lstrText}, " &
                            $"Error={ex.Message}"
                        )

                        Return False
                    End Try

                    lobjStopwatch.Stop()

                    If lobjAudio Is Nothing Then
                        WriteLog(
                            "Supertonic returned no audio. " &
                            $"Language={lstrLanguage}, " &
                            $"SpeakerID={lintSpeakerID}, " &
                            $"Text={lstrText}"
                        )

                        Return False
                    End If

                    Try
                        ' An older file at the path is removed first, so the existence check after
                        ' saving shows the result of this run only.
                        If File.Exists(lstrOutputFile) Then
                            File.Delete(lstrOutputFile)

                            WriteLog(
                                "[SUPERTONIC DELETE] " &
                                $"File={Path.GetFileName(lstrOutputFile)}"
                            )
                        End If

                        ' A False from SaveToWaveFile counts as failure, just like an exception:
                        ' it is logged and returned.
                        If Not lobjAudio.SaveToWaveFile(lstrOutputFile) Then
                            WriteLog(
                                "[SUPERTONIC SAVE FAILED] " &
                                $"File={lstrOutputFile}"
                            )

                            Return False
                        End If

                    Catch ex As Exception
                        WriteLog(
                            "[SUPERTONIC SAVE ERROR] " &
                            $"Type={ex.GetType().FullName} | " &
                            $"Message={ex.Message}"
                        )

                        If ex.InnerException IsNot Nothing Then
                            WriteLog(
                                "[SUPERTONIC SAVE INNER] " &
                                $"Type={ex.InnerException.GetType().FullName} | " &
                                $"Message={ex.InnerException.Message}"
                            )
                        End If

                        Return False
                    End Try

                    ' The existence check after saving is the final success condition.
                    If Not File.Exists(lstrOutputFile) Then
                        WriteLog(
                            "[SUPERTONIC WAV MISSING] " &
                            $"File={lstrOutputFile}"
                        )

                        Return False
                    End If

                    Dim lobjFileInfo As FileInfo = New FileInfo(lstrOutputFile)
                    ' The SHA-256 of the written bytes is logged as uppercase hex without dashes;
                    ' identical files give identical hashes, so repeated renderings of the same
                    ' text can be compared in the log.
                    Dim lstrHash As String = BitConverter.ToString(
                        SHA256.Create().ComputeHash(File.ReadAllBytes(lstrOutputFile))
                    ).Replace("-", "")

                    WriteLog(
                        "[SUPERTONIC RAW WAV] " &
                        $"Text='{lstrText}' | " &
                        $"File={Path.GetFileName(lstrOutputFile)} | " &
                        $"Size={lobjFileInfo.Length} bytes | " &
                        $"SHA256={lstrHash}"
                    )

                    Return True

                Catch ex As Exception
                    ' The outer handler catches anything else inside the worker, such as errors
                    ' from FileInfo or hashing, and logs its type, message, the call parameters
                    ' and every stack trace in the inner chain.
                    WriteLog(
                        "[SUPERTONIC GenerateWithConfig ERROR] " &
                        $"Type={ex.GetType().FullName} | " &
                        $"Message={ex.Message}"
                    )

                    WriteLog(
                        "[SUPERTONIC GenerateWithConfig DATA] " &
                        $"Language={lstrLanguage} | " &
                        $"SpeakerID={lintSpeakerID} | " &
                        $"Speed={fsngSpeed:F2} | " &
                        $"Steps={lintNumSteps}"
                    )

                    If Not String.IsNullOrWhiteSpace(ex.StackTrace) Then
                        WriteLog(
                            "[SUPERTONIC GenerateWithConfig STACK] " &
                            ex.StackTrace
                        )
                    End If

                    Dim lobjInner As Exception = ex.InnerException
                    While lobjInner IsNot Nothing
                        If Not String.IsNullOrWhiteSpace(lobjInner.StackTrace) Then
                            WriteLog(
                                "[SUPERTONIC GenerateWithConfig INNER STACK] " &
                                lobjInner.StackTrace
                            )
                        End If

                        lobjInner = lobjInner.InnerException
                    End While

                    Return False

                End Try
            End Function
        )

    End Function

End Class
