Namespace KeyCabinet
''' <summary>
''' This class stores al the data related to license requests and will be send as a result to the calling code
''' </summary>
''' <remarks></remarks>
Public Class LicenseResult
    ' cabinet only 
    Public Property Status As Boolean
    ''' <summary>
    ''' When Status is True, LicenseClient parses this text as a JSON object holding the license and
    ''' its metadata.
    ''' </summary>
    Public Property Message As String

    'Belnerex Specific
    Public Property UserName As String
    Public Property CompanyName As String
    Public Property EmailID As String
    Public Property Location As String
    Public Property LicensePlan As String
    ''' <summary>
    ''' The offline builder fills this from License.EndTime.ToString(), so its format follows the
    ''' current culture.
    ''' </summary>
    Public Property LicenseEndDate As String

    Public Property DetailedStatus As LicenseStatus
    Public Property ConnectivityDiagnostic As String

    ''' <summary>
    ''' _StatusValue is accepted but never stored. A Nothing _DetailedStatus becomes the
    ''' LicenseStatus member whose value is zero.
    ''' </summary>
    Public Sub New(Optional _Status As Boolean = False, Optional _Message As String = "",
                   Optional _StatusValue As String = "", Optional _EndDate As String = "",
                   Optional _DetailedStatus As LicenseStatus? = Nothing)
        Me.Status = _Status
        Me.Message = _Message
        Me.LicenseEndDate = _EndDate
        Me.DetailedStatus = _DetailedStatus.GetValueOrDefault()
        ' Starts as an empty string, so readers get a non-null value when no diagnostic is set.
        Me.ConnectivityDiagnostic = String.Empty
    End Sub
End Class

''' <summary>
''' This class stores internet and singularity service availability
''' </summary>
''' <remarks></remarks>
Public Class InternetServiceCheck

    Public Property IsInternetUp As Boolean
    Public Property IsServiceUp As Boolean
    Public Property ServiceResponse As String

    Public Sub New(_Internet As Boolean, _Service As Boolean, Optional _Response As String = "")
        Me.IsInternetUp = _Internet
        Me.IsServiceUp = _Service
        Me.ServiceResponse = _Response
    End Sub

End Class

''' <summary>
''' Map for language agnostic exchange of license status between cab and applications
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class StatusDictionary

    ''' <summary>
    ''' The indexer throws KeyNotFoundException for any LicenseState that has no entry here, so a
    ''' new state needs a matching entry.
    ''' </summary>
    Public Shared ReadOnly StatusToStringMap As New Dictionary(Of LicenseState, String) From {
            {LicenseState.Claimed, StringResources.License_StateClaimed},
            {LicenseState.Active, StringResources.License_StateActive},
            {LicenseState.Paused, StringResources.License_StatePaused},
            {LicenseState.Terminated, StringResources.License_StateTerminated},
            {LicenseState.Expired, StringResources.License_StateExpired}
        }

End Class

''' <summary>
''' Map for language agnostic exchange of license status between cab and applications
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class LicenseTypeDictionary
    ''' <summary>
    ''' Every LicenseType looked up through the indexer needs an entry here.
    ''' </summary>
    Public Shared ReadOnly LicenseTypeToStringMap As New Dictionary(Of LicenseType, String) From {
            {LicenseType.Trial, StringResources.License_TypeTrial},
            {LicenseType.Full, StringResources.License_TypeFull}
        }
End Class
End Namespace
