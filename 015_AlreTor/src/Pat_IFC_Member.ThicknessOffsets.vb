' Positions tower members from their connections: it sets a single-peak leg's start and end on the
' peak plate, links each member to the members at its start and end, and shifts both endpoints by
' thickness and vertical offsets. The public entry points take a snapshot of the tower collection
' and build a resolver over it, then hand off to Friend or Core routines, which callers with their
' own lists and resolvers can also call directly. Offsets are added to the current coordinates
' rather than assigned, so each call moves the endpoints again. Each geometry change ends with
' SyncMemberFromEndpoints.
Imports System.ComponentModel


Partial Public Class Pat_IFC_Member
    Inherits Pat_Member
    Implements IDisposable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Start and end coordinates captured at the end of ApplyThicknessAndVerticalOffsetsCore, after
    ''' that call's offsets have been added.
    ''' </summary>
    Private StartPointAfterOffsets As Point3
    Private EndPointAfterOffsets As Point3

    ''' <summary>
    ''' Set only by ResolveConnectedMembersAndOrientations. A non-null resolver clears both fields
    ''' first, so a link that no longer resolves leaves the field Nothing.
    ''' </summary>
    Private StartConnectedMember As Pat_IFC_Member
    Private EndConnectedMember As Pat_IFC_Member


    ''' <summary>
    ''' Holds the start-side result that ApplyThicknessAndVerticalOffsetsCore computed. It is a
    ''' fresh default instance when the member has no start connections.
    ''' </summary>
    Private dn As ht

    ''' <summary>
    ''' Holds the end-side counterpart of dn, set in the same call.
    ''' </summary>
    Private [dO] As ht

    ''' <summary>
    ''' Does nothing unless the member is a leg, the plate width is positive and a start node
    ''' exists. The arm tip list is rebuilt from the old first tip, captured before any coordinate
    ''' changes, and the new end point.
    ''' </summary>
    Public Sub SetSinglePeakLegGeometry(ByVal _PeakPlateWidth As Decimal, _CurrentPanel As Pat_Panel, _BelowPanel As Pat_Panel)

        If MClass = CChar(BuildingBlock_Operations.BuildingType.LegMember) AndAlso _PeakPlateWidth > 0 AndAlso StartNode IsNot Nothing Then

            Dim vD As List(Of Point3) = GetArmTipPoint3List()

            ' Falls back to the current start coordinates when no arm tip points are stored yet.
            Dim vE As Point3 = If(vD.Any, New Point3(vD.Item(0)), New Point3(StartX, StartY, StartZ, Members.CoordinateSystem))

            ' The end lands on a corner of the peak plate. For example, with width 200 and a
            ' MemberNum that contains ef but not D, EndX = 100 and EndY = -100.
            EndX = CInt(If(MemberNum.Contains(Members.ef), 1, -1)) *
                   _PeakPlateWidth / 2

            EndY = CInt(If(MemberNum.Contains(Members.D), 1, -1)) *
                   _PeakPlateWidth / 2

            If _CurrentPanel IsNot Nothing Then

                ' The node coordinates are scaled by 1000 so they match the member's own
                ' coordinates, which are compared with them directly below.
                Dim vF As Decimal = StartNode.x * 1000
                Dim vG As Decimal = StartNode.y * 1000
                Dim vH As Decimal = StartNode.z * 1000

                ' This is the height of the end above the start node. It is the denominator for
                ' the interpolation fraction.
                Dim vI As Decimal = EndZ - vH

                ' Guards against division by zero when the end is level with the node. In that
                ' case the start is left unchanged.
                If Math.Abs(vI) > 0.000000000001D Then

                    ' This is the fraction of the node-to-end line at which the height equals the
                    ' node height plus the panel's leg Z offset. For example, with node z 0, EndZ
                    ' 10000 and LegZOffset 2, the fraction is 2000/10000 = 0.2, and StartX = nodeX
                    ' + 0.2*(EndX - nodeX).
                    Dim vJ As Decimal = _CurrentPanel.LegZOffset * 1000 / vI

                    StartX = vF + vJ * (EndX - vF)

                    StartY = vG + vJ * (EndY - vG)

                    StartZ = vH + _CurrentPanel.LegZOffset * 1000

                End If

            End If

            If _BelowPanel IsNot Nothing Then

                If _BelowPanel.IFC_Members IsNot Nothing Then

                    ' Picks the first lower member of class s whose end lies in the same X/Y
                    ' quadrant as this start. Both products must be strictly positive, so a zero
                    ' coordinate on either side never matches.
                    Dim vX As Pat_IFC_Member = _BelowPanel.IFC_Members.FirstOrDefault(
                    Function(vY)
                        Return vY IsNot Nothing AndAlso
                               vY.MClass.Contains(Members.s) AndAlso
                               StartX * vY.EndX > 0 AndAlso
                               StartY * vY.EndY > 0

                    End Function)

                    If vX IsNot Nothing Then

                        ' Moves the lower member's end onto this member's new start so the two
                        ' stay joined.
                        vX.EndX = StartX
                        vX.EndY = StartY
                        vX.EndZ = StartZ
                        vX.SyncMemberFromEndpoints()

                        If vX.IsLegSlopeChange Then

                            ' Segments are rebuilt through the slope-change point, because moving
                            ' the end alone would leave the old segment ends in place.
                            Dim vAA As New List(Of Point3) From {
                                    New Point3(vX.StartX, vX.StartY, vX.StartZ, Members.CoordinateSystem),
                                    New Point3(vX.SlopeChangeX, vX.SlopeChangeY, vX.SlopeChangeZ, Members.CoordinateSystem),
                                    New Point3(vX.EndX, vX.EndY, vX.EndZ, Members.CoordinateSystem)
                                        }

                            vX.SetIFCSegments(vAA, Nothing)

                        End If

                    End If

                End If

            End If

            SetArmTipPoint3List(New List(Of Point3) From
                           {
                            vE,
                            New Point3(EndX, EndY, EndZ, Members.CoordinateSystem)
                           })

            SyncMemberFromEndpoints()

        End If

    End Sub

    ''' <summary>
    ''' Searches a list copied once from the collection, so all lookups during this resolve see the
    ''' same set of members. A Nothing collection leaves the current links untouched.
    ''' </summary>
    Public Sub SetGeometryFromUpdatedConnectedMembers(TowerIFCMembers As ObjectModel.ObservableCollection(Of Pat_IFC_Member))

        If TowerIFCMembers IsNot Nothing Then

            Dim vB As List(Of Pat_IFC_Member) = TowerIFCMembers.ToList

            ResolveConnectedMembersAndOrientations(
                  Function(_BeamID)

                      If _BeamID Is Nothing Then
                          Return Nothing
                      End If

                      ' A connection matches a member only when the member number, direction and
                      ' first section string all agree. Members with no sections are skipped, so
                      ' FirstOrDefault never yields Nothing here.
                      Return vB.FirstOrDefault(
                        Function(vK)
                            Return vK IsNot Nothing AndAlso
                                        vK.MemberNum = _BeamID.ConnNodeNum AndAlso
                                        vK.MemDirection = _BeamID.ConnNodeType AndAlso
                                        vK.Sections.Any AndAlso
                                        vK.Sections.FirstOrDefault.SectionString = _BeamID.SectionString

                        End Function)

                  End Function)

        End If

    End Sub

    ''' <summary>
    ''' Start and end are resolved independently, and a link that resolves to this member itself is
    ''' rejected. ResolveConnectionOrientation must return True for the link to be kept. Its last
    ''' argument is True for the start side and False for the end side. If the resolver is Nothing,
    ''' the existing links are kept unchanged.
    ''' </summary>
    Friend Sub ResolveConnectedMembersAndOrientations(_memberResolver As Func(Of IFCMemConnect, Pat_IFC_Member))

        If _memberResolver IsNot Nothing Then

            StartConnectedMember = Nothing
            EndConnectedMember = Nothing

            Dim anyLinked As Boolean = False

            Dim startMember As Pat_IFC_Member = _memberResolver.Invoke(PrimStartConnBeamID)
            If startMember IsNot Nothing AndAlso Not ReferenceEquals(startMember, Me) AndAlso
               ResolveConnectionOrientation(startMember, PG_StartNode, PG_StartNode, True) Then

                StartConnectedMember = startMember
                anyLinked = True
            End If

            Dim endMember As Pat_IFC_Member = _memberResolver.Invoke(PrimEndConnBeamID)
            If endMember IsNot Nothing AndAlso Not ReferenceEquals(endMember, Me) AndAlso
               ResolveConnectionOrientation(endMember, PG_EndNode, PG_EndNode, False) Then

                EndConnectedMember = endMember
                anyLinked = True
            End If

            ' Re-syncs only when at least one side linked, so a member with no resolvable
            ' connections is left untouched.
            If anyLinked Then
                SyncMemberFromEndpoints()
            End If

        End If

    End Sub

    Public Sub SetThicknessOffsets(ByVal TowerIFCMembers As ObjectModel.ObservableCollection(Of Pat_IFC_Member), Optional ByVal IsVerticalThicknessOffset As Boolean = True)

        ' A Nothing collection becomes an empty list. The original reference is still passed
        ' through as is, along with Nothing resolvers.
        Dim vA As List(Of Pat_IFC_Member) = If(TowerIFCMembers Is Nothing, New List(Of Pat_IFC_Member), TowerIFCMembers.ToList)

        ApplyThicknessAndVerticalOffsetsCore(TowerIFCMembers, vA, Nothing, Nothing, IsVerticalThicknessOffset)

    End Sub

    ''' <summary>
    ''' Lets callers supply their own prepared list and resolvers instead of a snapshot built here.
    ''' </summary>
    Friend Sub ApplyThicknessAndVerticalOffsets(TowerIFCMembers As ObjectModel.ObservableCollection(Of Pat_IFC_Member), _collectionItems As List(Of Pat_IFC_Member), _memberResolver As Func(Of IFCMemConnect, String, Pat_IFC_Member), _slopeMemberResolver As Func(Of String, IReadOnlyList(Of Pat_IFC_Member)), Optional _includeVerticalOffset As Boolean = True)

        ApplyThicknessAndVerticalOffsetsCore(TowerIFCMembers, _collectionItems, _memberResolver, _slopeMemberResolver, _includeVerticalOffset)

    End Sub

    ''' <summary>
    ''' Each side's result is computed only when that side has connections, otherwise it stays a
    ''' default instance. The member's explicit orthogonal direction, or the computed thickness
    ''' direction when that is zero, becomes the axis for that side's thickness offset. The combined
    ''' offsets are added to the endpoints and also recorded in ASX to AEZ.
    ''' </summary>
    Private Sub ApplyThicknessAndVerticalOffsetsCore(ByVal TowerIFCMembers As ObjectModel.ObservableCollection(Of Pat_IFC_Member), _collectionItems As List(Of Pat_IFC_Member), _memberResolver As Func(Of IFCMemConnect, String, Pat_IFC_Member), _slopeMemberResolver As Func(Of String, IReadOnlyList(Of Pat_IFC_Member)), _includeVerticalOffset As Boolean)

        Dim vA As ht = New ht()
        Dim vQ As ht = New ht()

        If StartIFCMemConnect.Any Then

            vA = CalculateThicknessDirection(memEndPoint.StartPoint,
                                                     TowerIFCMembers,
                                                     _collectionItems,
                                                     _memberResolver,
                                                     _slopeMemberResolver)


        End If

        If EndIFCMemConnect.Any Then

            vQ = CalculateThicknessDirection(memEndPoint.EndPoint,
                                                        TowerIFCMembers,
                                                        _collectionItems,
                                                        _memberResolver,
                                                        _slopeMemberResolver)

        End If

        dn = vA
        [dO] = vQ

        Dim vR As Media3D.Vector3D = CDbl(vA.ThicknessValue) * vA.ThicknessDirection

        Dim vS As Media3D.Vector3D = CDbl(vA.VerticalValue) * vA.VerticalDirection

        Dim vT As Media3D.Vector3D = CDbl(vQ.ThicknessValue) * vQ.ThicknessDirection

        Dim vU As Media3D.Vector3D = CDbl(vQ.VerticalValue) * vQ.VerticalDirection

        Dim vV As Media3D.Vector3D = GetExplicitOrthogonality(Me)

        ' A copy is made so the start and end axes can fall back separately. The start falls back
        ' to its own thickness vector and the end to its own.
        Dim vV1 As Media3D.Vector3D = New Media3D.Vector3D(vV.X, vV.Y, vV.Z)
        If vV1.LengthSquared <= 0 Then vV1 = New Media3D.Vector3D(vR.X, vR.Y, vR.Z)
        If vV1.LengthSquared > 0 Then vV1.Normalize()

        Dim vV2 As Media3D.Vector3D = New Media3D.Vector3D(vV.X, vV.Y, vV.Z)
        If vV2.LengthSquared <= 0 Then vV2 = New Media3D.Vector3D(vT.X, vT.Y, vT.Z)
        If vV2.LengthSquared > 0 Then vV2.Normalize()

        ' In manual mode the computed vector is replaced by the UI value along the axis. If the
        ' axis is zero, the result is a zero vector.
        If Not IsAutoStartThicknessOffsetEnabled Then vR = CDbl(UI_StartThicknessOffset) * vV1

        If Not IsAutoEndThicknessOffsetEnabled Then vT = CDbl(UI_EndThicknessOffset) * vV2

        ' Writes back the signed length of the vector along the axis. In manual mode this returns
        ' the same UI value, or 0 when there is no axis. In auto mode it shows the computed
        ' offset.
        UI_StartThicknessOffset = ResolveApplicableThicknessOffset(vR, vV1)
        UI_EndThicknessOffset = ResolveApplicableThicknessOffset(vT, vV2)

        AppliedStartThicknessOffset = UI_StartThicknessOffset
        AppliedEndThicknessOffset = UI_EndThicknessOffset

        ' Keeps whichever side has the larger magnitude, and the start wins a tie. For example,
        ' start -3 and end 2 give -3.
        AppliedThicknessOffset = ResolveApplicableThicknessOffset(AppliedStartThicknessOffset, AppliedEndThicknessOffset)

        If Not _includeVerticalOffset Then
            ' Vector3D is a structure, so Nothing gives a zero vector. Both vertical offsets then
            ' report length 0.
            vS = Nothing
            vU = Nothing
        End If

        ' These are stored as lengths, so they are never negative and carry no direction.
        AppliedStartVerticalOffset = vS.Length
        AppliedEndVerticalOffset = vU.Length

        Dim vW As Media3D.Vector3D = CalculateFinalThicknessNVerticalOffset(vR, vS)
        Dim vW1 As Media3D.Vector3D = CalculateFinalThicknessNVerticalOffset(vT, vU)

        Dim vX As Double = vW.X
        Dim vY As Double = vW.Y
        ' The arm-top value of each side is added on Z only, on top of the combined offset.
        Dim vZ As Double = vW.Z + vA.ArmTopVerticalValue

        Dim vX1 As Double = vW1.X
        Dim vY1 As Double = vW1.Y
        Dim vZ1 As Double = vW1.Z + vQ.ArmTopVerticalValue


        StartX = StartX + vX
        StartY = StartY + vY
        StartZ = StartZ + vZ

        ASX = vX
        ASY = vY
        ASZ = vZ

        EndX = EndX + vX1
        EndY = EndY + vY1
        EndZ = EndZ + vZ1

        AEX = vX1
        AEY = vY1
        AEZ = vZ1

        StartPointAfterOffsets = New Point3(StartX, StartY, StartZ, Members.CoordinateSystem)
        EndPointAfterOffsets = New Point3(EndX, EndY, EndZ, Members.CoordinateSystem)

        SyncMemberFromEndpoints()

    End Sub

    ''' <summary>
    ''' Returns the argument with the larger magnitude. The first argument is returned when the
    ''' magnitudes are equal.
    ''' </summary>
    Private Shared Function ResolveApplicableThicknessOffset(ByVal _ThicknessOffset As Decimal, ByVal _VerticalOffset As Decimal) As Decimal

        Return If(Math.Abs(_ThicknessOffset) < Math.Abs(_VerticalOffset), _VerticalOffset, _ThicknessOffset)

    End Function

    ''' <summary>
    ''' Returns the signed length of the offset projected onto the normalized direction. For
    ''' example, an offset of (0,0,5) and a direction of (0,0,2) give 5, and a zero direction gives
    ''' 0.
    ''' </summary>
    Private Shared Function ResolveApplicableThicknessOffset(ByVal _ThicknessOffsetVector As Media3D.Vector3D, ByVal _ThicknessDirection As Media3D.Vector3D) As Decimal

        If _ThicknessDirection.LengthSquared <= 0 Then Return 0

        Dim vA As New Media3D.Vector3D(_ThicknessDirection.X, _ThicknessDirection.Y, _ThicknessDirection.Z)
        vA.Normalize()

        Dim vQ As Double = Media3D.Vector3D.DotProduct(_ThicknessOffsetVector, vA)

        Return vQ

    End Function

    ''' <summary>
    ''' A Nothing member, or a branch that yields a zero vector, returns a zero vector. The caller
    ''' then falls back to the thickness direction. Any non-zero result is normalized.
    ''' </summary>
    Private Shared Function GetExplicitOrthogonality(ByVal _TargetMember As Pat_IFC_Member) As Media3D.Vector3D

        Dim vA As Media3D.Vector3D = Nothing

        If _TargetMember Is Nothing Then
            Return vA
        End If

        vA = New Media3D.Vector3D

        If _TargetMember.MClass = Members.arm Then

            Dim vQ As Integer = -1

            ' The sign is positive for a non-auxiliary arm whose MemberNum contains D, or an
            ' auxiliary arm whose MemberNum contains ef. All other arms get -1.
            If (Not _TargetMember.IsAuxilaryArm And _TargetMember.MemberNum.Contains(Members.D)) Or
               (_TargetMember.IsAuxilaryArm And _TargetMember.MemberNum.Contains(Members.ef)) Then
                vQ = 1
            End If

            vA = vQ * _TargetMember.T_OrthoVector

        ElseIf IsDiagonalOrHorizontalInFace(_TargetMember) Then

            vA = _TargetMember.SurfacePlaneNormal

            ' A surface normal no longer than dI is treated as unusable, and the legacy alternate
            ' direction is used instead, without the flange flip.
            If vA.LengthSquared <= dI Then

                vA = GetLegacyAlternateOrthogonality(_TargetMember)

            Else

                ' For the OTPO and OTPI flange directions, the normal is reversed.
                If _TargetMember.FlangeDirection = Pat_IFC_Member.Flange.OTPO OrElse
                   _TargetMember.FlangeDirection = Pat_IFC_Member.Flange.OTPI Then
                    vA = -1 * vA
                End If

            End If

        ElseIf _TargetMember.MemDirection = Members.Width Then

            ' For the ITPI flange direction the ortho vector is used as is, and for every other
            ' flange direction it is negated.
            vA = If(_TargetMember.FlangeDirection = Pat_IFC_Member.Flange.ITPI, _TargetMember.T_OrthoVector, -1 * _TargetMember.T_OrthoVector)

        Else

            vA = If(_TargetMember.FlangeDirection = Pat_IFC_Member.Flange.ITPI, _TargetMember.L_OrthoVector, -1 * _TargetMember.L_OrthoVector)

        End If

        If vA.LengthSquared > 0 Then vA.Normalize()

        Return vA

    End Function

    ''' <summary>
    ''' Builds the same connection resolver as SetGeometryFromUpdatedConnectedMembers over a
    ''' snapshot of the collection, with no slope resolver. It does nothing when the collection is
    ''' Nothing.
    ''' </summary>
    Public Shared Sub ApplyCommonPointBraceOffsetsInDependencyOrder(TowerIFCMembers As ObjectModel.ObservableCollection(Of Pat_IFC_Member),
                                                                            OrderedMembers As IEnumerable(Of Pat_IFC_Member),
                                                                            TranBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)),
                                                                            LongBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)),
                                                                            DiaBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)),
                                                                            ArmTipBendLength As Decimal,
                                                                            ArmTipPlateWidth As Decimal)

        If TowerIFCMembers IsNot Nothing Then

            Dim vB As List(Of Pat_IFC_Member) = TowerIFCMembers.ToList

            ApplyCommonPointBraceOffsetsInDependencyOrderCore(
                  TowerIFCMembers,
                  vB,
                  Function(_BeamID)

                      If _BeamID Is Nothing Then
                          Return Nothing
                      End If

                      Return vB.FirstOrDefault(
                        Function(vA)
                            Return vA IsNot Nothing AndAlso
                                        vA.MemberNum = _BeamID.ConnNodeNum AndAlso
                                        vA.MemDirection = _BeamID.ConnNodeType AndAlso
                                        vA.Sections.Any AndAlso
                                        vA.Sections.FirstOrDefault.SectionString = _BeamID.SectionString

                        End Function)

                  End Function,
                  Nothing,
                  OrderedMembers,
                  TranBraceConnDict,
                  LongBraceConnDict,
                  DiaBraceConnDict,
                  ArmTipBendLength,
                  ArmTipPlateWidth)


        End If

    End Sub

    ''' <summary>
    ''' Forwards every argument unchanged, for callers that already hold a list and resolvers.
    ''' </summary>
    Friend Shared Sub ApplyCommonPointBraceOffsetsInDependencyOrder(TowerIFCMembers As ObjectModel.ObservableCollection(Of Pat_IFC_Member),
                                                                            _collectionItems As List(Of Pat_IFC_Member),
                                                                            _memberResolver As Func(Of IFCMemConnect, Pat_IFC_Member),
                                                                            _slopeMemberResolver As Func(Of String, IReadOnlyList(Of Pat_IFC_Member)),
                                                                            OrderedMembers As IEnumerable(Of Pat_IFC_Member),
                                                                            TranBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)),
                                                                            LongBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)),
                                                                            DiaBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)),
                                                                            ArmTipBendLength As Decimal,
                                                                            ArmTipPlateWidth As Decimal)

        ApplyCommonPointBraceOffsetsInDependencyOrderCore(TowerIFCMembers,
                                                          _collectionItems,
                                                          _memberResolver,
                                                          _slopeMemberResolver,
                                                          OrderedMembers,
                                                          TranBraceConnDict,
                                                          LongBraceConnDict,
                                                          DiaBraceConnDict,
                                                          ArmTipBendLength,
                                                          ArmTipPlateWidth)

    End Sub


End Class
