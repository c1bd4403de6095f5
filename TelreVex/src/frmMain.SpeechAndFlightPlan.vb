' Runs the main form's audio and flight-plan steps: a cancellable turbulence cabin script, spoken
' text through a PowerShell-hosted System.Speech synthesizer, a simulator event poll loop, a
' pilot-announcement test button and the SimBrief flight-plan load. Each of them reads form state
' such as the shared Plan object, the sound folder path and the cabin volume fields. Plan is read
' only after the SimBrief loader reports success, and that load then starts cabin announcement
' generation in the background.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports Microsoft.FlightSimulator.SimConnect
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports Newtonsoft
Imports Newtonsoft.Json.Linq
Imports SharpDX
Imports Websocket.Client

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Returns True only when a turbulence sound played and no cancellation was seen. Cancellation
    ''' is checked after every await, so a worker cancel request stops the sequence between steps
    ''' rather than during a sound.
    ''' </summary>
    Private Async Function Set_Play_Script_Turbulence_V1(worker As BackgroundWorker, e As DoWorkEventArgs) As Task(Of Boolean)

        ' The ambient loop comes from the application folder, not the configurable sound path, and
        ' serves as the mixer's background track.
        Dim lstrCabinAmbientPath As String = Path.Combine(Application.StartupPath, "Sounds", "Cabin", "cabinambientloop.wav")
        ' Uses the airline-specific folder with the code upper-cased, so "dlh" becomes "DLH".
        Dim lstrCabinSoundPath As String = Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", Plan.Airline.ToUpperInvariant())
        Dim lstrPASign As String = Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", "paxsign.wav")

        Try

            If IsWorkerCancelled(worker, e) Then Return False

            ' One-second pause before the seat-belt sign chime.
            Await Task.Delay(1000).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then Return False

            Await AudioService.PlayWavAsync(lstrPASign, 1.0F).ConfigureAwait(False)
            If IsWorkerCancelled(worker, e) Then Return False

            ' A null or whitespace result means no airline-specific turbulence clip was found, and
            ' the generic fallback below is tried.
            Dim lstrTurbulencePath = Await FindFileInFolderAsync(lstrCabinSoundPath, "Turbulence", "ogg").ConfigureAwait(False)

            If IsWorkerCancelled(worker, e) Then Return False

            If Not String.IsNullOrWhiteSpace(lstrTurbulencePath) Then
                ' Mixes the turbulence clip over the ambient loop at the cockpit and background
                ' volumes.
                Await AudioService.PlayOggWithMixerAsync(lstrTurbulencePath, lstrCabinAmbientPath, Me.fsngCabinCockpitVolume, Me.fsngCabinBackgroundVolume).ConfigureAwait(False)
            Else
                ' Generic WAV in the shared cabin folder. If it is also absent, the script logs
                ' and returns False.
                Dim lstrFallbackWav = Path.Combine(Me.fstrSoundFilePath, "Sounds", "Cabin", "turbulence.wav")
                If File.Exists(lstrFallbackWav) Then
                    Await AudioService.PlayWavAsync(lstrFallbackWav, 1.0F).ConfigureAwait(False)
                Else
                    Await WriteLogAsync("Turbulence audio file not found.").ConfigureAwait(False)
                    Return False
                End If
            End If

            If IsWorkerCancelled(worker, e) Then Return False

            Await WriteLogAsync("Turbulence played.").ConfigureAwait(False)
            SetStatusText("Turbulence Script completed.")
            Return True

        Catch ex As OperationCanceledException
            ' Marks the DoWorkEventArgs as cancelled, so the worker completion sees a cancellation
            ' instead of a failure.
            e.Cancel = True
            Return False
        Catch ex As Exception
            WriteLog("Turbulence script error: " & ex.Message)
            SetStatusText("Turbulence error: " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Starts PowerShell and returns after about 100 ms without waiting for the speech to finish.
    ''' Errors are logged and also shown in a message box.
    ''' </summary>
    Private Async Function SpeakWithOneCoreAsync(lstrText As String, lstrVoiceToken As String) As Task

        Try

            Dim lstrSafeVoiceToken As String = EscapePowerShellSingleQuoted(lstrVoiceToken)
            Dim lstrSafeText As String = EscapePowerShellSingleQuoted(lstrText)

            ' The voice token and the text are embedded as single-quoted PowerShell literals,
            ' which is why both are escaped first.
            Dim lstrPowershellCommand As String = $"Add-Type -AssemblyName System.Speech; " &
                                              $"$s = New-Object System.Speech.Synthesis.SpeechSynthesizer; " &
                                              $"$s.SelectVoice('{lstrSafeVoiceToken}'); " &
                                              $"$s.Speak('{lstrSafeText}')"

            Dim lstrPowershellProcess = New ProcessStartInfo("powershell") With {
                .Arguments = "-Command " & lstrPowershellCommand,
                .CreateNoWindow = True,
                .UseShellExecute = False
            }

            ' Only the process handle is disposed; the started PowerShell process keeps speaking
            ' on its own.
            Process.Start(lstrPowershellProcess)?.Dispose()
            Await Task.Delay(100)

        Catch ex As Exception
            WriteLog("Error in OneCore speech output: " & ex.Message)
            MessageBox.Show("Error in OneCore speech output: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Function

    ''' <summary>
    ''' Replaces the ASCII apostrophe and the typographic single quotes with two apostrophes, so for
    ''' example "Pilot's" becomes "Pilot''s". Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function EscapePowerShellSingleQuoted(lstrValue As String) As String
        If lstrValue Is Nothing Then Return ""
        For Each lchrQuote As Char In "'‘’‚‛"
            lstrValue = lstrValue.Replace(lchrQuote.ToString(), "''")
        Next
        Return lstrValue
    End Function

    ''' <summary>
    ''' The loop never ends, so the returned task never completes. Without ConfigureAwait, each poll
    ''' resumes on the calling context.
    ''' </summary>
    Private Async Function StartSimMessageLoop() As Task
        While True
            ReceiveSimEvents()
            Await Task.Delay(100) ' Poll alle 100ms
        End While
    End Function

    ''' <summary>
    ''' After the announcement finishes, the status text shows completion for one second and then
    ''' resets to "Ready...".
    ''' </summary>
    Private Async Sub cmdTestKIVoice_Click(sender As Object, e As EventArgs) Handles cmdTestKIVoice.Click
        ToolStripStatusLabel.Text = "🎙️ Abspielen der Pilotansagen..."
        Await PilotPAEngine.PlayFlightAnnouncement(Plan)
        ToolStripStatusLabel.Text = "✅ Ansage abgespielt."

        Await Task.Delay(1000) ' 1 Sekunde warten
        ToolStripStatusLabel.Text = "Ready..."
    End Sub

    ''' <summary>
    ''' Returns False when the SimBrief loader reports failure or when an exception is logged.
    ''' </summary>
    Private Async Function Get_SimBrief_FlightPlan() As Task(Of Boolean)
        Try
            Dim lobjSimBrief As New SimBriefClient
            Dim lstrLanguage As String

            If Await lobjSimBrief.LoadSimBriefFlightPlanRoute(Me.fstrSimBriefID) Then

                ' Create new Cabin-Crew for this Fligt
                CabinCrewManager.CreateNewCrew(Plan.Airline, Plan.FlightNumber, Plan.DepartureICAO, Plan.ArrivalICAO, DateTime.Today)

                ' Delete the last calculated Route 
                WebServer.LastCalculatedRoute = Nothing

                ' A configured cabin pilot name overrides the captain name in the plan.
                If Not String.IsNullOrWhiteSpace(Me.fstrCabinPilotName) Then
                    Plan.CaptainName = Me.fstrCabinPilotName
                End If

                ' Defaults to "en" when the plan has no language; " DE " becomes "de".
                lstrLanguage = If(Plan.AirlineLanguage IsNot Nothing, Plan.AirlineLanguage.Trim().ToLowerInvariant(), "en")

                ' Look for the Language for the Airline
                Dim lRole = PilotRole.Captain
                Dim lText As String = PilotPAEngine.BuildTextByLanguage(Plan, lstrLanguage, lRole, Plan.CaptainName)

                ' An empty captain text clears the box, so text from the previous flight does not
                ' remain.
                If Not String.IsNullOrWhiteSpace(lText) Then
                    Me.txtCaptainWelcome.Text = lText
                Else
                    Me.txtCaptainWelcome.Clear()
                End If

                Me.lblSimBriefFlight.Text = Plan.Airline.ToUpperInvariant & " " & Plan.FlightNumber
                Me.lblSimBriefAirline.Text = AirlineDatabase.GetAirlineNameByICAO(Plan.Airline)
                Me.lblSimBriefOrigin.Text = Plan.DepartureICAO
                Me.lblSimBriefDestination.Text = Plan.ArrivalICAO
                Me.lblSimBriefCruiseAltitude.Text = Plan.CruiseAltitude
                Me.lblSimBriefDepartureName.Text = CityNameDatabase.GetName(Plan.DepartureNameEN, lstrLanguage)
                Me.lblSimBriefDestinationName.Text = CityNameDatabase.GetName(Plan.DestinationNameEN, lstrLanguage)
                Me.lblSimBriefFlightTime.Text = Plan.FlightTime
                Me.lblSimBriefArrivalTime.Text = Plan.ArrivalTime
                Me.txtPilotName.Text = Plan.CaptainName

                WriteLog($"FlightPlan successfully loaded: {Plan.Airline} {Plan.FlightNumber} | Language={lstrLanguage}")

                ' The task is stored but not awaited, so announcement generation keeps running
                ' after this method returns True.
                Me.fobjCabinGenerationTask = Me.GenerateCabinAnnouncementsAsync()
                WriteLog("Cabin announcement generation started.")

                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            WriteLog("Error to load FlightPlan: " & ex.Message & Environment.NewLine & ex.StackTrace)
            Return False
        End Try
    End Function

End Class
