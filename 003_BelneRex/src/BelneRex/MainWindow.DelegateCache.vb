Imports AlreTor
Imports MemberTopology
Imports RuleCatalog

Namespace BelneRex
Partial Public Class MainWindow
    ''' <summary>
    ''' The selectors of DelegateCache that MainWindow's topology and dependency code calls:
    ''' each reads the one field its name gives.
    ''' </summary>
    Partial Friend NotInheritable Class DelegateCache
        Public Shared MemberNameSelector As Func(Of Pat_IFC_Member, String)
        Public Shared MemberNameSelectorAlt As Func(Of Pat_IFC_Member, String)

        Friend Function GetMemberName(member As Pat_IFC_Member) As String
            Return member?.Name
        End Function

        Friend Function GetMemberNameAlt(member As Pat_IFC_Member) As String
            Return member?.Name
        End Function

        Friend Function IsMemberNonNull(member As Pat_IFC_Member) As Boolean
            Return member IsNot Nothing
        End Function

        Friend Function IsMemberNonNullAlt(member As Pat_IFC_Member) As Boolean
            Return member IsNot Nothing
        End Function

        Friend Function IsNonWhitespace(text As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(text)
        End Function

        Friend Function GetEndpointPort(item As MemberNode) As IFCMemberTopologyPort
            Return ParsePort(item?.EndpointPort)
        End Function

        Friend Function GetEndpointPortAlt(item As MemberNode) As IFCMemberTopologyPort
            Return ParsePort(item?.EndpointPort)
        End Function

        Friend Function GetNodeId(item As MemberNode) As String
            Return item?.NodeID
        End Function

        Friend Function GetNodeIdAlt(item As MemberNode) As String
            Return item?.NodeID
        End Function

        Friend Function GetNodeIdAlt2(item As MemberNode) As String
            Return item?.NodeID
        End Function

        Friend Function GetNodeIdAlt3(item As MemberNode) As String
            Return item?.NodeID
        End Function

        Friend Function GetNodeIdAlt4(item As MemberNode) As String
            Return item?.NodeID
        End Function

        Friend Function GetNodeName(item As MemberNode) As String
            Return item?.Name
        End Function

        Friend Function GetPanelId(item As MemberNode) As String
            Return item?.PanelID
        End Function

        Friend Function GetMemberNum(item As MemberNode) As String
            Return item?.MemberNum
        End Function

        Friend Function HasNodeId(item As MemberNode) As Boolean
            Return item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.NodeID)
        End Function

        Friend Function IsNonNullNode(item As MemberNode) As Boolean
            Return item IsNot Nothing
        End Function

        Friend Function GetDependentTopologyId(edge As DependencyEdge) As String
            Return edge?.DependentMember?.TopologyNodeID
        End Function

        Friend Function GetEdgeKind(edge As DependencyEdge) As IFCMemberDependencyEdgeKind
            Return edge.Kind
        End Function

        Friend Function GetGroupKind(group As DependencyGroup) As IFCMemberDependencyGroupKind
            Return group.Kind
        End Function

        Friend Function GetGroupMembers(group As DependencyGroup) As IEnumerable(Of Pat_IFC_Member)
            Return group.Members
        End Function
    End Class
End Class
End Namespace
