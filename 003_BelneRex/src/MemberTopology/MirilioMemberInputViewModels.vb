' Plain data holders for importing member inputs. An ImportBatch carries topology operations plus
' per-node input records, and LoadResult reports the status of loading an input document along
' with its path and error text. ImportSummary counts the items that were applied and the items
' that were rejected, by reason.
Imports BelneRex

Namespace MemberTopology
Friend Class NodeInput
    Public Property NodeID As String
    ''' <summary>
    ''' Starts with a new record, so callers can fill in inputs without checking for Nothing.
    ''' </summary>
    Public Property Inputs As New MirilioMemberInputRecord
End Class


Friend Class ImportBatch
    Public Property Operations As New List(Of TopologyOperation)
    ''' <summary>
    ''' Both lists start empty rather than Nothing, so callers can add to them directly.
    ''' </summary>
    Public Property NodeInputs As New List(Of NodeInput)
End Class

Friend Class LoadResult
    Public Property Status As MirilioModelInputLoadStatus
    Public Property Document As New MirilioModelInputDocument
    Public Property SidecarPath As String
    Public Property ErrorMessage As String

End Class


Friend Class ImportSummary
    Public Property AppliedMemberCount As Integer
    Public Property AppliedProfileCount As Integer
    Public Property DuplicateIdentityCount As Integer
    Public Property InvalidIdentityCount As Integer
    Public Property AmbiguousMemberCount As Integer
    Public Property UnmatchedMemberCount As Integer
    Public Property InvalidDirectionCount As Integer
    Public Property InvalidProfileCount As Integer
    Public Property ConflictingProfileCount As Integer

    ''' <summary>
    ''' True when any rejection counter is above zero; the two applied counts never affect it.
    ''' </summary>
    Public ReadOnly Property HasWarnings As Boolean
        Get
            Return DuplicateIdentityCount > 0 OrElse
                   InvalidIdentityCount > 0 OrElse
                   AmbiguousMemberCount > 0 OrElse
                   UnmatchedMemberCount > 0 OrElse
                   InvalidDirectionCount > 0 OrElse
                   InvalidProfileCount > 0 OrElse
                   ConflictingProfileCount > 0
        End Get
    End Property
End Class
End Namespace
