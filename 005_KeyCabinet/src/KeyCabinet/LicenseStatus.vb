Namespace KeyCabinet
''' <summary>
''' NONE is 0 and is the default; ValidateEmailId and the connectivity check use it for success.
''' Values are numbered in order, so inserting one renumbers everything after it.
''' </summary>
Public Enum LicenseStatus
    NONE = 0
    FULL_CLAIMED
    FULL_ACTIVE
    FULL_PAUSED
    FULL_TERMINATED
    FULL_EXPIRED
    LICENSE_FILE_DOES_NOT_BELONG_TO_THIS_MACHINE
    LICENSE_TRANSFER_REQUEST_PLACED
    LICENSE_TRANSFER_COMPLETED
    INVALID_STATUS
    LICENSE_VALIDATION_SUCCESS 'This status will only be used in case local communication fails.
    LICENSE_AUTHENTICATION_FAILURE 'This status will occur in case: 1. License inspite of being correct, not in current trusted machine's code. 2. The trusted machine codes have corrupted.
    LICENSE_CONNECTIVITY_FAILED 'This status will occur in case app is unable to connect to the server as well as there is no trusted time record in the local cache of the system either.
    LICENSE_ACTIVATION_FAILED
    EMAILID_VERIFICATION_FAILED

End Enum

''' <summary>
''' GetLicenseStatus maps the server's status text onto these values.
''' </summary>
Public Enum LicenseState
    Claimed
    Active
    Paused
    Terminated
    Expired
    Invalid
End Enum
End Namespace
