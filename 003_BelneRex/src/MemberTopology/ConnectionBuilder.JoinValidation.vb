' Links members through connection anchors, points connections at merged output members, and
' checks whether two members may be joined at a shared end. A pair check runs in a fixed order:
' class, flanges, material, profile, automatic offset flags and offsets, then surface, end
' geometry and flange vectors at the shared end. Each check returns either the NoError resource
' string or the first failure message, so callers compare against NoError rather than testing for
' an empty result. All point comparisons use a squared-distance tolerance of 0.0004, which is a
' distance of 0.02 in the units of the points.
Option Explicit On
Option Infer On

Imports System.Globalization
Imports System.Windows.Media.Media3D
Imports AlreTor
Imports BelneRex

Namespace MemberTopology
    Partial Friend NotInheritable Class ConnectionBuilder

        ''' <summary>
        ''' For each anchor that refers to another eligible member, projects the anchor point onto
        ''' that member's path, then finds or creates an anchor on that member at the projected
        ''' station. It adds a back reference to the source member and stores the target anchor's ID
        ''' on the original reference. Anchors created on a member that comes later in the list are
        ''' visited when that member's turn comes, so links end up recorded on both sides. An
        ''' existing back reference is matched by panel and member key, which stops duplicates.
        ''' </summary>
        Private Shared Sub ConnectMemberAnchors(ByVal members As IReadOnlyList(Of Pat_IFC_Member))
            '-------------------------------------------------------------------------------------------------------
            For Each member As Pat_IFC_Member In members
                ' The loops walk ToList copies with Nothing treated as empty, so adding anchors or
                ' references inside the loop does not change the sequence being enumerated.
                For Each anchor As IFCMemberConnectionAnchor In (If(member.IFCConnectionAnchors, New List(Of IFCMemberConnectionAnchor)())).ToList()
                    If anchor IsNot Nothing AndAlso anchor.Point IsNot Nothing Then
                        For Each reference As IFCMemberConnectionReference In (If(anchor.Connections, New List(Of IFCMemberConnectionReference)())).ToList()
                            If reference IsNot Nothing Then
                                Dim target As Pat_IFC_Member = members.FirstOrDefault(
                                    Function(m) m IsNot Nothing AndAlso SameMemberKey(m.PanelID, m.MemberNum, reference.PanelID, reference.MemberNum))
                                ' Self-references and ineligible targets are skipped silently, and
                                ' so are keys that match no member in the list.
                                If target IsNot Nothing AndAlso Not ReferenceEquals(target, member) AndAlso IsEligibleMember(target) Then
                                    If target.IFCConnectionAnchors Is Nothing Then
                                        target.IFCConnectionAnchors = New List(Of IFCMemberConnectionAnchor)()
                                    End If

                                    Dim projected As Point3 = Nothing
                                    Dim station As Decimal = 0D
                                    Dim distanceSquared As Decimal = Decimal.MaxValue
                                    ' A failed projection stops the whole pass with an exception
                                    ' instead of leaving a reference without a target.
                                    If Not ProjectOntoPath(target, anchor.Point, station, projected, distanceSquared) Then
                                        Throw New InvalidOperationException(Resources2.ResourceStrings.AnchorProjectionFailed())
                                    End If

                                    ' A squared distance of 0.0004 is 0.02, so the snap is logged
                                    ' only when the anchor had to move more than that onto the
                                    ' target path. The logged value is its square root.
                                    If distanceSquared > 0.0004D Then
                                        DebugLog.WriteDebug(AppGlobals.LoggerFor(Resources2.ResourceStrings.ConnectionLoggerName()),
                                            Resources2.ResourceStrings.AnchorSnapMessage(),
                                            New Object() {member.Name, target.Name, Math.Sqrt(CDbl(distanceSquared)),
                                                          anchor.Point.x, anchor.Point.y, anchor.Point.z,
                                                          projected.x, projected.y, projected.z})
                                    End If

                                    ' Stations within 0.02 count as the same anchor. An existing
                                    ' anchor at 1500.00 is reused for a projected station of
                                    ' 1500.015, but 1500.03 creates a new one. The first match in
                                    ' list order wins.
                                    Dim targetAnchor As IFCMemberConnectionAnchor = target.IFCConnectionAnchors.FirstOrDefault(
                                        Function(a) a IsNot Nothing AndAlso Math.Abs(a.StationMillimeters - station) <= 0.02D)
                                    If targetAnchor Is Nothing Then
                                        ' The station is formatted with the invariant culture, so
                                        ' the anchor ID does not change with the machine's decimal
                                        ' separator.
                                        targetAnchor = New IFCMemberConnectionAnchor() With {
                                            .AnchorID = String.Format(Resources2.ResourceStrings.AnchorIdFormat(), target.TopologyNodeID,
                                                                      station.ToString(Resources2.ResourceStrings.StationFormat(), CultureInfo.InvariantCulture)),
                                            .StationMillimeters = station,
                                            .Point = projected}
                                        target.IFCConnectionAnchors.Add(targetAnchor)
                                    End If

                                    ' The back reference stores the source anchor's ID, which
                                    ' pairs the two anchors with each other.
                                    If Not targetAnchor.Connections.Any(
                                        Function(r) r IsNot Nothing AndAlso SameMemberKey(r.PanelID, r.MemberNum, member.PanelID, member.MemberNum)) Then
                                        targetAnchor.Connections.Add(New IFCMemberConnectionReference() With {
                                            .PanelID = member.PanelID,
                                            .MemberNum = member.MemberNum,
                                            .MClass = member.MClass,
                                            .Surface = DirectCast(member, Pat_Member).Surface,
                                            .TargetAnchorID = anchor.AnchorID})
                                    End If

                                    reference.TargetAnchorID = targetAnchor.AnchorID
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Rewrites each connection to point at its output member, then removes Nothing entries and
        ''' duplicates. The list instance is kept, so anyone holding a reference to it sees the
        ''' result.
        ''' </summary>
        Private Shared Sub RemapConnections(ByVal connections As List(Of IFCMemConnect),
          ByVal origin As Point3,
          ByVal mappings As IReadOnlyList(Of OutputMapping))
            '-------------------------------------------------------------------------------------------------------
            If connections IsNot Nothing Then
                Dim distinct As List(Of IFCMemConnect)
                For i As Integer = 0 To connections.Count - 1
                    ' Each element is replaced by a clone, so the original connection objects are
                    ' not modified.
                    connections(i) = RemapConnection(connections(i), origin, mappings)
                Next

                ' Grouping by panel and member key, ignoring case, keeps the first connection for
                ' each key in list order. Two connections whose members both mapped to the same
                ' output collapse to one.
                distinct = connections.Where(Function(c) c IsNot Nothing).
                    GroupBy(Function(c) BuildPanelMemberKey(c.PanelID, c.MemberNum), StringComparer.OrdinalIgnoreCase).
                    Select(Function(g) g.First()).
                    ToList()
                connections.Clear()
                connections.AddRange(distinct)
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing for Nothing. It returns an unchanged clone when no mapping matches the
        ''' connection's key. Otherwise it returns a clone with panel, member number, class and
        ''' surface taken from the chosen output member.
        ''' </summary>
        Private Shared Function RemapConnection(ByVal connection As IFCMemConnect,
          ByVal origin As Point3,
          ByVal mappings As IReadOnlyList(Of OutputMapping)) As IFCMemConnect
            '-------------------------------------------------------------------------------------------------------
            If connection Is Nothing Then
                Return Nothing
            End If

            Dim copy As IFCMemConnect = connection.Clone()
            Dim mapping As OutputMapping = CreateMemberGroup(copy.PanelID, copy.MemberNum, mappings)
            If mapping Is Nothing Then
                Return copy
            End If

            Dim output As Pat_IFC_Member = PickOutputMember(mapping, origin)
            copy.PanelID = output.PanelID
            copy.MemberNum = output.MemberNum
            copy.MClass = output.MClass
            copy.Surface = DirectCast(output, Pat_Member).Surface
            Return copy
        End Function

        ''' <summary>
        ''' Finds, and does not build, the first mapping whose key matches the given panel and
        ''' member. It returns Nothing when none matches, and treats a Nothing list as empty.
        ''' </summary>
        Private Shared Function CreateMemberGroup(ByVal panelKey As String,
          ByVal memberKey As String,
          ByVal mappings As IEnumerable(Of OutputMapping)) As OutputMapping
            '-------------------------------------------------------------------------------------------------------
            Return If(mappings, Enumerable.Empty(Of OutputMapping)()).FirstOrDefault(
                Function(m) m IsNot Nothing AndAlso SameMemberKey(m.PanelID, m.MemberNum, panelKey, memberKey))
        End Function

        ''' <summary>
        ''' Requires at least one output, because First throws on an empty sequence. With several
        ''' outputs and a known origin, it picks the output whose path passes nearest to the origin.
        ''' OrderBy is stable, so ties keep the order of Outputs.
        ''' </summary>
        Private Shared Function PickOutputMember(ByVal mapping As OutputMapping, ByVal origin As Point3) As Pat_IFC_Member
            '-------------------------------------------------------------------------------------------------------
            If mapping.Outputs.Count = 1 OrElse origin Is Nothing Then
                Return mapping.Outputs.First()
            End If
            ' Outputs whose projection fails sort last, because their distance is
            ' Decimal.MaxValue.
            Return mapping.Outputs.OrderBy(Function(m) NearestEndDistance(m, origin)).First()
        End Function

        ''' <summary>
        ''' Returns the squared distance from the point to its projection on the member's path. This
        ''' is a sort key, not a true distance. A failed projection gives Decimal.MaxValue.
        ''' </summary>
        Private Shared Function NearestEndDistance(ByVal member As Pat_IFC_Member, ByVal point As Point3) As Decimal
            '-------------------------------------------------------------------------------------------------------
            Dim station As Decimal = 0D
            Dim projected As Point3 = Nothing
            Dim distanceSquared As Decimal = Decimal.MaxValue
            If Not ProjectOntoPath(member, point, station, projected, distanceSquared) Then
                Return Decimal.MaxValue
            End If
            Return distanceSquared
        End Function

        ''' <summary>
        ''' Finds the single pair of ports, start or end on each member, whose points lie within
        ''' 0.02 of each other. It then requires the two members to run in opposite directions from
        ''' that shared end and to lie on one line. The ports are assigned only once exactly one
        ''' match is found, so callers must read them only after a NoError result.
        ''' </summary>
        Private Shared Function ValidateEndConnection(ByVal first As Pat_IFC_Member,
          ByVal second As Pat_IFC_Member,
          ByRef firstPort As IFCMemberTopologyPort,
          ByRef secondPort As IFCMemberTopologyPort) As String
            '-------------------------------------------------------------------------------------------------------
            Dim firstDirection As Vector3D
            Dim secondDirection As Vector3D

            ' Broken or too-short chains are rejected first, so GetPortPoint and the direction
            ' lookups below work on usable paths.
            If Not IsContinuousChain(first) OrElse Not IsContinuousChain(second) Then
                Return Resources2.ResourceStrings.ChainNotContinuous()
            End If

            Dim matches As New List(Of KeyValuePair(Of IFCMemberTopologyPort, IFCMemberTopologyPort))()
            For Each candidateFirst As IFCMemberTopologyPort In New IFCMemberTopologyPort() {IFCMemberTopologyPort.Start, IFCMemberTopologyPort.End}
                For Each candidateSecond As IFCMemberTopologyPort In New IFCMemberTopologyPort() {IFCMemberTopologyPort.Start, IFCMemberTopologyPort.End}
                    If ArePointsClose(GetPortPoint(first, candidateFirst), GetPortPoint(second, candidateSecond)) Then
                        matches.Add(New KeyValuePair(Of IFCMemberTopologyPort, IFCMemberTopologyPort)(candidateFirst, candidateSecond))
                    End If
                Next
            Next

            ' Two or more matches happen when the members meet at both ends, or when a member's
            ' own ends lie within 0.02 of each other. In that case the join end is ambiguous and
            ' is refused.
            If matches.Count = 0 Then
                Return Resources2.ResourceStrings.NoSharedEnd()
            ElseIf matches.Count > 1 Then
                Return Resources2.ResourceStrings.MultipleSharedEnds()
            End If

            firstPort = matches(0).Key
            secondPort = matches(0).Value
            If Not TryGetDirection(first, firstPort, firstDirection) OrElse Not TryGetDirection(second, secondPort, secondDirection) Then
                Return Resources2.ResourceStrings.DirectionUnavailable()
            End If

            Dim dot As Double = Vector3D.DotProduct(firstDirection, secondDirection)
            ' Accepts only a dot product within 0.000001 of -1. A value of -0.9999995 passes. A
            ' value of 1 fails because dot is not negative, and 0.5 fails on the magnitude test.
            If Math.Abs(Math.Abs(dot) - 1.0) > 0.000001 OrElse dot >= 0.0 Then
                Return Resources2.ResourceStrings.NotCollinear()
            End If

            ' Removes the component of the gap between the port points that lies along the first
            ' direction. What remains is the sideways offset, which must be no more than 1.0E-12
            ' squared, or 0.000001 in length.
            Dim offset As Vector3D = GetPortPoint(second, secondPort) - GetPortPoint(first, firstPort)
            Dim along As Double = Vector3D.DotProduct(offset, firstDirection)
            Dim perpendicular As Vector3D = offset - firstDirection * along
            If perpendicular.LengthSquared > 1.0E-12 Then
                Return Resources2.ResourceStrings.NotCollinear()
            End If
            Return Resources2.ResourceStrings.NoError()
        End Function

        ''' <summary>
        ''' Order matters: a Nothing member, then anything other than exactly one segment and one
        ''' ordered traversal, then a broken chain or a length of 0.02 or less. Each condition gets
        ''' its own message.
        ''' </summary>
        Private Shared Function ValidateSingleSegment(ByVal member As Pat_IFC_Member) As String
            '-------------------------------------------------------------------------------------------------------
            If member Is Nothing Then
                Return Resources2.ResourceStrings.MemberMissing()
            ElseIf member.IFCSegments Is Nothing OrElse member.IFCSegments.Count <> 1 OrElse member.GetOrderedIFCPath().Count <> 1 Then
                Return Resources2.ResourceStrings.NotSingleSegment()
            ElseIf Not IsContinuousChain(member) OrElse GetPathLength(member) <= 0.02D Then
                Return Resources2.ResourceStrings.SegmentTooShort()
            End If
            Return Resources2.ResourceStrings.NoError()
        End Function

        ''' <summary>
        ''' The order of checks decides which message is reported when several properties differ.
        ''' Class is reported before flanges, flanges before material, and material before profile,
        ''' flags and offsets.
        ''' </summary>
        Private Shared Function ValidateMemberPair(ByVal first As Pat_IFC_Member,
          ByVal second As Pat_IFC_Member) As String
            '-------------------------------------------------------------------------------------------------------
            If first Is Nothing OrElse second Is Nothing Then
                Return Resources2.ResourceStrings.PairMissing()
            ElseIf Not EqualsIgnoreCase(first.MClass, second.MClass) Then
                Return Resources2.ResourceStrings.ClassMismatch()
            ElseIf first.FlangeDirection <> second.FlangeDirection OrElse
                first.DefaultFlangeDirection <> second.DefaultFlangeDirection OrElse
                (first.IsReverseFlange <> second.IsReverseFlange AndAlso Not AreBackToBackCompatible(first, second)) Then
                Return Resources2.ResourceStrings.FlangeDirectionMismatch()
            ElseIf first.IsFlangeABSwapped <> second.IsFlangeABSwapped Then
                Return Resources2.ResourceStrings.FlangeSwapMismatch()
            ElseIf first.IsHorizontalFlangeDown <> second.IsHorizontalFlangeDown OrElse
                first.IsHorizontalFlangeDownUserDefined <> second.IsHorizontalFlangeDownUserDefined Then
                Return Resources2.ResourceStrings.HorizontalFlangeMismatch()
            ElseIf Not EqualsIgnoreCase(first.Material, second.Material) OrElse
                Not EqualsIgnoreCase(DirectCast(first, Pat_Member).DesignType, DirectCast(second, Pat_Member).DesignType) OrElse
                Not EqualsIgnoreCase(DirectCast(first, Pat_Member).SteelCode, DirectCast(second, Pat_Member).SteelCode) Then
                Return Resources2.ResourceStrings.MaterialMismatch()
            End If

            Dim profileMessage As String = DescribeProfileDifference(first, second)
            If profileMessage <> Resources2.ResourceStrings.NoError() Then
                Return profileMessage
            End If

            ' The automatic offset flags must match exactly before offsets are compared, so the
            ' offset check below can read the flags from the first member alone.
            If first.IsBackmarkEnabled <> second.IsBackmarkEnabled OrElse
                first.IsAutoStartThicknessOffsetEnabled <> second.IsAutoStartThicknessOffsetEnabled OrElse
                first.IsAutoEndThicknessOffsetEnabled <> second.IsAutoEndThicknessOffsetEnabled OrElse
                first.IsAutoAxisStartOffsetEnabled <> second.IsAutoAxisStartOffsetEnabled OrElse
                first.IsAutoAxisEndOffsetEnabled <> second.IsAutoAxisEndOffsetEnabled Then
                Return Resources2.ResourceStrings.AutoOffsetFlagMismatch()
            End If

            Dim backToBack As Boolean = AreBackToBackCompatible(first, second)
            ' A differing offset is tolerated only when the members are back-to-back compatible
            ' and the matching automatic flag is on. For example, start thickness offsets of 5 and
            ' 8 pass only if backToBack is True and IsAutoStartThicknessOffsetEnabled is set.
            ' Otherwise the result is OffsetMismatch.
            If (first.UI_StartThicknessOffset <> second.UI_StartThicknessOffset AndAlso (Not backToBack OrElse Not first.IsAutoStartThicknessOffsetEnabled)) OrElse
                (first.UI_EndThicknessOffset <> second.UI_EndThicknessOffset AndAlso (Not backToBack OrElse Not first.IsAutoEndThicknessOffsetEnabled)) OrElse
                (first.UI_AxisStartOffset <> second.UI_AxisStartOffset AndAlso (Not backToBack OrElse Not first.IsAutoAxisStartOffsetEnabled)) OrElse
                (first.UI_AxisEndOffset <> second.UI_AxisEndOffset AndAlso (Not backToBack OrElse Not first.IsAutoAxisEndOffsetEnabled)) Then
                Return Resources2.ResourceStrings.OffsetMismatch()
            End If
            Return Resources2.ResourceStrings.NoError()
        End Function

        ''' <summary>
        ''' Every join kind requires back-to-back members and matching segment flanges. Only Merge
        ''' also requires an identical profile and design group, and that check runs before the
        ''' flange check, so a Merge reports a profile difference first.
        ''' </summary>
        Private Shared Function ValidateJoinKind(ByVal kind As IFCMemberTopologyOperationKind,
          ByVal first As Pat_IFC_Member,
          ByVal second As Pat_IFC_Member) As String
            '-------------------------------------------------------------------------------------------------------
            If Not AreBackToBack(first, second) Then
                Return Resources2.ResourceStrings.NotBackToBack()
            End If

            If kind = IFCMemberTopologyOperationKind.Merge Then
                Dim profileMessage As String = DescribeProfileDifference(first, second)
                If profileMessage <> Resources2.ResourceStrings.NoError() Then
                    Return profileMessage
                End If
            End If
            Return ValidateSegmentFlanges(first, second)
        End Function

        ''' <summary>
        ''' Returns NoError when the angle sections match ignoring case and the design groups are
        ''' equivalent. Otherwise it returns a formatted message with both names and angle sizes.
        ''' The null-conditional chain passes Nothing to the format when a design group or profile
        ''' is missing.
        ''' </summary>
        Private Shared Function DescribeProfileDifference(ByVal first As Pat_IFC_Member,
          ByVal second As Pat_IFC_Member) As String
            '-------------------------------------------------------------------------------------------------------
            If EqualsIgnoreCase(first.UI_AngleSection, second.UI_AngleSection) AndAlso SameDesignGroup(first.DesignGroupData, second.DesignGroupData) Then
                Return Resources2.ResourceStrings.NoError()
            End If
            Return String.Format(Resources2.ResourceStrings.ProfileMismatchFormat(),
                first.Name, first.DesignGroupData?.TGProfile?.AngleSize,
                second.Name, second.DesignGroupData?.TGProfile?.AngleSize)
        End Function

        ''' <summary>
        ''' Needs all four start and end nodes. It asks the first member about the pair at each of
        ''' its own two ends and accepts either.
        ''' </summary>
        Private Shared Function AreBackToBack(ByVal first As Pat_IFC_Member,
          ByVal second As Pat_IFC_Member) As Boolean
            '-------------------------------------------------------------------------------------------------------
            If first Is Nothing OrElse second Is Nothing Then
                Return False
            ElseIf first.PG_StartNode Is Nothing OrElse first.PG_EndNode Is Nothing OrElse
                second.PG_StartNode Is Nothing OrElse second.PG_EndNode Is Nothing Then
                Return False
            End If
            Return first.IsBackToBackPair(second, first.PG_StartNode) OrElse first.IsBackToBackPair(second, first.PG_EndNode)
        End Function

        ''' <summary>
        ''' True when the members are back to back and their surfaces, shared end and flange vectors
        ''' all agree.
        ''' </summary>
        Private Shared Function AreBackToBackCompatible(ByVal first As Pat_IFC_Member,
          ByVal second As Pat_IFC_Member) As Boolean
            '-------------------------------------------------------------------------------------------------------
            Return AreBackToBack(first, second) AndAlso ValidateSegmentFlanges(first, second) = Resources2.ResourceStrings.NoError()
        End Function

        ''' <summary>
        ''' Checks, in order: that the surfaces match, that there is one collinear shared end, and
        ''' that the flange E and H direction vectors of the segments touching that end point the
        ''' same way. A failure from the end check gets EndConnectionSuffix appended, which sets its
        ''' message apart from the other failures.
        ''' </summary>
        Private Shared Function ValidateSegmentFlanges(ByVal first As Pat_IFC_Member,
          ByVal second As Pat_IFC_Member) As String
            '-------------------------------------------------------------------------------------------------------
            Dim firstPort As IFCMemberTopologyPort
            Dim secondPort As IFCMemberTopologyPort

            If Not Pat_IFC_Member.SurfacesMatch(DirectCast(first, Pat_Member).Surface, DirectCast(second, Pat_Member).Surface) Then
                Return Resources2.ResourceStrings.SurfaceMismatch()
            End If

            Dim endMessage As String = ValidateEndConnection(first, second, firstPort, secondPort)
            If endMessage <> Resources2.ResourceStrings.NoError() Then
                Return endMessage & Resources2.ResourceStrings.EndConnectionSuffix()
            End If

            Dim firstPath As List(Of IFCMemberSegmentTraversal) = first.GetOrderedIFCPath()
            Dim secondPath As List(Of IFCMemberSegmentTraversal) = second.GetOrderedIFCPath()
            ' The segment used is the one at the joined end: the first traversal's segment for a
            ' Start port, and the last traversal's segment for an End port.
            Dim firstSegment As IFCMemberSegment = If(firstPort = IFCMemberTopologyPort.Start, firstPath.First().Segment, firstPath.Last().Segment)
            Dim secondSegment As IFCMemberSegment = If(secondPort = IFCMemberTopologyPort.Start, secondPath.First().Segment, secondPath.Last().Segment)
            Dim firstVectors As Vector3D() = {firstSegment.FlangeE_DirVector, firstSegment.FlangeH_DirVector}
            Dim secondVectors As Vector3D() = {secondSegment.FlangeE_DirVector, secondSegment.FlangeH_DirVector}

            For i As Integer = 0 To firstVectors.Length - 1
                Dim firstVector As Vector3D = firstVectors(i)
                Dim secondVector As Vector3D = secondVectors(i)
                ' NaN, infinite or near-zero vectors are reported before normalizing, since they
                ' have no usable direction.
                If Double.IsNaN(firstVector.LengthSquared) OrElse Double.IsInfinity(firstVector.LengthSquared) OrElse firstVector.LengthSquared <= 1.0E-12 Then
                    Return Resources2.ResourceStrings.FirstFlangeVectorInvalid()
                End If
                If Double.IsNaN(secondVector.LengthSquared) OrElse Double.IsInfinity(secondVector.LengthSquared) OrElse secondVector.LengthSquared <= 1.0E-12 Then
                    Return Resources2.ResourceStrings.SecondFlangeVectorInvalid()
                End If
                ' Vector3D is a structure, so Normalize changes only these local copies and leaves
                ' the segments' stored vectors as they were.
                firstVector.Normalize()
                secondVector.Normalize()
                If Not Pat_Math.EqualApprox(firstVector, secondVector) Then
                    Return Resources2.ResourceStrings.FlangeOrientationMismatch()
                End If
            Next
            Return Resources2.ResourceStrings.NoError()
        End Function

        ''' <summary>
        ''' Pairs each member of the first group with the one member of the second group whose
        ''' segment flanges agree with it. On success it replaces the second group with a dictionary
        ''' that uses the first group's keys. Requires at least two groups.
        ''' </summary>
        Private Shared Function MatchPairedMembers(ByVal groups As IList(Of Dictionary(Of String, Pat_IFC_Member))) As String
            '========================================================================================================
            Dim matched As New Dictionary(Of String, Pat_IFC_Member)(StringComparer.OrdinalIgnoreCase)

            For Each entry As KeyValuePair(Of String, Pat_IFC_Member) In groups(0)
                Dim byPoint As List(Of Pat_IFC_Member) = groups(1).Values.Where(
                    Function(candidate) candidate IsNot Nothing AndAlso ValidateSegmentFlanges(entry.Value, candidate) = Resources2.ResourceStrings.NoError()).ToList()
                ' When there is not exactly one flange match, a unique MemberNum match is used
                ' only to build a more specific message. Nothing is paired in that case.
                If byPoint.Count <> 1 Then
                    Dim byKey As List(Of Pat_IFC_Member) = groups(1).Values.Where(
                        Function(candidate) candidate IsNot Nothing AndAlso EqualsIgnoreCase(candidate.MemberNum, entry.Value.MemberNum)).ToList()
                    If byPoint.Count = 0 AndAlso byKey.Count = 1 Then
                        Return DescribeMembers(New Pat_IFC_Member() {entry.Value, byKey(0)}, False, ValidateSegmentFlanges(entry.Value, byKey(0)))
                    End If
                    Return String.Format(Resources2.ResourceStrings.NoMatchFormat(), entry.Value.Name)
                End If

                ' ContainsValue uses the members' default equality, so one second-group member
                ' claimed by two first-group entries is refused.
                If matched.ContainsValue(byPoint(0)) Then
                    Return Resources2.ResourceStrings.DuplicateMatch()
                End If
                matched.Add(entry.Key, byPoint(0))
            Next

            ' Every member of the second group must have been claimed exactly once. For example,
            ' three entries matching into a group of four fail here.
            If matched.Count <> groups(1).Count Then
                Return Resources2.ResourceStrings.MatchCountMismatch()
            End If
            groups(1) = matched
            Return Resources2.ResourceStrings.NoError()
        End Function

        ''' <summary>
        ''' Both Nothing counts as equal and only one Nothing counts as different. The same rule is
        ''' applied again to the profiles. Strings are compared ignoring case and numeric fields
        ''' must match exactly.
        ''' </summary>
        Private Shared Function SameDesignGroup(ByVal first As DesignGroup,
          ByVal second As DesignGroup) As Boolean
            '-------------------------------------------------------------------------------------------------------
            If first Is Nothing OrElse second Is Nothing Then
                Return first Is second
            ElseIf Not EqualsIgnoreCase(first.SteelType, second.SteelType) OrElse first.HoleCount <> second.HoleCount OrElse first.BoltDia <> second.BoltDia Then
                Return False
            End If

            Dim firstProfile As AnglesDB = first.TGProfile
            Dim secondProfile As AnglesDB = second.TGProfile
            If firstProfile Is Nothing OrElse secondProfile Is Nothing Then
                Return firstProfile Is secondProfile
            End If

            Return EqualsIgnoreCase(firstProfile.PLSAngleType, secondProfile.PLSAngleType) AndAlso
                EqualsIgnoreCase(firstProfile.AngleType, secondProfile.AngleType) AndAlso
                EqualsIgnoreCase(firstProfile.AngleSize, secondProfile.AngleSize) AndAlso
                firstProfile.GrossArea = secondProfile.GrossArea AndAlso
                firstProfile.WidthA = secondProfile.WidthA AndAlso
                firstProfile.WidthB = secondProfile.WidthB AndAlso
                firstProfile.Thickness = secondProfile.Thickness AndAlso
                firstProfile.BM11 = secondProfile.BM11 AndAlso
                firstProfile.BM21 = secondProfile.BM21 AndAlso
                firstProfile.BM22 = secondProfile.BM22 AndAlso
                firstProfile.BM31 = secondProfile.BM31 AndAlso
                firstProfile.BM32 = secondProfile.BM32 AndAlso
                firstProfile.BM33 = secondProfile.BM33 AndAlso
                firstProfile.SpliceGap = secondProfile.SpliceGap AndAlso
                firstProfile.CleatClearance = secondProfile.CleatClearance
        End Function

        ''' <summary>
        ''' A chain is continuous when the ordered path covers every segment with no Nothing entries
        ''' and each traversal starts within 0.02 of where the previous one ends. The total length
        ''' must also exceed 0.02.
        ''' </summary>
        Private Shared Function IsContinuousChain(ByVal member As Pat_IFC_Member) As Boolean
            '-------------------------------------------------------------------------------------------------------
            If member Is Nothing OrElse member.IFCSegments Is Nothing OrElse Not member.IFCSegments.Any() Then
                Return False
            End If

            Dim path As List(Of IFCMemberSegmentTraversal) = member.GetOrderedIFCPath()
            ' A path shorter than the segment list means some segments could not be placed in the
            ' ordering.
            If path.Count <> member.IFCSegments.Count OrElse path.Any(Function(t) t Is Nothing OrElse t.Segment Is Nothing) Then
                Return False
            End If

            For i As Integer = 1 To path.Count - 1
                If Not ArePointsClose(path(i - 1).GetEndPoint(), path(i).GetStartPoint()) Then
                    Return False
                End If
            Next
            Return GetPathLength(member) > 0.02D
        End Function

        ''' <summary>
        ''' Start returns the first traversal's start point, and any other port returns the last
        ''' traversal's end point. Nothing is returned for a Nothing member or an empty path.
        ''' </summary>
        Private Shared Function GetPortPoint(ByVal member As Pat_IFC_Member,
          ByVal port As IFCMemberTopologyPort) As Point3
            '-------------------------------------------------------------------------------------------------------
            If member Is Nothing Then
                Return Nothing
            End If

            Dim path As List(Of IFCMemberSegmentTraversal) = member.GetOrderedIFCPath()
            If Not path.Any() Then
                Return Nothing
            End If
            Return If(port = IFCMemberTopologyPort.Start, path.First().GetStartPoint(), path.Last().GetEndPoint())
        End Function

        ''' <summary>
        ''' Sums the straight-line distance between each traversal's start and end points.
        ''' Traversals (0,0,0)→(3,4,0) and (3,4,0)→(3,4,12) give 5 + 12 = 17. A missing point makes
        ''' the whole length 0, which then fails the 0.02 minimum in the callers.
        ''' </summary>
        Private Shared Function GetPathLength(ByVal member As Pat_IFC_Member) As Decimal
            '-------------------------------------------------------------------------------------------------------
            If member Is Nothing Then
                Return 0D
            End If

            Dim total As Decimal = 0D
            For Each traversal As IFCMemberSegmentTraversal In member.GetOrderedIFCPath()
                Dim startPoint As Point3 = traversal.GetStartPoint()
                Dim endPoint As Point3 = traversal.GetEndPoint()
                If startPoint Is Nothing OrElse endPoint Is Nothing Then
                    Return 0D
                End If
                total += startPoint.Distance(endPoint.x, endPoint.y, endPoint.z)
            Next
            Return total
        End Function

        ''' <summary>
        ''' The squared-distance limit of 0.0004 is a distance of 0.02. A Nothing point never counts
        ''' as close, so a missing port cannot produce a shared-end match.
        ''' </summary>
        Private Shared Function ArePointsClose(ByVal first As Point3,
          ByVal second As Point3) As Boolean
            '-------------------------------------------------------------------------------------------------------
            If first Is Nothing OrElse second Is Nothing Then
                Return False
            End If
            Return first.DistanceSquared(second) <= 0.0004D
        End Function

    End Class
End Namespace
