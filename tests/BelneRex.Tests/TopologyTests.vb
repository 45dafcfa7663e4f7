Imports MemberTopology

' The connection builder and offset solver on the paths that need no IFC member (Pat_IFC_Member holds
' WPF Media3D types, which Mono does not have).
Public Class TopologyTests
    <Fact>
    Public Sub PlanWithoutOperationGroupIsNotEligible()
        Dim plan = ConnectionBuilder.CreateTopologyOperation(BelneRex.IFCMemberTopologyOperationKind.Merge, "  ", Nothing, Nothing)

        Assert.False(plan.IsEligible)
        Assert.Empty(plan.Lanes)
        Assert.Equal(Settings.NullKey, plan.OperationGroupID)
        Assert.False(String.IsNullOrEmpty(plan.FailureReason))
    End Sub

    <Fact>
    Public Sub OperationsWithoutModelMembersFailAndAddNothing()
        Dim plan = ConnectionBuilder.CreateTopologyOperation(BelneRex.IFCMemberTopologyOperationKind.Divide, "G1", Nothing, Nothing)

        Dim result = ConnectionBuilder.ExecuteOperations({plan}, Nothing)

        Assert.False(result.Succeeded)
        Assert.Empty(result.AddedMembers)
        Assert.Equal(Settings.NullKey, result.OperationGroupID)
    End Sub

    <Fact>
    Public Sub NoMembersGiveNoSymmetryFamilies()
        Assert.Empty(OffsetSolver.FindSymmetryFamilies(Nothing))
    End Sub
End Class
