' Holds the nested helper types MainWindow uses for member offsets, replay and rollback, node
' picking and brace grouping. ResolveOffsetFields compares two MemberDesignSettings and returns a
' flag set of the offset inputs that differ. LiveReplayState and RollbackState each keep a variant
' key, a topology snapshot and member lists. RollbackState also passes its topology and context
' through clone calls and copies its dictionary and member list at construction. The other classes
' are plain property bags for a two-node pick session and for braces that meet at a common point.
Imports System.Windows.Controls
Imports MemberTopology
Imports BoltExport

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    Partial Friend NotInheritable Class CanonicalMemberSet
        ''' <summary>
        ''' If either settings object is Nothing, the result is All, so every offset input is
        ''' treated as changed. Otherwise it starts from None and ORs in one flag for each of the
        ''' four start/end pairs where ValueComparer.IsDifferent reports a difference in the
        ''' auto-enabled flag or UI offset. For example, if only the axis end values differ, the
        ''' result is AxisEnd alone; if nothing differs, it is None.
        ''' </summary>
        Friend Shared Function ResolveOffsetFields(ByVal current As MemberDesignSettings, ByVal previous As MemberDesignSettings) As IFCMemberOffsetInputFields
            If current Is Nothing OrElse previous Is Nothing Then Return IFCMemberOffsetInputFields.All

            Dim fields = IFCMemberOffsetInputFields.None
            If ValueComparer.IsDifferent(current.IsAutoStartThicknessOffsetEnabled, current.UIStartThicknessOffset, previous.IsAutoStartThicknessOffsetEnabled, previous.UIStartThicknessOffset) Then fields = fields Or IFCMemberOffsetInputFields.ThicknessStart
            If ValueComparer.IsDifferent(current.IsAutoEndThicknessOffsetEnabled, current.UIEndThicknessOffset, previous.IsAutoEndThicknessOffsetEnabled, previous.UIEndThicknessOffset) Then fields = fields Or IFCMemberOffsetInputFields.ThicknessEnd
            If ValueComparer.IsDifferent(current.IsAutoAxisStartOffsetEnabled, current.UIAxisStartOffset, previous.IsAutoAxisStartOffsetEnabled, previous.UIAxisStartOffset) Then fields = fields Or IFCMemberOffsetInputFields.AxisStart
            If ValueComparer.IsDifferent(current.IsAutoAxisEndOffsetEnabled, current.UIAxisEndOffset, previous.IsAutoAxisEndOffsetEnabled, previous.UIAxisEndOffset) Then fields = fields Or IFCMemberOffsetInputFields.AxisEnd
            Return fields
        End Function

    End Class

    ''' <summary>
    ''' Only the key, the topology snapshot and the prior member list are fixed at construction; the
    ''' other prior-state properties stay settable and start as Nothing until assigned.
    ''' </summary>
    Private NotInheritable Class LiveReplayState
        Friend Property LiveInputSnapshots As Dictionary(Of String, MemberDesignSettings)

        Friend Property PriorCanonicalMembers As IReadOnlyList(Of AlreTor.Pat_IFC_Member)

        Friend ReadOnly Property PriorMembers As IReadOnlyList(Of AlreTor.Pat_IFC_Member)

        Friend Property PriorReplayContext As ParticipantStore

        Friend Property PriorPendingChangedNodeIDs As IReadOnlyList(Of String)

        Friend Property PriorReplayMembersByNodeID As Dictionary(Of String, AlreTor.Pat_IFC_Member)

        Friend Property ReplacedProjection As Boolean

        Friend ReadOnly Property TopologySnapshot As ImportBatch

        Friend ReadOnly Property VariantKey As String

        Friend Sub New(ByVal keyText As String, ByVal snapshot As ImportBatch, ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member))
            ' A Nothing key falls back to a resource string, so VariantKey is never Nothing.
            VariantKey = If(keyText, Resources2.ResourceStrings.c())
            TopologySnapshot = If(snapshot, New ImportBatch())
            ' Nothing becomes an empty sequence and null members are dropped. ToList builds a new
            ' list, so later changes to the source sequence do not reach PriorMembers.
            PriorMembers = If(members, Enumerable.Empty(Of AlreTor.Pat_IFC_Member)()) _
                .Where(Function(member) member IsNot Nothing) _
                .ToList() _
                .AsReadOnly()
            ' Keys compare ordinally and ignore case, so two keys that differ only in case share
            ' one entry.
            LiveInputSnapshots = New Dictionary(Of String, MemberDesignSettings)(StringComparer.OrdinalIgnoreCase)
            ' Starts as an empty read-only list rather than Nothing.
            PriorPendingChangedNodeIDs = New List(Of String)().AsReadOnly()
        End Sub
    End Class

    ''' <summary>
    ''' Every property is read-only and assigned once in the constructor. Unlike LiveReplayState, a
    ''' Nothing context, dictionary or member list stays Nothing here instead of being replaced with
    ''' an empty value.
    ''' </summary>
    Private NotInheritable Class RollbackState
        Friend ReadOnly Property CanonicalMembers As IReadOnlyList(Of AlreTor.Pat_IFC_Member)

        Friend ReadOnly Property ReplayContext As ParticipantStore

        Friend ReadOnly Property ReplayMembersByNodeID As Dictionary(Of String, AlreTor.Pat_IFC_Member)

        Friend ReadOnly Property TopologySnapshot As ImportBatch

        Friend ReadOnly Property VariantKey As String

        Friend Sub New(ByVal keyText As String,
                       ByVal snapshot As ImportBatch,
                       ByVal membersByNodeId As Dictionary(Of String, AlreTor.Pat_IFC_Member),
                       ByVal context As ParticipantStore,
                       ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member))
            VariantKey = If(keyText, Resources2.ResourceStrings.c())
            TopologySnapshot = MirilioModelInputStorage.CloneTopologyModel(If(snapshot, New ImportBatch()))
            ' The copy uses OrdinalIgnoreCase. If the source holds two keys that differ only in
            ' case, the Dictionary constructor throws ArgumentException.
            ReplayMembersByNodeID = If(membersByNodeId Is Nothing, Nothing,
                New Dictionary(Of String, AlreTor.Pat_IFC_Member)(membersByNodeId, StringComparer.OrdinalIgnoreCase))
            ReplayContext = context?.Clone()
            ' When a member list is given, null entries are removed and the rest go into a new
            ' read-only list.
            CanonicalMembers = If(members Is Nothing,
                Nothing,
                members.Where(Function(member) member IsNot Nothing).ToList().AsReadOnly())
        End Sub
    End Class

    ''' <summary>
    ''' Per-pick state for choosing two nodes, with labels, messages and notification windows.
    ''' HoldDelayMilliseconds defaults to 1500 unless a caller overrides it.
    ''' </summary>
    Private Class BodyNodePickSession
        Public Sub New()
            HoldDelayMilliseconds = 1500
        End Sub

        Public Property CandidateNodes As Dictionary(Of String, AlreTor.Pat_Node)
        Public Property Combo1 As ComboBox
        Public Property Combo2 As ComboBox
        Public Property Direction As AlreTor.Pat_Enums.PanelPositionEnum
        Public Property DirectionText As String
        Public Property DuplicateSelectionMessage As String
        Public Property FirstSelectionLabel As String
        Public Property HoldDelayMilliseconds As Integer
        Public Property IsCompleting As Boolean
        Public Property PromptWindow As CommonUI.Notifications.ViewerNotificationWindow
        Public Property SecondSelectionLabel As String
        Public Property SelectedNode1 As String
        Public Property SelectedNode2 As String
        Public Property SuccessMessage As String
        Public Property TimeoutWindow As CommonUI.Notifications.ViewerNotificationWindow
    End Class

    Private Class BraceSide
        Public Property Member As AlreTor.Pat_IFC_Member
        Public Property IsStartSide As Boolean
        Public Property PrimaryMember As AlreTor.Pat_IFC_Member
    End Class

    ''' <summary>
    ''' Sides is created empty in the constructor, so callers can add BraceSide entries without a
    ''' null check.
    ''' </summary>
    Private Class BraceConnection
        Public Sub New()
            Me.Sides = New List(Of BraceSide)()
        End Sub
        Public Property PointId As Integer
        Public Property PointKey As String
        Public Property CommonPoint As AlreTor.Point3
        Public Property Sides As List(Of BraceSide)
    End Class

End Class
End Namespace
