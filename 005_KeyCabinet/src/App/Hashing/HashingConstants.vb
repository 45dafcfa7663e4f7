Namespace App.Hashing
''' <summary>
''' Fixed texts of LicenseClient and OfflineLicenseBuilder: the validation endpoint, content type,
''' diagnostic codes, offline messages and log templates. No licence server address is known: the
''' endpoint is a localhost placeholder.
''' </summary>
Friend Module HashingConstants
    Friend Const CONST_EMPTY As String = ""
    Friend Const CONST_ActivateLicenseClient_HTTP As String = "http://localhost:5080/"
    Friend Const CONST_API_License As String = "api/license/validate"
    Friend Const ContentTypeJSON As String = "application/json"

    ' Diagnostic codes (LicenseResult.ConnectivityDiagnostic).
    Friend Const L_LicenseServiceReachable As String = "LICENSE_SERVICE_REACHABLE"
    Friend Const L_LicenseResponseInvalidFormat As String = "LICENSE_RESPONSE_INVALID_FORMAT"
    Friend Const L_LicenseServiceHTTPErrorFormat As String = "LICENSE_SERVICE_HTTP_{0}"
    Friend Const L_LicenseServiceRequestTimedOut As String = "LICENSE_SERVICE_TIMEOUT"
    Friend Const L_LicenseHTTPRequestNetwork As String = "LICENSE_NETWORK_"
    Friend Const L_LicenseServiceUnreachable As String = "LICENSE_SERVICE_UNREACHABLE"
    Friend Const L_LicenseServiceUnexpectedFailurePrefix As String = "LICENSE_SERVICE_UNEXPECTED_"
    Friend Const L_LicenseServiceUnexpectedFailure As String = "LICENSE_SERVICE_UNEXPECTED"

    ' Exception messages.
    Friend Const L_LicenseResponseDeserializationEmpty As String = "The license response was empty."
    Friend Const L_LicensePayloadMissingExpectedFields As String = "The license payload lacks the License or LicenseMeta field."
    Friend Const L_LicensePayloadDeserializationEmpty As String = "The license payload was empty."

    ' Offline messages: {0} is 2 when a network is up and 1 when none is.
    Friend Const L_MANUAL_RECONNECT_FOR_NEW As String = "Please connect to the internet so the license can be validated again."
    Friend Const L_OFFLINE_GRACE_PERIOD_EXPIRED_FORMAT As String = "The offline period has expired (code {0}). {1} The license works offline for {2} days."
    Friend Const L_OFFLINE_GRACE_PERIOD_NEW_UPDATE_FORMAT As String = "Working offline (code {0}). {1} Last validated {2} day(s) ago; {3} day(s) of offline use remain."

    ' Log context and templates.
    Friend Const L_LogContextPropertyName As String = "SourceContext"
    Friend Const L_LicenseClientLogContext As String = "LicenseClient"
    Friend Const L_LicenseFetchAttemptStarted As String = "License fetch started. Id={LicenseId}, Attempt={Attempt}, TimeoutSeconds={TimeoutSeconds}"
    Friend Const L_LicenseFetchAttemptCompleted As String = "License fetch completed. Id={LicenseId}, Attempt={Attempt}, HttpStatus={HttpStatus}, ElapsedMs={ElapsedMs}, BodyLength={BodyLength}"
    Friend Const L_LicenseResponseJsonReadFailure As String = "License response could not be read. Id={LicenseId}, Attempt={Attempt}, HttpStatus={HttpStatus}, ElapsedMs={ElapsedMs}"
    Friend Const L_LicenseHTTPRequestResponse As String = "License request got an HTTP error. Id={LicenseId}, Attempt={Attempt}, HttpStatus={HttpStatus}, Reason={Reason}, ElapsedMs={ElapsedMs}"
    Friend Const L_LicenseHTTPRequestTimedOut As String = "License request timed out. Id={LicenseId}, Attempt={Attempt}, TimeoutSeconds={TimeoutSeconds}, ElapsedMs={ElapsedMs}"
    Friend Const L_LicenseHTTPRequestFailed As String = "License request failed. Id={LicenseId}, Attempt={Attempt}, Diagnostic={Diagnostic}, ElapsedMs={ElapsedMs}"
    Friend Const L_LicenseFetchUnexpectedFailure As String = "License fetch failed unexpectedly. Id={LicenseId}, Attempt={Attempt}, ElapsedMs={ElapsedMs}"
End Module

''' <summary>
''' The two fields a validation answer's Message object must hold (matched ignoring case).
''' </summary>
Friend NotInheritable Class TGLicense
    Friend Const License As String = "License"
    Friend Const LicenseMeta As String = "LicenseMeta"
End Class
End Namespace
