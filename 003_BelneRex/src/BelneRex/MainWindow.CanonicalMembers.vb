' Snapshots a set of tower members so their state can be restored and diffed, plus two small
' window helpers for redrawing the view and forwarding progress. The constructor captures
' everything up front: the design settings, design group and offsets of each member, a map from
' each topology result node to its source nodes, display names of projected members for each
' canonical node, and changes recorded against canonical members. It also writes a
' working-document variant. RestoreMemberStates puts the captured state back onto the member
' objects. BuildVariantInputs calls it first, stores inputs through the working document, then
' reports which fields of each canonical member changed.
Option Strict On
Option Explicit On
Imports System.Collections.ObjectModel
Imports System.Text.Json
Imports BoltExport
Imports MemberTopology
Imports Ookii.Dialogs.Wpf
Imports AlreTor
Imports RuleCatalog
Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "MenuBar"
#Region "MenuBar - File"

#End Region

#End Region

    ''' <summary>
    ''' Rebuilds the tower geometry before running the zoom-extents ribbon command, with this window
    ''' as the command target, so the zoom acts on the rebuilt geometry.
    ''' </summary>
    Private Sub ResetViewToExtents()
        RebuildTowerGeometry()
        RibbonCommands.ZoomExtents.Execute(Nothing, Me)
    End Sub

    ''' <summary>
    ''' Forwards all three values unchanged to ReadOutputProgress.ReportProgress.
    ''' </summary>
    Private Sub ReportOutputProgress(percent As Integer, text As String, description As String)
        ReadOutputProgress.ReportProgress(percent, text, description)
    End Sub

    Friend NotInheritable Partial Class CanonicalMemberSet
        ''' <summary>
        ''' Filled in the constructor and never reassigned; outside code reads it only through
        ''' TopologySnapshot, which passes it through CloneTopologyModel on every read.
        ''' </summary>
        Private ReadOnly _topologyModel As ImportBatch
        ''' <summary>
        ''' Settings keyed by topology node ID, produced by PropagateReplayedSettings in the
        ''' constructor; LiveInputSnapshots hands out a new case-insensitive dictionary that holds
        ''' the same value objects.
        ''' </summary>
        Private ReadOnly _liveInputs As Dictionary(Of String, MemberDesignSettings)
        ''' <summary>
        ''' This dictionary and the next two are filled together for each distinct member in the
        ''' constructor, all through IdentityComparer; RestoreMemberStates looks up the other two
        ''' with this one's keys, so all three must keep the same key set.
        ''' </summary>
        Private ReadOnly _memberInputs As New Dictionary(Of Pat_IFC_Member, MemberDesignSettings)(IdentityComparer(Of Pat_IFC_Member).Instance)
        Private ReadOnly _memberDesignGroups As New Dictionary(Of Pat_IFC_Member, DesignGroup)(IdentityComparer(Of Pat_IFC_Member).Instance)
        Private ReadOnly _memberOffsets As New Dictionary(Of Pat_IFC_Member, Tuple(Of Decimal?, Decimal?))(IdentityComparer(Of Pat_IFC_Member).Instance)
        ''' <summary>
        ''' Collects constructor-time changes against canonical members; BuildVariantInputs clones
        ''' it, so repeated calls each start from the same recorded changes.
        ''' </summary>
        Private ReadOnly _variantInputBuilder As New RuleCatalog.MemberChangeSet()
        ''' <summary>
        ''' Maps a transform result node ID to the IDs of that transform's sources, ignoring case; a
        ''' later transform with the same result ID overwrites the earlier entry.
        ''' </summary>
        Private ReadOnly _topologyLinks As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Its working document gets a variant under VariantKey in the constructor, and
        ''' StoreVariantInputs updates members under that same key.
        ''' </summary>
        Private ReadOnly _workingDocumentHolder As New ModelInputSession()
        Private _variantKey As String
        Private _topologySignature As String
        Private _canonicalMembers As IReadOnlyList(Of Pat_IFC_Member)
        Private _projectedMembers As IReadOnlyList(Of Pat_IFC_Member)
        ''' <summary>
        ''' Either the projected list itself or a separate materialized copy, chosen at the end of
        ''' the constructor.
        ''' </summary>
        Private _rollbackProjectedMembers As IReadOnlyList(Of Pat_IFC_Member)
        Private _hasTopology As Boolean
        ''' <summary>
        ''' Canonical node ID mapped to a comma-separated list of projected member names, for
        ''' example "Leg A, Leg B".
        ''' </summary>
        Private _projectedNamesByCanonicalNodeId As IReadOnlyDictionary(Of String, String)
        ''' <summary>
        ''' The four prior-state fields are set only from outside through their properties; the
        ''' constructor initializes only the pending-changed list, to an empty read-only list.
        ''' </summary>
        Private _priorCanonicalMembers As IReadOnlyList(Of Pat_IFC_Member)
        Private _priorReplayContext As ParticipantStore
        Private _priorReplayMembersByNodeId As Dictionary(Of String, Pat_IFC_Member)
        Private _priorPendingChangedNodeIds As IReadOnlyList(Of String)

        Friend ReadOnly Property VariantKey As String
            Get
                Return _variantKey
            End Get
        End Property

        Friend ReadOnly Property TopologySignature As String
            Get
                Return _topologySignature
            End Get
        End Property

        Friend ReadOnly Property CanonicalMembers As IReadOnlyList(Of Pat_IFC_Member)
            Get
                Return _canonicalMembers
            End Get
        End Property

        Friend ReadOnly Property ProjectedMembers As IReadOnlyList(Of Pat_IFC_Member)
            Get
                Return _projectedMembers
            End Get
        End Property

        Friend ReadOnly Property RollbackProjectedMembers As IReadOnlyList(Of Pat_IFC_Member)
            Get
                Return _rollbackProjectedMembers
            End Get
        End Property

        Friend ReadOnly Property HasTopology As Boolean
            Get
                Return _hasTopology
            End Get
        End Property

        Friend ReadOnly Property ProjectedMemberNamesByCanonicalNodeID As IReadOnlyDictionary(Of String, String)
            Get
                Return _projectedNamesByCanonicalNodeId
            End Get
        End Property

        Friend Property PriorCanonicalMembers As IReadOnlyList(Of Pat_IFC_Member)
            Get
                Return _priorCanonicalMembers
            End Get
            Set(value As IReadOnlyList(Of Pat_IFC_Member))
                _priorCanonicalMembers = value
            End Set
        End Property

        Friend Property PriorReplayContext As ParticipantStore
            Get
                Return _priorReplayContext
            End Get
            Set(value As ParticipantStore)
                _priorReplayContext = value
            End Set
        End Property

        Friend Property PriorReplayMembersByNodeID As Dictionary(Of String, Pat_IFC_Member)
            Get
                Return _priorReplayMembersByNodeId
            End Get
            Set(value As Dictionary(Of String, Pat_IFC_Member))
                _priorReplayMembersByNodeId = value
            End Set
        End Property

        Friend Property PriorPendingChangedNodeIDs As IReadOnlyList(Of String)
            Get
                Return _priorPendingChangedNodeIds
            End Get
            Set(value As IReadOnlyList(Of String))
                _priorPendingChangedNodeIds = value
            End Set
        End Property

        ''' <summary>
        ''' A new result from CloneTopologyModel is returned on each read.
        ''' </summary>
        Friend ReadOnly Property TopologySnapshot As ImportBatch
            Get
                Return MirilioModelInputStorage.CloneTopologyModel(_topologyModel)
            End Get
        End Property

        ''' <summary>
        ''' Builds a new dictionary on each read, so adding or removing keys in it leaves
        ''' _liveInputs unchanged.
        ''' </summary>
        Friend ReadOnly Property LiveInputSnapshots As Dictionary(Of String, MemberDesignSettings)
            Get
                Return _liveInputs.ToDictionary(Function(p) p.Key, Function(p) p.Value, StringComparer.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' Only changes is required; a null name falls back to the default variant key, a null
        ''' topology to an empty ImportBatch, and null member sequences to empty lists.
        ''' </summary>
        Friend Sub New(variantName As String, topology As ImportBatch, canonical As IEnumerable(Of Pat_IFC_Member), projected As IEnumerable(Of Pat_IFC_Member), changes As RuleCatalog.MemberChangeSet)
            PriorPendingChangedNodeIDs = New List(Of String)().AsReadOnly()
            If changes Is Nothing Then
                Throw New ArgumentNullException(Resources2.ResourceStrings.ChangesParameterName())
            End If
            _variantKey = If(variantName, Resources2.ResourceStrings.DefaultVariantKey())
            _topologyModel = MirilioModelInputStorage.CloneTopologyModel(If(topology, New ImportBatch()))
            ' The signature covers only the variant key and the topology operations; node inputs
            ' are not part of it.
            _topologySignature = SerializeTopology(VariantKey, _topologyModel)
            ' Null entries are dropped from both member lists.
            _canonicalMembers = If(canonical, Enumerable.Empty(Of Pat_IFC_Member)()).Where(Function(m) m IsNot Nothing).ToList().AsReadOnly()
            _projectedMembers = If(projected, Enumerable.Empty(Of Pat_IFC_Member)()).Where(Function(m) m IsNot Nothing).ToList().AsReadOnly()
            ' Topology counts as present when there is any operation, or when any projected member
            ' has a user topology path.
            _hasTopology = _topologyModel.Operations.Any() OrElse ConnectionBuilder.AnyHasUserTopologyPath(ProjectedMembers)
            ' Topology IDs are ensured here because every lookup and link resolution below is
            ' keyed by TopologyNodeID.
            ConnectionBuilder.EnsureTopologyIds(CanonicalMembers)
            ConnectionBuilder.EnsureTopologyIds(ProjectedMembers)
            ' Distinct stops a member that appears in both lists from being added twice, which
            ' Dictionary.Add would reject with an exception.
            For Each member As Pat_IFC_Member In CanonicalMembers.Concat(ProjectedMembers).Distinct(IdentityComparer(Of Pat_IFC_Member).Instance)
                _memberInputs.Add(member, ConnectionBuilder.CreateMemberData(member))
                _memberDesignGroups.Add(member, member.DesignGroupData)
                _memberOffsets.Add(member, member.CaptureSnapshot())
            Next
            Dim geometryChangedIds As List(Of String) = changes.GeometryChangedMembers.Select(Function(m) m.TopologyNodeID).ToList()
            _liveInputs = MainWindow.PropagateReplayedSettings(MainWindow.BuildNodeSettingsByID(ProjectedMembers), _topologyModel, geometryChangedIds)
            ' Sources and results with blank node IDs are skipped; every result of one transform
            ' shares the same source-ID list instance.
            For Each operation As TopologyOperation In _topologyModel.Operations
                For Each transform As SymmetryTransform In operation.Transforms
                    Dim sourceIds As List(Of String) = transform.Sources.Where(Function(n) n IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(n.NodeID)).Select(Function(n) n.NodeID).ToList()
                    For Each result As MemberNode In transform.Results
                        If result IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(result.NodeID) Then
                            _topologyLinks(result.NodeID) = sourceIds
                        End If
                    Next
                Next
            Next
            Dim canonicalByNodeId As IDictionary(Of String, Pat_IFC_Member) = MainWindow.BuildMemberLookupByNodeID(CanonicalMembers)
            Dim namesByNodeId As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
            For Each projectedMember As Pat_IFC_Member In ProjectedMembers
                ' Each projected member gets a fresh case-insensitive set for the resolution; a
                ' canonical node is named only when it differs from the projected member's own
                ' node.
                For Each nodeId As String In MainWindow.ResolveDependentNodeIDs(projectedMember.TopologyNodeID, _topologyLinks, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
                    If canonicalByNodeId.ContainsKey(nodeId) AndAlso Not String.Equals(nodeId, projectedMember.TopologyNodeID, StringComparison.OrdinalIgnoreCase) Then
                        Dim names As List(Of String) = Nothing
                        If Not namesByNodeId.TryGetValue(nodeId, names) Then
                            names = New List(Of String)()
                            namesByNodeId.Add(nodeId, names)
                        End If
                        ' A blank name falls back to the node ID, and repeats are dropped ignoring
                        ' case, so two projected members both named "Leg A" appear once.
                        Dim displayName As String = If(String.IsNullOrWhiteSpace(projectedMember.Name), projectedMember.TopologyNodeID, projectedMember.Name)
                        If Not names.Contains(displayName, StringComparer.OrdinalIgnoreCase) Then
                            names.Add(displayName)
                        End If
                    End If
                Next
            Next
            _projectedNamesByCanonicalNodeId = New ReadOnlyDictionary(Of String, String)(namesByNodeId.ToDictionary(Function(p) p.Key, Function(p) String.Join(", ", p.Value), StringComparer.OrdinalIgnoreCase))
            ' Each changed member's fields and offset fields are recorded against every canonical
            ' member its node resolves to; resolved IDs with no canonical member are ignored.
            For Each changedMember As Pat_IFC_Member In changes.ChangedMembers
                For Each nodeId As String In MainWindow.ResolveDependentNodeIDs(changedMember.TopologyNodeID, _topologyLinks, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
                    Dim canonicalMember As Pat_IFC_Member = Nothing
                    If canonicalByNodeId.TryGetValue(nodeId, canonicalMember) Then
                        _variantInputBuilder.RecordChange(canonicalMember, changes.GetFields(changedMember), New Nullable(Of IFCMemberOffsetInputFields)(changes.GetOffsetFields(changedMember)))
                    End If
                Next
            Next
            ' Replaces any existing variant under VariantKey. Operations and node inputs come from
            ' two separate CloneTopologyModel calls.
            _workingDocumentHolder.WorkingDocument.Variants(VariantKey) = New MirilioModelInputVariant() With {
                .TopologyOperations = MirilioModelInputStorage.CloneTopologyModel(_topologyModel).Operations,
                .TopologyNodeInputs = MirilioModelInputStorage.CloneTopologyModel(_topologyModel).NodeInputs
            }
            ' The rollback list is materialized only when a projected member is also a canonical
            ' member. The check is by object identity.
            Dim canonicalSet As New HashSet(Of Pat_IFC_Member)(CanonicalMembers, IdentityComparer(Of Pat_IFC_Member).Instance)
            If ProjectedMembers.Any(Function(m) canonicalSet.Contains(m)) Then
                Dim rollbackMembers As List(Of Pat_IFC_Member) = ConnectionBuilder.MaterializeMembers(ProjectedMembers)
                ' The copies are paired with the originals by index, then the Tekla beam, offset
                ' member and common bottom-arm references are carried across.
                For i As Integer = 0 To rollbackMembers.Count - 1
                    rollbackMembers(i).TeklaBeamObj = ProjectedMembers(i).TeklaBeamObj
                    rollbackMembers(i).OffsetMem = ProjectedMembers(i).OffsetMem
                    rollbackMembers(i).CommonArmBotMem = ProjectedMembers(i).CommonArmBotMem
                Next
                _rollbackProjectedMembers = rollbackMembers.AsReadOnly()
                Return
            End If
            _rollbackProjectedMembers = ProjectedMembers
        End Sub

        ''' <summary>
        ''' For each captured member, restores the design group, then reapplies the captured
        ''' settings with False, and applies the offset snapshot last.
        ''' </summary>
        Friend Sub RestoreMemberStates()
            For Each entry As KeyValuePair(Of Pat_IFC_Member, MemberDesignSettings) In _memberInputs
                entry.Key.DesignGroupData = _memberDesignGroups(entry.Key)
                ConnectionBuilder.ApplyMemberData(entry.Value, entry.Key, False)
                entry.Key.ApplySnapshot(_memberOffsets(entry.Key))
            Next
        End Sub

        ''' <summary>
        ''' Members are restored first so the comparison starts from the constructor-time state.
        ''' Then previous inputs are captured, the inputs are stored under offset restore, and each
        ''' canonical member's changed fields and offset fields are added to a clone of the
        ''' constructor's change set.
        ''' </summary>
        Friend Function BuildVariantInputs(anglesSource As IEnumerable(Of AnglesDB)) As RuleCatalog.MemberChangeSet
            RestoreMemberStates()
            Dim previousInputs As Dictionary(Of Pat_IFC_Member, MemberDesignSettings) = CanonicalMembers.ToDictionary(Function(m) m, Function(m) ConnectionBuilder.CreateMemberData(m), IdentityComparer(Of Pat_IFC_Member).Instance)
            ConnectionBuilder.RunWithOffsetRestore(CanonicalMembers, Sub() StoreVariantInputs(CanonicalMembers, anglesSource), True)
            Dim result As RuleCatalog.MemberChangeSet = _variantInputBuilder.Clone()
            For Each member As Pat_IFC_Member In CanonicalMembers
                Dim currentInput As MemberDesignSettings = ConnectionBuilder.CreateMemberData(member)
                result.RecordChange(member, CompareMemberInputs(previousInputs(member), currentInput), New Nullable(Of IFCMemberOffsetInputFields)(ResolveOffsetFields(previousInputs(member), currentInput)))
            Next
            Return result
        End Function

        ''' <summary>
        ''' Node-ID lookup built from the given members; True and forceUpdate are passed through to
        ''' ApplyMemberUpdates unchanged.
        ''' </summary>
        Friend Sub StoreVariantInputs(members As IEnumerable(Of Pat_IFC_Member), anglesSource As IEnumerable(Of AnglesDB), Optional forceUpdate As Boolean = False)
            _workingDocumentHolder.ApplyMemberUpdates(VariantKey, MainWindow.BuildMemberLookupByNodeID(members), anglesSource, True, forceUpdate)
        End Sub

        ''' <summary>
        ''' Serializes the variant name paired with the topology operations as JSON; a null name
        ''' uses the default variant key and a null topology an empty ImportBatch. Topologies that
        ''' differ only in node inputs therefore produce equal strings.
        ''' </summary>
        Friend Shared Function SerializeTopology(variantName As String, topology As ImportBatch) As String
            Return JsonSerializer.Serialize(Of VariantEntry(Of String, List(Of TopologyOperation)))(New VariantEntry(Of String, List(Of TopologyOperation))(If(variantName, Resources2.ResourceStrings.DefaultVariantKey()), If(topology, New ImportBatch()).Operations))
        End Function

        ''' <summary>
        ''' Returns a flag set of the input groups that differ, or All when either side is null. For
        ''' example, when only IsBackmarkEnabled changes, the result is just BackmarkEnabled.
        ''' </summary>
        Friend Shared Function CompareMemberInputs(previous As MemberDesignSettings, current As MemberDesignSettings) As MirilioMemberInputFields
            Dim result As MirilioMemberInputFields
            If previous Is Nothing OrElse current Is Nothing Then
                result = MirilioMemberInputFields.All
            Else
                Dim fields As MirilioMemberInputFields = MirilioMemberInputFields.None
                ' Flange direction counts as changed when either the enum value or the UI text
                ' differs; the text is compared ordinally, so case matters.
                If previous.FlangeDirection <> current.FlangeDirection OrElse Not String.Equals(previous.UIFlangeDirection, current.UIFlangeDirection, StringComparison.Ordinal) Then
                    fields = fields Or MirilioMemberInputFields.FlangeDirection
                End If
                ' Angle section, size and type go through ValueComparer.IsTextDifferent; thickness
                ' uses Object.Equals, so two missing thicknesses count as equal; material is
                ' compared ordinally. Missing design group or profile data on both sides yields
                ' Nothing on both sides.
                If ValueComparer.IsTextDifferent(previous.UIAngleSection, current.UIAngleSection) OrElse (ValueComparer.IsTextDifferent(previous.DesignGroupData?.TGProfile?.AngleSize, current.DesignGroupData?.TGProfile?.AngleSize) OrElse (ValueComparer.IsTextDifferent(previous.DesignGroupData?.TGProfile?.AngleType, current.DesignGroupData?.TGProfile?.AngleType) OrElse (Not Object.Equals(previous.DesignGroupData?.TGProfile?.Thickness, current.DesignGroupData?.TGProfile?.Thickness) OrElse Not String.Equals(previous.Material, current.Material, StringComparison.Ordinal)))) Then
                    fields = fields Or MirilioMemberInputFields.SectionProfile
                End If
                ' Start or end thickness changes raise ThicknessOffsets, and start or end axis
                ' changes raise AxisOffsets.
                Dim offsetFields As IFCMemberOffsetInputFields = ResolveOffsetFields(previous, current)
                If (offsetFields And (IFCMemberOffsetInputFields.ThicknessStart Or IFCMemberOffsetInputFields.ThicknessEnd)) <> 0 Then
                    fields = fields Or MirilioMemberInputFields.ThicknessOffsets
                End If
                If (offsetFields And (IFCMemberOffsetInputFields.AxisStart Or IFCMemberOffsetInputFields.AxisEnd)) <> 0 Then
                    fields = fields Or MirilioMemberInputFields.AxisOffsets
                End If
                If previous.IsBackmarkEnabled <> current.IsBackmarkEnabled Then
                    fields = fields Or MirilioMemberInputFields.BackmarkEnabled
                End If
                If previous.IsFlangeABSwapped <> current.IsFlangeABSwapped Then
                    fields = fields Or MirilioMemberInputFields.FlangeABSwapped
                End If
                ' A change to only the user-defined marker still raises HorizontalFlangeDown.
                If previous.IsHorizontalFlangeDown <> current.IsHorizontalFlangeDown OrElse previous.IsHorizontalFlangeDownUserDefined <> current.IsHorizontalFlangeDownUserDefined Then
                    fields = fields Or MirilioMemberInputFields.HorizontalFlangeDown
                End If
                If previous.IsHiddenInViewer <> current.IsHiddenInViewer Then
                    fields = fields Or MirilioMemberInputFields.HiddenInViewer
                End If
                result = fields
            End If
            Return result
        End Function
    End Class

    End Class

End Namespace
