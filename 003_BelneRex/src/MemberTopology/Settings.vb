Namespace MemberTopology
''' <summary>Fixed keys of the topology operations.</summary>
Friend NotInheritable Class Settings
    Private Sub New()
    End Sub

    ''' <summary>Stands for a missing name or group ID in plans and log entries.</summary>
    Friend Const NullKey As String = ""
    Friend Const EvaluationFailureReasonNullSpecification As String = "No operation group was specified."
    ''' <summary>Lane keys (upper case, as lanes are stored) that take their lanes first, in this order.</summary>
    Friend Const CapitalJoinOperationKey As String = "CAPITAL"
    Friend Const SplitJoinOperationKey As String = "SPLIT"
    Friend Const ConnectedMemberJoinOperationKey As String = "CONNECTED"
    Friend Const CapToSupportingMemberJoinOperationKey As String = "CAPTOSUPPORTING"
End Class
End Namespace
