' Works out how a member end sits against the members it connects to. CalculateThrustDirection
' picks an axis from an IFC segment's flange vectors. GetPointAlongMatchingSegment finds the
' segment that ProjectEndOntoSegment then uses to move this member's start or end coordinates onto
' that segment's line. CalculateThicknessDirection collects the connections at one end and sorts
' the connected members into primary and secondary candidates. From these it fills a
' ThicknessOffsetResult with thickness and vertical offsets, their directions and the members they
' came from. It may also set OffsetMem as a side effect.
Imports System.Collections.ObjectModel
Imports System.Windows.Media.Media3D

Partial Public Class Pat_IFC_Member
    Inherits Pat_Member

    Private db As Boolean

    ''' <summary>
    ''' Selects the most appropriate thrust/axial direction for the given IFC segment.
    ''' </summary>
    Private Shared Function CalculateThrustDirection(currentPGMember As Pat_IFC_Member, intersectingSegment As IFCMemberSegment) As Vector3D

        ' The member direction does two jobs: it scores each flange vector, and it is the fallback
        ' result when no flange vector has length.
        Dim memberDirectionVector As Vector3D = GetMemberDirection(currentPGMember)

        Dim thrustDirection As Vector3D
        thrustDirection = New Vector3D()

        ' Starting at -1 lets the first usable candidate win, because every score is zero or more.
        Dim bestDirectionScore As Double = -1.0

        If intersectingSegment IsNot Nothing Then

            Dim segmentDirectionList As New List(Of Vector3D) From {intersectingSegment.FlangeE_DirVector,
                                                                    intersectingSegment.FlangeH_DirVector,
                                                                    intersectingSegment.FlangeA_DirVector,
                                                                    intersectingSegment.FlangeB_DirVector}

            For Each candidateSegmentDirection As Vector3D In segmentDirectionList
                ' Flange vectors no longer than the dI tolerance are skipped, so Normalize is
                ' never called on a zero vector.
                If candidateSegmentDirection.LengthSquared <= dI Then Continue For

                candidateSegmentDirection.Normalize()

                ' The score is how well the candidate lines up with the member, ignoring sign. For
                ' member (1,0,0), candidate (0,1,0) scores 0 and (-0.8,0.6,0) scores 0.8. If the
                ' member direction has no length, every normalized candidate scores about 1, and
                ' the strict comparison below keeps the earliest one.
                Dim candidateScore As Double = If(memberDirectionVector.LengthSquared > dI,
                                                  Math.Abs(Vector3D.DotProduct(candidateSegmentDirection, memberDirectionVector)),
                                                  candidateSegmentDirection.LengthSquared)

                If candidateScore > bestDirectionScore Then
                    bestDirectionScore = candidateScore
                    thrustDirection = candidateSegmentDirection
                End If
            Next

        End If

        Dim resultDirectionVector As Vector3D

        If thrustDirection.LengthSquared > dI Then
            ' The chosen axis is flipped to point the same way as the member. In the example,
            ' (-0.8,0.6,0) has a negative dot product with (1,0,0), so it becomes (0.8,-0.6,0).
            If memberDirectionVector.LengthSquared > dI AndAlso Vector3D.DotProduct(thrustDirection, memberDirectionVector) < 0.0 Then
                thrustDirection = -1.0 * thrustDirection
            End If
            thrustDirection.Normalize()

            resultDirectionVector = thrustDirection
        Else
            ' With no usable flange vector, the member direction is returned as it is, without
            ' normalizing.
            resultDirectionVector = memberDirectionVector
        End If

        Return resultDirectionVector

    End Function

    ''' <summary>
    ''' Finds the target's segment that contains the reference node's location. If there is no node
    ''' or no such segment, it takes the first segment that has a MatchingMem. It returns Nothing
    ''' when the target or its segment list is missing.
    ''' </summary>
    Private Function GetPointAlongMatchingSegment(targetMember As Pat_IFC_Member, referenceNode As Pat_Node) As IFCMemberSegment

        If targetMember Is Nothing Then Return Nothing

        If referenceNode IsNot Nothing Then

            ' Node coordinates are multiplied by 1000 before the segment lookup, the same scale
            ' factor ProjectEndOntoSegment applies to node coordinates before comparing them with
            ' segment points.
            Dim referencePoint3 As Point3 = referenceNode * 1000D

            Dim matchingSegment As IFCMemberSegment = targetMember.GetSegment(referencePoint3)

            If matchingSegment IsNot Nothing Then Return matchingSegment

        End If

        If targetMember.IFCSegments Is Nothing Then Return Nothing

        Return targetMember.IFCSegments.FirstOrDefault(Function(addedSeg) addedSeg.MatchingMem IsNot Nothing)

    End Function

    ''' <summary>
    ''' Moves this member's start or end (chosen by isStart) to the point on the matching segment of
    ''' targetMember that corresponds to projectedNode. It returns False without changing anything
    ''' when any input, node or segment endpoint is missing.
    ''' </summary>
    Private Function ProjectEndOntoSegment(targetMember As Pat_IFC_Member, referenceNode As Pat_Node, projectedNode As Pat_Node, isStart As Boolean) As Boolean

        If targetMember Is Nothing OrElse referenceNode Is Nothing OrElse projectedNode Is Nothing OrElse targetMember.StartNode Is Nothing OrElse targetMember.EndNode Is Nothing Then Return False

        Dim matchingSegment As IFCMemberSegment = Me.GetPointAlongMatchingSegment(targetMember, referenceNode)

        If matchingSegment Is Nothing OrElse matchingSegment.StartP Is Nothing OrElse matchingSegment.EndP Is Nothing Then Return False

        Dim deltaX As Decimal = (targetMember.EndNode.x - targetMember.StartNode.x)
        Dim deltaY As Decimal = (targetMember.EndNode.y - targetMember.StartNode.y)
        Dim deltaZ As Decimal = (targetMember.EndNode.z - targetMember.StartNode.z)

        Dim ratio As Decimal

        ' The ratio is projectedNode's fractional position along the target's node line, measured
        ' on the first axis where that line has extent. For example, start x 0, end x 4 and
        ' projected x 1 gives 0.25. If no axis has extent, ratio keeps its Decimal default of 0.
        If Math.Abs(deltaX) > 0.000000000001D Then
            ratio = ((projectedNode.x - targetMember.StartNode.x) / deltaX)
        ElseIf Math.Abs(deltaY) > 0.000000000001D Then
            ratio = ((projectedNode.y - targetMember.StartNode.y) / deltaY)
        ElseIf Math.Abs(deltaZ) > 0.000000000001D Then
            ratio = ((projectedNode.z - targetMember.StartNode.z) / deltaZ)
        End If

        ' These extents come from the target's own coordinate properties, not its nodes, and only
        ' their sizes matter when choosing the drive axis.
        deltaX = Math.Abs(targetMember.EndX - targetMember.StartX)
        deltaY = Math.Abs(targetMember.EndY - targetMember.StartY)
        deltaZ = Math.Abs(targetMember.EndZ - targetMember.StartZ)

        Dim driveAxis As CrossarmOffsetDriveAxis

        ' X or Y drives whichever extent is larger. Z drives only when the X and Y extents tie, so
        ' extents 1, 0.5, 10 still pick X, while 2, 2, 5 pick Z. With a tie and no Z extent,
        ' nothing drives and the plain interpolation below stands.
        If Math.Abs(deltaX - deltaY) > 0.000001D Then
            driveAxis = If(deltaX > deltaY, CrossarmOffsetDriveAxis.X, CrossarmOffsetDriveAxis.Y)
        ElseIf deltaZ > 0.000001D Then
            driveAxis = CrossarmOffsetDriveAxis.Z
        Else
            driveAxis = CrossarmOffsetDriveAxis.None
        End If

        ' The first guess applies the same ratio along the segment. With ratio 0.25, StartP.x 0
        ' and EndP.x 4000, x becomes 1000.
        Dim projectedPoint As New Point3(matchingSegment.StartP.x + ratio * (matchingSegment.EndP.x - matchingSegment.StartP.x), matchingSegment.StartP.y + ratio * (matchingSegment.EndP.y - matchingSegment.StartP.y), matchingSegment.StartP.z + ratio * (matchingSegment.EndP.z - matchingSegment.StartP.z), hd.ij.A())

        If driveAxis = CrossarmOffsetDriveAxis.X Then

            ' The drive coordinate is recomputed from the target's node line scaled by 1000. The
            ' other two coordinates are then solved on the segment line through
            ' Pat_Math.LinePoint.
            projectedPoint.x = (targetMember.StartNode.x + ratio * (targetMember.EndNode.x - targetMember.StartNode.x)) * 1000

            ' The other coordinates are solved only when the segment spans the drive axis.
            ' Otherwise they keep the interpolated values from the first guess.
            If Math.Abs(matchingSegment.EndP.x - matchingSegment.StartP.x) > 0.000000000001D Then

                projectedPoint.y = Pat_Math.LinePoint(matchingSegment.StartP, matchingSegment.EndP, projectedPoint.x, 0D, 0D, hd.ij.cw(), hd.ij.cX())
                projectedPoint.z = Pat_Math.LinePoint(matchingSegment.StartP, matchingSegment.EndP, projectedPoint.x, 0D, 0D, hd.ij.db(), hd.ij.cX())

            End If

        ElseIf driveAxis = CrossarmOffsetDriveAxis.Y Then

            projectedPoint.y = (targetMember.StartNode.y + ratio * (targetMember.EndNode.y - targetMember.StartNode.y)) * 1000

            If Math.Abs(matchingSegment.EndP.y - matchingSegment.StartP.y) > 0.000000000001D Then

                projectedPoint.x = Pat_Math.LinePoint(matchingSegment.StartP, matchingSegment.EndP, 0D, projectedPoint.y, 0D, hd.ij.cX(), hd.ij.cw())
                projectedPoint.z = Pat_Math.LinePoint(matchingSegment.StartP, matchingSegment.EndP, 0D, projectedPoint.y, 0D, hd.ij.db(), hd.ij.cw())

            End If

        ElseIf driveAxis = CrossarmOffsetDriveAxis.Z Then

            projectedPoint.z = (targetMember.StartNode.z + ratio * (targetMember.EndNode.z - targetMember.StartNode.z)) * 1000

            If Math.Abs(matchingSegment.EndP.z - matchingSegment.StartP.z) > 0.000000000001D Then

                projectedPoint.x = Pat_Math.LinePoint(matchingSegment.StartP, matchingSegment.EndP, 0D, 0D, projectedPoint.z, hd.ij.cX(), hd.ij.db())
                projectedPoint.y = Pat_Math.LinePoint(matchingSegment.StartP, matchingSegment.EndP, 0D, 0D, projectedPoint.z, hd.ij.cw(), hd.ij.db())

            End If

        End If

        ' The result is written to this member's own coordinates, not to targetMember's.
        If isStart Then

            StartX = projectedPoint.x
            StartY = projectedPoint.y
            StartZ = projectedPoint.z

        Else

            EndX = projectedPoint.x
            EndY = projectedPoint.y
            EndZ = projectedPoint.z

        End If

        Return True

    End Function

    ''' <summary>
    ''' Builds the offset result for one end of this member from the members connected there. Every
    ''' early exit returns an empty ThicknessOffsetResult. When allMembers is searched directly, it
    ''' must hold the connected members; if a lookup delegate is given, that delegate finds them
    ''' instead.
    ''' </summary>
    Private Function CalculateThicknessDirection(side As String, allMembers As ObservableCollection(Of Pat_IFC_Member), groupMembers As List(Of Pat_IFC_Member), Optional connectedMemberLookup As Func(Of IFCMemConnect, String, Pat_IFC_Member) = Nothing, Optional panelMembersLookup As Func(Of String, IReadOnlyList(Of Pat_IFC_Member)) = Nothing) As ThicknessOffsetResult

        Dim result As New ThicknessOffsetResult

        If allMembers Is Nothing Then
            Return result
        End If

        ' Any side value other than hd.ij.ea() selects the end node, end connections and EndConnectedMember.
        Dim sideNode As Pat_Node = If(side = hd.ij.ea(), PG_StartNode, PG_EndNode)
        Dim connections As List(Of IFCMemConnect) = If(side = hd.ij.ea(), StartIFCMemConnect, EndIFCMemConnect)
        Dim adjacentMember As Pat_IFC_Member = If(side = hd.ij.ea(), StartConnectedMember, EndConnectedMember)

        ' An end with no node or no connections gives an empty result.
        If sideNode Is Nothing OrElse connections Is Nothing OrElse (Not connections.Any()) Then
            Return result
        End If

        Dim isCrossarm As Boolean = IsCrossarmMember(Me)

        ' A primary connection for this end, if one exists, is used on its own. Otherwise the
        ' connections are narrowed to groupMembers, and for crossarms that need it, also to those
        ' with the same PanelID, with Nothing on either side compared as hd.ij.A().
        Dim primaryConnection As IFCMemConnect = Me.GetPrimaryConnection(side = hd.ij.ea())

        If primaryConnection IsNot Nothing Then
            connections = New List(Of IFCMemConnect) From {primaryConnection}

        Else
            connections = connections.Where(Function(connectionItem As IFCMemConnect) IsConnectionInGroup(connectionItem, groupMembers)).ToList()

            If isCrossarm AndAlso RequiresPanelFilter(Me, allMembers, sideNode, panelMembersLookup) Then
                connections = connections.Where(Function(connectionItem As IFCMemConnect) String.Equals(If(connectionItem.PanelID, hd.ij.A()), If(PanelID, hd.ij.A()))).ToList()
            End If

        End If

        Dim surfaceText As String = If(Surface, hd.ij.A())
        ' The face marks are searched in the surface text after every hd.ij.ag() substring is
        ' removed, so that substring never counts toward a mark. The two face flags are searched
        ' in the full text. All four searches ignore case.
        Dim reducedSurface As String = Replace(surfaceText, hd.ij.ag(), hd.ij.A(), , , CompareMethod.Binary)
        Dim hasPrimaryFace As Boolean = InStr(surfaceText, hd.ij.Bg(), CompareMethod.Text) > 0
        Dim hasSecondaryFace As Boolean = InStr(surfaceText, hd.ij.BR(), CompareMethod.Text) > 0
        Dim hasFaceMarkA As Boolean = InStr(reducedSurface, hd.ij.Bh(), CompareMethod.Text) > 0
        Dim hasFaceMarkB As Boolean = InStr(reducedSurface, hd.ij.BH(), CompareMethod.Text) > 0

        ' A member that is not a crossarm needs a primary or secondary face to go on. If it has a
        ' primary face, its MemDirection must also not equal hd.ij.bM(), even when a secondary
        ' face is present.
        If (Not isCrossarm AndAlso Not hasPrimaryFace AndAlso Not hasSecondaryFace) Then
            Return result
        End If

        If (Not isCrossarm) Then

            If hasPrimaryFace Then
                If String.Equals(If(MemDirection, hd.ij.A()), hd.ij.bM()) Then
                    Return result
                End If
            End If

        End If

        ' A crossarm with no primary face and no face mark goes on only if its MClass equals
        ' hd.ij.aw().
        If (isCrossarm AndAlso Not hasPrimaryFace AndAlso Not hasFaceMarkA AndAlso Not hasFaceMarkB) Then
            If Not String.Equals(If(MClass, hd.ij.A()), hd.ij.aw()) Then
                Return result
            End If
        End If

        Dim useFaceMarks As Boolean

        useFaceMarks = isCrossarm AndAlso (hasFaceMarkA Or hasFaceMarkB)
        ' Symmetry is taken into account only for the hd.ij.aw() and hd.ij.av() classes. In that
        ' case FlangeSymmetrySide is passed to the lookup; in every other case Nothing is passed.
        Dim ignoreSymmetry As Boolean = Not (String.Equals(MClass, hd.ij.aw()) Or String.Equals(MClass, hd.ij.av()))

        Dim primaryCandidates As New List(Of Pat_IFC_Member)
        Dim secondaryCandidates As New List(Of Pat_IFC_Member)

        For Each memConnect As IFCMemConnect In connections

            If memConnect IsNot Nothing Then

                Dim connectedMember As Pat_IFC_Member

                If connectedMemberLookup Is Nothing Then
                    connectedMember = allMembers.FirstOrDefault(Function(memberItem As Pat_IFC_Member) IsConnectionMember(memberItem, memConnect, ignoreSymmetry))
                Else
                    connectedMember = connectedMemberLookup(memConnect, CStr(If(ignoreSymmetry, Nothing, FlangeSymmetrySide)))
                End If

                If connectedMember IsNot Nothing Then

                    ' Members without a TGProfile are dropped here, so the Thickness and WidthA
                    ' reads further down never meet Nothing.
                    If connectedMember.DesignGroupData?.TGProfile Is Nothing Then Continue For

                    If Me.IsBackToBackPair(connectedMember, sideNode) Then Continue For

                    If Me.IsExcludedConnection(side = hd.ij.ea(), connectedMember) Then Continue For

                    ' An arm-offset pair is an hd.ij.aw() crossarm meeting an hd.ij.av() member.
                    ' Such a pair is accepted on the same or opposite flange side. It goes to the
                    ' secondary list when face marks are in use, and to the primary list
                    ' otherwise.
                    Dim isArmOffsetMember As Boolean = isCrossarm AndAlso String.Equals(If(MClass, hd.ij.A()), hd.ij.aw()) AndAlso String.Equals(If(connectedMember.MClass, hd.ij.A()), hd.ij.av())

                    If isArmOffsetMember Then

                        If IsSameFlangeSide(FlangeDirection, connectedMember.FlangeDirection) OrElse IsOppositeFlangeSide(FlangeDirection, connectedMember.FlangeDirection) Then

                            If useFaceMarks Then
                                secondaryCandidates.Add(connectedMember)
                            Else
                                primaryCandidates.Add(connectedMember)
                            End If

                        End If

                    Else

                        Dim memberSurface As String = If(connectedMember.Surface, hd.ij.A())
                        Dim memberReducedSurface As String = Replace(memberSurface, hd.ij.ag(), hd.ij.A(), , , CompareMethod.Binary)

                        Dim memberHasPrimaryFace As Boolean = InStr(memberSurface, hd.ij.Bg(), CompareMethod.Text) > 0
                        Dim memberHasSecondaryFace As Boolean = InStr(memberSurface, hd.ij.BR(), CompareMethod.Text) > 0

                        Dim memberHasFaceMarkA As Boolean = InStr(memberReducedSurface, hd.ij.Bh(), CompareMethod.Text) > 0
                        Dim memberHasFaceMarkB As Boolean = InStr(memberReducedSurface, hd.ij.BH(), CompareMethod.Text) > 0

                        ' A crossarm using face marks needs a shared mark, A with A or B with B.
                        ' Otherwise a crossarm with a primary face needs the other member to have
                        ' one too, plus a same or opposite flange side.
                        If isCrossarm Then

                            If useFaceMarks Then

                                If (hasFaceMarkA AndAlso memberHasFaceMarkA) OrElse
                                   (hasFaceMarkB AndAlso memberHasFaceMarkB) Then
                                    secondaryCandidates.Add(connectedMember)
                                End If

                            ElseIf hasPrimaryFace Then

                                If memberHasPrimaryFace AndAlso
                                   (IsSameFlangeSide(FlangeDirection, connectedMember.FlangeDirection) OrElse IsOppositeFlangeSide(FlangeDirection, connectedMember.FlangeDirection)) Then
                                    primaryCandidates.Add(connectedMember)
                                End If

                            End If

                        Else

                            ' A member that is not a crossarm can land in both lists. It goes to
                            ' primary for a matching primary face, compatible MemDirection values
                            ' and a compatible flange side, and to secondary for a matching
                            ' secondary face.
                            If hasPrimaryFace AndAlso memberHasPrimaryFace Then

                                Dim memberDirection As String = If(connectedMember.MemDirection, hd.ij.A())

                                If (String.Equals(MemDirection, hd.ij.co()) AndAlso (String.Equals(memberDirection, hd.ij.co()) OrElse String.Equals(memberDirection, hd.ij.bM()))) OrElse
                                   (String.Equals(MemDirection, hd.ij.EZ()) AndAlso (String.Equals(memberDirection, hd.ij.EZ()) OrElse String.Equals(memberDirection, hd.ij.bM()))) Then

                                    If IsSameFlangeSide(FlangeDirection, connectedMember.FlangeDirection) OrElse IsOppositeFlangeSide(FlangeDirection, connectedMember.FlangeDirection) Then
                                        primaryCandidates.Add(connectedMember)
                                    End If

                                End If

                            End If

                            If hasSecondaryFace AndAlso memberHasSecondaryFace Then
                                secondaryCandidates.Add(connectedMember)
                            End If

                        End If

                    End If

                End If

            End If

        Next

        Dim hasPrimaryCandidates As Boolean = primaryCandidates.Any()
        ' Primary candidates always take precedence. The secondary list is used only when no
        ' primary candidate was found.
        Dim candidates As List(Of Pat_IFC_Member) = If(hasPrimaryCandidates, primaryCandidates, secondaryCandidates)

        If Not candidates.Any() Then
            Return result
        End If

        Dim memberDir As Vector3D = GetMemberDir(Me)

        Dim thicknessValue As Decimal = 0
        ' In the primary path the thickness direction stays this member's direction. Only the
        ' secondary path below replaces it.
        Dim thicknessDirection As New Vector3D(memberDir.X, memberDir.Y, memberDir.Z)
        Dim verticalValue As Decimal = 0
        Dim verticalDirection As New Vector3D()
        Dim armTopValue As Decimal = 0
        Dim thicknessSource As Pat_IFC_Member = Nothing
        Dim verticalSource As Pat_IFC_Member = Nothing

        If hasPrimaryCandidates Then

            ' Same-flange-side candidates are used when any exist. Otherwise the opposite-side
            ' ones are used.
            Dim flangeCandidates As List(Of Pat_IFC_Member) = If(candidates.Any(Function(candidateItem As Pat_IFC_Member) IsSameFlangeSide(FlangeDirection, candidateItem.FlangeDirection)),
                                                                 candidates.Where(Function(candidateItem As Pat_IFC_Member) IsSameFlangeSide(FlangeDirection, candidateItem.FlangeDirection)).ToList(),
                                                                 candidates.Where(Function(candidateItem As Pat_IFC_Member) IsOppositeFlangeSide(FlangeDirection, candidateItem.FlangeDirection)).ToList())

            Dim hasOppositeValue As Boolean = False

            ' The vertical direction falls back to MemberSlopeVector when Slope_PlaneVector has no
            ' length. For members that are not crossarms it comes from the T or L plane vector,
            ' depending on MemDirection.
            If isCrossarm Then

                verticalDirection = Slope_PlaneVector
                If verticalDirection.LengthSquared <= dI Then verticalDirection = MemberSlopeVector(Me)

            ElseIf String.Equals(MemDirection, hd.ij.co()) Then

                verticalDirection = T_PlaneVector

            Else

                verticalDirection = L_PlaneVector

            End If

            For Each flangeMember As Pat_IFC_Member In flangeCandidates

                Dim isArmOffsetMember As Boolean = isCrossarm AndAlso String.Equals(If(MClass, hd.ij.A()), hd.ij.aw()) AndAlso String.Equals(If(flangeMember.MClass, hd.ij.A()), hd.ij.av())

                ' An arm-offset member overrides the thickness, records its WidthA as the arm top
                ' value, becomes OffsetMem, and ends the loop. Any vertical value found earlier is
                ' kept.
                If isArmOffsetMember Then

                    OffsetMem = flangeMember
                    thicknessValue = flangeMember.DesignGroupData.TGProfile.Thickness
                    thicknessSource = flangeMember
                    armTopValue = flangeMember.DesignGroupData.TGProfile.WidthA

                    Exit For

                End If

                Dim isOpposite As Boolean = IsOppositeFlangeSide(FlangeDirection, flangeMember.FlangeDirection)

                Dim skipConnectionOffset As Boolean = False

                ' No connection offset is added when this candidate also connects to the adjacent
                ' member at this end and is a leg slope change or of class hd.ij.ay(), hd.ij.av()
                ' or hd.ij.aw().
                If IsConnectedTo(flangeMember, adjacentMember, True) Then
                    Dim flangeMemberClass As String = If(flangeMember.MClass, hd.ij.A())
                    skipConnectionOffset = (flangeMember.IsLegSlopeChange OrElse
                                            String.Equals(flangeMemberClass, hd.ij.ay()) OrElse
                                            String.Equals(flangeMemberClass, hd.ij.av()) OrElse
                                            String.Equals(flangeMemberClass, hd.ij.aw()))
                End If

                Dim connectionOffset As Decimal = If(skipConnectionOffset, 0D, Me.GetConnectionOffset(flangeMember, sideNode))

                Dim memberOffset As Decimal

                If isCrossarm Then

                    ' For crossarms, an opposite-side member contributes only the negated
                    ' connection offset. A same-side member contributes its thickness plus that
                    ' offset, for example 8 + 2 = 10, against -2 when opposite.
                    memberOffset = If(isOpposite, -connectionOffset, flangeMember.DesignGroupData.TGProfile.Thickness + connectionOffset)

                Else
                    Dim baseDirection As Vector3D

                    ' The candidate's own direction is used for the offset only when it has a
                    ' flange, its class does not contain hd.ij.aR(), and its MemDirection is not
                    ' hd.ij.bM(). The offset is then projected onto this member's direction.
                    If flangeMember.FlangeDirection <> Flange.None AndAlso (InStr(If(flangeMember.MClass, hd.ij.A()), hd.ij.aR(), CompareMethod.Binary) <= 0) AndAlso Not String.Equals(If(flangeMember.MemDirection, hd.ij.A()), hd.ij.bM()) Then
                        baseDirection = GetMemberDir(flangeMember)
                    Else
                        baseDirection = memberDir
                    End If

                    Dim offsetDirection As Vector3D = baseDirection

                    If isOpposite Then
                        memberOffset = ProjectLength(connectionOffset * offsetDirection, memberDir)
                    ElseIf flangeMember.FlangeDirection = Flange.None AndAlso
                           (FlangeDirection = Flange.OTPO OrElse FlangeDirection = Flange.OTPI) Then
                        memberOffset = 0
                    Else
                        memberOffset = ProjectLength((flangeMember.DesignGroupData.TGProfile.Thickness + connectionOffset) * offsetDirection, memberDir)
                    End If
                End If

                If isOpposite Then

                    ' The first opposite-side offset is always taken, and after that the one
                    ' nearest zero wins, so -4 then -2 keeps -2. Same-side offsets keep the
                    ' largest size, so 6 then 10 keeps 10.
                    If (hasOppositeValue = False OrElse Math.Abs(memberOffset) < Math.Abs(thicknessValue)) Then
                        thicknessValue = memberOffset
                        thicknessSource = flangeMember
                        hasOppositeValue = True
                    End If

                Else

                    If Math.Abs(thicknessValue) < Math.Abs(memberOffset) Then
                        thicknessValue = memberOffset
                        thicknessSource = flangeMember
                    End If

                End If

                Dim verticalOffset As Decimal = GetVerticalOffset(flangeMember, sideNode)

                ' The vertical value tracks the largest thickness plus vertical offset among
                ' hd.ij.at() members with exactly this member's FlangeDirection. Because it starts
                ' at 0, only positive sums are recorded.
                If InStr(If(flangeMember.MClass, hd.ij.A()), hd.ij.at(), CompareMethod.Binary) > 0 AndAlso FlangeDirection = flangeMember.FlangeDirection AndAlso verticalValue < (flangeMember.DesignGroupData.TGProfile.Thickness + verticalOffset) Then
                    verticalValue = (flangeMember.DesignGroupData.TGProfile.Thickness + verticalOffset)
                    verticalSource = flangeMember
                End If

            Next

        Else

            ' In the secondary path, when plates sit at this node, members that are not crossarms
            ' accept only ITPI or OTPI candidates.
            Dim hasInnerPlates As Boolean = (sideNode IsNot Nothing) AndAlso allMembers.Any(Function(memberItem As Pat_IFC_Member) IsPlateAtNode(memberItem, sideNode))

            For Each candidateMember As Pat_IFC_Member In candidates

                ' An hd.ij.aw() crossarm takes the first hd.ij.av() candidate on a compatible
                ' flange side and stops. Candidates of any other class fall through to the general
                ' assignment.
                If isCrossarm AndAlso String.Equals(If(MClass, hd.ij.A()), hd.ij.aw()) Then

                    If String.Equals(If(candidateMember.MClass, hd.ij.A()), hd.ij.av()) Then

                        If Not IsSameFlangeSide(FlangeDirection, candidateMember.FlangeDirection) AndAlso
                           Not IsOppositeFlangeSide(FlangeDirection, candidateMember.FlangeDirection) Then
                            Continue For
                        End If

                        OffsetMem = candidateMember
                        thicknessValue = candidateMember.DesignGroupData.TGProfile.Thickness
                        thicknessSource = candidateMember
                        armTopValue = candidateMember.DesignGroupData.TGProfile.WidthA

                        Exit For

                    End If

                ElseIf (Not isCrossarm) AndAlso hasInnerPlates Then

                    If Not (candidateMember.FlangeDirection = Flange.ITPI OrElse
                            candidateMember.FlangeDirection = Flange.OTPI) Then
                        Continue For
                    End If

                End If

                ' The loop does not stop here, so the last accepted candidate sets every value.
                thicknessValue = candidateMember.DesignGroupData.TGProfile.Thickness

                thicknessSource = candidateMember

                verticalValue = GetVerticalOffset(candidateMember, sideNode)

                verticalSource = candidateMember

                ' The vertical offset is adjusted by the candidate's thickness when both members
                ' face their horizontal flange the same way. With offset 20 and thickness 6, it
                ' becomes 14 when neither flange is down and 26 when both are down, and stays 20
                ' when they differ.
                If Not Me.IsHorizontalFlangeDown AndAlso Not candidateMember.IsHorizontalFlangeDown Then
                    verticalValue -= candidateMember.DesignGroupData.TGProfile.Thickness

                ElseIf Me.IsHorizontalFlangeDown AndAlso candidateMember.IsHorizontalFlangeDown Then
                    verticalValue += candidateMember.DesignGroupData.TGProfile.Thickness

                End If

                If isCrossarm Then

                    thicknessDirection = memberDir
                    verticalDirection = Slope_PlaneVector
                    If verticalDirection.LengthSquared <= dI Then verticalDirection = MemberSlopeVector(Me)

                    verticalDirection = -1.0 * verticalDirection

                Else

                    ' Thickness and vertical directions come from the candidate's T vectors when
                    ' its MemDirection equals hd.ij.co(), and from its L vectors otherwise. The
                    ' vertical direction is negated, as it is for crossarms.
                    thicknessDirection = If(String.Equals(If(candidateMember.MemDirection, hd.ij.A()), hd.ij.co()), candidateMember.T_OrthoVector, candidateMember.L_OrthoVector)

                    verticalDirection = -1.0 * If(String.Equals(If(candidateMember.MemDirection, hd.ij.A()), hd.ij.co()), candidateMember.T_PlaneVector, candidateMember.L_PlaneVector)

                End If

            Next

        End If

        result.ThicknessValue = thicknessValue
        result.ThicknessDirection = thicknessDirection
        result.ThicknessSourceMember = thicknessSource
        result.VerticalValue = verticalValue
        result.VerticalDirection = verticalDirection
        result.VerticalSourceMember = verticalSource
        result.ArmTopVerticalValue = armTopValue

        ' The vertical source is preferred as the horizontal contribution when its class contains
        ' hd.ij.at(), ignoring case, and its value is not close to zero. Otherwise the thickness
        ' source is checked the same way. If neither passes, the field keeps its default.
        If verticalSource IsNot Nothing AndAlso InStr(If(verticalSource.MClass, hd.ij.A()), hd.ij.at(), CompareMethod.Text) > 0 AndAlso
           (Math.Abs(verticalValue) > 0.000001D) Then
            result.HorizontalContributionSource = verticalSource
        ElseIf thicknessSource IsNot Nothing AndAlso InStr(If(thicknessSource.MClass, hd.ij.A()), hd.ij.at(), CompareMethod.Text) > 0 AndAlso
               (Math.Abs(thicknessValue) > 0.000001D) Then
            result.HorizontalContributionSource = thicknessSource
        End If

        Return result

    End Function

End Class
