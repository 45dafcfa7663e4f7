' MemberClosure takes members from a caller and keeps them in two forms: a set for fast membership
' checks and a read-only list in first-seen order. Both are filled once in the constructor, along
' with a completeness flag, and served through the SolveCallback interface. FallbackReport is a
' plain settable record of family and member counts, fallback flags and their reason strings.
Imports AlreTor

Namespace BoltExport

Friend NotInheritable Class MemberClosure
    Implements MemberTopology.SolveCallback

    Private ReadOnly affectedMemberSet As HashSet(Of Pat_IFC_Member)
    Private ReadOnly affectedMemberList As IReadOnlyList(Of Pat_IFC_Member)
    Private closureComplete As Boolean

    Friend Sub New(
        affectedMembers As IEnumerable(Of Pat_IFC_Member),
        isClosureComplete As Boolean
    )
        Dim materializedMembers As New List(Of Pat_IFC_Member)()
        ' The set's comparer decides which entries count as duplicates.
        affectedMemberSet = New HashSet(Of Pat_IFC_Member)(RuleCatalog.IdentityComparer(Of Pat_IFC_Member).Instance)

        ' A Nothing sequence gives an empty closure. Nothing entries and repeats are skipped, so
        ' {A, Nothing, B, A} yields [A, B].
        For Each patMember In If(affectedMembers, Enumerable.Empty(Of Pat_IFC_Member)())
            If patMember Is Nothing OrElse Not affectedMemberSet.Add(patMember) Then Continue For
            materializedMembers.Add(patMember)
        Next

        affectedMemberList = materializedMembers.AsReadOnly()
        closureComplete = isClosureComplete
    End Sub

    Friend ReadOnly Property AffectedMembers As IReadOnlyList(Of Pat_IFC_Member) Implements MemberTopology.SolveCallback.AffectedMembers
        Get
            Return affectedMemberList
        End Get
    End Property

    Friend ReadOnly Property IsClosureComplete As Boolean Implements MemberTopology.SolveCallback.IsClosureComplete
        Get
            Return closureComplete
        End Get
    End Property

    Friend Function Contains(patMember As Pat_IFC_Member) As Boolean Implements MemberTopology.SolveCallback.A
        ' A Nothing member returns False without being looked up in the set.
        Return patMember IsNot Nothing AndAlso affectedMemberSet.Contains(patMember)
    End Function

End Class

End Namespace

Namespace MemberTopology

Friend NotInheritable Class FallbackReport

    Friend Property AffectedFamilyCount As Integer
    Friend Property AffectedMemberCount As Integer
    ''' <summary>
    ''' Both reason strings start from a resource value until a caller assigns them.
    ''' </summary>
    Friend Property FullEqualizerFallbackReason As String = Resources2.ResourceStrings.c()
    Friend Property GeometryPassFallbackReason As String = Resources2.ResourceStrings.c()
    Friend Property GeometryPassesWereScoped As Boolean
    Friend Property UsedFullEqualizerFallback As Boolean
    Friend Property UsedFullGeometryPassFallback As Boolean

End Class

End Namespace
