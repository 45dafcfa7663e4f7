' Finds which members join at shared nodes and groups them, copies a set of members together with
' the links between them, and locates segments at member ends or nodes. FindJoinedMemberGroups
' saves and resets each member's connection state, gathers start, end and other connections into
' shared dictionaries, asks GetJoinedMembersAtNode for each profiled member's ends, and restores
' the saved state in a Finally block. CreateTopologyCopies works in two passes: it first
' materializes every copy and copies its values, then remaps member and segment references through
' MapToCopy and a segment map. FindIFCSegmentAtSide, TryFindConnectedSegment and
' ProjectOntoConnection pick a segment by geometry and place a point relative to a connected
' parent member.
Imports API_Interface
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Media.Media3D
Imports Tekla.Structures.Model
Imports TSM = Tekla.Structures.Model
Imports System.IO

Partial Public Class Pat_IFC_Member
    Inherits Pat_Member
    Implements IDisposable
    Implements INotifyPropertyChanged

#Region "PUBLIC FUNCTIONS"

    ''' <summary>
    ''' Builds the list of members joined to this one at atNode. The result holds this member first
    ''' (only when it has a design group with a TGProfile), then primary joins, then secondary
    ''' joins, each in the order the node's connections list them. When findMember is supplied it
    ''' replaces the MemberNum/PanelID search over candidates.
    ''' </summary>
    Private Function GetJoinedMembersAtNode(ByVal candidates As ObservableCollection(Of Pat_IFC_Member),
                                      ByVal nodeConnections As Dictionary(Of String, List(Of IFCMemConnect)),
                                      ByVal atNode As Pat_Node,
                                      Optional ByVal findMember As Func(Of IFCMemConnect, Pat_IFC_Member) = Nothing _
                                      ) As List(Of Pat_IFC_Member)

        ''==================search method: search via beam
        Dim joinedMembers As New List(Of Pat_IFC_Member)
        ' Primary and secondary joins are kept apart so that primaries always come before
        ' secondaries in the result, whatever order the connections arrive in.
        Dim primaryJoins As New List(Of Pat_IFC_Member)
        Dim secondaryJoins As New List(Of Pat_IFC_Member)
        ' A member without a profiled design group does not seed the list, but it can still enter
        ' later through its own connection entry.
        If Me.DesignGroupData IsNot Nothing AndAlso _
            Me.DesignGroupData.TGProfile IsNot Nothing Then
            joinedMembers.Add(Me)
        End If

        ' With no connection map or no node, the result is just the seed list: this member or an
        ' empty list.
        If nodeConnections Is Nothing OrElse atNode Is Nothing Then Return joinedMembers
        '--------------------------------------------------------
        '1. Get the connections at the node
        Dim nodeKey = Me.GetNodeKey(atNode)
        ' When the node key equals the value from hd.ij.A() or has no entry in nodeConnections,
        ' the members collected so far are returned.
        If nodeKey = hd.ij.A() OrElse
            Not nodeConnections.ContainsKey(nodeKey) Then Return joinedMembers

        '----------- check potential IFCMemConnect
        For Each connection As IFCMemConnect In nodeConnections(nodeKey)
            If connection IsNot Nothing Then
                ' A connection is matched to a member by both MemberNum and PanelID, so equal
                ' member numbers on different panels stay distinct.
                Dim joined = If(findMember Is Nothing, candidates.FirstOrDefault(Function(x) x.MemberNum = connection.MemberNum AndAlso
                                                         x.PanelID = connection.PanelID), findMember.Invoke(connection))
                ' A connection that names this member is resolved to Me even when the lookup
                ' misses it, so this member can be added as a join.
                If joined Is Nothing AndAlso connection.MemberNum = Me.MemberNum AndAlso connection.PanelID = Me.PanelID Then
                    joined = Me
                End If
                If joined IsNot Nothing Then
                    ' Each nested test below must pass before a member is accepted: design group
                    ' present, connected at the node, node shared, not released there, and
                    ' matching surfaces.
                    If joined.DesignGroupData IsNot Nothing AndAlso Me.IsConnectedAtNode(joined, atNode) Then
                        If ShareNode(Me, joined, atNode) Then
                            If Not joined.IsReleasedAtNode(atNode) Then
                                ' The connection's own Surface takes precedence; the joined
                                ' member's Surface is used only when the connection has none.
                                If SurfacesMatch(If(connection.Surface, joined.Surface), Me.Surface) Then
                                    If Not ReferenceEquals(joined, Me) Then
                                        ' Back-to-back pairs are skipped, and so are members whose
                                        ' class does not match; neither test is applied to this
                                        ' member itself.
                                        If IsBackToBackPair(joined, atNode) Then
                                            Continue For
                                        End If
                                    End If
                                    If Not ReferenceEquals(joined, Me) Then
                                        If Not Me.ClassesMatch(Me.MClass, joined.MClass) Then Continue For
                                    End If
                                    ' Duplicates are rejected by reference across all three lists,
                                    ' so a member named by several connections at the node is
                                    ' added at most once.
                                    If Not joinedMembers.Any(Function(x) ReferenceEquals(joined, x)) AndAlso
                                            Not primaryJoins.Any(Function(x) ReferenceEquals(joined, x)) AndAlso
                                            Not secondaryJoins.Any(Function(x) ReferenceEquals(joined, x)) Then
                                        If Me.IsPrimaryJoin(joined) Then
                                            primaryJoins.Add(joined)                 'binded beam
                                        Else
                                            secondaryJoins.Add(joined)               'binded beam
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            End If
        Next
        ' Concatenation order fixes the result: seed member, then primaries, then secondaries.
        joinedMembers.AddRange(primaryJoins)
        joinedMembers.AddRange(secondaryJoins)
        Return joinedMembers
    End Function

    ''' <summary>
    ''' Returns a read-only map from each key of sourceMap to a fresh copy of its value. Keys and
    ''' values may differ: references to either one resolve to the same copy. Throws on a null map,
    ''' on null keys or values, and when two keys share the same case-insensitive name, surface and
    ''' design group name.
    ''' </summary>
    Friend Shared Function CreateTopologyCopies(sourceMap As IReadOnlyDictionary(Of Pat_IFC_Member, Pat_IFC_Member)) As IReadOnlyDictionary(Of Pat_IFC_Member, Pat_IFC_Member)
        Dim copies As Dictionary(Of Pat_IFC_Member, Pat_IFC_Member) = Nothing
        If sourceMap Is Nothing Then Throw New ArgumentNullException(hd.ij.Fv())
        copies = New Dictionary(Of Pat_IFC_Member, Pat_IFC_Member)()

        ' lookup caches member-to-copy resolutions for MapToCopy; it is seeded with both key and
        ' value of every pair.
        Dim lookup = New Dictionary(Of Pat_IFC_Member, Pat_IFC_Member)()

        ' segmentMap and groupMap make shared objects stay shared: every original segment or
        ' design group maps to exactly one copy.
        Dim segmentMap = New Dictionary(Of IFCMemberSegment, IFCMemberSegment)()
        Dim groupMap = New Dictionary(Of DesignGroup, DesignGroup)()

        If sourceMap.Any(Function(x) x.Key Is Nothing OrElse x.Value Is Nothing) Then
            Throw New InvalidOperationException(hd.ij.FW())
        End If

        ' The group key uses the design group name when present; otherwise the group object
        ' itself, so unnamed groups compare by reference. Name and surface compare without case,
        ' so "A" and "a" collide.
        Dim nameGroups = sourceMap.Keys.GroupBy(
        Function(x) _
            Tuple.Create(Of String, String, Object)(x.Name?.ToLower(), x.Surface?.ToLower(), If(x.DesignGroupData?.GroupName?.ToLower(), CObj(x.DesignGroupData)))
        )
        If nameGroups.Any(Function(x) x.Count() > 1) Then
            Throw New InvalidOperationException(hd.ij.Fw())
        End If

        ' First pass: create every copy before any cross-reference is mapped, because MapToCopy in
        ' the second pass throws for a member that has no copy yet.
        For Each pair In sourceMap

            Dim original = pair.Value
            ' copies.Add throws if the same key object appears twice in sourceMap.
            Dim target = original.CreateTopologyMaterialization()
            copies.Add(pair.Key, target)
            lookup(pair.Key) = target
            ' Keying the original value as well lets references that point at the value rather
            ' than the key resolve to this copy.
            lookup(original) = target
            If original.DesignGroupData IsNot Nothing Then
                Dim mappedGroup As DesignGroup = Nothing
                ' The first copy made for a given original group supplies the group object; later
                ' copies of members in that group are assigned the same object instead of their
                ' own.
                If Not groupMap.TryGetValue(original.DesignGroupData, mappedGroup) Then
                    mappedGroup = target.DesignGroupData
                    groupMap.Add(original.DesignGroupData, mappedGroup)
                End If
                target.DesignGroupData = mappedGroup
            End If

            ' Vector lists are rebuilt and points, connect states and the flange position are
            ' newly constructed, so editing the copy does not touch these values on the original.
            target.PrimaryVectors = New List(Of System.Windows.Media.Media3D.Vector3D)(original.PrimaryVectors)
            target.SecondaryVectors = New List(Of System.Windows.Media.Media3D.Vector3D)(original.SecondaryVectors)
            target.StartRefPoint = If(original.StartRefPoint Is Nothing, Nothing, New Point3(original.StartRefPoint))
            target.EndRefPoint = If(original.EndRefPoint Is Nothing, Nothing, New Point3(original.EndRefPoint))
            target.StartOffsetPoint = If(original.StartOffsetPoint Is Nothing, Nothing, New Point3(original.StartOffsetPoint))
            target.EndOffsetPoint = If(original.EndOffsetPoint Is Nothing, Nothing, New Point3(original.EndOffsetPoint))
            target.StartConnectState = original.StartConnectState?.Clone()
            target.EndConnectState = original.EndConnectState?.Clone()

            If Not (original.TeklaFlangePosition Is Nothing) Then

                target.TeklaFlangePosition = New Tekla.Structures.Model.Position With {
                .Plane = original.TeklaFlangePosition.Plane,
                .PlaneOffset = original.TeklaFlangePosition.PlaneOffset,
                .Rotation = original.TeklaFlangePosition.Rotation,
                .RotationOffset = original.TeklaFlangePosition.RotationOffset,
                .Depth = original.TeklaFlangePosition.Depth,
                .DepthOffset = original.TeklaFlangePosition.DepthOffset
            }
            End If

            ' Null segments are dropped before indexing, so the nth non-null original segment maps
            ' to target.IFCSegments(n). The target must hold at least as many segments, or
            ' indexing throws.
            Dim segments = If(original.IFCSegments, New List(Of IFCMemberSegment)()).Where(Function(x) x IsNot Nothing).ToList()
            For index = 0 To segments.Count - 1
                segmentMap(segments(index)) = target.IFCSegments(index)
            Next

        Next

        ' All member references in the second pass go through this resolver, so nulls stay null
        ' and unknown members raise an exception.
        Dim mapMember As Func(Of Pat_IFC_Member, Pat_IFC_Member) = Function(x) MapToCopy(x, lookup, copies)


        ' Second pass: every copy now exists, so references between members, including forward
        ' ones, can be remapped.
        For Each pair In sourceMap
            Dim original = pair.Value

            Dim target = copies(pair.Key)
            ''-----------------------member offsets--------------------------------------
            target.OffsetMem = mapMember(original.OffsetMem)
            target.CommonArmBotMem = mapMember(original.CommonArmBotMem)
            target.PartnerMem = mapMember(original.PartnerMem)
            target.StartRefMem = mapMember(original.StartRefMem)
            target.EndRefMem = mapMember(original.EndRefMem)

            ''================ To make a copy of detail relating member data
            target.PrimaryDetail.ThicknessSourceMember = mapMember(original.PrimaryDetail.ThicknessSourceMember)
            target.PrimaryDetail.VerticalSourceMember = mapMember(original.PrimaryDetail.VerticalSourceMember)
            target.PrimaryDetail.HorizontalContributionSource = mapMember(original.PrimaryDetail.HorizontalContributionSource)
            target.SecondaryDetail.ThicknessSourceMember = mapMember(original.SecondaryDetail.ThicknessSourceMember)
            target.SecondaryDetail.VerticalSourceMember = mapMember(original.SecondaryDetail.VerticalSourceMember)
            target.SecondaryDetail.HorizontalContributionSource = mapMember(original.SecondaryDetail.HorizontalContributionSource)

            ' Rebuilt as new sets of copies; if two originals map to one copy, the set keeps a
            ' single entry.
            target.AttachedMembers = New HashSet(Of Pat_IFC_Member)(
            original.AttachedMembers.Select(Function(x) mapMember(x))
            )

            target.SupportingMembers = New HashSet(Of Pat_IFC_Member)(
            original.SupportingMembers.Select(Function(x) mapMember(x))
            )

            ' Anchors receive the original, the target and the resolver so that any member
            ' references inside them point at copies.
            target.SpecialSurfaceViewAnchors = CopySurfaceViewAnchors(original.SpecialSurfaceViewAnchors, original, target, mapMember)

            ''=========================segments=============================================
            For Each segment In If(original.StartSharedSegments, New List(Of IFCMemberSegment)()).Concat(If(original.EndSharedSegments, New List(Of IFCMemberSegment)()))
                ' Shared segments that belong to another member are not in segmentMap from the
                ' first pass. They are found by their index among the parent's non-null segments
                ' and mapped to the segment at the same index on the parent's copy.
                If segment IsNot Nothing AndAlso Not segmentMap.ContainsKey(segment) Then
                    Dim parentCopy = mapMember(segment.IFCParent)
                    Dim parentSegments = If(segment.IFCParent?.IFCSegments, New List(Of IFCMemberSegment)()).Where(Function(x) x IsNot Nothing).ToList()
                    Dim segmentIndex = parentSegments.IndexOf(segment)
                    ' Fails when the parent has no copy, when the segment is not listed among its
                    ' parent's segments, or when the parent's copy has too few segments.
                    If parentCopy Is Nothing OrElse segmentIndex < 0 OrElse segmentIndex >= parentCopy.IFCSegments.Count Then
                        Throw New InvalidOperationException(hd.ij.FX())
                    Else
                        segmentMap(segment) = parentCopy.IFCSegments(segmentIndex)
                    End If
                End If
            Next

            ' Runs after the shared segments above are mapped, so the links it copies can be
            ' resolved through segmentMap.
            CopySegmentLinks(original, target, segmentMap)
        Next

        ' Wrapped read-only so callers cannot add or remove entries in the copy map.
        Return New ReadOnlyDictionary(Of Pat_IFC_Member, Pat_IFC_Member)(copies)

    End Function

    ''' <summary>
    ''' Resolves an original member to its copy. Null gives null. A cache hit is returned at once;
    ''' otherwise the copy keys are searched for one whose Key property equals the member's Key, and
    ''' the result is cached. A member with no match throws, with its Name in the message.
    ''' </summary>
    Private Shared Function MapToCopy(
                             ByVal member As Pat_IFC_Member,
                             ByVal cache As Dictionary(Of Pat_IFC_Member, Pat_IFC_Member),
                             ByVal copies As Dictionary(Of Pat_IFC_Member, Pat_IFC_Member)) As Pat_IFC_Member
        Dim source = member
        If source Is Nothing Then Return Nothing
        Dim found As Pat_IFC_Member = Nothing
        If cache.TryGetValue(source, found) Then Return found


        ' A linear scan over the keys, run at most once for each distinct member because the
        ' result is cached below.
        Dim original = copies.Keys.FirstOrDefault(Function(x) x.Key = source.Key)
        If original Is Nothing Then


            Throw New InvalidOperationException(String.Format(hd.ij.Fx(), source.Name))
        Else
            found = copies(original)
            cache(source) = found
            Return found
        End If
    End Function

    ''' <summary>
    ''' Groups members that are joined at a node: each group has at least two members, and a group
    ''' that IsSameGroup matches against an earlier one is dropped. When connectionSource is given,
    ''' it supplies each member's start (True) and end (False) connections in place of the stored
    ''' ones for the duration of the call. Every member's connection state is restored before the
    ''' method returns, even if it throws.
    ''' </summary>
    Friend Shared Function FindJoinedMemberGroups(ByVal memberList As IEnumerable(Of Pat_IFC_Member), Optional connectionSource As Func(Of Pat_IFC_Member, Boolean, IEnumerable(Of IFCMemConnect)) = Nothing) As List(Of List(Of Pat_IFC_Member))

        Dim groups = New List(Of List(Of Pat_IFC_Member))()

        '----------- Get all beams
        Dim members = If(memberList, Enumerable.Empty(Of Pat_IFC_Member)()).Where(Function(x) x IsNot Nothing).Distinct().ToList()
        ' Both the collection and findMember search the same null-free, distinct member list, so
        ' connections can only resolve to members passed in.
        Dim memberCollection = New ObservableCollection(Of Pat_IFC_Member)(members)
        '----------Order the beams
        Dim orderedMembers = Pat_IFC_Member.OrderMembers(members)

        Dim restoreActions = New List(Of Action)()

        ' Keyed by node, these dictionaries are filled by CollectConnections and shared by all
        ' members, so each member sees the connections gathered from every member.
        Dim startConnections As New Dictionary(Of String, List(Of IFCMemConnect))
        Dim endConnections As New Dictionary(Of String, List(Of IFCMemConnect))
        Dim otherConnections As New Dictionary(Of String, List(Of IFCMemConnect))
        Dim findMember As New Func(Of IFCMemConnect, Pat_IFC_Member)(
               Function(x) If(x Is Nothing, Nothing, members.FirstOrDefault(Function(m) m.MemberNum = x.MemberNum AndAlso m.PanelID = x.PanelID))
            )
        ' The Try/Finally keeps the temporary resets from outliving this call, even when grouping
        ' fails partway.
        Try
            For Each member In members

                ' The wrapper object keeps a fixed member reference for the restore closure
                ' created in this iteration.
                Dim beamRef = New With {.Beam = member}
                Dim saved = New With {
                    .StartIFCMemConnect = beamRef.Beam.StartIFCMemConnect,
                    .EndIFCMemConnect = beamRef.Beam.EndIFCMemConnect,
                    .PrimStartConnBeamID = beamRef.Beam.PrimStartConnBeamID,
                    .PrimEndConnBeamID = beamRef.Beam.PrimEndConnBeamID,
                    .SecStartConnBeamIDs = beamRef.Beam.SecStartConnBeamIDs,
                    .SecEndConnBeamIDs = beamRef.Beam.SecEndConnBeamIDs,
                    .ReverseStartEndNodeOrder = beamRef.Beam.ReverseStartEndNodeOrder,
                    .IsStudArm = beamRef.Beam.IsStudArm,
                    .StartConnectState = beamRef.Beam.StartConnectState,
                    .EndConnectState = beamRef.Beam.EndConnectState
                    }
                '-------------- We will create the restore action list first, otherwise we will lose the connection data because of the reset below ------
                restoreActions.Add(Sub()
                                       beamRef.Beam.StartIFCMemConnect = saved.StartIFCMemConnect
                                       beamRef.Beam.EndIFCMemConnect = saved.EndIFCMemConnect
                                       beamRef.Beam.PrimStartConnBeamID = saved.PrimStartConnBeamID
                                       beamRef.Beam.PrimEndConnBeamID = saved.PrimEndConnBeamID
                                       beamRef.Beam.SecStartConnBeamIDs = saved.SecStartConnBeamIDs
                                       beamRef.Beam.SecEndConnBeamIDs = saved.SecEndConnBeamIDs
                                       beamRef.Beam.ReverseStartEndNodeOrder = saved.ReverseStartEndNodeOrder
                                       beamRef.Beam.IsStudArm = saved.IsStudArm
                                       beamRef.Beam.StartConnectState = saved.StartConnectState
                                       beamRef.Beam.EndConnectState = saved.EndConnectState
                                   End Sub
                       )

                '--------------Reset member configuration
                If connectionSource IsNot Nothing Then
                    ' A Nothing result from connectionSource becomes an empty list, so the member
                    ' is treated as having no connections at that end.
                    beamRef.Beam.StartIFCMemConnect = If(connectionSource(beamRef.Beam, True), Enumerable.Empty(Of IFCMemConnect)()).ToList()
                    beamRef.Beam.EndIFCMemConnect = If(connectionSource(beamRef.Beam, False), Enumerable.Empty(Of IFCMemConnect)()).ToList()
                End If

                beamRef.Beam.ReverseStartEndNodeOrder = False
                beamRef.Beam.IsStudArm = False

                ' The reset must finish for every member before any connections are collected,
                ' because collection reads the state of other members too.
                beamRef.Beam.SetExtended(False)
            Next
            ' Connections are gathered for all members before any grouping, so the shared
            ' dictionaries are complete when GetJoinedMembersAtNode reads them.
            For Each ordered In orderedMembers
                ordered.CollectConnections(memberCollection, members, findMember, Nothing, startConnections, endConnections, otherConnections)
            Next
            For Each ordered In orderedMembers
                Dim current = ordered
                If IsJoinCandidate(current) Then
                    If current.DesignGroupData?.TGProfile IsNot Nothing Then
                        Dim nodeConnections = current.MergeConnections(startConnections, endConnections, otherConnections)
                        For Each isStart As Boolean In New Boolean() {True, False}
                            Dim endNode As Pat_Node = If(isStart, current.PG_StartNode, current.PG_EndNode)
                            ' An end is grouped only if its primary connection resolves to a
                            ' member in the list that has a profiled design group.
                            Dim connectedMember As Pat_IFC_Member = findMember(If(isStart, current.PrimStartConnBeamID, current.PrimEndConnBeamID))

                            If endNode IsNot Nothing Then
                                If connectedMember?.DesignGroupData?.TGProfile IsNot Nothing Then
                                    Dim joined = current.GetJoinedMembersAtNode(memberCollection, nodeConnections, endNode, findMember)
                                    ' A single member (only the seed) is not a group.
                                    If joined.Count >= 2 Then
                                        If Not groups.Any(Function(x) IsSameGroup(joined, x)) Then
                                            groups.Add(joined)
                                        End If
                                    End If
                                End If
                            End If

                        Next
                    End If

                End If
            Next

        Finally
            ' Restores run in the order members were saved; each puts back the exact objects
            ' captured before the reset.
            For Each restore As Action In restoreActions
                restore.Invoke()
            Next
        End Try

        Return groups
    End Function

    ''' <summary>
    ''' Picks the segment whose nearer end point is closest (squared distance) to this member's
    ''' start or end point. When two distances are within 1e-9, the segment more parallel to the
    ''' member wins, measured by |cos| of the angle. Example: two segments both touching the start
    ''' point at distance 0, one parallel (alignment 1) and one at 45 degrees (about 0.707): the
    ''' parallel one is chosen. Returns Nothing when there are no segments.
    ''' </summary>
    Private Function FindIFCSegmentAtSide(ByVal atStart As Boolean) As IFCMemberSegment
        If Me.IFCSegments Is Nothing OrElse Not Me.IFCSegments.Any() Then
            Return Nothing
        End If

        Dim sidePoint As Point3 = If(atStart,
                              New Point3(StartX, StartY, StartZ, hd.ij.A()),
                              New Point3(EndX, EndY, EndZ, hd.ij.A()))
        Dim memberDir As New System.Windows.Media.Media3D.Vector3D(Convert.ToDouble(EndX - StartX),
                     Convert.ToDouble(EndY - StartY),
                     Convert.ToDouble(EndZ - StartZ))
        ' Direction vectors are normalized only when longer than LengthTolerance; a degenerate one
        ' is left as is, and its alignment falls back to -1 below.
        If memberDir.LengthSquared > LengthTolerance Then memberDir.Normalize()
        Dim bestSegment As IFCMemberSegment = Nothing
        ' Starting at MaxValue means the first non-null segment always becomes the best candidate.
        Dim bestDistance = Double.MaxValue, bestAlignment = -1.0
        For Each segment As IFCMemberSegment In Me.IFCSegments
            If segment IsNot Nothing Then
                Dim startDx As Decimal = segment.StartP.x - sidePoint.x
                Dim startDy As Decimal = segment.StartP.y - sidePoint.y
                Dim startDz As Decimal = segment.StartP.z - sidePoint.z
                Dim endDx As Decimal = segment.EndP.x - sidePoint.x
                Dim endDy As Decimal = segment.EndP.y - sidePoint.y
                Dim endDz As Decimal = segment.EndP.z - sidePoint.z
                ' Only the nearer end of each segment counts, so a segment oriented either way
                ' along the member is judged the same.
                Dim nearest As Decimal = Math.Min(startDx * startDx + startDy * startDy + startDz * startDz, endDx * endDx + endDy * endDy + endDz * endDz)
                Dim segmentDir As Vector3D = segment.EndP - segment.StartP
                If segmentDir.LengthSquared > LengthTolerance Then segmentDir.Normalize()
                ' The absolute dot product scores parallel and antiparallel segments alike; -1
                ' ranks below any real alignment, which is never below 0.
                Dim alignment As Double = If(memberDir.LengthSquared > LengthTolerance AndAlso segmentDir.LengthSquared > LengthTolerance, Math.Abs(Vector3D.DotProduct(segmentDir, memberDir)), -1)
                ' A later segment replaces the best one only if it is strictly closer, or equally
                ' close and strictly better aligned; on a full tie the earlier segment is kept.
                If (Convert.ToDouble(nearest) < bestDistance - 0.000000001) OrElse
                        (Math.Abs(Convert.ToDouble(nearest) - bestDistance) <= 0.000000001 AndAlso
                         alignment > bestAlignment) Then
                    bestDistance = Convert.ToDouble(nearest)
                    bestAlignment = alignment
                    bestSegment = segment
                End If
            End If
        Next
        Return bestSegment
    End Function

    ''' <summary>
    ''' Exposes the side-segment search to outside callers without changing its behaviour.
    ''' </summary>
    Public Function GetIFCSegmentAtSide(IsStartSide As Boolean) As IFCMemberSegment
        Return Me.FindIFCSegmentAtSide(IsStartSide)
    End Function
#End Region

#Region "Friend Functions"
    ''' <summary>
    ''' Returns the first connection at atNode whose member has a segment at the node and whose
    ''' segment parent passes the class and surface filter below. On success, connection holds the
    ''' segment, its parent and a clone of the node; otherwise it is Nothing and False is returned.
    ''' Null inputs return False.
    ''' </summary>
    Private Function TryFindConnectedSegment(ByVal candidates As ObservableCollection(Of Pat_IFC_Member),
                                      ByVal connections As List(Of IFCMemConnect),
                                      ByVal atNode As Pat_Node,
                                      ByRef connection As SegmentConnection,
                                      Optional findMember As Func(Of IFCMemConnect, Pat_IFC_Member) = Nothing _
                                      ) As Boolean
        connection = Nothing
        If candidates Is Nothing OrElse connections Is Nothing OrElse atNode Is Nothing Then Return False
        ' The node is scaled by 1000 before segment lookup; the stored ConnectionNode keeps the
        ' unscaled node.
        Dim scaledNode As Point3 = atNode * 1000D
        For Each conn In connections
            Dim candidate = If(findMember Is Nothing, candidates.FirstOrDefault(Function(x) x.MemberNum = conn.MemberNum AndAlso
                                                         x.PanelID = conn.PanelID), findMember.Invoke(conn))
            Dim segment = If(candidate Is Nothing, Nothing, candidate.GetSegmentAtPoint(scaledNode))
            ' A missing segment is skipped just below, so in practice parent is always the
            ' segment's IFCParent, which can differ from the candidate that owned the connection.
            Dim parent = If(segment IsNot Nothing, segment.IFCParent, candidate)

            If segment Is Nothing OrElse parent Is Nothing Then
                Continue For
            End If
            ' The empty Then branch means "accept". A parent passes if its class is not hd.ij.BA()
            ' and its surface equals hd.ij.BQ(), or if its class is hd.ij.BA() and its surface is
            ' hd.ij.Bp() or hd.ij.Bj().
            If (parent.MClass <> hd.ij.BA() AndAlso parent.Surface = hd.ij.BQ()) OrElse
                (parent.MClass = hd.ij.BA() AndAlso (parent.Surface = hd.ij.Bp() OrElse parent.Surface = hd.ij.Bj())) Then
            Else
                Continue For
            End If

            connection = New SegmentConnection With {
              .ConnectedSegment = segment,
              .ConnectionNode = atNode.Clone(),
              .ParentMember = parent
             }
            ' Stops at the first match, so the order of connections decides which segment wins.
            Return True

        Next

        Return False
    End Function

    ''' <summary>
    ''' Places sourcePoint relative to the connection's parent member. A null source gives a default
    ''' Point3; a missing connection or parent returns an unchanged copy of the source.
    ''' </summary>
    Private Function ProjectOntoConnection(ByVal sourcePoint As Point3, ByVal connection As SegmentConnection) As Point3
        If sourcePoint Is Nothing Then Return New Point3()
        Dim result As New Point3(sourcePoint)

        If connection Is Nothing OrElse connection.ParentMember Is Nothing Then Return result

        Dim parent As Pat_IFC_Member = connection.ParentMember
        ' The ratio locates the connection node along the parent, with 0 at its start and 1 at its
        ' end.
        Dim ratio As Decimal = Me.GetRatioAtNode(parent, connection.ConnectionNode)

        ' For class hd.ij.BA() the point is taken on the parent by interpolation. Example: ratio
        ' 0.25 with StartX 0 and EndX 8 gives x = 0 + 0.25 * 8 = 2. A negative ratio returns the
        ' unchanged source copy.
        If parent.MClass = hd.ij.BA() Then
            If ratio < Decimal.Zero Then
                Return result
            Else
                Return New Point3(parent.StartX + ratio * (parent.EndX - parent.StartX),
                                parent.StartY + ratio * (parent.EndY - parent.StartY),
                                parent.StartZ + ratio * (parent.EndZ - parent.StartZ),
                                hd.ij.A())
            End If
        Else
            Dim px As Decimal = sourcePoint.x
            Dim py As Decimal = sourcePoint.y
            Dim pz As Decimal = sourcePoint.z
            ' For other classes the source is first shifted by the parent's offset at the node.
            Dim offset As Point3 = GetOffsetPointAtNode(parent, connection.ConnectionNode)
            px = px + offset.x
            py = py + offset.y
            pz = pz + offset.z

            Dim dx As Double = Convert.ToDouble(parent.EndX - parent.StartX)
            Dim dy As Double = Convert.ToDouble(parent.EndY - parent.StartY)
            Dim dz As Double = Convert.ToDouble(parent.EndZ - parent.StartZ)

            ' A parent with near-zero length has no line to project onto, so the shifted point is
            ' returned as is.
            If dx * dx + dy * dy + dz * dz <= LengthTolerance Then
                Return New Point3(px, py, pz, hd.ij.A())
            End If

            ' The parent's end points and the shifted coordinates are passed in; the point
            ' returned is whatever px, py and pz hold once the call completes.
            Pat_Math.Perpendicular_Point_On_3D_Line_From_Given_Point(parent.StartX,
                                                                     parent.StartY,
                                                                     parent.StartZ,
                                                                     parent.EndX,
                                                                     parent.EndY,
                                                                     parent.EndZ,
                                                                     px,
                                                                     py,
                                                                     pz)


            Return New Point3(px, py, pz, hd.ij.A())
        End If

    End Function
#End Region


End Class
