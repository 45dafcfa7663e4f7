Imports AlreTor

Namespace MemberTopology
''' <summary>The members an offset solve may touch (BoltExport.MemberClosure); A tells whether a member is one of them.</summary>
Friend Interface SolveCallback
    ReadOnly Property AffectedMembers As IReadOnlyList(Of Pat_IFC_Member)
    ReadOnly Property IsClosureComplete As Boolean
    Function A(patMember As Pat_IFC_Member) As Boolean
End Interface
End Namespace
