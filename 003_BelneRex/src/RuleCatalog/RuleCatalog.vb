' Declares delegate types for expanding one member into several and for handling a dependency link
' between two members.
Imports AlreTor
Imports BelneRex

Namespace RuleCatalog
    Friend Delegate Function MemberExpander(member As Pat_IFC_Member) As IEnumerable(Of Pat_IFC_Member)
    ''' <summary>
    ''' Both kinds are nullable, so a handler must cope with either being Nothing.
    ''' </summary>
    Friend Delegate Sub DependencyLinkHandler(source As Pat_IFC_Member, target As Pat_IFC_Member, edgeKind As IFCMemberDependencyEdgeKind?, groupKind As IFCMemberDependencyGroupKind?)
End Namespace
