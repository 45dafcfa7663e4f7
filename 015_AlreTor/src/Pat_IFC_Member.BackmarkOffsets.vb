' Moves member ends between their stored coordinates and points offset by the profile's FirstBM
' backmark, and pulls brace ends onto common working points at shared nodes.
' ApplyFirstBackmarkOffset and ApplyBraceCommonPointOffset both start from GetBackmarkEndpoints,
' adjust those points, then write the result back; the brace path sets a per-end flag so a later
' call for the same end returns early. Predicates for surface alignment, panel membership, slope
' changes and exclusions decide which ends may be snapped to node elevation. Projection helpers
' interpolate offsets and thickness at a node's projected position along a member. Node
' coordinates are multiplied by 1000 wherever they meet member coordinates.
Imports System.ComponentModel

Partial Public Class Pat_IFC_Member
    Inherits Pat_Member
    Implements IDisposable, INotifyPropertyChanged

    'Temporary Storage Values for Future Use
    Private FlangeDistance As Decimal 'flange distance from top flange to bottom flange for W shapes
    ''' <summary>
    ''' Read by GetThicknessRatioAtNode as the length at one end of a member over which the
    ''' thickness ratio stays pinned at 0 or 1, and added to one end's offset in
    ''' GetThicknessOffsetAtNode.
    ''' </summary>
    Private LocalPlateThickness As Decimal 'Local Plate Thickness for Shear Connection without top and bottom flanges
    'This has to be its own stored values
    Private StoredStartPoint As Point3
    ''' <summary>
    ''' A non-Nothing stored point is what makes ApplyFirstBackmarkOffset apply the matching stored
    ''' offset; the point's coordinates are not read in this part of the class.
    ''' </summary>
    Private StoredEndPoint As Point3
    ''' <summary>
    ''' Passed to ApplyStoredEndOffset for the start side, but only when StoredStartPoint is set.
    ''' </summary>
    Private StoredStartOffset As Decimal
    Private StoredEndOffset As Decimal

    Private StatusFlag As Boolean
    ''' <summary>
    ''' Used both on squared vector lengths and on single Z components, so it guards against
    ''' near-zero lengths and against division by a near-zero Z.
    ''' </summary>
    Private Const VectorTolerance As Double = 0.000000000001

    ''' <summary>
    ''' Shifts both ends onto the backmark line, lets AdjustBackmarkEndpoints and any stored end
    ''' offsets move them, then subtracts the backmark again so the member keeps its own line
    ''' coordinates. If neither step changes the points, the ends come back exactly where they were.
    ''' </summary>
    Private Sub ApplyFirstBackmarkOffset(ByVal bendStartValue As Decimal, ByVal bendEndValue As Decimal)
        'this happens after gusset plate has been built
        'this is for beam cope girt
        Dim backmark As Decimal
        ' Returns without changing anything when the member is not eligible or has no profile,
        ' because FirstBM is read from DesignGroupData.TGProfile.
        If Not CanApplyBackmarkOffset() Then Return
        If DesignGroupData Is Nothing OrElse DesignGroupData.TGProfile Is Nothing Then
            Return
        End If

        Dim startPoint As New Point3()
        Dim endPoint As New Point3()
        Me.GetBackmarkEndpoints(Me, startPoint, endPoint, backmark)

        Me.AdjustBackmarkEndpoints(startPoint, endPoint)

        ' Each stored offset is applied to one point against an untouched copy of the other. That
        ' way the start offset is worked out from the end's position before the end offset moves
        ' it, and the reverse holds for the end offset.
        Dim startCopy As New Point3(startPoint)
        Dim endCopy As New Point3(endPoint)
        If StoredStartPoint IsNot Nothing Then Me.ApplyStoredEndOffset(startPoint, endCopy, True, StoredStartOffset)
        If StoredEndPoint IsNot Nothing Then Me.ApplyStoredEndOffset(startCopy, endPoint, False, StoredEndOffset)

        Dim startDirection As Windows.Media.Media3D.Vector3D = Me.GetBackmarkDirection(True)
        Dim endDirection As Windows.Media.Media3D.Vector3D = Me.GetBackmarkDirection(False)

        ' The direction is read again after the adjustments, and the backmark is subtracted along
        ' it. This reverses the addition made in GetBackmarkEndpoints.
        StartX = startPoint.x - backmark * startDirection.X
        EndX = endPoint.x - backmark * endDirection.X
        StartY = startPoint.y - backmark * startDirection.Y
        EndY = endPoint.y - backmark * endDirection.Y
        StartZ = startPoint.z - backmark * startDirection.Z
        EndZ = endPoint.z - backmark * endDirection.Z

        ' Pending common-point offsets are cleared before the member is resynced, so the resync
        ' starts from the new endpoints.
        ClearPendingCommonPointBackmarkOffsets()
        SyncMemberFromEndpoints()
        ' Bend connecting points are recomputed only for the two member classes returned by
        ' hd.ij.av() and hd.ij.aw().
        If MClass = hd.ij.av() Or MClass = hd.ij.aw() Then
            SetBendConnectingPoints(bendStartValue, bendEndValue)
        End If

    End Sub

    ''' <summary>
    ''' Returns the zero vector when either point is Nothing or when the two points nearly coincide,
    ''' so callers get no NaN from normalizing a zero-length vector.
    ''' </summary>
    Private Shared Function GetUnitDirection(ByVal fromPoint As Point3, ByVal toPoint As Point3) As Windows.Media.Media3D.Vector3D
        Dim direction As New Windows.Media.Media3D.Vector3D(0, 0, 0)

        If fromPoint Is Nothing OrElse toPoint Is Nothing Then
            Return direction
        End If

        direction = toPoint - fromPoint
        If direction.LengthSquared <= VectorTolerance Then
            Return New Windows.Media.Media3D.Vector3D(0, 0, 0)
        End If

        direction.Normalize()
        Return direction
    End Function

    ''' <summary>
    ''' Reads the profile of target, not Me, so the brace path can use this on another member. The
    ''' caller must ensure target.DesignGroupData.TGProfile is set. Each end is pushed FirstBM units
    ''' along its own backmark direction; for example, FirstBM 40 with direction (0,0,1) raises
    ''' StartZ by 40.
    ''' </summary>
    Private Sub GetBackmarkEndpoints(ByVal target As Pat_IFC_Member, ByRef startPoint As Point3, ByRef endPoint As Point3, ByRef backmark As Decimal)
        backmark = target.DesignGroupData.TGProfile.FirstBM
        Dim startDirection As Windows.Media.Media3D.Vector3D = target.GetBackmarkDirection(True)
        Dim endDirection As Windows.Media.Media3D.Vector3D = target.GetBackmarkDirection(False)
        startPoint = New Point3(target.StartX + backmark * startDirection.X, target.StartY + backmark * startDirection.Y, target.StartZ + backmark * startDirection.Z, hd.ij.A())
        endPoint = New Point3(target.EndX + backmark * endDirection.X, target.EndY + backmark * endDirection.Y, target.EndZ + backmark * endDirection.Z, hd.ij.A())
    End Sub

    ''' <summary>
    ''' Returns the shift along the member's plane vector that takes the backmarked end, plus
    ''' offset, up or down to the node's elevation. In VB, Return Nothing for a Vector3D gives the
    ''' zero vector, so every early exit means no shift.
    ''' </summary>
    Private Function GetPlaneOffsetToNode(ByVal offset As Windows.Media.Media3D.Vector3D, ByVal isStart As Boolean) As Windows.Media.Media3D.Vector3D
        If Not IsElevationAdjustable(Me) OrElse DesignGroupData Is Nothing OrElse DesignGroupData.TGProfile Is Nothing Then Return Nothing

        ' The transverse plane vector is used when MemDirection equals hd.ij.co(); otherwise the
        ' longitudinal one is used.
        Dim planeVector As Windows.Media.Media3D.Vector3D = If(MemDirection = hd.ij.co(), T_PlaneVector, L_PlaneVector)
        ' A zero or horizontal plane vector cannot change elevation, and its Z would be the
        ' divisor below, so no shift is returned.
        If planeVector.LengthSquared <= VectorTolerance OrElse Math.Abs(planeVector.Z) <= VectorTolerance Then Return Nothing

        Dim node As Pat_Node = If(isStart, PG_StartNode, PG_EndNode)
        If node Is Nothing Then Return Nothing

        Dim backmark As Double = DesignGroupData.TGProfile.FirstBM
        Dim endPoint As Point3 = If(isStart, New Point3(StartX, StartY, StartZ, hd.ij.A()), New Point3(EndX, EndY, EndZ, hd.ij.A()))
        Dim segment As IFCMemberSegment = Me.GetEndSegment(isStart)
        ' With no end segment, the flange term adds nothing to the elevation.
        Dim flangeDirection As Windows.Media.Media3D.Vector3D = If(segment Is Nothing, New Windows.Media.Media3D.Vector3D(0, 0, 0), segment.FlangeE_DirVector)
        ' The vertical gap is divided by planeVector.Z, so the scaled vector's Z equals the gap
        ' exactly. For example, a gap of 50 with plane vector (0.6,0,0.8) gives scale 62.5 and
        ' shift (37.5,0,50).
        Return (node.z * 1000D - (endPoint.z + offset.Z + backmark * flangeDirection.Z)) / planeVector.Z * planeVector
    End Function

    ''' <summary>
    ''' True for a member of the class that contains hd.ij.at() with hd.ij.BR() in its Surface, or
    ''' for any member that IsSurfaceAlignedMember accepts. Members excluded by
    ''' IsExcludedPanelMember are rejected first.
    ''' </summary>
    Private Function IsElevationAdjustable(ByVal target As Pat_IFC_Member) As Boolean
        If target Is Nothing OrElse IsExcludedPanelMember(target) Then Return False

        If InStr(target.MClass, hd.ij.at()) > 0 AndAlso target.Surface IsNot Nothing AndAlso target.Surface.Contains(hd.ij.BR()) Then
            Return True
        End If

        Return IsSurfaceAlignedMember(target)
    End Function

    ''' <summary>
    ''' A member is surface-aligned when its Surface contains hd.ij.Bg() and its MClass does not
    ''' contain hd.ij.aR().
    ''' </summary>
    Private Function IsSurfaceAlignedMember(ByVal target As Pat_IFC_Member) As Boolean
        If target Is Nothing OrElse IsExcludedPanelMember(target) Then Return False

        Return target.Surface IsNot Nothing AndAlso target.Surface.Contains(hd.ij.Bg()) AndAlso InStr(target.MClass, hd.ij.aR()) = 0
    End Function

    ''' <summary>
    ''' Drops or raises point to the node's elevation and slides it along direction, so it stays on
    ''' the same line. If direction is horizontal, only z changes.
    ''' </summary>
    Private Sub SnapPointToNodeElevation(ByVal members As System.Collections.ObjectModel.ObservableCollection(Of Pat_IFC_Member),
                  ByVal target As Pat_IFC_Member,
                  ByRef point As Point3,
                  ByVal direction As Windows.Media.Media3D.Vector3D,
                  ByVal skipSnap As Boolean,
                  ByVal isStart As Boolean,
                  Optional ByVal findMember As System.Func(Of IFCMemConnect, Pat_IFC_Member) = Nothing)

        ' Any one condition stops the snap: the caller's skipSnap flag, an exclusion for this end,
        ' a member that is not surface-aligned, or no point.
        If skipSnap OrElse IsSnapExcluded(members, target, isStart, findMember) OrElse Not IsSurfaceAlignedMember(target) OrElse point Is Nothing Then Return

        Dim node As Pat_Node = If(isStart, target.PG_StartNode, target.PG_EndNode)
        If node Is Nothing Then Return

        Dim nodeElevation As Decimal = node.z * 1000D
        Dim rise As Decimal = nodeElevation - point.z
        ' z is set before the horizontal check on purpose, so a horizontal direction still gets
        ' the new elevation.
        point.z = nodeElevation
        If Math.Abs(direction.Z) <= VectorTolerance Then Return

        ' Example: point z 100, node z 0.2 (so 200), direction (0.6,0,0.8). The rise is 100 and
        ' the factor is 125, so x grows by 75 and y is unchanged.
        Dim factor As Double = rise / direction.Z
        point.x += CDec(factor * direction.X)
        point.y += CDec(factor * direction.Y)
    End Sub

    ''' <summary>
    ''' A Nothing target is reported as not excluded. Excluded panel members are always excluded.
    ''' The class from hd.ij.av() is always excluded. The class from hd.ij.at() is excluded only
    ''' when it has a CommonArmBotMem or a leg slope change at this end. Every other class is not
    ''' excluded.
    ''' </summary>
    Private Shared Function IsSnapExcluded(ByVal members As System.Collections.ObjectModel.ObservableCollection(Of Pat_IFC_Member),
                              ByVal target As Pat_IFC_Member,
                              ByVal isStart As Boolean,
                              Optional ByVal findMember As System.Func(Of IFCMemConnect, Pat_IFC_Member) = Nothing) As Boolean
        If target Is Nothing Then Return False
        If IsExcludedPanelMember(target) Then Return True

        Select Case If(target.MClass, hd.ij.A())
            Case hd.ij.av()
                Return True
            Case hd.ij.at()
                Return target.CommonArmBotMem IsNot Nothing OrElse target.HasLegSlopeChangeAtEnd(members, isStart, findMember)
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Checks three groups in turn and stops at the first excluded one: this member's own end, each
    ''' related member at its side of commonNode, and every member listed for commonNode in
    ''' connectionsByNode.
    ''' </summary>
    Private Function IsSnapExcludedAtNode(ByVal members As System.Collections.ObjectModel.ObservableCollection(Of Pat_IFC_Member),
                       ByVal connectionsByNode As Dictionary(Of String, List(Of IFCMemConnect)),
                       ByVal commonNode As Pat_Node,
                       ByVal isStart As Boolean,
                       ByVal relatedMembers As List(Of Pat_IFC_Member),
                       Optional ByVal findMember As System.Func(Of IFCMemConnect, Pat_IFC_Member) = Nothing) As Boolean

        Dim relatedIsStart As Boolean
        Dim connectedIsStart As Boolean
        If commonNode Is Nothing Then Return False
        If IsSnapExcluded(members, Me, isStart, findMember) Then Return True

        If relatedMembers IsNot Nothing Then
            For Each related As Pat_IFC_Member In relatedMembers
                If related IsNot Nothing AndAlso related.TryGetMemberSideAtCommonNode(commonNode, relatedIsStart) AndAlso IsSnapExcluded(members, related, relatedIsStart, findMember) Then
                    Return True
                End If
            Next
        End If

        ' The related-member check above still runs without members or connectionsByNode; only the
        ' node connection scan needs them.
        If members Is Nothing OrElse connectionsByNode Is Nothing Then Return False

        Dim nodeKey As String = GetNodeKey(commonNode)
        ' A node with an empty key, or with no entry in the dictionary, has no connections to
        ' scan.
        If nodeKey = hd.ij.A() OrElse Not connectionsByNode.ContainsKey(nodeKey) Then Return False

        For Each connection As IFCMemConnect In connectionsByNode(nodeKey)
            If connection Is Nothing Then Continue For

            Dim connected As Pat_IFC_Member = If(findMember Is Nothing,
                                          members.FirstOrDefault(Function(candidate) candidate.MemberNum = connection.MemberNum AndAlso candidate.PanelID = connection.PanelID),
                                          findMember(connection))
            ' If the lookup fails but the connection names this member, Me is used, so this
            ' member's own entry is still checked.
            If connected Is Nothing AndAlso connection.MemberNum = MemberNum AndAlso connection.PanelID = PanelID Then
                connected = Me
            End If

            ' A connected member counts only if it touches the same node, is compatible there, and
            ' its side at that node can be found. Then that side is tested with IsSnapExcluded.
            If connected IsNot Nothing AndAlso AreConnectedAtNode(Me, connected, commonNode) AndAlso Me.IsCompatibleAtNode(connected, commonNode) AndAlso connected.TryGetMemberSideAtCommonNode(commonNode, connectedIsStart) AndAlso IsSnapExcluded(members, connected, connectedIsStart, findMember) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Projects the node onto the member's node-to-node line and returns the parameter clamped to
    ''' 0..1. It returns -1 when a node is missing or the line has almost no length. Example: nodes
    ''' (0,0,0) to (10,0,0) and node (4,3,0) give 40/100 = 0.4; node (-2,0,0) gives 0.
    ''' </summary>
    Private Function GetProjectionRatio(ByVal target As Pat_IFC_Member, ByVal node As Pat_Node) As Decimal
        If target Is Nothing OrElse node Is Nothing Then Return -1D

        ' Panel-group nodes are preferred, with the plain StartNode and EndNode as fallbacks.
        Dim firstNode As Pat_Node = If(target.PG_StartNode, target.StartNode)
        Dim lastNode As Pat_Node = If(target.PG_EndNode, target.EndNode)
        If firstNode Is Nothing OrElse lastNode Is Nothing Then Return -1D

        Dim deltaX As Decimal = lastNode.x - firstNode.x
        Dim deltaY As Decimal = lastNode.y - firstNode.y
        Dim deltaZ As Decimal = lastNode.z - firstNode.z
        Dim lengthSquared As Decimal = deltaX * deltaX + deltaY * deltaY + deltaZ * deltaZ
        If lengthSquared <= 0.000000000001D Then Return -1D

        Dim ratio As Decimal = ((node.x - firstNode.x) * deltaX + (node.y - firstNode.y) * deltaY + (node.z - firstNode.z) * deltaZ) / lengthSquared
        If ratio < 0D Then
            Return 0D
        ElseIf ratio > 1D Then
            Return 1D
        Else
            Return ratio
        End If
    End Function

    Private Function GetNeutralLinePointAtNode(ByVal target As Pat_IFC_Member, ByVal node As Pat_Node) As Point3
        If target Is Nothing Then Return New Point3(0D, 0D, 0D, hd.ij.A())

        Dim ratio As Decimal = Me.GetProjectionRatio(target, node)
        If ratio < 0D Then
            Return New Point3(target.ASX, target.ASY, target.ASZ, hd.ij.A())
        End If

        Return New Point3(target.ASX + ratio * (target.AEX - target.ASX),
                          target.ASY + ratio * (target.AEY - target.ASY),
                          target.ASZ + ratio * (target.AEZ - target.ASZ), hd.ij.A())
    End Function

    ''' <summary>
    ''' Same interpolation for the applied vertical offsets. For example, start 10, end 30 and ratio
    ''' 0.25 give 15. The start offset is used when no ratio can be found.
    ''' </summary>
    Private Function GetVerticalOffsetAtNode(ByVal target As Pat_IFC_Member, ByVal node As Pat_Node) As Decimal
        If target Is Nothing Then Return 0D

        Dim ratio As Decimal = Me.GetProjectionRatio(target, node)
        If ratio < 0D Then
            Return target.AppliedStartVerticalOffset
        End If

        Return target.AppliedStartVerticalOffset + ratio * (target.AppliedEndVerticalOffset - target.AppliedStartVerticalOffset)
    End Function

    ''' <summary>
    ''' For the classes from hd.ij.aw() and hd.ij.av() that have a FlangeDistance, the plain ratio
    ''' is remapped. The ratio is held at 0 (or at 1 when IsReverseFlange) within FlangeDistance of
    ''' one end, then runs linearly over the remaining taper length. All other members get the plain
    ''' ratio, including -1.
    ''' </summary>
    Private Function GetThicknessRatioAtNode(ByVal target As Pat_IFC_Member, ByVal node As Pat_Node) As Decimal
        If target Is Nothing Then Return -1D

        Dim ratio As Decimal = Me.GetProjectionRatio(target, node)
        If ratio < 0D Then Return ratio
        If Not String.Equals(If(target.MClass, hd.ij.A()), hd.ij.aw()) AndAlso
                Not String.Equals(If(target.MClass, hd.ij.A()), hd.ij.av()) Then Return ratio
        If target.FlangeDistance <= 0D OrElse target.StartNode Is Nothing OrElse target.EndNode Is Nothing Then Return ratio

        ' Node distance is scaled by 1000 so it matches FlangeDistance, which is in member
        ' coordinates.
        Dim memberLength As Decimal = target.StartNode.Distance(target.EndNode) * 1000D
        Dim taperLength As Decimal = memberLength - target.FlangeDistance
        If memberLength <= 0.000000000001D OrElse taperLength <= 0.000000000001D Then Return ratio

        ' Example, not reversed: length 5000, FlangeDistance 1000, taper 4000. A ratio of 0.5
        ' gives 2500/4000 = 0.625, and 1 - 0.625 = 0.375. Any ratio at or below 0.2 clamps to 1
        ' and returns 0.
        Dim taperRatio As Decimal = If(target.IsReverseFlange, ratio * memberLength, (1D - ratio) * memberLength) / taperLength
        If taperRatio < 0D Then
            taperRatio = 0D
        ElseIf taperRatio > 1D Then
            taperRatio = 1D
        End If
        Return If(target.IsReverseFlange, taperRatio, 1D - taperRatio)
    End Function

    ''' <summary>
    ''' Builds start and end thickness offsets and interpolates between them with the flange-aware
    ''' ratio.
    ''' </summary>
    Private Function GetThicknessOffsetAtNode(ByVal target As Pat_IFC_Member, ByVal node As Pat_Node) As Decimal
        If target Is Nothing Then Return 0D

        Dim startOffset As Decimal = target.AppliedStartThicknessOffset
        Dim endOffset As Decimal = target.AppliedEndThicknessOffset
        ' When neither end has its own offset, the single AppliedThicknessOffset is used for both
        ' ends.
        If startOffset = 0D AndAlso endOffset = 0D AndAlso target.AppliedThicknessOffset <> 0D Then
            startOffset = target.AppliedThicknessOffset
            endOffset = target.AppliedThicknessOffset
        End If

        If String.Equals(If(target.MClass, hd.ij.A()), hd.ij.aw()) OrElse
                String.Equals(If(target.MClass, hd.ij.A()), hd.ij.av()) Then
            ' LocalPlateThickness goes on the start unless IsReverseFlange, in which case it goes
            ' on the end. Example: uniform 10, plate 6, not reversed gives start 16 and end 10. A
            ' ratio of 0.375 then yields 16 - 2.25 = 13.75.
            If target.IsReverseFlange Then
                endOffset += target.LocalPlateThickness
            Else
                startOffset += target.LocalPlateThickness
            End If
        End If

        Dim ratio As Decimal = Me.GetThicknessRatioAtNode(target, node)
        If ratio < 0D Then
            Return startOffset
        End If
        Return startOffset + ratio * (endOffset - startOffset)
    End Function

    ''' <summary>
    ''' Moves the brace's end at commonNode from its backmark point to the common working point,
    ''' stores that point on the brace, and marks the end done. An end whose offset is already
    ''' included is left alone, so repeated calls do not stack shifts.
    ''' </summary>
    Private Sub ApplyBraceCommonPointOffset(ByVal members As System.Collections.ObjectModel.ObservableCollection(Of Pat_IFC_Member),
                  ByVal brace As Pat_IFC_Member,
                  ByVal commonNode As Pat_Node,
                  ByVal commonPoint As Point3,
                  ByVal endOffset As Decimal,
                  ByVal offsetDirection As Windows.Media.Media3D.Vector3D,
                  ByVal referenceMember As Pat_IFC_Member,
                  ByVal referenceOffset As Decimal,
                  ByVal secondaryOffset As Decimal,
                  ByVal tertiaryOffset As Decimal,
                  ByVal keepElevation As Boolean,
                  ByVal connectionKey As String,
                  Optional ByVal findMember As System.Func(Of IFCMemConnect, Pat_IFC_Member) = Nothing)

        ' The ?. operator stops a Nothing DesignGroupData from throwing, and a skipped common
        ' point makes the call return without changes.
        If brace Is Nothing OrElse brace.DesignGroupData?.TGProfile Is Nothing OrElse brace.IsCommonPointSkipped(commonNode) Then Return
        Dim isStart As Boolean
        Dim backmark As Decimal
        ' If the brace does not touch commonNode, there is no end to move.
        If Not brace.TryGetMemberSideAtCommonNode(commonNode, isStart) Then Return
        If If(isStart, brace.Already_Start_CommonPoint_Offset_Included, brace.Already_End_CommonPoint_Offset_Included) Then
            Return
        End If

        Dim startPoint, endPoint As Point3
        startPoint = New Point3()
        endPoint = New Point3()
        Me.GetBackmarkEndpoints(brace, startPoint, endPoint, backmark)

        brace.AdjustBackmarkEndpoints(startPoint, endPoint)

        Dim startDirection As Windows.Media.Media3D.Vector3D = brace.GetBackmarkDirection(True)
        Dim endDirection As Windows.Media.Media3D.Vector3D = brace.GetBackmarkDirection(False)
        ' Copies of the backmark points taken before MoveToCommonWorkingPoint changes them. They
        ' give the move a fixed base point.
        Dim startBase As Point3 = New Point3(startPoint.x, startPoint.y, startPoint.z, hd.ij.A())
        Dim endBase As Point3 = New Point3(endPoint.x, endPoint.y, endPoint.z, hd.ij.A())

        If isStart Then
            Dim startDistance As Decimal = Me.GetCommonPointDistance(brace, commonNode, referenceMember, referenceOffset)
            ' The start point is moved in place, and a copy of the moved point is kept. The copy
            ' stops later changes to startPoint from reaching the stored working point.
            MoveToCommonWorkingPoint(members, brace, startPoint, startBase, commonPoint, offsetDirection, startDistance, connectionKey, keepElevation, True, findMember)
            brace.StartBraceCommonWorkingPoint = New Point3(startPoint)

            If brace.MClass <> hd.ij.at() Then
                endPoint = New Point3(brace.EndX + backmark * endDirection.X, brace.EndY + backmark * endDirection.Y, brace.EndZ + backmark * endDirection.Z, hd.ij.A())
                If Me.HasMatchingSecondaryBoltDia(brace, members, False, findMember) Then endPoint = New Point3(brace.EndX, brace.EndY, brace.EndZ, hd.ij.A())
            End If

            ' Only the moved start is written to the brace, together with endOffset. The flags
            ' that follow stop this end from being shifted again.
            brace.SetEndFromPoint(startPoint, True, endOffset)
            brace.Already_Start_CommonPoint_Offset_Included = True
            brace.Already_Start_Used_In_2BraceConnection = True
            Return
        End If

        ' End-side branch: the same steps as above for the end that touches commonNode.
        Dim endDistance As Decimal = Me.GetCommonPointDistance(brace, commonNode, referenceMember, referenceOffset)
        MoveToCommonWorkingPoint(members, brace, endPoint, endBase, commonPoint, offsetDirection, endDistance, connectionKey, keepElevation, False, findMember)
        brace.EndBraceCommonWorkingPoint = New Point3(endPoint)

        If brace.MClass <> hd.ij.at() Then
            startPoint = New Point3(brace.StartX + backmark * startDirection.X, brace.StartY + backmark * startDirection.Y, brace.StartZ + backmark * startDirection.Z, hd.ij.A())
            If Me.HasMatchingSecondaryBoltDia(brace, members, True, findMember) Then startPoint = New Point3(brace.StartX, brace.StartY, brace.StartZ, hd.ij.A())
        End If

        brace.SetEndFromPoint(endPoint, False, endOffset)
        brace.Already_End_CommonPoint_Offset_Included = True
        brace.Already_End_Used_In_2BraceConnection = True
    End Sub

    ''' <summary>
    ''' True when the brace's end has a primary connection and at least one secondary connected
    ''' member that still lacks its common-point offset at this node and uses the same BoltDia.
    ''' Returns False once the brace end itself is already done.
    ''' </summary>
    Private Function HasMatchingSecondaryBoltDia(ByVal brace As Pat_IFC_Member, ByVal members As System.Collections.ObjectModel.ObservableCollection(Of Pat_IFC_Member), ByVal isStart As Boolean, Optional ByVal findMember As System.Func(Of IFCMemConnect, Pat_IFC_Member) = Nothing) As Boolean
        Dim primaryConnection As IFCMemConnect = If(isStart, brace.PrimStartConnBeamID, brace.PrimEndConnBeamID)
        Dim secondaryConnections As List(Of IFCMemConnect) = If(isStart, brace.SecStartConnBeamIDs, brace.SecEndConnBeamIDs)
        If primaryConnection Is Nothing OrElse secondaryConnections Is Nothing OrElse Not secondaryConnections.Any() Then Return False

        Dim alreadyIncluded As Boolean = If(isStart, brace.Already_Start_CommonPoint_Offset_Included, brace.Already_End_CommonPoint_Offset_Included)
        If alreadyIncluded Then Return False

        Dim node As Pat_Node = If(isStart, brace.PG_StartNode, brace.PG_EndNode)
        For Each connection As IFCMemConnect In secondaryConnections
            If connection Is Nothing Then Continue For
            Dim connected As Pat_IFC_Member = If(findMember Is Nothing,
                                          members.FirstOrDefault(Function(candidate) candidate.MemberNum = connection.MemberNum AndAlso candidate.PanelID = connection.PanelID),
                                          findMember(connection))
            If connected Is Nothing OrElse connected.DesignGroupData Is Nothing Then Continue For
            ' The connected member's start flag is read when its PG_StartNode matches the node
            ' within 0.00002; otherwise its end flag is read.
            Dim connectedIncluded As Boolean = If(connected.PG_StartNode IsNot Nothing AndAlso connected.PG_StartNode.IsEqual(node, 0.00002D),
                                   connected.Already_Start_CommonPoint_Offset_Included,
                                   connected.Already_End_CommonPoint_Offset_Included)
            If connectedIncluded Then Continue For
            If brace.DesignGroupData.BoltDia = connected.DesignGroupData.BoltDia Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' True when any member connected at this end has a leg slope change, has hd.ij.aR() in its
    ''' MClass, and has its slope-change point at this end's node.
    ''' </summary>
    Private Function HasLegSlopeChangeAtEnd(ByVal members As System.Collections.ObjectModel.ObservableCollection(Of Pat_IFC_Member), ByVal isStart As Boolean, Optional ByVal findMember As System.Func(Of IFCMemConnect, Pat_IFC_Member) = Nothing) As Boolean
        If members Is Nothing Then Return False

        Dim node As Pat_Node = If(isStart, PG_StartNode, PG_EndNode)
        Dim connections As List(Of IFCMemConnect) = If(isStart, StartIFCMemConnect, EndIFCMemConnect)
        If node Is Nothing OrElse connections Is Nothing Then Return False

        For Each connection As IFCMemConnect In connections
            If connection Is Nothing Then Continue For
            Dim connected As Pat_IFC_Member = If(findMember Is Nothing,
                                          members.FirstOrDefault(Function(candidate) candidate.MemberNum = connection.MemberNum AndAlso candidate.PanelID = connection.PanelID),
                                          findMember(connection))
            If connected Is Nothing OrElse Not connected.IsLegSlopeChange OrElse InStr(connected.MClass, hd.ij.aR()) = 0 OrElse Not connected.IsSlopeChangeNode(node) Then Continue For
            Return True
        Next

        Return False
    End Function

    Private Function IsSlopeChangeNode(ByVal node As Pat_Node) As Boolean
        If node Is Nothing Then Return False
        ' Node coordinates are scaled by 1000 before each axis is compared with the stored
        ' slope-change point, within 0.00002.
        Return Pat_Math.EqualApprox(node.x * 1000D, CDec(SlopeChangeX), 0.00002D) AndAlso
               Pat_Math.EqualApprox(node.y * 1000D, CDec(SlopeChangeY), 0.00002D) AndAlso
               Pat_Math.EqualApprox(node.z * 1000D, CDec(SlopeChangeZ), 0.00002D)
    End Function

    ''' <summary>
    ''' Panel-group membership depends only on PanelID containing hd.ij.BG(); a Nothing PanelID
    ''' means the member is not in a panel group.
    ''' </summary>
    Private Shared Function IsPanelGroupMember(ByVal target As Pat_IFC_Member) As Boolean
        If target Is Nothing OrElse target.PanelID Is Nothing Then Return False

        Return target.PanelID.Contains(hd.ij.BG())
    End Function

    ''' <summary>
    ''' For panel-group members, returns True when MClass differs from hd.ij.aw() or equals
    ''' hd.ij.av(). Members outside panel groups are never excluded.
    ''' </summary>
    Private Shared Function IsExcludedPanelMember(ByVal target As Pat_IFC_Member) As Boolean
        If target Is Nothing Then Return False
        If Not IsPanelGroupMember(target) Then Return False

        Return Not String.Equals(target.MClass, hd.ij.aw()) OrElse
               String.Equals(target.MClass, hd.ij.av())
    End Function

    ''' <summary>
    ''' True when a panel-group brace of the hd.ij.BA() class ends at node and the same panel has an
    ''' hd.ij.aw() or hd.ij.av() member whose flange end is that node. panelLookup can supply a
    ''' smaller candidate list in place of all members.
    ''' </summary>
    Private Shared Function IsPanelBraceAtFlangeEnd(ByVal brace As Pat_IFC_Member,
                              ByVal members As System.Collections.ObjectModel.ObservableCollection(Of Pat_IFC_Member),
                              ByVal node As Pat_Node,
                              Optional ByVal panelLookup As Func(Of String, System.Collections.Generic.IReadOnlyList(Of Pat_IFC_Member)) = Nothing) As Boolean
        If brace Is Nothing OrElse members Is Nothing OrElse node Is Nothing Then Return False
        If Not String.Equals(If(brace.MClass, hd.ij.A()), hd.ij.BA()) Then Return False
        If Not IsPanelGroupMember(brace) Then Return False

        If (brace.PG_StartNode Is Nothing OrElse Not brace.PG_StartNode.IsEqual(node, 0.00002D)) AndAlso
           (brace.PG_EndNode Is Nothing OrElse Not brace.PG_EndNode.IsEqual(node, 0.00002D)) Then Return False

        Dim candidates As System.Collections.Generic.IEnumerable(Of Pat_IFC_Member) = members
        If panelLookup IsNot Nothing Then candidates = panelLookup(brace.PanelID)
        If candidates Is Nothing Then Return False

        For Each candidate As Pat_IFC_Member In candidates
            If candidate Is Nothing OrElse Not IsPanelGroupMember(candidate) Then Continue For
            If Not String.Equals(If(candidate.PanelID, hd.ij.A()), If(brace.PanelID, hd.ij.A())) Then Continue For
            If Not String.Equals(If(candidate.MClass, hd.ij.A()), hd.ij.aw()) AndAlso
               Not String.Equals(If(candidate.MClass, hd.ij.A()), hd.ij.av()) Then Continue For

            ' The flange end is the start for a reversed flange and the end otherwise. The plain
            ' nodes are used when the panel-group node is missing.
            Dim flangeEndNode As Pat_Node = If(candidate.IsReverseFlange, candidate.PG_StartNode, candidate.PG_EndNode)
            If flangeEndNode Is Nothing Then
                flangeEndNode = If(candidate.IsReverseFlange, candidate.StartNode, candidate.EndNode)
            End If
            If flangeEndNode IsNot Nothing AndAlso flangeEndNode.IsEqual(node, 0.00002D) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Decides which of the T_ and L_ vectors to use. The larger horizontal extent wins; for
    ''' example, dX 3000 and dY 1000 give True. Near-ties are settled by substrings of PanelID and
    ''' then default to True. A Nothing target also counts as transverse.
    ''' </summary>
    Private Shared Function IsTransverseOriented(ByVal target As Pat_IFC_Member) As Boolean
        If target Is Nothing Then Return True

        Dim deltaX As Decimal = System.Math.Abs(target.EndX - target.StartX)
        Dim deltaY As Decimal = System.Math.Abs(target.EndY - target.StartY)
        If System.Math.Abs(deltaX - deltaY) > 0.000001D Then Return deltaX > deltaY

        Dim panel As String = If(target.PanelID, hd.ij.A())
        If panel.IndexOf(hd.ij.cP()) >= 0 OrElse panel.IndexOf(hd.ij.cp()) >= 0 Then Return True
        If panel.IndexOf(hd.ij.eA()) >= 0 OrElse panel.IndexOf(hd.ij.dH()) >= 0 Then Return False

        Return deltaX >= deltaY
    End Function

    Private Shared Function GetOrthoDirection(ByVal target As Pat_IFC_Member) As Windows.Media.Media3D.Vector3D
        Dim direction As New Windows.Media.Media3D.Vector3D(0.0, 0.0, 0.0)
        If target Is Nothing Then Return direction

        ' Flange directions OTPO and OTPI flip the orthogonal vector. The result is normalized
        ' unless it is zero.
        direction = If(IsTransverseOriented(target), target.T_OrthoVector, target.L_OrthoVector)
        If target.FlangeDirection = Pat_IFC_Member.Flange.OTPO OrElse
           target.FlangeDirection = Pat_IFC_Member.Flange.OTPI Then
            direction = -1.0 * direction
        End If

        If direction.LengthSquared > 0.0 Then direction.Normalize()
        Return direction
    End Function

    ''' <summary>
    ''' Same orientation choice as GetOrthoDirection, but for the plane vector, with no flange flip.
    ''' </summary>
    Private Shared Function GetPlaneDirection(ByVal target As Pat_IFC_Member) As Windows.Media.Media3D.Vector3D
        Dim direction As New Windows.Media.Media3D.Vector3D(0.0, 0.0, 0.0)
        If target Is Nothing Then Return direction

        direction = If(IsTransverseOriented(target), target.T_PlaneVector, target.L_PlaneVector)
        If direction.LengthSquared > 0.0 Then direction.Normalize()
        Return direction
    End Function

    ''' <summary>
    ''' Compatible when the second flange matches the first or is Leg. This check is not symmetric:
    ''' (ITPI, Leg) is True but (Leg, ITPI) is False.
    ''' </summary>
    Private Shared Function IsFlangeCompatible(ByVal first As Pat_IFC_Member.Flange, ByVal second As Pat_IFC_Member.Flange) As Boolean
        Select Case first
            Case Pat_IFC_Member.Flange.ITPI
                Return second = Pat_IFC_Member.Flange.ITPI OrElse second = Pat_IFC_Member.Flange.Leg
            Case Pat_IFC_Member.Flange.ITPO
                Return second = Pat_IFC_Member.Flange.ITPO OrElse second = Pat_IFC_Member.Flange.Leg
            Case Pat_IFC_Member.Flange.OTPO
                Return second = Pat_IFC_Member.Flange.OTPO OrElse second = Pat_IFC_Member.Flange.Leg
            Case Pat_IFC_Member.Flange.OTPI
                Return second = Pat_IFC_Member.Flange.OTPI OrElse second = Pat_IFC_Member.Flange.Leg
            Case Else
                Return second = first OrElse second = Pat_IFC_Member.Flange.Leg
        End Select
    End Function

    ''' <summary>
    ''' Only the pairs ITPI with OTPO and ITPO with OTPI count as opposite, in either order. Leg and
    ''' any other value are never opposite.
    ''' </summary>
    Private Shared Function IsFlangeOpposite(ByVal first As Pat_IFC_Member.Flange, ByVal second As Pat_IFC_Member.Flange) As Boolean
        Select Case first
            Case Pat_IFC_Member.Flange.ITPI
                Return second = Pat_IFC_Member.Flange.OTPO
            Case Pat_IFC_Member.Flange.ITPO
                Return second = Pat_IFC_Member.Flange.OTPI
            Case Pat_IFC_Member.Flange.OTPO
                Return second = Pat_IFC_Member.Flange.ITPI
            Case Pat_IFC_Member.Flange.OTPI
                Return second = Pat_IFC_Member.Flange.ITPO
            Case Else
                Return False
        End Select
    End Function
End Class
