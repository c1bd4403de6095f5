' Runs an online trial for this product by posting JSON requests to a trial server over one shared
' HttpClient, using the actions "status", "start", "heartbeat" and "stop". StartTrialSessionAsync
' opens a session and stores the server's session ID, running flag and cached result.
' UpdateTrialSessionAsync then sends heartbeats with that ID and refreshes the cache, and
' EndTrialSessionAsync stops the session and clears all three fields. UpdateTrial reads the cache
' without any network call. The three session methods share a single-slot semaphore, so start,
' heartbeat and stop never overlap on the shared fields.
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Threading

Public NotInheritable Class TrialManager

    '==================================================
    ' Configuration
    '==================================================

    Private Shared Function TRIAL_API_URL() As String
        ' Falls back to the built-in endpoint when Config is Nothing or has no "TrialUrl" entry;
        ' because this is a function and not a constant, every request reads the configuration
        ' again.
        Return If(frmMain.Config?("TrialUrl"), "https://licensing.example/api/trial.php")
    End Function

    Private Const TRIAL_TEST_API_URL As String =
    "https://licensing.example/api/trial_120h_test.php"

    ' DEBUG-only convenience switch.
    Private Const ENABLE_TRIAL_IN_DEBUG As Boolean = True

    ' Keep only one HttpClient instance per Windows process.
    Private Shared ReadOnly fobjHttpClient As New HttpClient() With {
    .Timeout = TimeSpan.FromSeconds(10)
}

    ' Current in-memory synced trial result.
    Private Shared fobjCurrentResult As TrialResult = Nothing

    ' True while a trial session is running.
    Private Shared fbolSessionRunning As Boolean = False

    ' Stores the current active trial session ID.
    Private Shared fstrTrialSessionID As String = String.Empty

    ' Prevents parallel start / heartbeat / stop calls.
    Private Shared ReadOnly fobjTrialSemaphore As New SemaphoreSlim(1, 1)

    ''' <summary>
    ''' Returns the ID stored by the last successful start; it is empty before any start and after a
    ''' successful stop.
    ''' </summary>
    Public Shared Function GetTrialSessionID() As String
        Return fstrTrialSessionID
    End Function

    Public Shared Function UpdateTrial() As TrialResult

        ' Both the flag and the cached result are required. StartTrialAsync caches a result but
        ' leaves the flag False, so after a status-only check this still reports that the trial is
        ' not running.
        If Not fbolSessionRunning OrElse fobjCurrentResult Is Nothing Then
            Return New TrialResult With {
            .Allowed = False,
            .IsTrial = True,
            .Remaining = TimeSpan.Zero,
            .Message = "Trial is not running."
        }
        End If

        ' Returns the cached object itself. Heartbeats assign a new object rather than changing
        ' this one, so a reference a caller already holds keeps its old values.
        Return fobjCurrentResult

    End Function

    ''' <summary>
    ''' Clears only local state: no stop request is sent, the session ID is kept and the semaphore
    ''' is not taken. EndTrialSessionAsync can therefore still send a stop afterwards.
    ''' </summary>
    Public Shared Sub EndTrial()
        fbolSessionRunning = False
        fobjCurrentResult = Nothing
    End Sub

    '==================================================
    ' DTO for communicating with the trial server
    '==================================================

    Private Shared Function CreateErrorResult(message As String) As TrialResult

        ' Every failure has this shape: not allowed, zero time remaining, and the given message as
        ' the only detail.
        Return New TrialResult With {
        .Allowed = False,
        .IsTrial = True,
        .Remaining = TimeSpan.Zero,
        .Message = message
    }

    End Function

    ''' <summary>
    ''' The JSON request body; each property maps to the lowercase key in its attribute. SessionId
    ''' stays empty for "status" requests.
    ''' </summary>
    Private Class TrialServerRequest

        <JsonPropertyName("product")>
        Public Property Product As String = ""

        <JsonPropertyName("hardwareId")>
        Public Property HardwareId As String = ""

        <JsonPropertyName("action")>
        Public Property Action As String = ""

        <JsonPropertyName("sessionId")>
        Public Property SessionId As String = ""

    End Class

    ''' <summary>
    ''' The JSON response body. Keys missing from the server's reply keep their defaults, so an
    ''' absent "success" reads as False and is handled as a rejection. The two timestamp strings are
    ''' not read anywhere in this class.
    ''' </summary>
    Private Class TrialServerResponse

        <JsonPropertyName("success")>
        Public Property Success As Boolean

        <JsonPropertyName("allowed")>
        Public Property Allowed As Boolean

        <JsonPropertyName("trialStartedUtc")>
        Public Property TrialStartedUtc As String = ""

        <JsonPropertyName("trialExpiresUtc")>
        Public Property TrialExpiresUtc As String = ""

        <JsonPropertyName("remainingSeconds")>
        Public Property RemainingSeconds As Long

        <JsonPropertyName("message")>
        Public Property Message As String = ""

        <JsonPropertyName("sessionId")>
        Public Property SessionId As String = ""

    End Class

    '==================================================
    ' Start trial online
    '==================================================

    Public Shared Async Function StartTrialAsync() As Task(Of TrialResult)

        Try
            ' Trimming and upper-casing make the same machine send an identical ID each time. If
            ' GetHardwareID returned Nothing, Trim would throw, and the general Catch would report
            ' it as a trial system error.
            Dim strHardwareId As String =
             HardwareFingerprint.GetHardwareID().Trim().ToUpperInvariant()

            ' Only this method rejects a blank ID; the session methods send whatever value they
            ' get.
            If String.IsNullOrWhiteSpace(strHardwareId) Then
                Return CreateErrorResult(
            "Hardware ID could not be determined.")
            End If

            ' A "status" request with an empty session ID asks about the trial without opening a
            ' session.
            Dim objRequest As New TrialServerRequest With {
            .Product = "TelreVex",
            .HardwareId = strHardwareId,
            .Action = "status",
            .SessionId = ""
        }

            Dim strJson As String =
            JsonSerializer.Serialize(objRequest)

            Using objContent As New StringContent(
            strJson,
            System.Text.Encoding.UTF8,
            "application/json")

                Dim objResponse As HttpResponseMessage =
                Await fobjHttpClient.PostAsync(
                    TRIAL_API_URL,
                    objContent
                )

                ' The body is read before the status check so that an HTTP error message can
                ' include the server's own text.
                Dim strResponse As String =
                Await objResponse.Content.ReadAsStringAsync()

                If Not objResponse.IsSuccessStatusCode Then
                    TelreVex.TrialManager.fbolSessionRunning = False

                    Return CreateErrorResult(
                "Trial server error: HTTP " &
                CInt(objResponse.StatusCode).ToString() &
                " - " &
                strResponse)
                End If

                ' A body that is the JSON literal null deserializes to Nothing, which is caught by
                ' the check below; malformed JSON throws JsonException instead.
                Dim objStatus As TrialServerResponse =
                JsonSerializer.Deserialize(
                    Of TrialServerResponse
                )(
                    strResponse,
                    New JsonSerializerOptions With {
                        .PropertyNameCaseInsensitive = True
                    }
                )

                If objStatus Is Nothing Then
                    TelreVex.TrialManager.fbolSessionRunning = False

                    Return CreateErrorResult(
                "Invalid response from trial server.")
                End If

                If Not objStatus.Success Then
                    TelreVex.TrialManager.fbolSessionRunning = False

                    Return CreateErrorResult(
                If(String.IsNullOrWhiteSpace(objStatus.Message),
                   "Trial server rejected the request.",
                   objStatus.Message))
                End If

                ' Negative counts are clamped to zero: -30 gives TimeSpan.Zero, and 7200 gives two
                ' hours.
                Dim objRemaining As TimeSpan =
                TimeSpan.FromSeconds(
                    Math.Max(
                        0,
                        objStatus.RemainingSeconds
                    )
                )

                ' The status is cached, but the flag is set to False on the next step, so
                ' UpdateTrial does not return this result until a session has started.
                TelreVex.TrialManager.fobjCurrentResult =
            New TrialResult With {
                .Allowed = objStatus.Allowed,
                .IsTrial = True,
                .Remaining = objRemaining,
                .Message = objStatus.Message
            }

                TelreVex.TrialManager.fbolSessionRunning = False

                Return TelreVex.TrialManager.fobjCurrentResult
            End Using

        Catch ex As TaskCanceledException
            ' Reached on the HttpClient timeout, and also on any other cancellation of the
            ' request.
            TelreVex.TrialManager.fbolSessionRunning = False

            Return CreateErrorResult(
            "Trial server could not be reached.")

        Catch ex As HttpRequestException
            TelreVex.TrialManager.fbolSessionRunning = False

            Return CreateErrorResult(
            "Trial server could not be reached.")

        Catch ex As JsonException
            TelreVex.TrialManager.fbolSessionRunning = False

            Return CreateErrorResult(
            "Invalid response from trial server.")

        Catch ex As Exception
            TelreVex.TrialManager.fbolSessionRunning = False

            Return CreateErrorResult(
            "Trial system error: " & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' A diagnostic that sends the same status request and returns the raw HTTP code and body. It
    ''' changes no state and does not take the semaphore.
    ''' </summary>
    Public Shared Async Function TestTrialStatusAsync() As Task(Of String)

        Try
            Dim strHardwareId As String =
             HardwareFingerprint.GetHardwareID().Trim().ToUpperInvariant()

            Dim objRequest As New TrialServerRequest With {
            .Product = "TelreVex",
            .HardwareId = strHardwareId,
            .Action = "status",
            .SessionId = ""
        }

            Dim strJson As String =
            JsonSerializer.Serialize(objRequest)

            Using objContent As New StringContent(
            strJson,
            System.Text.Encoding.UTF8,
            "application/json")

                Dim objResponse As HttpResponseMessage =
                Await TelreVex.TrialManager.fobjHttpClient.PostAsync(
                    TRIAL_API_URL,
                    objContent
                )

                Dim strResponse As String =
                Await objResponse.Content.ReadAsStringAsync()

                Return "HTTP " &
                       CInt(objResponse.StatusCode).ToString() &
                       " | " &
                       strResponse

            End Using

        Catch ex As Exception
            Return "ERROR: " & ex.Message
        End Try

    End Function

    Public Shared Async Function StartTrialSessionAsync() As Task(Of String)

        ' The wait happens before the outer Try, so the Finally releases only a slot that was
        ' actually acquired.
        Await TelreVex.TrialManager.fobjTrialSemaphore.WaitAsync()

        Try
            Try
                Dim strHardwareId As String =
                 HardwareFingerprint.GetHardwareID().Trim().ToUpperInvariant()

                ' This locally generated GUID is only proposed. The ID stored later is the one the
                ' server returns.
                Dim strSessionId As String =
                Guid.NewGuid().ToString()

                Dim objRequest As New TrialServerRequest With {
                .Product = "TelreVex",
                .HardwareId = strHardwareId,
                .Action = "start",
                .SessionId = strSessionId
            }

                Dim strJson As String =
                JsonSerializer.Serialize(objRequest)

                Using objContent As New StringContent(
                strJson,
                System.Text.Encoding.UTF8,
                "application/json")

                    Dim objResponse As HttpResponseMessage =
                Await TelreVex.TrialManager.fobjHttpClient.PostAsync(
                    TRIAL_API_URL,
                    objContent
                )

                    Dim strResponse As String =
                Await objResponse.Content.ReadAsStringAsync()

                    ' Failures in this method return text and leave the session fields unchanged.
                    If Not objResponse.IsSuccessStatusCode Then
                        Return "HTTP " &
                       CInt(objResponse.StatusCode).ToString() &
                       " | " &
                       strResponse
                    End If

                    Dim objStartResponse As TrialServerResponse =
                    JsonSerializer.Deserialize(
                        Of TrialServerResponse
                    )(
                        strResponse,
                        New JsonSerializerOptions With {
                            .PropertyNameCaseInsensitive = True
                        }
                    )

                    ' A start counts only when the server reports both success and allowed; the
                    ' raw body is returned so the caller can see why it failed.
                    If objStartResponse Is Nothing OrElse
                   Not objStartResponse.Success OrElse
                   Not objStartResponse.Allowed Then

                        Return "TRIAL START FAILED | " &
                       strResponse
                    End If

                    ' The result is cached before the session ID is checked. If the ID is missing,
                    ' this result stays cached while the session ID and running flag keep their
                    ' earlier values.
                    TelreVex.TrialManager.fobjCurrentResult =
                    New TrialResult With {
                        .Allowed = True,
                        .IsTrial = True,
                        .Remaining = TimeSpan.FromSeconds(
                        Math.Max(
                            0,
                            objStartResponse.RemainingSeconds
                        )
                    ),
                        .Message = objStartResponse.Message
                    }

                    If String.IsNullOrWhiteSpace(
                    objStartResponse.SessionId
                ) Then

                        Return "TRIAL START FAILED | " &
                       "Server returned no session ID."
                    End If

                    ' The ID is stored before the flag is raised. From this point heartbeats pass
                    ' their guard and UpdateTrial returns the cached result.
                    TelreVex.TrialManager.fstrTrialSessionID =
                objStartResponse.SessionId

                    TelreVex.TrialManager.fbolSessionRunning =
                True

                    Return "TRIAL SESSION STARTED | " &
                       strResponse
                End Using

            Catch ex As Exception
                Return "ERROR: " & ex.Message
            End Try

        Finally
            ' Released on every path, including early returns and caught exceptions, so a failed
            ' call cannot block later start, heartbeat or stop calls.
            TelreVex.TrialManager.fobjTrialSemaphore.Release()
        End Try

    End Function

    Public Shared Async Function UpdateTrialSessionAsync() As Task(Of TrialResult)

        Await TelreVex.TrialManager.fobjTrialSemaphore.WaitAsync()

        Try
            Try
                ' Both the flag and the ID are needed. Without them a heartbeat would be sent with
                ' no session the server knows about.
                If Not TelreVex.TrialManager.fbolSessionRunning OrElse
               String.IsNullOrWhiteSpace(
                    TelreVex.TrialManager.fstrTrialSessionID
               ) Then

                    Return CreateErrorResult(
                "Trial session is not running.")
                End If

                Dim strHardwareId As String =
                 HardwareFingerprint.GetHardwareID().Trim().ToUpperInvariant()

                Dim objRequest As New TrialServerRequest With {
                .Product = "TelreVex",
                .HardwareId = strHardwareId,
                .Action = "heartbeat",
                .SessionId = TelreVex.TrialManager.fstrTrialSessionID
            }

                Dim strJson As String =
                JsonSerializer.Serialize(objRequest)

                Using objContent As New StringContent(
                strJson,
                System.Text.Encoding.UTF8,
                "application/json")

                    Dim objResponse As HttpResponseMessage =
                Await TelreVex.TrialManager.fobjHttpClient.PostAsync(
                    TRIAL_API_URL,
                    objContent
                )

                    Dim strResponse As String =
                Await objResponse.Content.ReadAsStringAsync()

                    If Not objResponse.IsSuccessStatusCode Then

                        ' A 409 is reported with its own message. Neither HTTP branch clears the
                        ' session, so the caller decides whether to stop or start again.
                        If objResponse.StatusCode =
                       System.Net.HttpStatusCode.Conflict Then

                            Return CreateErrorResult(
                        "Trial heartbeat HTTP 409 - Session invalid.")
                        End If

                        Return CreateErrorResult(
                    "Trial heartbeat HTTP " &
                    CInt(objResponse.StatusCode).ToString())

                    End If

                    Dim objHeartbeat As TrialServerResponse =
                    JsonSerializer.Deserialize(
                        Of TrialServerResponse
                    )(
                        strResponse,
                        New JsonSerializerOptions With {
                            .PropertyNameCaseInsensitive = True
                        }
                    )

                    ' Allowed is not required here. A successful heartbeat with allowed false is
                    ' cached, so UpdateTrial then reports Allowed False with the server's message.
                    If objHeartbeat Is Nothing OrElse
                   Not objHeartbeat.Success Then

                        Return CreateErrorResult(
                    "Invalid trial heartbeat response.")
                    End If

                    ' A new object replaces the cache rather than updating the old one; remaining
                    ' time is clamped at zero as on start.
                    TelreVex.TrialManager.fobjCurrentResult =
                    New TrialResult With {
                        .Allowed = objHeartbeat.Allowed,
                        .IsTrial = True,
                        .Remaining = TimeSpan.FromSeconds(
                        Math.Max(
                            0,
                            objHeartbeat.RemainingSeconds
                        )
                    ),
                        .Message = objHeartbeat.Message
                    }

                    Return TelreVex.TrialManager.fobjCurrentResult
                End Using

            Catch ex As Exception
                ' Exceptions become error results, and the cache keeps the last good heartbeat.
                Return CreateErrorResult(
            "Trial heartbeat error: " &
            ex.Message)

            End Try

        Finally
            TelreVex.TrialManager.fobjTrialSemaphore.Release()
        End Try

    End Function

    Public Shared Async Function EndTrialSessionAsync() As Task(Of String)

        Await TelreVex.TrialManager.fobjTrialSemaphore.WaitAsync()

        Try
            Try
                ' Only the ID is checked, not the flag, so a stop can still be sent after EndTrial
                ' has cleared the flag.
                If String.IsNullOrWhiteSpace(
                TelreVex.TrialManager.fstrTrialSessionID
            ) Then

                    Return "No active trial session."
                End If

                Dim strHardwareId As String =
                 HardwareFingerprint.GetHardwareID().Trim().ToUpperInvariant()

                Dim objRequest As New TrialServerRequest With {
                .Product = "TelreVex",
                .HardwareId = strHardwareId,
                .Action = "stop",
                .SessionId = TelreVex.TrialManager.fstrTrialSessionID
            }

                Dim strJson As String =
                JsonSerializer.Serialize(objRequest)

                Using objContent As New StringContent(
                strJson,
                System.Text.Encoding.UTF8,
                "application/json")

                    Dim objResponse As HttpResponseMessage =
                Await TelreVex.TrialManager.fobjHttpClient.PostAsync(
                    TRIAL_API_URL,
                    objContent
                )

                    Dim strResponse As String =
                Await objResponse.Content.ReadAsStringAsync()

                    ' On HTTP failure or server rejection the ID and flag are kept, so the stop
                    ' can be retried.
                    If Not objResponse.IsSuccessStatusCode Then
                        Return "HTTP " &
                           CInt(objResponse.StatusCode).ToString() &
                           " | " &
                           strResponse
                    End If

                    Dim objStopResponse As TrialServerResponse =
                    JsonSerializer.Deserialize(
                        Of TrialServerResponse
                    )(
                        strResponse,
                        New JsonSerializerOptions With {
                            .PropertyNameCaseInsensitive = True
                        }
                    )

                    If objStopResponse Is Nothing OrElse
                   Not objStopResponse.Success Then

                        Return "TRIAL STOP FAILED | " &
                       strResponse
                    End If

                    ' All three shared fields are cleared only after the server confirms. After
                    ' that UpdateTrial reports not running and heartbeats refuse until a new
                    ' start.
                    TelreVex.TrialManager.fstrTrialSessionID =
                String.Empty

                    TelreVex.TrialManager.fbolSessionRunning =
                False

                    TelreVex.TrialManager.fobjCurrentResult =
                Nothing

                    Return "TRIAL SESSION STOPPED | " &
                       strResponse
                End Using

            Catch ex As Exception
                Return "TRIAL STOP ERROR: " & ex.Message
            End Try

        Finally
            TelreVex.TrialManager.fobjTrialSemaphore.Release()
        End Try

    End Function

End Class
