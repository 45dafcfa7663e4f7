Imports System.Net.Http
Imports System.Threading
Imports Newtonsoft.Json
Imports System.Net.NetworkInformation

Namespace KeyCabinet
''' <summary>
''' Enumeration of license states.
''' </summary>
Public Enum LicenseState
    ''' <summary>
    ''' Claimed is zero, so an unassigned LicenseState reads as Claimed rather than Invalid.
    ''' </summary>
    Claimed
    Active
    Paused
    Terminated
    Expired
    Invalid
    ''' <summary>
    ''' The state BelneRex's activation window sends with a non-trial request.
    ''' </summary>
    Free
End Enum

''' <summary>
''' Enumeration of the license type.
''' </summary>
Public Enum LicenseType
    Trial
    Full
    ''' <summary>
    ''' The name BelneRex's activation window gives the full (365-day) licence.
    ''' </summary>
    Annual = Full
End Enum

''' <summary>
''' Enumeration of the license status.
''' </summary>
Public Enum LicenseStatus
    ''' <summary>
    ''' Members have no explicit values, so each takes its position counting from zero, and
    ''' inserting or reordering shifts every later number. NONE is zero and is therefore the default
    ''' of an unset field.
    ''' </summary>
    NONE
    TRIAL_CREATED
    TRIAL_ALREADY_PROVIDED_TO_SYSTEM
    TRIAL_ALREADY_PROVIDED_TO_USER
    TRIAL_MAX_LIMIT_REACHED_FOR_COMPANY
    FULL_CREATED
    FULL_CREATED_FOR_SYSTEM_TRIAL_MOVED_TO_HISTORY
    FULL_CREATED_FOR_USER_TRAIL_MOVED_TO_HISTORY
    FULL_CREATED_FOR_SYSTEM_EXPIRED_MOVED_TO_HISTORY
    FULL_CREATED_FOR_USER_EXPIRED_MOVED_TO_HISTORY
    FULL_ALREADY_PROVIDED_TO_SYSTEM_IN_CLAIMED
    FULL_ALREADY_PROVIDED_TO_SYSTEM_IN_ACTIVE_PRERENEWAL
    FULL_ALREADY_PROVIDED_TO_SYSTEM_IN_PAUSED
    FULL_ALREADY_PROVIDED_TO_SYSTEM_IN_TERMINATED
    FULL_ALREADY_PROVIDED_TO_SYSTEM_IN_EXPIRED
    FULL_ALREADY_PROVIDED_TO_USER_ON_DIFFERENT_MACHINE
    FULL_MAX_LIMIT_REACHED_FOR_COMPANY
    EMAILID_VERIFICATION_FAILED
    LICENSE_ACTIVATION_FAILED
    FULL_ACTIVE
    FULL_CLAIMED
    FULL_PAUSED
    FULL_EXPIRED
    FULL_TERMINATED
    INVALID_STATUS
    INVALID_ACTIVATION_CODE
    LICENSE_DOES_NOT_EXIST
    LICENSE_FILE_DOES_NOT_BELONG_TO_THIS_MACHINE
    OFFLINE_MODE_ACTIVE
    OFFLINE_MODE_EXPIRED
    LICENSE_TRANSFER_REQUEST_PLACED
    LICENSE_DOES_NOT_EXIST_NO_INTERNET
    LICENSE_CONNECTIVITY_FAILED
    ''' <summary>
    ''' Names BelneRex's activation window uses for the statuses above; its comments give their
    ''' numbers (17, 18, 19, 20 and 30).
    ''' </summary>
    AccountExpiredCannotConfirm30DayTrial = EMAILID_VERIFICATION_FAILED
    AccountExpiredNeedsRenewal = LICENSE_ACTIVATION_FAILED
    AccountInProcessAlreadyHasValidKey = FULL_ACTIVE
    NewLicenseIssued = FULL_CLAIMED
    AccountInProcessAlreadyHas30DayTrial = LICENSE_TRANSFER_REQUEST_PLACED
    ''' <summary>
    ''' Statuses PatGen's start tells apart; the client itself sets none of them.
    ''' </summary>
    RefuseFromServer = 33
    TransmissionError
    TokenExpired1
    TokenExpired2
End Enum

''' <summary>
''' Failure classification for license-service communication.
''' </summary>
Friend Enum LicenseServiceFailureKind
    ''' <summary>
    ''' None is zero and is the default, meaning no failure was recorded.
    ''' </summary>
    None
    Timeout
    RequestFailed
    HttpError
    InvalidResponse
    UnexpectedError
    Blocked
    Unreachable
End Enum

End Namespace
