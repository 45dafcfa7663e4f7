' Captures a member's geometry, connections and segment topology so they can be put back later and
' checked against the live member. Create builds the snapshot. The constructor copies scalar and
' vector state and clones nodes and connection lists, and CaptureTopology records the segments,
' the ordered path as index and reversal pairs, and each connection anchor as a traversal index
' plus a fraction. Restore writes fresh clones of all of this back and reinstalls the topology
' through RestoreCanonicalTopology. TryValidate checks that a member is the same object with an
' unchanged fingerprint, while Validate throws when segments, path or anchors no longer match and
' rewrites anchor stations and points as it goes.
Imports AlreTor

Namespace RuleCatalog
''' <summary>
''' Holds a reference to the live member plus its own copies of that member's state; after
''' construction only RestoreCanonicalTopology changes the captured data, replacing
''' m_CapturedOriginalSegmentsList.
''' </summary>
Friend NotInheritable Class TopologySnapshot
    ''' <summary>
    ''' Returns the very instance passed to Create, not a copy; TryValidate compares against it by
    ''' reference.
    ''' </summary>
    Friend ReadOnly Property Member As Pat_IFC_Member
        Get
            Return m_TargetMember
        End Get
    End Property
    ''' <summary>
    ''' Chooses which rule ValidateAutoRoutedP3Preservation applies to anchors: recompute the
    ''' station from the stored point when True, or rebuild the station from the captured traversal
    ''' index and fraction when False.
    ''' </summary>
    Friend ReadOnly Property FreezesAnchorPoints As Boolean
        Get
            Return m_FreezesAnchorPoints
        End Get
    End Property

    ''' <summary>
    ''' For a Nothing member only the fingerprint is set and every other field keeps its default,
    ''' which is why Restore and Validate return early in that case.
    ''' </summary>
    Private Sub New(ByVal x As Pat_IFC_Member, ByVal freezeAnchorPoints As Boolean)
        ' Must be assigned before CaptureTopology runs, because the segment clones made there are
        ' parented to m_TargetMember.
        m_TargetMember = x
        m_FreezesAnchorPoints = freezeAnchorPoints
        If x Is Nothing Then
            m_MemberFingerprint = Resources2.ResourceStrings.ts()
            Return
        End If
        m_MemberFingerprint = CreateMemberFingerprint(x)
        ' The member must also be a Pat_Member, or DirectCast throws InvalidCastException;
        ' connection lists pass through CopyConnections, so Nothing entries are dropped.
        m_StartConnections = CopyConnections(DirectCast(x, Pat_Member).StartIFCMemConnect)
        m_EndConnections = CopyConnections(DirectCast(x, Pat_Member).EndIFCMemConnect)
        CaptureTopology(x)
        m_StartX = x.StartX
        m_StartY = x.StartY
        m_StartZ = x.StartZ
        m_EndX = x.EndX
        m_EndY = x.EndY
        m_EndZ = x.EndZ
        m_StartNode = CloneNode(x.PG_StartNode)
        m_EndNode = CloneNode(x.PG_EndNode)
        Dim primary = x.GetResolvedLogicalGeometryOwner()
        ' Stored as Nothing when the resolved owner is the member itself, so Restore passes
        ' Nothing to SetLogicalGeometryOwner in that case.
        m_OwnerRefPrimMem = If(ReferenceEquals(primary, x), Nothing, primary)
        m_CommonArmBotMem = x.CommonArmBotMem
        m_CanReAssignSlopeAngle = x.CanReAssignSlopeAngle
        m_IsHorizontalFlangeDown = x.IsHorizontalFlangeDown
        m_FlangeDirection = x.FlangeDirection
        m_DefaultFlangeDirection = x.DefaultFlangeDirection
        m_Member_DirVector = x.Member_DirVector
        ' A Nothing array stays Nothing rather than becoming empty, and each node goes through
        ' CloneNode, so Nothing elements stay Nothing.
        m_OrderNodesArray =
            If(DirectCast(x, Pat_Member).OrderNodesArray Is Nothing,
               Nothing,
               DirectCast(x, Pat_Member).OrderNodesArray.Select(Function(c) CloneNode(c)).ToArray())

        m_T_OrthoVector = x.T_OrthoVector
        m_T_PlaneVector = x.T_PlaneVector
        m_L_OrthoVector = x.L_OrthoVector
        m_L_PlaneVector = x.L_PlaneVector
        m_SlopeRefPoint = x.SlopeRefPoint
        m_SurfacePlaneNormal = x.SurfacePlaneNormal
        m_Slope_PlaneVector = x.Slope_PlaneVector
    End Sub
    ''' <summary>
    ''' Returns True only when member is the captured instance and its fingerprint is unchanged;
    ''' otherwise it returns False and puts a reason in validationMessage instead of throwing.
    ''' </summary>
    Friend Function TryValidate(
        ByVal member As Pat_IFC_Member,
        ByRef validationMessage As String
    ) As Boolean
        validationMessage = Resources2.ResourceStrings.c()

        ' Reference comparison: an equal-looking but different instance fails, while Nothing
        ' against a snapshot of Nothing passes.
        If Not ReferenceEquals(m_TargetMember, member) Then
            validationMessage = Resources2.ResourceStrings.tT()
            Return False
        End If

        If member Is Nothing Then
            Return True
        End If

        ' Compared ordinally, so any change in a fingerprinted name, flag, vector or node
        ' coordinate, however small, counts as a mismatch.
        Dim memberFingerprint = CreateMemberFingerprint(member)
        If Not String.Equals(m_MemberFingerprint, memberFingerprint, StringComparison.Ordinal) Then
            validationMessage =
                String.Format(
                    Resources2.ResourceStrings.tt(),
                    If(member.PanelID, Resources2.ResourceStrings.c()),
                    If(member.MemberNum, Resources2.ResourceStrings.c()))
            Return False
        End If

        Return True
    End Function
    Friend Shared Function Create(
        ByVal member As Pat_IFC_Member,
        Optional ByVal freezeAnchorPoints As Boolean = False
    ) As TopologySnapshot
        Return New TopologySnapshot(member, freezeAnchorPoints)
    End Function

    ''' <summary>
    ''' Hands out a fresh copy wrapped read-only, so callers cannot alter the snapshot's own lists;
    ''' Nothing entries are not returned.
    ''' </summary>
    Friend Function GetConnections(ByVal isStart As Boolean) As IReadOnlyList(Of IFCMemConnect)
        Dim list = If(isStart, m_StartConnections, m_EndConnections)
        Return CopyConnections(list).AsReadOnly()
    End Function
    ''' <summary>
    ''' Each call installs new clones and keeps the snapshot's copies to itself, so the same
    ''' snapshot can be restored more than once.
    ''' </summary>
    Friend Sub Restore()
        If m_TargetMember Is Nothing Then
            Return
        End If

        DirectCast(m_TargetMember, Pat_Member).StartIFCMemConnect = CopyConnections(m_StartConnections)
        DirectCast(m_TargetMember, Pat_Member).EndIFCMemConnect = CopyConnections(m_EndConnections)

        m_TargetMember.StartX = m_StartX
        m_TargetMember.StartY = m_StartY
        m_TargetMember.StartZ = m_StartZ
        m_TargetMember.EndX = m_EndX
        m_TargetMember.EndY = m_EndY
        m_TargetMember.EndZ = m_EndZ
        m_TargetMember.PG_StartNode = CloneNode(m_StartNode)
        m_TargetMember.PG_EndNode = CloneNode(m_EndNode)
        m_TargetMember.SetLogicalGeometryOwner(m_OwnerRefPrimMem)
        m_TargetMember.CommonArmBotMem = m_CommonArmBotMem
        m_TargetMember.CanReAssignSlopeAngle = m_CanReAssignSlopeAngle
        m_TargetMember.IsHorizontalFlangeDown = m_IsHorizontalFlangeDown
        m_TargetMember.FlangeDirection = m_FlangeDirection
        m_TargetMember.DefaultFlangeDirection = m_DefaultFlangeDirection
        m_TargetMember.Member_DirVector = m_Member_DirVector
        DirectCast(m_TargetMember, Pat_Member).OrderNodesArray =
            If(m_OrderNodesArray Is Nothing,
               Nothing,
               m_OrderNodesArray.Select(Function(c) CloneNode(c)).ToArray())

        m_TargetMember.T_OrthoVector = m_T_OrthoVector
        m_TargetMember.T_PlaneVector = m_T_PlaneVector
        m_TargetMember.L_OrthoVector = m_L_OrthoVector
        m_TargetMember.L_PlaneVector = m_L_PlaneVector
        m_TargetMember.SlopeRefPoint = m_SlopeRefPoint
        m_TargetMember.SurfacePlaneNormal = m_SurfacePlaneNormal
        m_TargetMember.Slope_PlaneVector = m_Slope_PlaneVector

        ' Reinstalls segments, ordered path and anchors, and points m_CapturedOriginalSegmentsList
        ' at the newly installed segments, so a later Validate checks identity against these
        ' objects.
        RestoreCanonicalTopology()
        ' Cleared rather than restored; the snapshot keeps no value for OrientationV.
        m_TargetMember.OrientationV = Nothing
    End Sub
    ''' <summary>
    ''' Encodes topology without keeping the member's own objects as the source of truth: segments
    ''' become parented clones, the path becomes indices into the segment list, and anchors become a
    ''' traversal index plus a fraction along that traversal.
    ''' </summary>
    Private Sub CaptureTopology(ByVal member As Pat_IFC_Member)
        m_CapturedSegmentsList = New List(Of IFCMemberSegment)()
        m_CapturedOriginalSegmentsList = New List(Of IFCMemberSegment)()

        ' A Nothing segment list counts as empty; Nothing segments are kept as Nothing in both
        ' lists so positions in the two lists stay aligned.
        Dim sourceSegments = If(member.IFCSegments, New List(Of IFCMemberSegment)())
        For Each segment In sourceSegments
            m_CapturedOriginalSegmentsList.Add(segment)
            m_CapturedSegmentsList.Add(If(segment Is Nothing,
                Nothing,
                segment.CloneForTopologyParent(m_TargetMember)))
        Next

        ' Parallel lists: entry i holds the segment index and reversal flag of path traversal i.
        m_OrderedPath_KeyGen = New List(Of Integer)()
        m_OrderedPath_IsReversed = New List(Of Boolean)()
        For Each traversal In If(member.IFCOrderedPath, New List(Of IFCMemberSegmentTraversal)())
            Dim currentTraversal = traversal
            If currentTraversal Is Nothing OrElse currentTraversal.Segment Is Nothing Then
                m_OrderedPath_KeyGen.Add(-1)
                m_OrderedPath_IsReversed.Add(False)
            Else
                ' Found by reference, so a traversal whose segment is not in IFCSegments also
                ' records -1.
                Dim segmentIndex = sourceSegments.FindIndex(Function(seg) ReferenceEquals(seg, currentTraversal.Segment))
                m_OrderedPath_KeyGen.Add(segmentIndex)
                m_OrderedPath_IsReversed.Add(currentTraversal.IsReversed)
            End If
        Next

        ' Nothing anchors are dropped, so anchor positions here count only the non-Nothing
        ' anchors.
        m_IFCConnectionAnchors =
            If(member.IFCConnectionAnchors, New List(Of IFCMemberConnectionAnchor)()) _
            .Where(Function(anchor) anchor IsNot Nothing) _
            .Select(Function(anchor) anchor.Clone()) _
            .ToList()

        m_OrderedConnectionAnchor_AnchorIndex = New List(Of Integer)()
        m_OrderedConnectionAnchor_AnchorFraction = New List(Of Decimal)()
        ' Total path length at capture time, computed from GetOrderedIFCPath rather than the
        ' stored IFCOrderedPath; traversals missing a start or end point add nothing.
        ' ValidateAutoRoutedP3Preservation uses it to spot end-side anchors.
        m_OrderedPath_RunningLength = 0D
        For Each traversal In member.GetOrderedIFCPath()
            Dim startPoint = traversal?.GetStartPoint()
            Dim endPoint = traversal?.GetEndPoint()
            If startPoint IsNot Nothing AndAlso endPoint IsNot Nothing Then
                m_OrderedPath_RunningLength += startPoint.Distance(endPoint.x, endPoint.y, endPoint.z)
            End If
        Next

        ' Walks the stored path to find the traversal holding each anchor's station. With
        ' traversal lengths 100 and 50 and a station of 120, the first check fails (120 > 100.02),
        ' traversedDistance becomes 100, and the last traversal is chosen with a fraction of (120
        ' - 100) / 50 = 0.4.
        For Each anchor In m_IFCConnectionAnchors
            ' Negative stations are clamped to 0, which places them at the start of the first
            ' usable traversal.
            Dim targetDistance = Math.Max(0D, anchor.StationMillimeters)
            Dim traversedDistance = 0D
            Dim selectedTraversalIndex = -1
            Dim selectedTraversalFraction = 0D

            For traversalIndex = 0 To m_OrderedPath_KeyGen.Count - 1
                Dim segmentIndex = m_OrderedPath_KeyGen(traversalIndex)
                ' Skipped traversals add nothing to traversedDistance, so later stations are
                ' measured over the usable traversals only.
                If segmentIndex < 0 OrElse segmentIndex >= m_CapturedSegmentsList.Count Then
                    Continue For
                End If

                Dim segment = m_CapturedSegmentsList(segmentIndex)
                If segment Is Nothing Then
                    Continue For
                End If

                Dim traversalStart = If(m_OrderedPath_IsReversed(traversalIndex), segment.EndP, segment.StartP)
                Dim traversalEnd = If(m_OrderedPath_IsReversed(traversalIndex), segment.StartP, segment.EndP)
                If traversalStart Is Nothing OrElse traversalEnd Is Nothing Then
                    Continue For
                End If

                Dim traversalLength = traversalStart.Distance(traversalEnd.x, traversalEnd.y, traversalEnd.z)
                ' The last traversal is always taken. The 0.02 tolerance keeps a station slightly
                ' past a traversal's end on that traversal, and the clamp below then gives a
                ' fraction of 1.
                If traversalIndex = m_OrderedPath_KeyGen.Count - 1 OrElse
                   targetDistance <= traversedDistance + traversalLength + 0.02D Then
                    selectedTraversalIndex = traversalIndex
                    ' Near-zero lengths keep the fraction at 0 and avoid dividing by zero.
                    If traversalLength > 0.000000000001D Then
                        selectedTraversalFraction =
                            Math.Max(0D, Math.Min(1D, (targetDistance - traversedDistance) / traversalLength))
                    End If
                    Exit For
                End If

                traversedDistance += traversalLength
            Next

            ' The index stays -1 when no usable traversal was reached, for example on an empty
            ' path; Validate later rejects it unless anchor points are frozen.
            m_OrderedConnectionAnchor_AnchorIndex.Add(selectedTraversalIndex)
            m_OrderedConnectionAnchor_AnchorFraction.Add(selectedTraversalFraction)
        Next

        m_PrimStartConnBeamID = member.PrimStartConnBeamID?.Clone()
        m_PrimEndConnBeamID = member.PrimEndConnBeamID?.Clone()
        m_SecStartConnBeamIDs = CopyConnections(member.SecStartConnBeamIDs)
        m_SecEndConnBeamIDs = CopyConnections(member.SecEndConnBeamIDs)

        m_HasUserTopologyPath = member.HasUserTopologyPath
        m_TopologyNodeID = member.TopologyNodeID
        m_TopologySymmetryGroupID = member.TopologySymmetryGroupID
        m_TopologySymmetryLane = member.TopologySymmetryLane
        ' Copied into a new list; Nothing becomes an empty list.
        m_TopologySourceMemberIDs = (If(member.TopologySourceMemberIDs, New List(Of String)())).ToList()
    End Sub
    ''' <summary>
    ''' Rebuilds the member's topology from the captured encoding, cloning segments again so
    ''' repeated restores never share segment objects with the snapshot or with each other.
    ''' </summary>
    Private Sub RestoreCanonicalTopology()
        Dim clonedSegments As New List(Of IFCMemberSegment)()
        For Each segment In If(m_CapturedSegmentsList, New List(Of IFCMemberSegment)())
            clonedSegments.Add(If(segment Is Nothing,
                Nothing,
                segment.CloneForTopologyParent(m_TargetMember)))
        Next

        m_TargetMember.IFCSegments = clonedSegments
        m_CapturedOriginalSegmentsList =
            New List(Of IFCMemberSegment)(clonedSegments)

        Dim orderedTraversals As New List(Of IFCMemberSegmentTraversal)()
        For idx = 0 To If(m_OrderedPath_KeyGen, New List(Of Integer)()).Count - 1
            Dim segmentIndex = m_OrderedPath_KeyGen(idx)
            ' Invalid or missing indices become Nothing traversals, so the path keeps its captured
            ' length and position.
            If segmentIndex < 0 OrElse segmentIndex >= clonedSegments.Count Then
                orderedTraversals.Add(Nothing)
                Continue For
            End If

            Dim targetSegment = clonedSegments(segmentIndex)
            If targetSegment Is Nothing Then
                orderedTraversals.Add(Nothing)
                Continue For
            End If

            orderedTraversals.Add(
                New IFCMemberSegmentTraversal(
                    targetSegment,
                    m_OrderedPath_IsReversed(idx)))
        Next
        m_TargetMember.IFCOrderedPath = orderedTraversals

        ' Anchors are cloned again for the same reason as segments; Nothing anchors were already
        ' dropped at capture.
        m_TargetMember.IFCConnectionAnchors =
            If(m_IFCConnectionAnchors, New List(Of IFCMemberConnectionAnchor)()) _
            .Where(Function(anchor) anchor IsNot Nothing) _
            .Select(Function(anchor) anchor.Clone()) _
            .ToList()

        m_TargetMember.PrimStartConnBeamID = m_PrimStartConnBeamID?.Clone()
        m_TargetMember.PrimEndConnBeamID = m_PrimEndConnBeamID?.Clone()
        m_TargetMember.SecStartConnBeamIDs = CopyConnections(m_SecStartConnBeamIDs)
        m_TargetMember.SecEndConnBeamIDs = CopyConnections(m_SecEndConnBeamIDs)
        m_TargetMember.HasUserTopologyPath = m_HasUserTopologyPath
        m_TargetMember.TopologyNodeID = m_TopologyNodeID
        m_TargetMember.TopologySymmetryGroupID = m_TopologySymmetryGroupID
        m_TargetMember.TopologySymmetryLane = m_TopologySymmetryLane
        m_TargetMember.TopologySourceMemberIDs =
            (If(m_TopologySourceMemberIDs, New List(Of String)())).ToList()
    End Sub

    ''' <summary>
    ''' Throws InvalidOperationException at the first mismatch. User-defined paths must keep the
    ''' exact segment objects, traversal order, reversal flags and point continuity; auto-routed
    ''' members only have their anchors checked.
    ''' </summary>
    Friend Sub Validate()
        If m_TargetMember Is Nothing Then
            Return
        End If

        If Not m_HasUserTopologyPath Then
            ValidateAutoRoutedP3Preservation()
            Return
        End If

        Dim memberLabel As String =
            String.Format(
                Resources2.ResourceStrings.tP(),
                If(m_TargetMember?.PanelID, Resources2.ResourceStrings.c()),
                If(m_TargetMember?.MemberNum, Resources2.ResourceStrings.c()))

        ' A member captured with a user path must still report one.
        If Not m_TargetMember.HasUserTopologyPath Then
            Throw New InvalidOperationException(
                String.Format(Resources2.ResourceStrings.tU(), memberLabel))
        End If

        Dim segments = m_TargetMember.IFCSegments
        If segments Is Nothing OrElse segments.Count <> If(m_CapturedSegmentsList, New List(Of IFCMemberSegment)()).Count Then
            Throw New InvalidOperationException(
                String.Format(Resources2.ResourceStrings.tu(), memberLabel))
        End If

        If m_CapturedOriginalSegmentsList Is Nothing OrElse
           m_CapturedOriginalSegmentsList.Count <> segments.Count Then
            Throw New InvalidOperationException(
                String.Format(Resources2.ResourceStrings.tV(), memberLabel))
        End If

        ' Identity check: each segment must be the same object that was captured or last installed
        ' by Restore, not merely an equal one.
        For segmentIndex = 0 To segments.Count - 1
            If Not ReferenceEquals(m_CapturedOriginalSegmentsList(segmentIndex), segments(segmentIndex)) Then
                Throw New InvalidOperationException(
                    String.Format(Resources2.ResourceStrings.tv(), memberLabel, segmentIndex))
            End If
        Next

        Dim orderedPath = m_TargetMember.IFCOrderedPath
        If orderedPath Is Nothing OrElse orderedPath.Count <> If(m_OrderedPath_KeyGen, New List(Of Integer)()).Count Then
            Throw New InvalidOperationException(
                String.Format(Resources2.ResourceStrings.tW(), memberLabel))
        End If

        For traversalIndex = 0 To orderedPath.Count - 1
            Dim segmentIndex = m_OrderedPath_KeyGen(traversalIndex)
            Dim traversal = orderedPath(traversalIndex)

            If segmentIndex < 0 OrElse segmentIndex >= segments.Count Then
                Throw New InvalidOperationException(
                    String.Format(Resources2.ResourceStrings.tw(), memberLabel, traversalIndex))
            End If

            If traversal Is Nothing OrElse traversal.Segment Is Nothing Then
                Throw New InvalidOperationException(
                    String.Format(Resources2.ResourceStrings.tX(), memberLabel, traversalIndex))
            End If

            If Not ReferenceEquals(traversal.Segment, segments(segmentIndex)) Then
                Throw New InvalidOperationException(
                    String.Format(Resources2.ResourceStrings.tx(), memberLabel, traversalIndex))
            End If

            If traversal.IsReversed <> m_OrderedPath_IsReversed(traversalIndex) Then
                Throw New InvalidOperationException(
                    String.Format(Resources2.ResourceStrings.tY(), memberLabel, traversalIndex))
            End If
        Next

        ' Consecutive traversals must meet: a squared distance of 0.0004 is a gap of 0.02, so a
        ' gap of 0.03 (0.0009 squared) throws.
        For traversalIndex = 1 To orderedPath.Count - 1
            Dim previousEnd = m_TargetMember.IFCOrderedPath(traversalIndex - 1).GetEndPoint()
            Dim currentStart = m_TargetMember.IFCOrderedPath(traversalIndex).GetStartPoint()
            If previousEnd Is Nothing OrElse currentStart Is Nothing OrElse
               previousEnd.DistanceSquared(currentStart) > 0.0004D Then
                Throw New InvalidOperationException(
                    String.Format(Resources2.ResourceStrings.ty(), memberLabel, traversalIndex - 1, traversalIndex))
            End If
        Next

        ' An empty path skips the endpoint check; otherwise the path must start and end within
        ' 0.02 of the member's start and end coordinates.
        If m_TargetMember.IFCOrderedPath.Any() Then
            Dim orderedStart = m_TargetMember.IFCOrderedPath.First().GetStartPoint()
            Dim orderedEnd = m_TargetMember.IFCOrderedPath.Last().GetEndPoint()
            Dim memberStart As New Point3(m_TargetMember.StartX, m_TargetMember.StartY, m_TargetMember.StartZ, Resources2.ResourceStrings.c())
            Dim memberEnd As New Point3(m_TargetMember.EndX, m_TargetMember.EndY, m_TargetMember.EndZ, Resources2.ResourceStrings.c())

            If orderedStart Is Nothing OrElse orderedStart.DistanceSquared(memberStart) > 0.0004D Then
                Throw New InvalidOperationException(
                    String.Format(Resources2.ResourceStrings.tZ(), memberLabel))
            End If
            If orderedEnd Is Nothing OrElse orderedEnd.DistanceSquared(memberEnd) > 0.0004D Then
                Throw New InvalidOperationException(
                    String.Format(Resources2.ResourceStrings.tz(), memberLabel))
            End If
        End If

        ValidateAutoRoutedP3Preservation()
    End Sub

    ''' <summary>
    ''' Checks that anchors still line up with the captured ones by position and ID, then writes
    ''' each anchor's StationMillimeters and Point, so this validation changes the member's anchors.
    ''' </summary>
    Private Sub ValidateAutoRoutedP3Preservation()
        Dim memberLabel As String =
            String.Format(
                Resources2.ResourceStrings.tP(),
                If(m_TargetMember?.PanelID, Resources2.ResourceStrings.c()),
                If(m_TargetMember?.MemberNum, Resources2.ResourceStrings.c()))

        ' Count compared with the captured non-Nothing anchors, so Nothing anchors on the member
        ' make the counts differ.
        If m_TargetMember.IFCConnectionAnchors Is Nothing OrElse
           m_TargetMember.IFCConnectionAnchors.Count <> If(m_IFCConnectionAnchors, New List(Of IFCMemberConnectionAnchor)()).Count Then
            Throw New InvalidOperationException(
                String.Format(Resources2.ResourceStrings.UA(), memberLabel))
        End If

        If m_OrderedConnectionAnchor_AnchorIndex Is Nothing OrElse
           m_OrderedConnectionAnchor_AnchorFraction Is Nothing OrElse
           m_OrderedConnectionAnchor_AnchorIndex.Count <> m_TargetMember.IFCConnectionAnchors.Count OrElse
           m_OrderedConnectionAnchor_AnchorFraction.Count <> m_TargetMember.IFCConnectionAnchors.Count Then
            Throw New InvalidOperationException(
                String.Format(Resources2.ResourceStrings.Ua(), memberLabel))
        End If

        ' User paths and unfrozen anchors use the stored order, which the captured anchor indices
        ' refer to. Frozen anchors on auto-routed members use the order GetOrderedIFCPath
        ' computes now.
        Dim orderedTraversals =
            If(m_HasUserTopologyPath OrElse Not FreezesAnchorPoints,
               m_TargetMember.IFCOrderedPath,
               m_TargetMember.GetOrderedIFCPath())
        ' A Nothing path is treated as empty, which makes every unfrozen anchor fail the index
        ' range check below.
        If orderedTraversals Is Nothing Then
            orderedTraversals = New List(Of IFCMemberSegmentTraversal)()
        End If

        ' Anchors are paired by position; Nothing IDs are replaced by the same resource value on
        ' both sides, so two Nothing IDs match.
        For anchorIndex = 0 To m_TargetMember.IFCConnectionAnchors.Count - 1
            Dim actualAnchor = m_TargetMember.IFCConnectionAnchors(anchorIndex)
            Dim expectedAnchor = m_IFCConnectionAnchors(anchorIndex)
            If actualAnchor Is Nothing OrElse
               expectedAnchor Is Nothing OrElse
               Not String.Equals(If(actualAnchor.AnchorID, Resources2.ResourceStrings.c()),
                                 If(expectedAnchor.AnchorID, Resources2.ResourceStrings.c()),
                                 StringComparison.Ordinal) Then
                Throw New InvalidOperationException(
                    String.Format(Resources2.ResourceStrings.UB(), memberLabel, anchorIndex))
            End If

            ' Frozen anchors keep their captured point, and their station is recomputed on the
            ' member's current geometry through TryGetStation.
            If FreezesAnchorPoints Then
                Dim expectedStationMillimeters As Decimal = 0D
                Dim expectedPoint As Point3 = Nothing
                If expectedAnchor.Point Is Nothing OrElse
                   Not MemberTopology.ConnectionBuilder.TryGetStation(m_TargetMember, expectedAnchor.Point, expectedStationMillimeters, expectedPoint) Then
                    Throw New InvalidOperationException(
                        String.Format(Resources2.ResourceStrings.Ub(), anchorIndex, memberLabel))
                End If

                actualAnchor.StationMillimeters = expectedStationMillimeters
                actualAnchor.Point = New Point3(expectedAnchor.Point)

                ' Each captured non-Nothing connection must match exactly one live connection
                ' (panel and member case-insensitive, target anchor ID ordinal), and the counts
                ' must be equal, so duplicates fail.
                Dim expectedIndexedConnections =
                    If(expectedAnchor.Connections, New List(Of IFCMemberConnectionReference)()) _
                    .Where(Function(c) c IsNot Nothing) _
                    .ToList()
                Dim expectedAnchoredConnections =
                    If(actualAnchor.Connections, New List(Of IFCMemberConnectionReference)()) _
                    .Where(Function(c) c IsNot Nothing) _
                    .ToList()
                If expectedAnchoredConnections.Count <> expectedIndexedConnections.Count Then
                    Throw New InvalidOperationException(
                        String.Format(Resources2.ResourceStrings.UC(), anchorIndex, memberLabel))
                End If
                For Each expectedConnection In expectedIndexedConnections
                    If expectedAnchoredConnections.Where(
                        Function(c)
                            Return String.Equals(If(c.PanelID, Resources2.ResourceStrings.c()), If(expectedConnection.PanelID, Resources2.ResourceStrings.c()), StringComparison.OrdinalIgnoreCase) AndAlso
                                   String.Equals(If(c.MemberNum, Resources2.ResourceStrings.c()), If(expectedConnection.MemberNum, Resources2.ResourceStrings.c()), StringComparison.OrdinalIgnoreCase) AndAlso
                                   String.Equals(If(c.TargetAnchorID, Resources2.ResourceStrings.c()), If(expectedConnection.TargetAnchorID, Resources2.ResourceStrings.c()), StringComparison.Ordinal)
                        End Function).Count <> 1 Then
                        Throw New InvalidOperationException(
                            String.Format(Resources2.ResourceStrings.UC(), anchorIndex, memberLabel))
                    End If
                Next

                ' Classifies the captured anchor as start side (0) or end side (1) by station:
                ' with a captured path length of 250, a station of 249.99 gives end side, and 0.01
                ' gives start side.
                Dim storedEndpointSide As Integer = -1
                If expectedAnchor.StationMillimeters <= 0.02D Then
                    storedEndpointSide = 0
                ElseIf Math.Abs(expectedAnchor.StationMillimeters - m_OrderedPath_RunningLength) <= 0.02D Then
                    storedEndpointSide = 1
                End If
                ' Stations away from both ends fall back to matching the anchor ID against fixed
                ' resource values, either whole or as a suffix.
                If storedEndpointSide < 0 Then
                    Dim storedAnchorID = If(expectedAnchor.AnchorID, Resources2.ResourceStrings.c()).Trim()
                    If String.Equals(storedAnchorID, Resources2.ResourceStrings.Uc(), StringComparison.OrdinalIgnoreCase) OrElse
                       storedAnchorID.EndsWith(Resources2.ResourceStrings.UD(), StringComparison.OrdinalIgnoreCase) Then
                        storedEndpointSide = 0
                    ElseIf String.Equals(storedAnchorID, Resources2.ResourceStrings.Ud(), StringComparison.OrdinalIgnoreCase) OrElse
                           storedAnchorID.EndsWith(Resources2.ResourceStrings.UE(), StringComparison.OrdinalIgnoreCase) Then
                        storedEndpointSide = 1
                    End If
                End If
                ' Sums the current path length; any traversal missing a point throws instead of
                ' being skipped.
                If storedEndpointSide >= 0 Then
                    Dim expectedEndpointStation As Decimal = 0D
                    For Each pathTraversal In orderedTraversals
                        Dim startPoint = pathTraversal?.GetStartPoint()
                        Dim endPoint = pathTraversal?.GetEndPoint()
                        If startPoint Is Nothing OrElse endPoint Is Nothing Then
                            Throw New InvalidOperationException(
                                String.Format(Resources2.ResourceStrings.Ue(), anchorIndex, memberLabel))
                        End If
                        expectedEndpointStation += startPoint.Distance(endPoint.x, endPoint.y, endPoint.z)
                    Next
                    ' A start-side anchor's recomputed station must still be within 0.02 of 0, and
                    ' an end-side anchor's must be within 0.02 of the current path length.
                    If (storedEndpointSide = 0 AndAlso expectedStationMillimeters > 0.02D) OrElse
                       (storedEndpointSide = 1 AndAlso Math.Abs(expectedStationMillimeters - expectedEndpointStation) > 0.02D) Then
                        Throw New InvalidOperationException(
                            String.Format(Resources2.ResourceStrings.UF(), anchorIndex, memberLabel))
                    End If
                End If
                ' Frozen anchors skip the index and fraction rebuild below.
                Continue For
            End If

            ' Index captured against the stored IFCOrderedPath, which is why the unfrozen case
            ' reads that path.
            Dim traversalIndex = m_OrderedConnectionAnchor_AnchorIndex(anchorIndex)
            If traversalIndex < 0 OrElse traversalIndex >= orderedTraversals.Count Then
                Throw New InvalidOperationException(
                    String.Format(Resources2.ResourceStrings.Uf(), memberLabel, anchorIndex))
            End If

            Dim anchorStation As Decimal = 0D
            ' Station of the traversal's start: the sum of all earlier traversal lengths; a
            ' missing point anywhere before it throws.
            For priorIndex = 0 To traversalIndex - 1
                Dim priorStart = orderedTraversals(priorIndex)?.GetStartPoint()
                Dim priorEnd = orderedTraversals(priorIndex)?.GetEndPoint()
                If priorStart Is Nothing OrElse priorEnd Is Nothing Then
                    Throw New InvalidOperationException(
                        String.Format(Resources2.ResourceStrings.UG(), memberLabel, anchorIndex))
                End If
                anchorStation += priorStart.Distance(priorEnd.x, priorEnd.y, priorEnd.z)
            Next

            Dim traversal = orderedTraversals(traversalIndex)
            Dim traversalStart = traversal.GetStartPoint()
            Dim traversalEnd = traversal.GetEndPoint()
            If traversalStart Is Nothing OrElse traversalEnd Is Nothing Then
                Throw New InvalidOperationException(
                    String.Format(Resources2.ResourceStrings.UG(), memberLabel, anchorIndex))
            End If

            Dim traversalLength = traversalStart.Distance(traversalEnd.x, traversalEnd.y, traversalEnd.z)
            Dim traversalFraction = m_OrderedConnectionAnchor_AnchorFraction(anchorIndex)

            ' With earlier lengths of 100, a current length of 50 and a fraction of 0.4, the
            ' station becomes 120 and the point lies 40% of the way from the traversal's start to
            ' its end.
            actualAnchor.StationMillimeters =
                anchorStation + (traversalLength * traversalFraction)
            actualAnchor.Point =
                New Point3(
                    traversalStart.x + ((traversalEnd.x - traversalStart.x) * traversalFraction),
                    traversalStart.y + ((traversalEnd.y - traversalStart.y) * traversalFraction),
                    traversalStart.z + ((traversalEnd.z - traversalStart.z) * traversalFraction),
                    Resources2.ResourceStrings.c())
        Next
    End Sub

    ''' <summary>
    ''' Builds an ordinal-comparable string from identity fields, flags, direction vectors and node
    ''' coordinates; TryValidate compares this string with the one captured at construction.
    ''' </summary>
    Private Shared Function CreateMemberFingerprint(ByVal member As Pat_IFC_Member) As String
        If member Is Nothing Then
            Return Resources2.ResourceStrings.ts()
        End If

        Dim b As New Text.StringBuilder()
        AppendFingerprintValue(b, member.Name)
        AppendFingerprintValue(b, member.PanelID)
        AppendFingerprintValue(b, member.MemberNum)
        AppendFingerprintValue(b, member.MClass)
        AppendFingerprintValue(b, DirectCast(member, Pat_Member).Surface)
        AppendFingerprintValue(b, DirectCast(member, Pat_Member).MemDirection)
        AppendFingerprintValue(b, member.MergeContinuos)
        AppendFingerprintValue(b, member.MergeContMemNum)
        AppendFingerprintValue(b, member.IsAuxilaryArm)
        AppendFingerprintValue(b, member.IsLegSlopeChange)
        AppendFingerprintValue(b, member.IsHorizontalFlangeDown)
        AppendFingerprintValue(b, member.IsHorizontalFlangeDownUserDefined)
        AppendFingerprintValue(b, member.FlangeDirection)
        AppendFingerprintValue(b, member.DefaultFlangeDirection)
        AppendFingerprintValue(b, member.CanReAssignSlopeAngle)
        AppendFingerprintValue(b, member.T_OrthoVector)
        AppendFingerprintValue(b, member.T_PlaneVector)
        AppendFingerprintValue(b, member.L_OrthoVector)
        AppendFingerprintValue(b, member.L_PlaneVector)
        AppendFingerprintValue(b, member.SlopeRefPoint)
        AppendFingerprintValue(b, DirectCast(member, Pat_Member).StartNode)
        AppendFingerprintValue(b, DirectCast(member, Pat_Member).EndNode)
        ' A Nothing array gets a marker, while an empty one gives its length "0", so the two
        ' fingerprint differently.
        If DirectCast(member, Pat_Member).OrderNodesArray Is Nothing Then
            AppendFingerprintValue(b, Resources2.ResourceStrings.Ug())
        Else
            AppendFingerprintValue(b, DirectCast(member, Pat_Member).OrderNodesArray.Length)
            For Each node In DirectCast(member, Pat_Member).OrderNodesArray
                AppendFingerprintValue(b, node)
            Next
        End If

        Return b.ToString()
    End Function

    ''' <summary>
    ''' Each value is written as "length:value|" in invariant culture, so "ab","c" gives "2:ab|1:c|"
    ''' and "a","bc" gives "1:a|2:bc|", and shifted boundaries cannot produce the same string.
    ''' </summary>
    Private Shared Sub AppendFingerprintValue(ByVal b As Text.StringBuilder, ByVal value As Object)
        Dim stringValue As String =
            If(value Is Nothing, Resources2.ResourceStrings.ts(), Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
        b.Append(stringValue.Length).Append(":"c).Append(stringValue).Append("|"c)
    End Sub

    ''' <summary>
    ''' Splits the vector into its X, Y and Z doubles, so each component goes through the
    ''' invariant-culture conversion.
    ''' </summary>
    Private Shared Sub AppendFingerprintValue(ByVal b As Text.StringBuilder, ByVal v As System.Windows.Media.Media3D.Vector3D)
        AppendFingerprintValue(b, v.X)
        AppendFingerprintValue(b, v.Y)
        AppendFingerprintValue(b, v.Z)
    End Sub

    ''' <summary>
    ''' A Nothing node writes a marker; otherwise only its x, y and z coordinates take part.
    ''' </summary>
    Private Shared Sub AppendFingerprintValue(ByVal b As Text.StringBuilder, ByVal node As Pat_Node)
        If node Is Nothing Then
            AppendFingerprintValue(b, Resources2.ResourceStrings.UH())
            Return
        End If

        AppendFingerprintValue(b, node.x)
        AppendFingerprintValue(b, node.y)
        AppendFingerprintValue(b, node.z)
    End Sub

    ''' <summary>
    ''' Shared helper also used by GetConnections and for the secondary beam ID lists; Nothing input
    ''' yields an empty list and Nothing entries are dropped, so [a, Nothing, b] gives two clones.
    ''' </summary>
    Friend Shared Function CopyConnections(ByVal list As IEnumerable(Of IFCMemConnect)) As List(Of IFCMemConnect)
        Return If(list, Enumerable.Empty(Of IFCMemConnect)()) _
            .Where(Function(c) c IsNot Nothing) _
            .Select(Function(c) c.Clone()) _
            .ToList()
    End Function

    Private Shared Function CloneNode(ByVal node As Pat_Node) As Pat_Node
        Return If(node Is Nothing, Nothing, node.Clone())
    End Function

    Private ReadOnly m_TargetMember As Pat_IFC_Member
    Private ReadOnly m_FreezesAnchorPoints As Boolean
    ''' <summary>
    ''' Fixed at construction; TryValidate recomputes the fingerprint and compares it with this
    ''' value.
    ''' </summary>
    Private ReadOnly m_MemberFingerprint As String
    Private ReadOnly m_StartConnections As List(Of IFCMemConnect)
    Private ReadOnly m_EndConnections As List(Of IFCMemConnect)
    Private ReadOnly m_StartX As Decimal
    Private ReadOnly m_StartY As Decimal
    Private ReadOnly m_StartZ As Decimal
    Private ReadOnly m_EndX As Decimal
    Private ReadOnly m_EndY As Decimal
    Private ReadOnly m_EndZ As Decimal
    Private ReadOnly m_StartNode As Pat_Node
    Private ReadOnly m_EndNode As Pat_Node
    Private ReadOnly m_OwnerRefPrimMem As Pat_IFC_Member
    Private ReadOnly m_CommonArmBotMem As Pat_IFC_Member
    Private ReadOnly m_CanReAssignSlopeAngle As Boolean
    Private ReadOnly m_IsHorizontalFlangeDown As Boolean
    Private ReadOnly m_FlangeDirection As Pat_IFC_Member.Flange
    Private ReadOnly m_DefaultFlangeDirection As Pat_IFC_Member.Flange
    Private ReadOnly m_Member_DirVector As System.Windows.Media.Media3D.Vector3D
    Private ReadOnly m_OrderNodesArray As Pat_Node()
    Private ReadOnly m_T_OrthoVector As System.Windows.Media.Media3D.Vector3D
    Private ReadOnly m_T_PlaneVector As System.Windows.Media.Media3D.Vector3D
    Private ReadOnly m_L_OrthoVector As System.Windows.Media.Media3D.Vector3D
    Private ReadOnly m_L_PlaneVector As System.Windows.Media.Media3D.Vector3D
    Private ReadOnly m_SlopeRefPoint As System.Windows.Media.Media3D.Vector3D
    Private ReadOnly m_SurfacePlaneNormal As System.Windows.Media.Media3D.Vector3D
    Private ReadOnly m_Slope_PlaneVector As System.Windows.Media.Media3D.Vector3D
    ''' <summary>
    ''' Captured non-Nothing anchors; the two lists below run parallel to it, one entry per anchor.
    ''' </summary>
    Private m_IFCConnectionAnchors As List(Of IFCMemberConnectionAnchor)
    Private m_OrderedConnectionAnchor_AnchorFraction As List(Of Decimal)
    Private m_OrderedConnectionAnchor_AnchorIndex As List(Of Integer)
    ''' <summary>
    ''' Path length from GetOrderedIFCPath at capture, used only to classify frozen anchors as start
    ''' or end side.
    ''' </summary>
    Private m_OrderedPath_RunningLength As Decimal
    Private m_PrimEndConnBeamID As IFCMemConnect
    Private m_PrimStartConnBeamID As IFCMemConnect
    Private m_SecEndConnBeamIDs As List(Of IFCMemConnect)
    Private m_SecStartConnBeamIDs As List(Of IFCMemConnect)
    Private m_HasUserTopologyPath As Boolean
    Private m_TopologyNodeID As String
    Private m_TopologySourceMemberIDs As List(Of String)
    Private m_TopologySymmetryGroupID As String
    Private m_TopologySymmetryLane As String
    Private m_OrderedPath_IsReversed As List(Of Boolean)
    ''' <summary>
    ''' Per stored traversal, an index into m_CapturedSegmentsList, or -1 when the traversal or its
    ''' segment was missing or not found.
    ''' </summary>
    Private m_OrderedPath_KeyGen As List(Of Integer)
    Private m_CapturedSegmentsList As List(Of IFCMemberSegment)
    ''' <summary>
    ''' The segment objects the member held at capture, replaced by the clones installed by each
    ''' Restore; Validate requires reference identity with these.
    ''' </summary>
    Private m_CapturedOriginalSegmentsList As List(Of IFCMemberSegment)

End Class
End Namespace
