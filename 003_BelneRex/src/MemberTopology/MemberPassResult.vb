' Bundles the outcome of one member pass: the working members, the subset that changed, the
' dependency graph and the pass total, all fixed at construction and exposed only through getters.
Imports AlreTor

Namespace MemberTopology

    Friend NotInheritable Class MemberPassResult
        Friend ReadOnly Property CalculatedMembers As IReadOnlyList(Of Pat_IFC_Member)
            Get
                Return _calculatedMembers
            End Get
        End Property
        Private ReadOnly _calculatedMembers As IReadOnlyList(Of Pat_IFC_Member)
        Friend ReadOnly Property ChangedMembers As IReadOnlyList(Of Pat_IFC_Member)
            Get
                Return _changedMembers
            End Get
        End Property
        Private ReadOnly _changedMembers As IReadOnlyList(Of Pat_IFC_Member)
        Friend ReadOnly Property DependencyGraph As MemberDependencyGraph
            Get
                Return _dependencyGraph
            End Get
        End Property
        Private ReadOnly _dependencyGraph As MemberDependencyGraph
        Friend ReadOnly Property PassCount As Integer
            Get
                Return _passCount
            End Get
        End Property
        Private ReadOnly _passCount As Integer
        Friend Sub New(ByVal workingMembers As IEnumerable(Of Pat_IFC_Member), ByVal changedMemberList As IEnumerable(Of Pat_IFC_Member), ByVal graph As MemberDependencyGraph, ByVal passTotal As Integer)
            ' ToList copies each sequence before wrapping it, so later edits to the caller's
            ' collections don't show through; empty input gives an empty list, and a null sequence
            ' throws here.
            Me._calculatedMembers = workingMembers.ToList().AsReadOnly()
            Me._changedMembers = changedMemberList.ToList().AsReadOnly()
            _dependencyGraph = graph
            ' Stored as given, with no range check.
            Me._passCount = passTotal
        End Sub
    End Class

End Namespace
