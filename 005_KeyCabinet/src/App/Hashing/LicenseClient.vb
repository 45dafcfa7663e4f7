' Posts a license request to the Key Cabinet service and turns every way the request can end into
' a ValidationOutcome, retrying a limited number of times. ValidateAsync drives the loop: it
' sends, times and logs each attempt, then parses a successful body into a LicenseResult and, when
' that result's Status is true, into a BelneRexLicense. BuildFailure shapes the failures,
' IsTransientHttpStatus decides whether an HTTP error is worth another try, and
' ClassifyConnectivityFailure names network errors. The client, key, timeout and delay function
' are fixed at construction and shared by every call.
Imports System.Net.Http
Imports System.Text
Imports KeyCabinet
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Serilog

Namespace App.Hashing
'''<summary>
'''Perform requests to Key Cabinet Service and reports outcomes in a Result object
'''</summary>
Friend NotInheritable Class LicenseClient

#Region "Declarations and Settings"

    Friend Const ApiKeyHeader As String = "X-API-KEY"
    ''' <summary>
    ''' Counts total attempts, not retries: with 2, a failed first attempt is followed by at most
    ''' one more.
    ''' </summary>
    Private Const DEFAULT_MAX_FETCH_ATTEMPTS = 2

    Private ReadOnly _HTTPClient As HttpClient
    Private ReadOnly _APIKey As String
    Private ReadOnly _RequestTimeout As TimeSpan
    ''' <summary>
    ''' Awaited between attempts and defaults to Task.Delay when Nothing is passed, so the wait can
    ''' be replaced from outside.
    ''' </summary>
    Private ReadOnly _Delay As Func(Of TimeSpan, Task)

    ''' <summary>
    ''' The HttpClient is stored but never disposed here, so its lifetime stays with the caller.
    ''' </summary>
    Friend Sub New(HTTPClient As HttpClient, API_KEY As String, ReadTimeout As TimeSpan,
                   DelayAsync As Func(Of TimeSpan, Task))
        Me._HTTPClient = HTTPClient
        Me._APIKey = API_KEY
        Me._RequestTimeout = ReadTimeout
        Me._Delay = If(DelayAsync, Function(_Delay As TimeSpan) Task.Delay(_Delay))
    End Sub

#End Region

    ''' <summary>
    ''' Returns at once on a parsed success, on a non-transient HTTP error or on an unexpected
    ''' exception. Timeouts, connection failures, unparsable bodies and transient HTTP errors go on
    ''' to the next attempt. DictLicenseData is used only in log messages.
    ''' </summary>
    Friend Async Function ValidateAsync(LicenseReqJSON As String, DictLicenseData As String) As Task(Of ValidationOutcome)

        Dim _ILogger As ILogger = Log.ForContext(L_LogContextPropertyName, L_LicenseClientLogContext)
        Dim _Result As ValidationOutcome = Nothing
        For AttemptNumber As Integer = 1 To DEFAULT_MAX_FETCH_ATTEMPTS
            Dim _Stopwatch As Stopwatch = Stopwatch.StartNew()

            Try
                ' A new message is built on every attempt because HttpClient refuses to send the
                ' same HttpRequestMessage twice.
                Using _Request As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Post, CONST_ActivateLicenseClient_HTTP & CONST_API_License)
                    _Request.Content = New StringContent(LicenseReqJSON, Encoding.UTF8, ContentTypeJSON)
                    ' A blank key leaves the header out rather than sending it empty.
                    ' TryAddWithoutValidation skips the header-format checks.
                    If Not String.IsNullOrWhiteSpace(_APIKey) Then
                        _Request.Headers.TryAddWithoutValidation(ApiKeyHeader, _APIKey)
                    End If

                    _ILogger.Debug(L_LicenseFetchAttemptStarted, DictLicenseData, AttemptNumber, _RequestTimeout.TotalSeconds)

                    ' Enforces the per-attempt timeout. Its cancellation surfaces as
                    ' TaskCanceledException, which is handled below as a Blocked failure.
                    Using _CancellationTokenSource = New Threading.CancellationTokenSource(_RequestTimeout)
                        Using _Response = Await _HTTPClient.SendAsync(_Request, _CancellationTokenSource.Token).ConfigureAwait(False)

                            ' The body is read before the stopwatch stops, so the logged time
                            ' includes the download. It is also read for error statuses, so its
                            ' length is always logged.
                            Dim _ContentString = Await _Response.Content.ReadAsStringAsync().ConfigureAwait(False)
                            _Stopwatch.Stop()
                            _ILogger.Debug(L_LicenseFetchAttemptCompleted, DictLicenseData, AttemptNumber,
                                         CInt(_Response.StatusCode), _Stopwatch.ElapsedMilliseconds, If(_ContentString?.Length, 0))

                            If _Response.IsSuccessStatusCode Then
                                Try
                                    Dim _LicenseResult = JsonConvert.DeserializeObject(Of LicenseResult)(_ContentString)
                                    ' A body such as null deserializes to Nothing. Throwing here
                                    ' sends it to the JsonException handler like any other
                                    ' malformed body.
                                    If _LicenseResult Is Nothing Then Throw New JsonSerializationException(L_LicenseResponseDeserializationEmpty)

                                    Dim _LicensePayload As BelneRexLicense = Nothing

                                    ' For a false Status the server's answer is still
                                    ' authoritative, and LicensePayload stays Nothing.
                                    If _LicenseResult.Status Then
                                        ' Message must hold a JSON object. An empty or non-JSON
                                        ' Message makes JObject.Parse throw, and that is reported
                                        ' as an invalid response.
                                        Dim _DataObject = JObject.Parse(If(_LicenseResult.Message, String.Empty))
                                        ' Both fields, matched case-insensitively, must be present
                                        ' before conversion. This rejects a partial object instead
                                        ' of yielding a half-filled license.
                                        If _DataObject.GetValue(TGLicense.License, StringComparison.OrdinalIgnoreCase) Is Nothing OrElse
                                           _DataObject.GetValue(TGLicense.LicenseMeta, StringComparison.OrdinalIgnoreCase) Is Nothing Then
                                            Throw New JsonSerializationException(L_LicensePayloadMissingExpectedFields)
                                        End If

                                        _LicensePayload = _DataObject.ToObject(Of BelneRexLicense)()
                                        If _LicensePayload Is Nothing Then Throw New JsonSerializationException(L_LicensePayloadDeserializationEmpty)
                                    End If

                                    ' Returning inside the Using blocks still disposes the
                                    ' response, the token source and the request.
                                    Return New ValidationOutcome With {
                                        .HasAuthoritativeResult = True,
                                        .Result = _LicenseResult,
                                        .LicensePayload = _LicensePayload,
                                        .FailureKind = LicenseServiceFailureKind.None,
                                        .DiagnosticCode = L_LicenseServiceReachable,
                                        .HttpStatusCode = _Response.StatusCode
                                    }
                                Catch ex As JsonException
                                    ' Not returned here: an unreadable body falls through to the
                                    ' retry delay.
                                    _Result = BuildFailure(LicenseServiceFailureKind.InvalidResponse,
                                                           L_LicenseResponseInvalidFormat,
                                                           _Response.StatusCode)
                                    _ILogger.Warning(ex, L_LicenseResponseJsonReadFailure, DictLicenseData,
                                                         AttemptNumber, CInt(_Response.StatusCode), _Stopwatch.ElapsedMilliseconds)
                                End Try
                            Else
                                _Result = BuildFailure(LicenseServiceFailureKind.HttpError,
                                                       String.Format(L_LicenseServiceHTTPErrorFormat, CInt(_Response.StatusCode)),
                                                       _Response.StatusCode)
                                _ILogger.Warning(L_LicenseHTTPRequestResponse, DictLicenseData, AttemptNumber,
                                                 CInt(_Response.StatusCode), _Response.ReasonPhrase, _Stopwatch.ElapsedMilliseconds)
                                ' For example, 503 or 429 loops on to another attempt, while 401
                                ' or 404 returns immediately.
                                If Not IsTransientHttpStatus(_Response.StatusCode) Then
                                    Return _Result
                                End If
                            End If
                        End Using
                    End Using
                End Using
            Catch timeoutException As TaskCanceledException
                _Stopwatch.Stop()
                ' HttpClient's own Timeout also raises TaskCanceledException and lands here. No
                ' status code is attached because no response arrived.
                _Result = BuildFailure(LicenseServiceFailureKind.Blocked, L_LicenseServiceRequestTimedOut)
                _ILogger.Warning(timeoutException, L_LicenseHTTPRequestTimedOut, DictLicenseData, AttemptNumber,
                                 _RequestTimeout.TotalSeconds, _Stopwatch.ElapsedMilliseconds)
            Catch requestException As HttpRequestException
                _Stopwatch.Stop()
                Dim _DiagnosticCode = ClassifyConnectivityFailure(requestException)
                _Result = BuildFailure(LicenseServiceFailureKind.Unreachable, _DiagnosticCode)
                _ILogger.Warning(requestException, L_LicenseHTTPRequestFailed, DictLicenseData, AttemptNumber, _DiagnosticCode, _Stopwatch.ElapsedMilliseconds)
            Catch ex As Exception
                _Stopwatch.Stop()
                _Result = BuildFailure(LicenseServiceFailureKind.UnexpectedError,
                                       L_LicenseServiceUnexpectedFailurePrefix & ex.GetType().Name)
                _ILogger.Error(ex, L_LicenseFetchUnexpectedFailure, DictLicenseData, AttemptNumber, _Stopwatch.ElapsedMilliseconds)
                ' Unknown errors end the loop instead of being retried.
                Return _Result
            End Try

            If AttemptNumber < DEFAULT_MAX_FETCH_ATTEMPTS Then
                ' Linear backoff of 500 ms times the attempt number; no wait follows the final
                ' attempt.
                Await _Delay(TimeSpan.FromMilliseconds(500 * AttemptNumber)).ConfigureAwait(False)
            End If
        Next

        ' Each failed attempt overwrites _Result, so the last attempt's failure is what gets
        ' reported.
        Return If(_Result,
                  BuildFailure(LicenseServiceFailureKind.UnexpectedError, L_LicenseServiceUnexpectedFailure))
    End Function

    ''' <summary>
    ''' Treats 408, 429 and every status of 500 or above as retryable. Any other status below 500 is
    ''' final.
    ''' </summary>
    Private Shared Function IsTransientHttpStatus(StatusCode As Net.HttpStatusCode) As Boolean
        Dim _StatusValue = CInt(StatusCode)
        Return StatusCode = Net.HttpStatusCode.RequestTimeout OrElse
               _StatusValue = 429 OrElse
               _StatusValue >= 500
    End Function

    ''' <summary>
    ''' Failures never carry Result or LicensePayload. StatusCode is given only when a response was
    ''' received.
    ''' </summary>
    Private Shared Function BuildFailure(FailureKind As LicenseServiceFailureKind,
                                         DiagnosticCode As String,
                                         Optional StatusCode As Net.HttpStatusCode? = Nothing) As ValidationOutcome
        Return New ValidationOutcome With {
            .HasAuthoritativeResult = False,
            .FailureKind = FailureKind,
            .DiagnosticCode = DiagnosticCode,
            .HttpStatusCode = StatusCode
        }
    End Function

    ''' <summary>
    ''' Walks the InnerException chain to the first WebException and appends its Status name, in
    ''' upper case, to the network prefix. If the chain holds no WebException, the generic
    ''' unreachable code is returned.
    ''' </summary>
    Private Shared Function ClassifyConnectivityFailure(RequestException As HttpRequestException) As String
        Dim _Exception As Exception = RequestException
        While _Exception IsNot Nothing
            Dim _WebException = TryCast(_Exception, Net.WebException)
            If _WebException IsNot Nothing Then
                Return L_LicenseHTTPRequestNetwork & _WebException.Status.ToString().ToUpperInvariant()
            End If
            _Exception = _Exception.InnerException
        End While

        Return L_LicenseServiceUnreachable
    End Function

End Class
End Namespace
