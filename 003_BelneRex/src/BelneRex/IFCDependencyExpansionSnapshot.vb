' Immutable records describing a captured dependency-expansion tree. Each node carries its place
' in the tree (Id, ParentId, Depth) and text about the member and why it was included. The
' snapshot holds the node list together with a total member count and an availability flag. Both
' constructors are Friend, so code outside the assembly obtains snapshots only through
' CreateUnavailable.
Namespace BelneRex

    Public NotInheritable Class IFCDependencyExpansionNode
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property ParentId As Integer?
        Public ReadOnly Property Depth As Integer
        Public ReadOnly Property MemberName As String
        Public ReadOnly Property MemberIdentity As String
        Public ReadOnly Property ProjectedMemberNames As String
        Public ReadOnly Property TopologyNodeID As String
        Public ReadOnly Property Reason As String
        Public ReadOnly Property EditedFields As String
        Public ReadOnly Property IsRoot As Boolean
        Public ReadOnly Property CalculationPassCount As Integer
        Public ReadOnly Property OutputChanged As Boolean?

        ''' <summary>
        ''' Every string argument that is Nothing is stored as an empty string, so readers need no
        ''' null checks on the text properties. The optional projection, pass-count and
        ''' output-changed values default to empty, 0 and Nothing respectively.
        ''' </summary>
        Friend Sub New(_Id As Integer,
                       _ParentId As Integer?,
                       _Depth As Integer,
                       _MemberName As String,
                       _MemberIdentity As String,
                       _TopologyNodeID As String,
                       _Reason As String,
                       _EditedFields As String,
                       Optional _ProjectedMemberNames As String = "",
                       Optional _CalculationPassCount As Integer = 0,
                       Optional _OutputChanged As Boolean? = Nothing)
            Id = _Id
            ParentId = _ParentId
            Depth = _Depth
            MemberName = If(_MemberName, String.Empty)
            MemberIdentity = If(_MemberIdentity, String.Empty)
            ProjectedMemberNames = If(_ProjectedMemberNames, String.Empty)
            TopologyNodeID = If(_TopologyNodeID, String.Empty)
            Reason = If(_Reason, String.Empty)
            EditedFields = If(_EditedFields, String.Empty)
            ' Root status is derived, not passed in: a node with no ParentId is a root. For
            ' example, ParentId Nothing gives IsRoot True even when Depth is nonzero.
            IsRoot = Not _ParentId.HasValue
            CalculationPassCount = _CalculationPassCount
            OutputChanged = _OutputChanged
        End Sub
    End Class

    Public NotInheritable Class IFCDependencyExpansionSnapshot
        Public ReadOnly Property Nodes As IReadOnlyList(Of IFCDependencyExpansionNode)
        Public ReadOnly Property TotalMemberCount As Integer
        Public ReadOnly Property CapturedAt As Date
        Public ReadOnly Property Description As String
        Public ReadOnly Property IsAvailable As Boolean

        Friend Sub New(_Nodes As IEnumerable(Of IFCDependencyExpansionNode),
                       _TotalMemberCount As Integer,
                       _Description As String,
                       _IsAvailable As Boolean)
            ' The input sequence is materialised into a read-only list here, so later changes to
            ' the source sequence do not show through. Nothing yields an empty list.
            Nodes = If(_Nodes, Enumerable.Empty(Of IFCDependencyExpansionNode)()).ToList().AsReadOnly()
            TotalMemberCount = _TotalMemberCount
            ' The capture time is the local clock reading at construction.
            CapturedAt = Date.Now
            Description = If(_Description, String.Empty)
            IsAvailable = _IsAvailable
        End Sub

        ''' <summary>
        ''' Builds an unavailable snapshot with no nodes. A null, empty or whitespace description is
        ''' replaced by the built-in message, while the member count is kept as given.
        ''' </summary>
        Public Shared Function CreateUnavailable(_Description As String, Optional _TotalMemberCount As Integer = 0) As IFCDependencyExpansionSnapshot
            Return New IFCDependencyExpansionSnapshot(Nothing, _TotalMemberCount, If(String.IsNullOrWhiteSpace(_Description), $"IFC依存関係が未計算のため表示できません。", _Description), False)
        End Function

    End Class

End Namespace
