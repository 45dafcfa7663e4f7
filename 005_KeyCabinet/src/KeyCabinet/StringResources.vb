Namespace KeyCabinet
''' <summary>
''' Display names of the licence states and types (StatusDictionary, LicenseTypeDictionary).
''' </summary>
Friend NotInheritable Class StringResources
    Friend Const License_StateClaimed As String = "Claimed"
    Friend Const License_StateActive As String = "Active"
    Friend Const License_StatePaused As String = "Paused"
    Friend Const License_StateTerminated As String = "Terminated"
    Friend Const License_StateExpired As String = "Expired"
    Friend Const License_TypeTrial As String = "Trial"
    Friend Const License_TypeFull As String = "Full"
End Class
End Namespace
