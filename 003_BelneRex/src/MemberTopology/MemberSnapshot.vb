' Builds a tolerance-quantised, length-prefixed fingerprint string of an IFC member, so that two
' instances describing the same member compare equal and a later state can be diffed against an
' earlier one. Create and CreateForUi both feed the private Create. That method walks the member's
' identity fields, flags, coordinates, vectors, design data, connections, segments, path and
' anchors through overloaded AppendIdentitySegment helpers, and every one of those helpers ends in
' AppendSegment. The resulting string is frozen in a MemberSnapshot together with the tolerance
' that produced it. Compare parses two snapshots into name/value dictionaries with GetProperties
' and reports differing keys, while Equals and GetHashCode compare the tolerance and the string
' directly.
Namespace MemberTopology
''' <summary>
''' Canonical identity fingerprint for a <see cref="AlreTor.Pat_IFC_Member"/>.
''' A <see cref="MemberSnapshot"/> composes the member geometry, flags, design data,
''' connections, path and anchors so that two runtime instances of the same physical
''' member hash/equal to the same value.
''' </summary>
Friend NotInheritable Class MemberSnapshot
    Implements IEquatable(Of MemberSnapshot)

    ''' <summary>
    ''' Tolerance applied by <see cref="Create(AlreTor.Pat_IFC_Member, Decimal)"/>
    ''' when no explicit value is provided.
    ''' </summary>
    Friend Const DefaultTolerance As Decimal = 0.000001D

    ''' <summary>
    ''' Private, so instances come only from the Create path. The canonical string arrives already
    ''' built and is never recomputed, so later edits to the member do not alter CanonicalValue even
    ''' though Member still refers to the same object.
    ''' </summary>
    Private Sub New(_Member As AlreTor.Pat_IFC_Member, _CoordinateTolerance As Decimal, _CanonicalValue As String)
        Me.Member = _Member
        ' MemberNodeID is captured at construction, so Compare reports the node ID the member had
        ' when this snapshot was taken.
        Me.MemberNodeID = _Member.TopologyNodeID
        Me.CoordinateTolerance = _CoordinateTolerance
        Me.CanonicalValue = _CanonicalValue
        ' MemberIdentity is a display label formatted from panel, member number, flange symmetry
        ' side and name. Each missing part becomes an empty string so the format call never
        ' receives Nothing. The label is only carried into MemberDifference and plays no part in
        ' equality or hashing.
        Me.MemberIdentity = String.Format(Global.My.Resources.Bb_MemberDisplayFormat, If(_Member.PanelID, String.Empty),
                                                                   If(_Member.MemberNum, String.Empty),
                                                                   If(_Member.FlangeSymmetrySide, CObj(String.Empty)),
                                                                   If(_Member.Name, String.Empty))
    End Sub

    ''' <summary>
    ''' The fingerprint text is a sequence of segments, each a name, a length-prefixed value and a
    ''' terminator, which GetProperties can split back into a dictionary.
    ''' </summary>
    Friend ReadOnly Property CanonicalValue As String
    ''' <summary>
    ''' The positive step used to quantise every numeric field. It takes part in equality and
    ''' hashing, so snapshots built with numerically different tolerances are never equal, even for
    ''' the same member.
    ''' </summary>
    Friend ReadOnly Property CoordinateTolerance As Decimal
    ''' <summary>
    ''' The member the snapshot was built from; nothing in this class reads it after construction.
    ''' </summary>
    Friend ReadOnly Property Member As AlreTor.Pat_IFC_Member
    Friend ReadOnly Property MemberIdentity As String
    Friend ReadOnly Property MemberNodeID As String

    ''' <summary>
    ''' Create the canonical change-detection string from a live IFC member.
    ''' The string is not designed for external consumption; it is formatted as
    ''' "NAME=LEN:VALUE;NAME2=LEN2:VALUE2;" so callers can either compare strings
    ''' directly or run the helper <see cref="GetProperties"/> parser and diff the dictionaries.
    ''' Numeric values are divided by the tolerance, rounded and written with
    ''' <see cref="System.Globalization.CultureInfo.InvariantCulture"/>, missing members are
    ''' written as null values, and connection members by their IFC identity
    ''' (PanelID|MemberNum|MClass|Surface).
    ''' </summary>
    Friend Shared Function Create(_Member As AlreTor.Pat_IFC_Member, Optional _CoordinateTolerance As Decimal = DefaultTolerance) As MemberSnapshot
        ' Produces the full fingerprint. It includes UI_AngleSection, UI_FlangeDirection,
        ' SylezaMarkNo, IsHiddenInViewer, the TeklaFlangePosition block, the two warning flags,
        ' and per-segment SylezaID and splice connections.
        Return Create(_Member, _CoordinateTolerance, _ExcludeKeyCabinetMetadata:=False)
    End Function

    ''' <summary>
    ''' Omits the fields listed under Create and instead adds segment direction vectors, critical
    ''' overreach offsets, PG_StartNode/PG_EndNode and detailed design-group profile data. Comparing
    ''' a Create snapshot with a CreateForUi snapshot therefore reports all of those keys as present
    ''' on one side only.
    ''' </summary>
    Friend Shared Function CreateForUi(_Member As AlreTor.Pat_IFC_Member, Optional _CoordinateTolerance As Decimal = DefaultTolerance) As MemberSnapshot
        Return Create(_Member, _CoordinateTolerance, _ExcludeKeyCabinetMetadata:=True)
    End Function

    ''' <summary>
    ''' The order of the appends fixes the order of CanonicalValue. Reordering them changes every
    ''' fingerprint, so Equals fails against snapshots built earlier, even though Compare, which
    ''' matches by key, would find no field differences. Every key written must be unique, because
    ''' GetProperties throws on a duplicate name.
    ''' </summary>
    Private Shared Function Create(_Member As AlreTor.Pat_IFC_Member, _CoordinateTolerance As Decimal, _ExcludeKeyCabinetMetadata As Boolean) As MemberSnapshot
        If _Member Is Nothing Then Throw New ArgumentNullException("_Member")
        ' The tolerance is the divisor for every numeric field. Zero would divide by zero and a
        ' negative value would flip the sign of every quantised number, so both are rejected
        ' before anything is built.
        If _CoordinateTolerance <= 0D Then
            Throw New ArgumentOutOfRangeException("_CoordinateTolerance")
        End If
        Dim _ChangeBuilder As New System.Text.StringBuilder()
        ' Identity strings are written verbatim. A Nothing value becomes the null sentinel, which
        ' GetProperties reads back as Nothing, distinct from an empty string.
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyPanelID, _Member.PanelID)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyMemberNum, _Member.MemberNum)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyName, _Member.Name)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyMClass, _Member.MClass)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyMaterial, _Member.Material)
        ' CStr routes FlangeSymmetrySide through the string overload.
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyFlangeSymmetrySide, CStr(_Member.FlangeSymmetrySide))
        ' In UI mode this field and the other guarded fields are left out entirely, not written as
        ' null, so their keys are simply absent.
        If Not _ExcludeKeyCabinetMetadata Then
            AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyUIAngleSection, _Member.UI_AngleSection)
        End If

        ' Bolt parameters are written only when a design group exists. In full mode nothing else
        ' marks its absence, while in UI mode the block appended at the end writes a design-group
        ' null marker.
        If _Member.DesignGroupData IsNot Nothing Then
            Dim _BoltParameters As AlreTor.BoltParameters = _Member.DesignGroupData.BoltParameters
            AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyBoltParametersLabel, _BoltParameters.Label)
            ' Bolt dimensions are quantised by the coordinate tolerance like geometry, so two
            ' diameters that round to the same multiple of the tolerance give identical segments.
            AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyBoltParametersDiameter, _BoltParameters.Diameter, _CoordinateTolerance)
            AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyBoltParametersHoleDiameter, _BoltParameters.HoleDiameter, _CoordinateTolerance)
            AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyBoltParametersRolledEdgeDistance, _BoltParameters.RolledEdgeDistance, _CoordinateTolerance)
            AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyBoltParametersShearEdgeDistance, _BoltParameters.ShearEdgeDistance, _CoordinateTolerance)
            AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyBoltParametersPitch, _BoltParameters.Pitch, _CoordinateTolerance)
            AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyBoltParametersOperationalDistance, _BoltParameters.OperationalDistance, _CoordinateTolerance)
            AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyBoltParametersIsDefined, _BoltParameters.IsDefined)
        End If

        If Not _ExcludeKeyCabinetMetadata Then
            AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyUIFlangeDirection, _Member.UI_FlangeDirection)
        End If
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyMemDirection, _Member.MemDirection)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertySurface, _Member.Surface)
        ' The value is cast to Integer and formatted with the invariant culture, so the segment
        ' holds a plain number that does not depend on the current culture.
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyFlangeDirection, CInt(_Member.FlangeDirection).ToString(Global.System.Globalization.CultureInfo.InvariantCulture))
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyDefaultFlangeDirection, CInt(_Member.DefaultFlangeDirection).ToString(Global.System.Globalization.CultureInfo.InvariantCulture))
        If Not _ExcludeKeyCabinetMetadata Then
            ' SylezaMarkNo is written as its invariant text with no tolerance scaling, so any
            ' change to it is a difference.
            AppendSegment(_ChangeBuilder, Global.My.Resources.Bb_PropertySylezaMarkNo, _Member.SylezaMarkNo.ToString(Global.System.Globalization.CultureInfo.InvariantCulture))
        End If

        ' The following flags go through the overload matching their type; Boolean values become
        ' the resource true or false texts.
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyMergeContinuos, _Member.MergeContinuos)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyIsAuxilaryArm, _Member.IsAuxilaryArm)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyIsReverseFlange, _Member.IsReverseFlange)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyCanReAssignSlopeAngle, _Member.CanReAssignSlopeAngle)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyIsLegSlopeChange, _Member.IsLegSlopeChange)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyIsStartSideBend, _Member.IsStartSideBend)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyIsEndSideBend, _Member.IsEndSideBend)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyIsBackmarkEnabled, _Member.IsBackmarkEnabled)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyIsFlangeABSwapped, _Member.IsFlangeABSwapped)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyIsHorizontalFlangeDown, _Member.IsHorizontalFlangeDown)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyIsHorizontalFlangeDownUserDefined, _Member.IsHorizontalFlangeDownUserDefined)
        If Not _ExcludeKeyCabinetMetadata Then
            AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyIsHiddenInViewer, _Member.IsHiddenInViewer)
        End If

        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyIsAutoStartThicknessOffsetEnabled, _Member.IsAutoStartThicknessOffsetEnabled)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyIsAutoEndThicknessOffsetEnabled, _Member.IsAutoEndThicknessOffsetEnabled)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyIsAutoAxisStartOffsetEnabled, _Member.IsAutoAxisStartOffsetEnabled)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyIsAutoAxisEndOffsetEnabled, _Member.IsAutoAxisEndOffsetEnabled)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyAlreadyStartCommonPointOffsetIncluded, _Member.Already_Start_CommonPoint_Offset_Included)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyAlreadyEndCommonPointOffsetIncluded, _Member.Already_End_CommonPoint_Offset_Included)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyAlreadyStartUsedIn2BraceConnection, _Member.Already_Start_Used_In_2BraceConnection)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyAlreadyEndUsedIn2BraceConnection, _Member.Already_End_Used_In_2BraceConnection)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyAlreadyUsedInTipConnection, _Member.Already_Used_In_TipConnection)

        ' Coordinates are quantised. With the default tolerance 0.000001, a StartX of 12.3456789
        ' becomes 12345678.9 and rounds to 12345679, and 12.3456792 gives 12345679.2, which also
        ' rounds to 12345679, so both produce the same segment.
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyStartX, _Member.StartX, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyStartY, _Member.StartY, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyStartZ, _Member.StartZ, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyEndX, _Member.EndX, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyEndY, _Member.EndY, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyEndZ, _Member.EndZ, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyASX, _Member.ASX, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyASY, _Member.ASY, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyASZ, _Member.ASZ, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyAEX, _Member.AEX, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyAEY, _Member.AEY, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyAEZ, _Member.AEZ, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyUIStartThicknessOffset, _Member.UI_StartThicknessOffset, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyUIEndThicknessOffset, _Member.UI_EndThicknessOffset, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyUIAxisStartOffset, _Member.UI_AxisStartOffset, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyUIAxisEndOffset, _Member.UI_AxisEndOffset, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyAppliedThicknessOffset, _Member.AppliedThicknessOffset, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyAppliedStartThicknessOffset, _Member.AppliedStartThicknessOffset, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyAppliedEndThicknessOffset, _Member.AppliedEndThicknessOffset, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyAppliedStartVerticalOffset, _Member.AppliedStartVerticalOffset, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyAppliedEndVerticalOffset, _Member.AppliedEndVerticalOffset, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertySlopeChangeX, _Member.SlopeChangeX, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertySlopeChangeY, _Member.SlopeChangeY, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertySlopeChangeZ, _Member.SlopeChangeZ, _CoordinateTolerance)
        ' Composite values expand through the Point3 or Vector3D overload into several nested keys
        ' derived from this name, one per component.
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyStartBraceCommonWorkingPoint, _Member.StartBraceCommonWorkingPoint, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyEndBraceCommonWorkingPoint, _Member.EndBraceCommonWorkingPoint, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyOrientationV, _Member.OrientationV, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyMemberDirVector, _Member.Member_DirVector, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyMemberDirUnitVector, _Member.Member_Dir_UnitVector, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyTOrthoVector, _Member.T_OrthoVector, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyTPlaneVector, _Member.T_PlaneVector, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyLOrthoVector, _Member.L_OrthoVector, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyLPlaneVector, _Member.L_PlaneVector, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertySlopeRefPoint, _Member.SlopeRefPoint, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertySurfacePlaneNormal, _Member.SurfacePlaneNormal, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertySlopePlaneVector, _Member.Slope_PlaneVector, _CoordinateTolerance)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyOffsetMem, _Member.OffsetMem)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyCommonArmBotMem, _Member.CommonArmBotMem)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyStartAddToLength, _Member.HasResolvedThicknessRoutingOffset(True))
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyEndAddToLength, _Member.HasResolvedThicknessRoutingOffset(False))
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyStartAddToLengthTransfer, _Member.GetResolvedThicknessRoutingSource(True))
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyEndAddToLengthTransfer, _Member.GetResolvedThicknessRoutingSource(False))
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyStartHasHorizontalThicknessContribution, _Member.StartHasHorizontalThicknessContribution)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyEndHasHorizontalThicknessContribution, _Member.EndHasHorizontalThicknessContribution)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyStartHorizontalThicknessContributionSource, _Member.StartHorizontalThicknessContributionSource)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyEndHorizontalThicknessContributionSource, _Member.EndHorizontalThicknessContributionSource)

        ' The casts select the collection overload. It writes a count key and then one indexed
        ' entry per connection, so both the number and the order of connections affect the
        ' fingerprint.
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyStartIFCMemConnect, CType(_Member.StartIFCMemConnect, IEnumerable(Of AlreTor.IFCMemConnect)))
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyEndIFCMemConnect, CType(_Member.EndIFCMemConnect, IEnumerable(Of AlreTor.IFCMemConnect)))
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyPrimStartConnBeamID, _Member.PrimStartConnBeamID)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyPrimEndConnBeamID, _Member.PrimEndConnBeamID)
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertySecStartConnBeamIDs, CType(_Member.SecStartConnBeamIDs, IEnumerable(Of AlreTor.IFCMemConnect)))
        AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertySecEndConnBeamIDs, CType(_Member.SecEndConnBeamIDs, IEnumerable(Of AlreTor.IFCMemConnect)))
        If Not _ExcludeKeyCabinetMetadata Then
            ' A missing flange position is written under its own null key rather than under the
            ' six position keys. Gaining or losing a position therefore shows up in Compare as
            ' keys present on one side only.
            If _Member.TeklaFlangePosition Is Nothing Then
                AppendSegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyTeklaFlangePositionNull, _ValueOrNothing:=Nothing)
            Else
                ' Plane, rotation and depth are cast to Integer and written as plain numbers,
                ' while their offsets are quantised by the tolerance.
                AppendSegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyTeklaFlangePositionPlane, CInt(_Member.TeklaFlangePosition.Plane).ToString(Global.System.Globalization.CultureInfo.InvariantCulture))
                AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyTeklaFlangePositionPlaneOffset, _Member.TeklaFlangePosition.PlaneOffset, _CoordinateTolerance)
                AppendSegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyTeklaFlangePositionRotation, CInt(_Member.TeklaFlangePosition.Rotation).ToString(Global.System.Globalization.CultureInfo.InvariantCulture))
                AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyTeklaFlangePositionRotationOffset, _Member.TeklaFlangePosition.RotationOffset, _CoordinateTolerance)
                AppendSegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyTeklaFlangePositionDepth, CInt(_Member.TeklaFlangePosition.Depth).ToString(Global.System.Globalization.CultureInfo.InvariantCulture))
                AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyTeklaFlangePositionDepthOffset, _Member.TeklaFlangePosition.DepthOffset, _CoordinateTolerance)
            End If
        End If

        ' Segments are written with the same mode flag as the rest of Create, so the per-segment
        ' key set also differs between the full and UI fingerprints.
        AppendIdentitySegment(_ChangeBuilder, CType(_Member.IFCSegments, IEnumerable(Of AlreTor.IFCMemberSegment)), _CoordinateTolerance, _ExcludeKeyCabinetMetadata)
        ' Topology membership, the ordered path and the connection anchors are appended
        ' identically in both modes.
        AppendTopologyAndDesignVariationGroups(_ChangeBuilder, _Member, _CoordinateTolerance)
        If _ExcludeKeyCabinetMetadata Then
            ' Only the UI fingerprint carries the overreach offsets, PG nodes and design-group
            ' profile details; the full fingerprint carries the two warning flags in their place.
            AppendIdentitySegment(_ChangeBuilder, _Member, _CoordinateTolerance)
        Else
            AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyArmTopBackmarkAlignmentWarning, _Member.ArmTopBackmarkAlignmentWarning)
            AppendIdentitySegment(_ChangeBuilder, Global.My.Resources.Bb_PropertyEqualLengthCorrectionWarning, _Member.EqualLengthCorrectionWarning)
        End If

        ' The finished string is stored together with the tolerance that produced it, since the
        ' numeric segments can only be read in terms of that tolerance.
        Return New MemberSnapshot(_Member, _CoordinateTolerance, _ChangeBuilder.ToString())

    End Function

    ''' <summary>
    ''' Appends the UI-only block. Each missing nested object is written as a single null marker,
    ''' and the method then returns. Deeper keys (steel type and counts, angle profile fields, IFC
    ''' profile fields) therefore appear only when every level above them exists.
    ''' </summary>
    Private Shared Sub AppendIdentitySegment(_Builder As System.Text.StringBuilder, _Member As AlreTor.Pat_IFC_Member, _CoordinateTolerance As Decimal)
        ' CaptureSnapshot supplies the left and right critical overreach offsets as nullable
        ' decimals. Each side is written either quantised or as a null segment under the same key,
        ' so the key is present in both cases.
        Dim _LeftRightCriticalOverreachOffsets As Tuple(Of Decimal?, Decimal?) = _Member.CaptureSnapshot()
        If _LeftRightCriticalOverreachOffsets.Item1.HasValue Then
            AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyLeftCriticalOverreachOffset, _LeftRightCriticalOverreachOffsets.Item1.Value, _CoordinateTolerance)
        Else
            AppendSegment(_Builder, Global.My.Resources.Bb_PropertyLeftCriticalOverreachOffset, _ValueOrNothing:=Nothing)
        End If
        If _LeftRightCriticalOverreachOffsets.Item2.HasValue Then
            AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyRightCriticalOverreachOffset, _LeftRightCriticalOverreachOffsets.Item2.Value, _CoordinateTolerance)
        Else
            AppendSegment(_Builder, Global.My.Resources.Bb_PropertyRightCriticalOverreachOffset, _ValueOrNothing:=Nothing)
        End If
        ' Each PG node is wrapped in a Point3 built from the node and 1000D, then written through
        ' the Point3 overload. A missing node becomes one null segment under the base key instead
        ' of its nested component keys.
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyPGStartNode, If(_Member.PG_StartNode Is Nothing, Nothing, New AlreTor.Point3(_Member.PG_StartNode, 1000D)), _CoordinateTolerance)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyPGEndNode, If(_Member.PG_EndNode Is Nothing, Nothing, New AlreTor.Point3(_Member.PG_EndNode, 1000D)), _CoordinateTolerance)
        Dim _DesignGroupData As AlreTor.DesignGroup = _Member.DesignGroupData
        If _DesignGroupData Is Nothing Then
            AppendSegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupDataNull, _ValueOrNothing:=Nothing)
            Return
        End If

        ' Steel type and the bolt and hole counts follow the design-group null check. The counts
        ' are written as invariant text with no tolerance scaling.
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupSteelType, _DesignGroupData.SteelType)
        AppendSegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupBoltCount, _DesignGroupData.BoltCount.ToString(Global.System.Globalization.CultureInfo.InvariantCulture))
        AppendSegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupHoleCount, _DesignGroupData.HoleCount.ToString(Global.System.Globalization.CultureInfo.InvariantCulture))

        Dim _AngleSize As AlreTor.AnglesDB = _DesignGroupData.TGProfile
        If _AngleSize Is Nothing Then
            AppendSegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileNull, _ValueOrNothing:=Nothing)
            Return
        End If

        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfilePLSAngleType, _AngleSize.PLSAngleType)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileAngleType, _AngleSize.AngleType)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileAngleSize, _AngleSize.AngleSize)
        ' Profile dimensions go through the tolerance overload exactly like geometry.
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileGrossArea, _AngleSize.GrossArea, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileWidthA, _AngleSize.WidthA, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileWidthB, _AngleSize.WidthB, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileThickness, _AngleSize.Thickness, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileFirstBM, _AngleSize.FirstBM, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileBM11, _AngleSize.BM11, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileBM21, _AngleSize.BM21, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileBM22, _AngleSize.BM22, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileBM31, _AngleSize.BM31, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileBM32, _AngleSize.BM32, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileBM33, _AngleSize.BM33, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileSpliceGap, _AngleSize.SpliceGap, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileCleatClearance, _AngleSize.CleatClearance, _CoordinateTolerance)

        Dim _IFCProfile As AlreTor.IFCProfileShape = _AngleSize.IFCProfile
        If _IFCProfile Is Nothing Then
            AppendSegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileIFCProfileNull, _ValueOrNothing:=Nothing)
            Return
        End If

        ' The runtime type name is included so that two profile objects of different classes with
        ' matching dimensions still produce different fingerprints.
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileIFCProfileConcreteType, _IFCProfile.GetType().FullName)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileIFCProfileProfileName, _IFCProfile.ProfileName)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileIFCProfileWidthA, _IFCProfile.WidthA, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileIFCProfileWidthB, _IFCProfile.WidthB, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileIFCProfileThickness, _IFCProfile.Thickness, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileIFCProfileFilletRadius, _IFCProfile.FilletRadius, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileIFCProfileEdgeRadius, _IFCProfile.EdgeRadius, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyDesignGroupTGProfileIFCProfileLegSlope, _IFCProfile.LegSlope, _CoordinateTolerance)
    End Sub

    ''' <summary>
    ''' Compare two member snapshots and report whether changes have occurred between them.
    ''' If _Old is Nothing, it suggests a newly added member.
    ''' If _New is Nothing, it suggests a deleted member.
    ''' </summary>
    Friend Shared Function Compare(_Old As MemberSnapshot, _New As MemberSnapshot, Optional _MaxDifferences As Integer = 12) As MemberDifference
        ' At least one side is required; a single missing side describes an addition or a removal.
        If _Old Is Nothing AndAlso _New Is Nothing Then Throw New ArgumentException(Global.My.Resources.Bb_AtLeastOneMemberBirdIsRequired)
        ' Zero is accepted: differences are then counted but none are kept.
        If _MaxDifferences < 0 Then Throw New ArgumentOutOfRangeException(Global.My.Resources.Bb_MaxDifferencesMustBeNonNegative)

        ' Node ID and display identity come from the old snapshot when there is one and from the
        ' new one otherwise, so a removed member is still labelled.
        Dim _ComparableSnapshot As MemberSnapshot = If(_Old, _New)
        Dim _Differences As New List(Of FieldDifference)()
        Dim _DifferenceCount As Integer = 0
        ' Every call increments the total, but the list stops growing at _MaxDifferences, so the
        ' returned count can exceed the number of FieldDifference entries. With the default of 12
        ' and 30 changed keys, the count is 30 and 12 entries are kept.
        Dim _AddDifference As Action(Of String, String, String, Boolean, Boolean) =
            Sub(_PropertyName As String, _OldValue As String, _NewValue As String, _OldExists As Boolean, _NewExists As Boolean)
                _DifferenceCount += 1
                If _Differences.Count >= _MaxDifferences Then Return
                _Differences.Add(New FieldDifference(_PropertyName, _OldValue, _NewValue, _OldExists, _NewExists))
            End Sub

        ' An addition or removal yields exactly one summary difference. Its old and new values are
        ' the resource true/false texts showing which side exists, and no field-level diff is
        ' done.
        If _Old Is Nothing OrElse _New Is Nothing Then
            _AddDifference(
                Global.My.Resources.Bb_PropertySummary,
                If(_Old Is Nothing, Global.My.Resources.Bb_False, Global.My.Resources.Bb_True),
                If(_New Is Nothing, Global.My.Resources.Bb_False, Global.My.Resources.Bb_True),
                True,
                True)
        Else
            ' A tolerance mismatch is reported as its own difference, and the field diff still
            ' runs, so nearly every quantised field also differs. For example, 0.5 is 500 at
            ' tolerance 0.001 but 500000 at 0.000001.
            If _Old.CoordinateTolerance <> _New.CoordinateTolerance Then
                _AddDifference(
                    Global.My.Resources.Bb_PropertyCoordinateTolerance,
                    _Old.CoordinateTolerance.ToString(Global.System.Globalization.CultureInfo.InvariantCulture),
                    _New.CoordinateTolerance.ToString(Global.System.Globalization.CultureInfo.InvariantCulture),
                    True,
                    True)
            End If
            ' Both strings are parsed here, so a malformed fingerprint makes Compare throw
            ' InvalidOperationException from GetProperties.
            Dim _OldProperties = _Old.GetProperties()
            Dim _NewProperties = _New.GetProperties()
            ' The union of keys is deduplicated and sorted ordinally. The order of reported
            ' differences, and which ones survive truncation, thus depends only on key names and
            ' not on the order in which fields were appended.
            For Each _PropertyName In (_OldProperties.Keys.Concat(_NewProperties.Keys)).Distinct(StringComparer.Ordinal).OrderBy(Function(_Key) _Key, StringComparer.Ordinal)
                Dim _OldValue As String = Nothing
                Dim _NewValue As String = Nothing
                Dim _OldExists = _OldProperties.TryGetValue(_PropertyName, _OldValue)
                Dim _NewExists = _NewProperties.TryGetValue(_PropertyName, _NewValue)
                ' A key present on only one side always counts. String.Equals treats two Nothing
                ' values as equal but Nothing and an empty string as different, which keeps the
                ' null-sentinel distinction.
                If _OldExists <> _NewExists OrElse Not String.Equals(_OldValue, _NewValue, StringComparison.Ordinal) Then
                    _AddDifference(_PropertyName, _OldValue, _NewValue, _OldExists, _NewExists)
                End If
            Next
        End If
        ' Both tolerances are passed as nullable values, so the missing side of an addition or
        ' removal reports Nothing for its tolerance.
        Return New MemberDifference(_ComparableSnapshot.MemberNodeID, _ComparableSnapshot.MemberIdentity, _DifferenceCount, _Differences, _Old?.CoordinateTolerance, _New?.CoordinateTolerance)
    End Function

    ''' <summary>
    ''' Parses the canonical fingerprint into name/value pairs so that it can be
    ''' diffed against another fingerprint.
    ''' </summary>
    Private Function GetProperties() As Dictionary(Of String, String)
        ' The ordinal comparer matches the ordinal key handling in Compare.
        Dim _Properties As New Dictionary(Of String, String)(StringComparer.Ordinal)
        ' The loop variable is moved inside the body onto the segment's terminator, and Next then
        ' steps past it onto the next name. The upper bound is read once at entry, and
        ' CanonicalValue does not change while it is parsed.
        For _Index = 0 To CanonicalValue.Length - 1
            ' The first '=' at or after the cursor ends the name, so property names must not
            ' contain '='. Values may hold any character, including '=', ':' and ';', because they
            ' are read by length.
            Dim _EqualIndex = CanonicalValue.IndexOf("="c, _Index)
            ' The colon is searched for only after the '=', and the text between the two must
            ' parse as an integer length.
            Dim _ColonIndex = If(_EqualIndex < 0, -1, CanonicalValue.IndexOf(":"c, _EqualIndex + 1))
            Dim _ValueLength As Integer

            ' Rejects an empty name (the '=' sits at the cursor), a missing colon, a non-numeric
            ' length, and any length below -1, since -1 is reserved for the null marker.
            If _EqualIndex <= _Index OrElse _ColonIndex < 0 OrElse
               Not Integer.TryParse(CanonicalValue.Substring(_EqualIndex + 1, _ColonIndex - _EqualIndex - 1),
                                    Global.System.Globalization.NumberStyles.Integer,
                                    Global.System.Globalization.CultureInfo.InvariantCulture, _ValueLength) OrElse
               _ValueLength < -1 Then
                Throw New InvalidOperationException(Global.My.Resources.Bb_CanonicalValueSegmentHandleMustHaveNameLengthAndColon)
            End If

            Dim _CurrentPropertyName = CanonicalValue.Substring(_Index, _EqualIndex - _Index)
            ' The cursor now points at the first character of the value.
            _Index = _ColonIndex + 1
            ' Rejects a declared length that would run past the end of the string before Substring
            ' is reached.
            If _ValueLength > CanonicalValue.Length - _Index Then
                Throw New InvalidOperationException(String.Format(Global.My.Resources.Bb_CanonicalValueSegmentExceedsCanonicalValueLength, _CurrentPropertyName))
            End If

            Dim _PropertyValue As String = Nothing
            ' A length of -1 leaves the value Nothing with the cursor already on the terminator.
            ' Otherwise exactly that many characters are taken, so "A=3:a;b;" yields the value
            ' "a;b" for A.
            If _ValueLength >= 0 Then
                _PropertyValue = CanonicalValue.Substring(_Index, _ValueLength)
                _Index += _ValueLength
            End If

            ' The value must be followed directly by ';', and each name may occur once. For
            ' example, "A=3:abc;B=-1:;" gives A="abc" with the cursor at 7; Next moves it to 8,
            ' and B then reads length -1 with the cursor at 13, yielding B=Nothing.
            If _Index >= CanonicalValue.Length OrElse CanonicalValue(_Index) <> ";"c OrElse _Properties.ContainsKey(_CurrentPropertyName) Then
                Throw New InvalidOperationException(String.Format(Global.My.Resources.Bb_CanonicalValueSegmentIsNotTerminatedCorrectly, _CurrentPropertyName))
            End If
            _Properties.Add(_CurrentPropertyName, _PropertyValue)
        Next

        Return _Properties
    End Function

    ''' <summary>
    ''' Equality needs the same tolerance and an ordinally identical fingerprint; Member,
    ''' MemberNodeID and MemberIdentity are not consulted.
    ''' </summary>
    Public Overloads Function Equals(_Other As MemberSnapshot) As Boolean Implements IEquatable(Of MemberSnapshot).Equals
        Return _Other IsNot Nothing AndAlso
               CoordinateTolerance = _Other.CoordinateTolerance AndAlso
               String.Equals(CanonicalValue, _Other.CanonicalValue, StringComparison.Ordinal)
    End Function

    Public Overrides Function Equals(_Object As Object) As Boolean
        Return Equals(TryCast(_Object, MemberSnapshot))
    End Function

    ''' <summary>
    ''' Combines the same two values that Equals compares, so equal snapshots produce equal hashes,
    ''' as dictionaries and hash sets need.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return CoordinateTolerance.GetHashCode() Xor StringComparer.Ordinal.GetHashCode(CanonicalValue)
    End Function

    ''' <summary>
    ''' Booleans become the resource true/false texts, so changing those resources changes every
    ''' fingerprint that contains flags.
    ''' </summary>
    Private Shared Sub AppendIdentitySegment(_Builder As System.Text.StringBuilder, _PropertyName As String, _Value As Boolean)
        AppendSegment(_Builder, _PropertyName, If(_Value, Global.My.Resources.Bb_True, Global.My.Resources.Bb_False))
    End Sub

    ''' <summary>
    ''' A null connection yields one null segment under the base name; otherwise four nested keys
    ''' are derived from that name. A connection appearing or vanishing therefore changes the key
    ''' set, not just the values.
    ''' </summary>
    Private Shared Sub AppendIdentitySegment(_Builder As System.Text.StringBuilder, _PropertyName As String, _Value As AlreTor.IFCMemConnect)
        If _Value Is Nothing Then
            AppendSegment(_Builder, _PropertyName, _ValueOrNothing:=Nothing)
            Return
        End If

        AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixPanelID, _PropertyName), _Value.PanelID)
        AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixMemberNum, _PropertyName), _Value.MemberNum)
        AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixMClass, _PropertyName), _Value.MClass)
        AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixSurface, _PropertyName), _Value.Surface)
    End Sub

    ''' <summary>
    ''' A Nothing collection is treated as empty, so Nothing and an empty list both produce a count
    ''' of 0 and no entries. Otherwise the count key comes first, followed by entries in enumeration
    ''' order, indexed from 0.
    ''' </summary>
    Private Shared Sub AppendIdentitySegment(_Builder As System.Text.StringBuilder, _PropertyName As String, _Values As IEnumerable(Of AlreTor.IFCMemConnect))
        Dim _ConnectionList = If(_Values, Enumerable.Empty(Of AlreTor.IFCMemConnect)()).ToList()
        AppendSegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyCollectionCountSuffix, _PropertyName), _ConnectionList.Count.ToString(Global.System.Globalization.CultureInfo.InvariantCulture))
        For _Index = 0 To _ConnectionList.Count - 1
            AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyIndexedMemberSuffix, _PropertyName, _Index), _ConnectionList(_Index))
        Next
    End Sub

    ''' <summary>
    ''' Quantises by dividing by the tolerance and rounding to a whole number with midpoints away
    ''' from zero. At tolerance 0.000001, 0.0000025 gives 2.5 and rounds to 3, and -0.0000025 gives
    ''' -3. A value very large relative to the tolerance overflows Decimal in the division and
    ''' raises OverflowException.
    ''' </summary>
    Private Shared Sub AppendIdentitySegment(_Builder As System.Text.StringBuilder, _PropertyName As String, _Value As Decimal, _CoordinateTolerance As Decimal)
        AppendSegment(_Builder, _PropertyName, Decimal.Round(_Value / _CoordinateTolerance, 0, MidpointRounding.AwayFromZero).ToString(Global.System.Globalization.CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>
    ''' NaN and both infinities are written as resource marker texts first, because CDec throws
    ''' OverflowException for them. Finite values then share the Decimal path, where magnitudes
    ''' beyond Decimal's range also throw.
    ''' </summary>
    Private Shared Sub AppendIdentitySegment(_Builder As System.Text.StringBuilder, _PropertyName As String, _Value As Double, _CoordinateTolerance As Decimal)
        If Double.IsNaN(_Value) Then
            AppendSegment(_Builder, _PropertyName, Global.My.Resources.Bb_NaN)
            Return
        End If

        If Double.IsPositiveInfinity(_Value) Then
            AppendSegment(_Builder, _PropertyName, Global.My.Resources.Bb_PositiveInfinity)
            Return
        End If

        If Double.IsNegativeInfinity(_Value) Then
            AppendSegment(_Builder, _PropertyName, Global.My.Resources.Bb_NegativeInfinity)
            Return
        End If

        AppendIdentitySegment(_Builder, _PropertyName, CDec(_Value), _CoordinateTolerance)
    End Sub

    ''' <summary>
    ''' Strings pass through unchanged; Nothing becomes the null sentinel inside AppendSegment.
    ''' </summary>
    Private Shared Sub AppendIdentitySegment(_Builder As System.Text.StringBuilder, _PropertyName As String, _Value As String)
        AppendSegment(_Builder, _PropertyName, _Value)
    End Sub

    ''' <summary>
    ''' A referenced member is written only by its identity fields, not by its own fingerprint.
    ''' Changes inside that member do not show up here, and this overload does not recurse into
    ''' linked members.
    ''' </summary>
    Private Shared Sub AppendIdentitySegment(_Builder As System.Text.StringBuilder, _PropertyName As String, _Value As AlreTor.Pat_IFC_Member)
        If _Value Is Nothing Then
            AppendSegment(_Builder, _PropertyName, _ValueOrNothing:=Nothing)
            Return
        End If

        AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixPanelID, _PropertyName), _Value.PanelID)
        AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixMemberNum, _PropertyName), _Value.MemberNum)
        AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixMClass, _PropertyName), _Value.MClass)
        AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixName, _PropertyName), _Value.Name)
        AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixFlangeSymmetrySide, _PropertyName), CStr(_Value.FlangeSymmetrySide))
    End Sub

    ''' <summary>
    ''' A missing point becomes one null segment. Otherwise x, y and z are quantised and the point's
    ''' Name and NID are written as nested keys, so renaming a point changes the fingerprint even
    ''' when its position does not.
    ''' </summary>
    Private Shared Sub AppendIdentitySegment(_Builder As System.Text.StringBuilder, _PropertyName As String, _Value As AlreTor.Point3, _CoordinateTolerance As Decimal)
        If _Value Is Nothing Then
            AppendSegment(_Builder, _PropertyName, _ValueOrNothing:=Nothing)
            Return
        End If

        AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixX, _PropertyName), _Value.x, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixY, _PropertyName), _Value.y, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixZ, _PropertyName), _Value.z, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixName, _PropertyName), _Value.Name)
        AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixNID, _PropertyName), _Value.NID)
    End Sub

    ''' <summary>
    ''' Writes the segment count and then each segment's geometry by index. The full and UI modes
    ''' write different per-segment fields, chosen by _ExcludeKeyCabinetMetadata.
    ''' </summary>
    Private Shared Sub AppendIdentitySegment(_Builder As System.Text.StringBuilder, _Segments As IEnumerable(Of AlreTor.IFCMemberSegment), _CoordinateTolerance As Decimal, _ExcludeKeyCabinetMetadata As Boolean)
        ' A Nothing segment list counts as empty and writes a count of 0.
        Dim _SegmentList = If(_Segments, Enumerable.Empty(Of AlreTor.IFCMemberSegment)()).ToList()
        AppendSegment(_Builder, Global.My.Resources.Bb_PropertyIFCSegmentsCountSuffix, _SegmentList.Count.ToString(Global.System.Globalization.CultureInfo.InvariantCulture))
        For _SegmentIndex = 0 To _SegmentList.Count - 1
            Dim _Segment As AlreTor.IFCMemberSegment = _SegmentList(_SegmentIndex)
            Dim _SegmentPropertyName = String.Format(Global.My.Resources.Bb_PropertyIFCSegmentsIndexSuffix, _SegmentIndex)
            ' A null segment keeps its index slot with a single null marker, so the keys of later
            ' segments keep their indices.
            If _Segment Is Nothing Then
                AppendSegment(_Builder, _SegmentPropertyName, _ValueOrNothing:=Nothing)
                Continue For
            End If

            AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixStartP, _SegmentPropertyName), _Segment.StartP, _CoordinateTolerance)
            AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixEndP, _SegmentPropertyName), _Segment.EndP, _CoordinateTolerance)
            AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixOrientationV, _SegmentPropertyName), _Segment.OrientationV, _CoordinateTolerance)
            AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixXYAngle2, _SegmentPropertyName), _Segment.XYAngle2, _CoordinateTolerance)
            AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixXZAngle2, _SegmentPropertyName), _Segment.XZAngle2, _CoordinateTolerance)
            ' UI mode records the direction vectors of the member and its flanges; full mode
            ' instead records SylezaID and the start and end splice connections.
            If _ExcludeKeyCabinetMetadata Then
                AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixMemberDirVector, _SegmentPropertyName), _Segment.Member_DirVector, _CoordinateTolerance)
                AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixMemberDirUnitVector, _SegmentPropertyName), _Segment.Member_Dir_UnitVector, _CoordinateTolerance)
                AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixFlangeA_DirVector, _SegmentPropertyName), _Segment.FlangeA_DirVector, _CoordinateTolerance)
                AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixFlangeB_DirVector, _SegmentPropertyName), _Segment.FlangeB_DirVector, _CoordinateTolerance)
                AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixFlangeE_DirVector, _SegmentPropertyName), _Segment.FlangeE_DirVector, _CoordinateTolerance)
                AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixFlangeH_DirVector, _SegmentPropertyName), _Segment.FlangeH_DirVector, _CoordinateTolerance)
            Else
                AppendSegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixSylezaID, _SegmentPropertyName), _Segment.SylezaID.ToString(Global.System.Globalization.CultureInfo.InvariantCulture))
                AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixStartSpliceMemConn, _SegmentPropertyName), _Segment.StartSpliceMemConn)
                AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixEndSpliceMemConn, _SegmentPropertyName), _Segment.EndSpliceMemConn)
            End If

            ' A missing point list counts as empty and writes a count of 0.
            Dim _Flange3DPoints = If(_Segment.Flange3DPoints, New List(Of AlreTor.Point3))
            AppendSegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixFlange3DPointsCount, _SegmentPropertyName), _Flange3DPoints.Count.ToString(Global.System.Globalization.CultureInfo.InvariantCulture))
            For _PointIndex = 0 To _Flange3DPoints.Count - 1
                AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixFlange3DPointsIndex, _SegmentPropertyName, _PointIndex), _Flange3DPoints(_PointIndex), _CoordinateTolerance)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Appends topology membership, source member IDs, the ordered IFC path and the connection
    ''' anchors. It is shared unchanged by both fingerprint modes.
    ''' </summary>
    Private Shared Sub AppendTopologyAndDesignVariationGroups(_Builder As System.Text.StringBuilder, _Member As AlreTor.Pat_IFC_Member, _CoordinateTolerance As Decimal)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyTopologyNodeID, _Member.TopologyNodeID)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyTopologySymmetryGroupID, _Member.TopologySymmetryGroupID)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyTopologySymmetryLane, _Member.TopologySymmetryLane)
        AppendIdentitySegment(_Builder, Global.My.Resources.Bb_PropertyHasUserTopologyPath, _Member.HasUserTopologyPath)

        ' Source IDs keep their list order, so reordering the same IDs counts as a change.
        Dim _TopologySourceMemberIDs = If(_Member.TopologySourceMemberIDs, New List(Of String)())
        AppendSegment(_Builder, Global.My.Resources.Bb_PropertyTopologySourceMemberIDsCount, _TopologySourceMemberIDs.Count.ToString(Global.System.Globalization.CultureInfo.InvariantCulture))
        For _Index = 0 To _TopologySourceMemberIDs.Count - 1
            AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyTopologySourceMemberIDsIndexSuffix, _Index), _TopologySourceMemberIDs(_Index))
        Next

        ' The path refers back to segment indices instead of copying segment geometry, and adds
        ' direction and endpoints for each traversal step.
        Dim _OrderedPath As List(Of AlreTor.IFCMemberSegmentTraversal) = _Member.GetOrderedIFCPath()
        Dim _Segments = If(_Member.IFCSegments, New List(Of AlreTor.IFCMemberSegment)())
        AppendSegment(_Builder, Global.My.Resources.Bb_PropertyIFCPathCount, _OrderedPath.Count.ToString(Global.System.Globalization.CultureInfo.InvariantCulture))
        For _PathIndex = 0 To _OrderedPath.Count - 1
            Dim _PathItem = _OrderedPath(_PathIndex)
            Dim _PathPropertyName = String.Format(Global.My.Resources.Bb_PropertyIFCPathIndexSuffix, _PathIndex)
            ' Matching is by reference. A path item whose segment object is not in IFCSegments, or
            ' any item when the member has no segment list, records index -1.
            Dim _SegmentIndex = _Segments.FindIndex(Function(_Segment) ReferenceEquals(_Segment, _PathItem.Segment))
            AppendSegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixSegmentIndex, _PathPropertyName), _SegmentIndex.ToString(Global.System.Globalization.CultureInfo.InvariantCulture))
            ' Reversal and the traversal's own start and end points are stored, so flipping the
            ' traversal direction changes the fingerprint even when the segments are unchanged.
            AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixReversed, _PathPropertyName), _PathItem.IsReversed)
            AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixStartP, _PathPropertyName), _PathItem.GetStartPoint(), _CoordinateTolerance)
            AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixEndP, _PathPropertyName), _PathItem.GetEndPoint(), _CoordinateTolerance)
        Next

        ' Anchors are sorted ordinally by ID and then by station, so the fingerprint does not
        ' depend on list order. A null anchor sorts as an empty ID at station 0, and OrderBy is
        ' stable, so ties keep their original order.
        Dim _Anchors = If(_Member.IFCConnectionAnchors, New List(Of AlreTor.IFCMemberConnectionAnchor)()).OrderBy(Function(_Item) If(_Item?.AnchorID, String.Empty), StringComparer.Ordinal).ThenBy(Function(_Item) If(_Item Is Nothing, 0D, _Item.StationMillimeters)).ToList()
        AppendSegment(_Builder, Global.My.Resources.Bb_PropertyIFCConnectionAnchorsCount, _Anchors.Count.ToString(Global.System.Globalization.CultureInfo.InvariantCulture))
        For _AnchorIndex = 0 To _Anchors.Count - 1
            Dim _Anchor As AlreTor.IFCMemberConnectionAnchor = _Anchors(_AnchorIndex)
            Dim _AnchorPropertyName = String.Format(Global.My.Resources.Bb_PropertyIFCConnectionAnchorsIndexSuffix, _AnchorIndex)
            ' A null anchor is recorded as one null marker in its sorted slot.
            If _Anchor Is Nothing Then
                AppendSegment(_Builder, _AnchorPropertyName, _ValueOrNothing:=Nothing)
                Continue For
            End If
            AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixAnchorID, _AnchorPropertyName), _Anchor.AnchorID)
            AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixStationMillimeters, _AnchorPropertyName), _Anchor.StationMillimeters, _CoordinateTolerance)
            AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixPoint, _AnchorPropertyName), _Anchor.Point, _CoordinateTolerance)

            Dim _Connections = If(_Anchor.Connections, New List(Of AlreTor.IFCMemberConnectionReference)())
            ' Connections are sorted on all five identifying strings, with Nothing treated as
            ' empty, so the stored order of references does not affect the fingerprint.
            Dim _OrderedConnections = _Connections.OrderBy(Function(_Item) If(_Item?.PanelID, String.Empty), StringComparer.Ordinal).
                ThenBy(Function(_Item) If(_Item?.MemberNum, String.Empty), StringComparer.Ordinal).
                ThenBy(Function(_Item) If(_Item?.MClass, String.Empty), StringComparer.Ordinal).
                ThenBy(Function(_Item) If(_Item?.Surface, String.Empty), StringComparer.Ordinal).
                ThenBy(Function(_Item) If(_Item?.TargetAnchorID, String.Empty), StringComparer.Ordinal).
                ToList()
            AppendSegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixConnectionsCount, _AnchorPropertyName), _OrderedConnections.Count.ToString(Global.System.Globalization.CultureInfo.InvariantCulture))
            For _ReferenceIndex = 0 To _OrderedConnections.Count - 1
                Dim _Reference As AlreTor.IFCMemberConnectionReference = _OrderedConnections(_ReferenceIndex)
                ' Each reference is keyed by its anchor index and its position after sorting.
                Dim _ReferencePropertyName = String.Format(Global.My.Resources.Bb_PropertyNestedIndexedSuffix, _AnchorPropertyName, _ReferenceIndex)
                If _Reference Is Nothing Then
                    AppendSegment(_Builder, _ReferencePropertyName, _ValueOrNothing:=Nothing)
                    Continue For
                End If
                ' The reference is written in the form returned by ToLegacyConnection under its
                ' indexed name, and its target anchor ID is added as a separate nested key.
                AppendIdentitySegment(_Builder, _ReferencePropertyName, _Reference.ToLegacyConnection())
                AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixTargetAnchorID, _ReferencePropertyName), _Reference.TargetAnchorID)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes one segment: the name, a separator, then either the null sentinel or the value's
    ''' length, a colon separator and the value, then the terminator. GetProperties reads these back
    ''' as '=', ':' and ';', with length -1 meaning null, so the null sentinel must read as -1 and a
    ''' colon. The length is String.Length, matching Substring in GetProperties.
    ''' </summary>
    Private Shared Sub AppendSegment(_Builder As System.Text.StringBuilder, _PropertyName As String, _ValueOrNothing As String)
        _Builder.Append(_PropertyName).Append(Global.My.Resources.Bb_CanonicalValueLengthSeparator)
        If _ValueOrNothing Is Nothing Then
            _Builder.Append(Global.My.Resources.Bb_CanonicalValueNullSentinel)
        Else
            _Builder.Append(_ValueOrNothing.Length.ToString(Global.System.Globalization.CultureInfo.InvariantCulture)).
                     Append(Global.My.Resources.Bb_CanonicalValueColonSeparator).
                     Append(_ValueOrNothing)
        End If
        _Builder.Append(Global.My.Resources.Bb_CanonicalValueSegmentTerminator)
    End Sub

    ''' <summary>
    ''' Vector3D is a structure and cannot be Nothing, so there is no null case. Each Double
    ''' component goes through the Double overload, which handles NaN and the infinities.
    ''' </summary>
    Private Shared Sub AppendIdentitySegment(_Builder As System.Text.StringBuilder, _PropertyName As String, _Value As Global.System.Windows.Media.Media3D.Vector3D, _CoordinateTolerance As Decimal)
        AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixX, _PropertyName), _Value.X, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixY, _PropertyName), _Value.Y, _CoordinateTolerance)
        AppendIdentitySegment(_Builder, String.Format(Global.My.Resources.Bb_PropertyNestedSuffixZ, _PropertyName), _Value.Z, _CoordinateTolerance)
    End Sub

End Class
End Namespace
