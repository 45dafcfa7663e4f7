' Moves an arm-top member along a support segment of another member so that the backmark line of
' its flange, projected into the X-Z plane, passes through a reference point within a tolerance.
' ArmTopBackmarkAlignment validates the request, reads the body and tip points from the first and
' last IFC segments, snapshots the current state, and searches a normalized parameter over the
' support segment extended at both ends. Each trial position is evaluated on a working copy:
' RelocateTopologyForBackmark sets its endpoints, rebuilds its bend points, checks the two-segment
' shape and measures the signed backmark residual. ProbeBestLocalConstrainedRoot samples that
' residual, collects candidate roots and picks the one nearest the starting position. The chosen
' placement is rebuilt, its brace working point is adjusted, and it is copied into this member by
' ApplyCanonicalData. The result is then re-checked, and on a mismatch the snapshot is copied
' back.
Imports TSM = Tekla.Structures.Model
Imports Tekla.Structures.Model
Imports System.Math
Imports System.Windows.Media.Converters
Imports System.Windows.Media.Media3D

Partial Public Class Pat_IFC_Member
	Inherits Pat_Member
	Implements IDisposable, System.ComponentModel.INotifyPropertyChanged

	''' <summary>
	''' Topology state copied between members by CopyTopologyState: index lists are copied element
	''' by element, and the segment lists refer to entries of IFCSegments and are redirected to the
	''' matching cloned segments on every copy.
	''' </summary>
	Private TopologyPrimaryIndices As List(Of Integer)
	Private TopologyPrimarySegments As List(Of IFCMemberSegment)
	Private TopologySecondaryIndices As List(Of Integer)
	Private TopologySecondarySegments As List(Of IFCMemberSegment)
	Private TopologyPoints As List(Of Point3)
	''' <summary>
	''' Copied together with the endpoint geometry by ApplyCanonicalData.
	''' </summary>
	Private TopologyPrimaryValue As Decimal
	Private TopologySecondaryValue As Decimal

	' Toleranz für Punktvergleiche in Millimetern.

	' Schwelle für quadratische Längen und numerisch verschwindende Werte.
	Private Const NumericEpsilon As Double = 1.0E-12

	' Anzahl der gleichmäßigen Proben im kanonischen Parameterbereich [0, 1].
	Private Const ProbeSampleCount As Integer = 257

	Private TopologyText As String

	''' <summary>
	''' Verschiebt den Armkörper entlang des Stützsegments so, dass die Rückseitenmarkierungslinie
	''' des Profils den Referenzpunkt innerhalb der Toleranz trifft.
	''' </summary>
	''' <param name="Member">Übergeordnetes Bauteil, zu dem das Stützsegment gehört.</param>
	''' <param name="SupportSegement">Stützsegment, entlang dessen der Armkörper verschoben wird.</param>
	''' <param name="GeometryReferencePoint">Referenzpunkt, den die Rückseitenmarkierungslinie treffen soll.</param>
	''' <param name="NominalThickness">Nenndicke des Profils.</param>
	''' <param name="NominalProfileStartHeight">Nennhöhe des Profils am Start.</param>
	''' <param name="_ToleranceMillimeters">Maximal zulässige Restabweichung in Millimetern.</param>
	''' <param name="_MaximumHeelLineExtensionMillimeters">Zulässige Verlängerung des Suchbereichs an beiden Enden des Stützsegments.</param>
	Friend Function ArmTopBackmarkAlignment(ByVal Member As Pat_IFC_Member,
								 ByVal SupportSegement As IFCMemberSegment,
								 ByVal GeometryReferencePoint As Point3,
								 ByVal NominalThickness As Decimal,
								 ByVal NominalProfileStartHeight As Decimal,
								 Optional ByVal _ToleranceMillimeters As Decimal = 0.1D,
								 Optional ByVal _MaximumHeelLineExtensionMillimeters As Decimal = 50D) As ArmTopBackmarkAlignmentResult

		' Alle Eingabeparameter für eine grundlegende Durchführbarkeit müssen vorab validiert werden.
		If Member Is Nothing OrElse SupportSegement Is Nothing OrElse GeometryReferencePoint Is Nothing OrElse Object.ReferenceEquals(Member, Me) Then
			' Member must be a different object from this arm, because the support segment is
			' taken from the member the arm is placed on.
			Return ArmTopBackmarkAlignmentFailure(ArmTopBackmarkAlignmentOutcome.InvalidInput, Pat_Language.Instance.ArmTopBackmarkInvalidInputMessage)
		End If
		' A support segment whose IFCParent is no longer Member is reported as stale rather than
		' used.
		If Not Object.ReferenceEquals(SupportSegement.IFCParent, Member) Then Return ArmTopBackmarkAlignmentFailure(ArmTopBackmarkAlignmentOutcome.InvalidInput, Pat_Language.Instance.ArmTopBackmarkStaleSupportMessage)
		' Only members whose class equals the arm class name, compared case-insensitively, are
		' aligned.
		If Not String.Equals(MClass, Pat_Language.Instance.SuperElevationMaterial_MemberClassName_Arm, StringComparison.OrdinalIgnoreCase) Then Return ArmTopBackmarkAlignmentFailure(ArmTopBackmarkAlignmentOutcome.NotArmTop, Pat_Language.Instance.ArmTopBackmarkNotArmTopMessage)
		' Arms with a user-defined topology path are skipped and left unchanged.
		If HasUserTopologyPath Then Return ArmTopBackmarkAlignmentFailure(ArmTopBackmarkAlignmentOutcome.CustomTopologySkipped, Pat_Language.Instance.ArmTopBackmarkCustomTopologyMessage)
		' A positive first backmark is required, because the residual line is the flange line
		' shifted by this distance.
		If DesignGroupData Is Nothing OrElse DesignGroupData.TGProfile Is Nothing OrElse DesignGroupData.TGProfile.FirstBM <= 0 Then Return ArmTopBackmarkAlignmentFailure(ArmTopBackmarkAlignmentOutcome.MissingProfile, Pat_Language.Instance.ArmTopBackmarkMissingProfileMessage)
		' Tolerance and thickness must be strictly positive; start height and extension may be
		' zero, and a zero extension limits the search to the segment itself.
		If _ToleranceMillimeters <= 0 OrElse NominalThickness <= 0 OrElse NominalProfileStartHeight < 0 OrElse _MaximumHeelLineExtensionMillimeters < 0 Then Return ArmTopBackmarkAlignmentFailure(ArmTopBackmarkAlignmentOutcome.InvalidInput, Pat_Language.Instance.ArmTopBackmarkInvalidRequestMessage)
		If SupportSegement.StartP Is Nothing OrElse SupportSegement.EndP Is Nothing Then Return ArmTopBackmarkAlignmentFailure(ArmTopBackmarkAlignmentOutcome.MissingSupportSegment, Pat_Language.Instance.ArmTopBackmarkMissingSupportMessage)

		' The length of this vector converts the millimetre extension into segment-parameter units
		' below.
		Dim SupportSegmentDirectionVector As Vector3D = SupportSegement.EndP - SupportSegement.StartP
		' NaN, infinite or practically zero-length supports are rejected, which also prevents a
		' division by zero in ExtensionRatio.
		If Not IsFiniteNumber(SupportSegmentDirectionVector) OrElse SupportSegmentDirectionVector.LengthSquared <= NumericEpsilon Then Return ArmTopBackmarkAlignmentFailure(ArmTopBackmarkAlignmentOutcome.DegenerateSupportSegment, Pat_Language.Instance.ArmTopBackmarkDegenerateSupportMessage)

		' Körper- und Spitzenpunkt des Arms vor der Suche festhalten.
		Dim BodyProfilePoint As Point3 = Nothing
		' The tip point stays fixed for the whole search; only the body point slides along the
		' support.
		Dim TipProfilePoint As Point3 = Nothing
		If Not TryGetArmTopProfilePoints(BodyProfilePoint, TipProfilePoint) Then Return ArmTopBackmarkAlignmentFailure(ArmTopBackmarkAlignmentOutcome.InvalidArmTopGeometry, Pat_Language.Instance.ArmTopBackmarkInvalidArmTopMessage)

		' Der Suchbereich wird um die zulässige Verlängerung an beiden Enden erweitert und auf [0, 1] normiert.
		Dim ExtensionRatio As Double = CDbl(_MaximumHeelLineExtensionMillimeters) / SupportSegmentDirectionVector.Length
		Dim CanonicalParameterLowerBound As Double = -ExtensionRatio
		Dim CanonicalParameterRange As Double = 1 + 2 * ExtensionRatio
		Dim InitialSupportParameter As Double = ProjectPointOnSegmentParameter(BodyProfilePoint, SupportSegement.StartP, SupportSegement.EndP, Pat_Language.Instance.DefaultTag)
		' With the example above, a current body point at support parameter 0.5 starts the search
		' at canonical (0.5 + 0.05) / 1.1 ≈ 0.4545. Values outside [0, 1] are clamped by the
		' search.
		Dim InitialCanonicalParameter As Double = (InitialSupportParameter - CanonicalParameterLowerBound) / CanonicalParameterRange
		' Ausgangszustand sichern, um ihn bei einer fehlgeschlagenen Bestätigung wiederherstellen zu können.
		Dim BaselineReferenceMember As Pat_IFC_Member = CreateBackmarkComparisonMaterialization()

		' Captured by the lambda and passed ByRef on each evaluation, so a successful evaluation's
		' working copy is reused by the next one, while any failure sets it to Nothing and the
		' next evaluation builds a fresh copy.
		Dim WorkingMember As Pat_IFC_Member = Nothing
		' These flags accumulate over every evaluation of the search and decide which failure
		' outcome is reported when no root is found.
		Dim AnyEvaluationSucceeded As Boolean
		Dim AnyDegenerateFrontProjection As Boolean
		Dim AnyInvalidMaterialization As Boolean
		' Maps a canonical parameter back to a support parameter and returns the residual; any
		' failure returns NaN, which makes that sample invalid in the search.
		Dim EvaluateFrontProjectionResidual As Func(Of Double, Double) =
			Function(CanonicalParameter As Double) As Double
				Dim CandidateSupportParameter As Double = CanonicalParameterLowerBound + CanonicalParameter * CanonicalParameterRange
				Dim CandidateResidual As Double = Double.NaN
				Dim CandidateOutcome As ArmTopBackmarkEvaluationOutcome
				If RelocateTopologyForBackmark(SupportSegement, GeometryReferencePoint, TipProfilePoint, NominalThickness, NominalProfileStartHeight, CandidateSupportParameter, CandidateResidual, WorkingMember, CandidateOutcome) Then
					AnyEvaluationSucceeded = True
					Return CandidateResidual
				End If
				' Only a residual that could not be computed counts as a degenerate front
				' projection; every other failure counts as an invalid materialization.
				If CandidateOutcome = ArmTopBackmarkEvaluationOutcome.DegenerateFrontProjection Then
					AnyDegenerateFrontProjection = True
				Else
					AnyInvalidMaterialization = True
				End If
				Return Double.NaN
			End Function

		Dim FrontSearchResidual As Double = Double.NaN
		Dim ResultCanonicalParameter As Double = 0
		' On success ResultCanonicalParameter and FrontSearchResidual hold the chosen root;
		' FrontSearchResidual is later overwritten by the re-evaluation.
		If Not ProbeBestLocalConstrainedRoot(EvaluateFrontProjectionResidual, InitialCanonicalParameter, CDbl(_ToleranceMillimeters), ResultCanonicalParameter, FrontSearchResidual) Then
			' Only degenerate-front failures and no success gives DegenerateFrontProjection; any
			' other failure without a single success gives InvalidArmTopGeometry; some successful
			' evaluations but none within tolerance gives NoSolution, with the extension in the
			' message.
			If Not AnyEvaluationSucceeded AndAlso AnyDegenerateFrontProjection AndAlso Not AnyInvalidMaterialization Then
				Return ArmTopBackmarkAlignmentFailure(ArmTopBackmarkAlignmentOutcome.DegenerateFrontProjection, Pat_Language.Instance.ArmTopBackmarkDegenerateFrontMessage, SupportSegement, InitialSupportParameter, BodyProfilePoint, TipProfilePoint)
			ElseIf Not AnyEvaluationSucceeded Then
				Return ArmTopBackmarkAlignmentFailure(ArmTopBackmarkAlignmentOutcome.InvalidArmTopGeometry, Pat_Language.Instance.ArmTopBackmarkNoValidPlacementMessage, SupportSegement, InitialSupportParameter, BodyProfilePoint, TipProfilePoint)
			Else
				Return ArmTopBackmarkAlignmentFailure(ArmTopBackmarkAlignmentOutcome.NoSolution, String.Format(Pat_Language.Instance.ArmTopBackmarkNoSolutionMessage, _MaximumHeelLineExtensionMillimeters), SupportSegement, InitialSupportParameter, BodyProfilePoint, TipProfilePoint)
			End If
		End If

		' Converts the chosen canonical parameter back into a support parameter using the same
		' bound and range as the lambda.
		Dim SupportSegmentParameter As Double = CanonicalParameterLowerBound + ResultCanonicalParameter * CanonicalParameterRange
		' Starts as Nothing so the final evaluation builds a fresh working copy at exactly the
		' chosen parameter, instead of reusing the search copy, whose last evaluation may have
		' been at another parameter.
		Dim RelocatedMember As Pat_IFC_Member = Nothing
		Dim EvaluationOutcome As ArmTopBackmarkEvaluationOutcome
		If Not RelocateTopologyForBackmark(SupportSegement, GeometryReferencePoint, TipProfilePoint, NominalThickness, NominalProfileStartHeight, SupportSegmentParameter, FrontSearchResidual, RelocatedMember, EvaluationOutcome) Then
			Return ArmTopBackmarkAlignmentFailure(ArmTopBackmarkAlignmentOutcome.InvalidArmTopGeometry, Pat_Language.Instance.ArmTopBackmarkInvalidTransferMessage, SupportSegement, InitialSupportParameter, BodyProfilePoint, TipProfilePoint)
		End If
		' The brace working point is adjusted on the relocated copy before anything is committed,
		' so a failure here leaves this member unchanged.
		If Not RelocatedMember.TryUpdateBraceCommonWorkingPoint() Then
			Return ArmTopBackmarkAlignmentFailure(ArmTopBackmarkAlignmentOutcome.CommitValidationFailed, Pat_Language.Instance.ArmTopBackmarkBraceUpdateFailedMessage, SupportSegement, InitialSupportParameter, BodyProfilePoint, TipProfilePoint)
		End If

		' Commits the relocated geometry, segments and topology into this member.
		ApplyCanonicalData(RelocatedMember)

		' Nach der Übernahme die tatsächliche Endgeometrie prüfen; bei Abweichung wird der Ausgangszustand wiederhergestellt.
		Dim RelocatedBodyPoint As Point3 = Nothing
		Dim RelocatedTipPoint As Point3 = Nothing
		Dim FinalResidual As Double = Double.NaN
		' The body point this member should now have, recomputed from the chosen support
		' parameter.
		Dim ExpectedBodyPoint As Point3 = DeriveNominalProfileBeneathPoint(SupportSegement, SupportSegmentParameter)
		' Verification on the committed state: the body point must match the expected point, the
		' tip must be unchanged within GeometryTolerance, and the recomputed residual must lie
		' within tolerance plus 1e-6 of slack for decimal–double rounding.
		If Not TryGetArmTopProfilePoints(RelocatedBodyPoint, RelocatedTipPoint) OrElse
			Not IsPointMatch(RelocatedBodyPoint, ExpectedBodyPoint, GeometryTolerance) OrElse
			Not IsPointMatch(RelocatedTipPoint, TipProfilePoint, GeometryTolerance) OrElse
			Not TryCalculateBackmarkProfileResidual(Me, GeometryReferencePoint, FinalResidual) OrElse
			Not (Math.Abs(FinalResidual) <= CDbl(_ToleranceMillimeters) + 0.000001) Then
			' Restores the snapshot taken before the search, so a failed verification leaves the
			' earlier geometry in place.
			ApplyCanonicalData(BaselineReferenceMember)
			Return ArmTopBackmarkAlignmentFailure(ArmTopBackmarkAlignmentOutcome.CommitValidationFailed, Pat_Language.Instance.ArmTopBackmarkInvalidCommitMessage, SupportSegement, InitialSupportParameter, BodyProfilePoint, TipProfilePoint)
		End If

		' Distance between the original and the committed body point, reported in the result.
		Dim MovedDistance As Double = CDbl(BodyProfilePoint.Distance(RelocatedBodyPoint.x, RelocatedBodyPoint.y, RelocatedBodyPoint.z))
		' A movement within GeometryTolerance is reported as AlreadyAligned, although the member
		' data have still been rewritten by ApplyCanonicalData.
		Dim alignmentOutcome As ArmTopBackmarkAlignmentOutcome = If(MovedDistance <= GeometryTolerance, ArmTopBackmarkAlignmentOutcome.AlreadyAligned, ArmTopBackmarkAlignmentOutcome.Succeeded)
		' The result holds new Point3 instances, so later edits to the member do not change the
		' reported points.
		Return New ArmTopBackmarkAlignmentResult With {
			.Outcome = alignmentOutcome,
			.Message = If(alignmentOutcome = ArmTopBackmarkAlignmentOutcome.AlreadyAligned, Pat_Language.Instance.ArmTopBackmarkAlreadyAlignedMessage, Pat_Language.Instance.ArmTopBackmarkSuccessMessage),
			.SupportSegment = SupportSegement,
			.InitialSupportParameter = InitialSupportParameter,
			.FinalSupportParameter = SupportSegmentParameter,
			.ResidualMillimeters = Math.Abs(FinalResidual),
			.OriginalBodyPoint = New Point3(BodyProfilePoint),
			.FinalBodyPoint = New Point3(RelocatedBodyPoint),
			.PhysicalTipPoint = New Point3(RelocatedTipPoint),
			.MovedDistanceMillimeters = MovedDistance
		}
	End Function

	''' <summary>
	''' Erzeugt ein Fehlerergebnis der Ausrichtung.
	''' </summary>
	Private Shared Function ArmTopBackmarkAlignmentFailure(ByVal Outcome As ArmTopBackmarkAlignmentOutcome, ByVal Message As String, Optional ByVal SupportSegment As IFCMemberSegment = Nothing, Optional ByVal SupportParameter As Double = 0.0#, Optional ByVal BodyPoint As Point3 = Nothing, Optional ByVal TipPoint As Point3 = Nothing) As ArmTopBackmarkAlignmentResult
		' Failure results carry equal initial and final parameters and a NaN residual; failures
		' raised before the search leave segment and points Nothing and the parameter at 0.
		Return New ArmTopBackmarkAlignmentResult With {
			.Outcome = Outcome, .Message = Message,
			.SupportSegment = SupportSegment, .InitialSupportParameter = SupportParameter, .FinalSupportParameter = SupportParameter, .ResidualMillimeters = Double.NaN,
			.OriginalBodyPoint = If(BodyPoint Is Nothing, Nothing, New Point3(BodyPoint)),
			.FinalBodyPoint = If(BodyPoint Is Nothing, Nothing, New Point3(BodyPoint)),
			.PhysicalTipPoint = If(TipPoint Is Nothing, Nothing, New Point3(TipPoint))
		}
	End Function

	''' <summary>
	''' Baut eine Arbeitskopie des Arms an der angegebenen Stelle des Stützsegments auf und berechnet
	''' die Restabweichung der Rückseitenmarkierungslinie zum Referenzpunkt.
	''' </summary>
	Private Function RelocateTopologyForBackmark(ByVal SupportSegment As IFCMemberSegment, ByVal GeometryReferencePoint As Point3, ByVal TipPoint As Point3, ByVal NominalThickness As Decimal, ByVal NominalProfileStartHeight As Decimal, ByVal SupportParameter As Double, ByRef Residual As Double, ByRef WorkingMember As Pat_IFC_Member, ByRef EvaluationOutcome As ArmTopBackmarkEvaluationOutcome) As Boolean
		' Defaults that make each early return report InvalidMaterialization with a NaN residual.
		Residual = Double.NaN
		EvaluationOutcome = ArmTopBackmarkEvaluationOutcome.InvalidMaterialization
		' The null-conditional access also covers a Nothing segment; a non-finite parameter is
		' rejected before any geometry is built.
		If SupportSegment?.StartP Is Nothing OrElse SupportSegment.EndP Is Nothing OrElse GeometryReferencePoint Is Nothing OrElse TipPoint Is Nothing OrElse Not IsFiniteNumber(SupportParameter) Then Return False

		' Parameters below 0 or above 1 extrapolate past the support ends, which is how the
		' extension range reaches beyond the segment.
		Dim BodyPoint As Point3 = DeriveNominalProfileBeneathPoint(SupportSegment, SupportParameter)
		Try
			' The working copy is created once per sequence of successful evaluations; its view
			' anchors are cloned so that anchors referring to this member point to the copy.
			If WorkingMember Is Nothing Then
				WorkingMember = CreateTopologyMaterialization()
				WorkingMember.SpecialSurfaceViewAnchors = CloneViewAnchorSet(SpecialSurfaceViewAnchors, Me, WorkingMember)
			End If
			If Not TryMaterializeRelocatedTopology(WorkingMember, BodyPoint, TipPoint, NominalProfileStartHeight) Then
				Return False
			End If
			' Any exception here or in the materialization above discards the working copy, so the
			' next evaluation starts from a fresh one and the outcome stays
			' InvalidMaterialization.
			WorkingMember.SetBendConnectingPoints(NominalThickness, NominalProfileStartHeight)
		Catch ex As Exception
			WorkingMember = Nothing
			Return False
		End Try

		' A copy that does not have exactly two joined segments from body to tip is discarded, and
		' the outcome stays InvalidMaterialization.
		If Not IsRelocatedTopologyValid(WorkingMember, BodyPoint, TipPoint) Then
			WorkingMember = Nothing
			Return False
		End If
		' A copy whose flange backmark line collapses in the X-Z plane is classified separately,
		' so the caller can report a degenerate front projection.
		If Not TryCalculateBackmarkProfileResidual(WorkingMember, GeometryReferencePoint, Residual) Then
			EvaluationOutcome = ArmTopBackmarkEvaluationOutcome.DegenerateFrontProjection
			WorkingMember = Nothing
			Return False
		End If
		EvaluationOutcome = ArmTopBackmarkEvaluationOutcome.Succeeded
		Return True
	End Function

	''' <summary>
	''' Setzt Start- und Endpunkt des Bauteils aus Körperpunkt und um den Flanschversatz verschobenem Spitzenpunkt.
	''' </summary>
	Private Shared Function TryMaterializeRelocatedTopology(ByVal Member As Pat_IFC_Member, ByVal BodyPoint As Point3, ByVal TipPoint As Point3, ByVal NominalProfileStartHeight As Decimal) As Boolean
		' Fills the member's start and end from the body point and the tip shifted by the flange
		' offset; the member's segments are not touched here.
		Dim FlangeOffset As Vector3D
		If Member Is Nothing OrElse BodyPoint Is Nothing OrElse TipPoint Is Nothing Then Return False
		If Not TryGetFlangeSymmetryOffset(Member, NominalProfileStartHeight, FlangeOffset) Then Return False

		' The tip is moved against the flange offset; see TryGetFlangeSymmetryOffset for how the
		' offset is formed.
		Dim OffsetTipPoint As New Point3(TipPoint.x - CDec(FlangeOffset.X), TipPoint.y - CDec(FlangeOffset.Y), TipPoint.z - CDec(FlangeOffset.Z), Pat_Language.Instance.DefaultTag)
		' With a reverse flange the body point is the start, otherwise the end; the direction
		' vector is then recomputed from whichever endpoints were set.
		If Member.IsReverseFlange Then
			Member.StartX = BodyPoint.x
			Member.StartY = BodyPoint.y
			Member.StartZ = BodyPoint.z
			Member.EndX = OffsetTipPoint.x
			Member.EndY = OffsetTipPoint.y
			Member.EndZ = OffsetTipPoint.z
		Else
			Member.StartX = OffsetTipPoint.x
			Member.StartY = OffsetTipPoint.y
			Member.StartZ = OffsetTipPoint.z
			Member.EndX = BodyPoint.x
			Member.EndY = BodyPoint.y
			Member.EndZ = BodyPoint.z
		End If
		Member.Member_DirVector = New Vector3D(CDbl(Member.EndX - Member.StartX), CDbl(Member.EndY - Member.StartY), CDbl(Member.EndZ - Member.StartZ))
		Return True
	End Function

	''' <summary>
	''' Ermittelt den Versatz aus halber Profilhöhe und Flanschsymmetrieseite.
	''' </summary>
	Private Shared Function TryGetFlangeSymmetryOffset(ByVal Member As Pat_IFC_Member, ByVal NominalProfileStartHeight As Decimal, ByRef FlangeOffset As Vector3D) As Boolean
		' Starts as the zero vector, which is what callers see when the method returns False.
		FlangeOffset = New Vector3D()
		If Member Is Nothing OrElse NominalProfileStartHeight < 0 Then Return False

		Dim SideSignX As Double
		Dim SideSignY As Double
		Dim HalfHeight As Double
		Dim OffsetAlongX As Double
		Dim OffsetAlongY As Double
		' A Nothing FlangeSymmetrySide is replaced by DefaultTag before comparison; a side equal
		' to none of the four configured values fails the offset and therefore the
		' materialization.
		Dim FlangeSide As Object = If(Member.FlangeSymmetrySide, Pat_Language.Instance.DefaultTag)
		If FlangeSide = Pat_Language.Instance.FlangeSymmetrySidePlusPlus Then
			SideSignX = 1
			SideSignY = 1
		ElseIf FlangeSide = Pat_Language.Instance.FlangeSymmetrySidePlusMinus Then
			SideSignX = 1
			SideSignY = -1
		ElseIf FlangeSide = Pat_Language.Instance.FlangeSymmetrySideMinusPlus Then
			SideSignX = -1
			SideSignY = 1
		ElseIf FlangeSide = Pat_Language.Instance.FlangeSymmetrySideMinusMinus Then
			SideSignX = -1
			SideSignY = -1
		Else
			Return False
		End If

		' Example: a start height of 160 gives 80; an auxiliary arm on the side matching
		' FlangeSymmetrySideMinusPlus gets (-80, 0, 0), a non-auxiliary arm on that side gets (0,
		' 80, 0). The Z component is always 0.
		HalfHeight = CDbl(NominalProfileStartHeight) / 2
		OffsetAlongX = If(Member.IsAuxilaryArm, HalfHeight, 0.0)
		OffsetAlongY = If(Member.IsAuxilaryArm, 0.0, HalfHeight)
		FlangeOffset = New Vector3D(SideSignX * OffsetAlongX, SideSignY * OffsetAlongY, 0)
		Return True
	End Function

	''' <summary>
	''' Liefert den Startpunkt des ersten und den Endpunkt des letzten IFC-Segments.
	''' </summary>
	Private Function TryGetArmTopProfilePoints(ByRef BodyPoint As Point3, ByRef TipPoint As Point3) As Boolean
		' Both points are reset first, so a False result never returns stale points.
		BodyPoint = Nothing
		TipPoint = Nothing
		' At least two segments are required; the body point is the start of the first and the tip
		' the end of the last, returned as new Point3 instances.
		If IFCSegments Is Nothing OrElse IFCSegments.Count < 2 Then Return False

		Dim FirstSegment As IFCMemberSegment = IFCSegments(0)
		Dim LastSegment As IFCMemberSegment = IFCSegments(IFCSegments.Count - 1)
		If FirstSegment?.StartP Is Nothing OrElse LastSegment?.EndP Is Nothing Then Return False

		BodyPoint = New Point3(FirstSegment.StartP)
		TipPoint = New Point3(LastSegment.EndP)
		Return True
	End Function

	''' <summary>
	''' Prüft, ob die Arbeitskopie genau zwei zusammenhängende, nicht entartete Segmente vom Körper- zum Spitzenpunkt besitzt.
	''' </summary>
	Private Shared Function IsRelocatedTopologyValid(ByVal Member As Pat_IFC_Member, ByVal BodyPoint As Point3, ByVal TipPoint As Point3) As Boolean
		' The working copy must have exactly two segments, each longer than sqrt(1e-12) = 1e-6 mm,
		' joined within GeometryTolerance, with the first starting at the body point and the
		' second ending at the tip.
		If Member Is Nothing OrElse Member.IFCSegments Is Nothing OrElse Member.IFCSegments.Count <> 2 Then Return False

		Dim FirstSegment As IFCMemberSegment = Member.IFCSegments(0)
		Dim SecondSegment As IFCMemberSegment = Member.IFCSegments(1)
		If FirstSegment?.StartP Is Nothing OrElse FirstSegment.EndP Is Nothing OrElse (SecondSegment?.StartP Is Nothing OrElse SecondSegment.EndP Is Nothing) Then Return False
		If (FirstSegment.EndP - FirstSegment.StartP).LengthSquared <= NumericEpsilon OrElse (SecondSegment.EndP - SecondSegment.StartP).LengthSquared <= NumericEpsilon Then Return False
		If Not IsPointMatch(FirstSegment.EndP, SecondSegment.StartP, GeometryTolerance) Then Return False
		Return IsPointMatch(FirstSegment.StartP, BodyPoint, GeometryTolerance) AndAlso IsPointMatch(SecondSegment.EndP, TipPoint, GeometryTolerance)
	End Function

	''' <summary>
	''' Berechnet den vorzeichenbehafteten Abstand des Referenzpunkts von der Rückseitenmarkierungslinie in der X-Z-Ebene.
	''' </summary>
	Private Shared Function TryCalculateBackmarkProfileResidual(ByVal Member As Pat_IFC_Member, ByVal GeometryReferencePoint As Point3, ByRef Residual As Double) As Boolean
		' Returns False and leaves the residual NaN whenever the backmark line cannot be formed in
		' the X-Z plane.
		Residual = Double.NaN
		Dim FlangeSegment As IFCMemberSegment
		Dim OffsetDirection As Vector3D
		If Member?.DesignGroupData?.TGProfile Is Nothing OrElse GeometryReferencePoint Is Nothing Then Return False

		' The flange segment is the one GetIFCSegmentAtSide returns for the member's
		' IsReverseFlange setting.
		FlangeSegment = Member.GetIFCSegmentAtSide(Member.IsReverseFlange)
		If FlangeSegment?.StartP Is Nothing OrElse FlangeSegment.EndP Is Nothing Then Return False
		If Not TryGetSegmentOffsetDirection(FlangeSegment, OffsetDirection) Then Return False

		' The flange segment is shifted by the backmark along its offset direction; only the X and
		' Z components are used, so Y offsets and Y positions have no effect on the residual.
		Dim Backmark As Double = CDbl(Member.DesignGroupData.TGProfile.FirstBM)
		Dim LineStartX As Double = CDbl(FlangeSegment.StartP.x) + Backmark * OffsetDirection.X
		Dim LineStartZ As Double = CDbl(FlangeSegment.StartP.z) + Backmark * OffsetDirection.Z
		Dim LineEndX As Double = CDbl(FlangeSegment.EndP.x) + Backmark * OffsetDirection.X
		Dim LineEndZ As Double = CDbl(FlangeSegment.EndP.z) + Backmark * OffsetDirection.Z
		Dim DeltaX As Double = LineEndX - LineStartX
		Dim DeltaZ As Double = LineEndZ - LineStartZ
		Dim LineLength As Double = Math.Sqrt(DeltaX * DeltaX + DeltaZ * DeltaZ)
		' A line shorter than 1e-6 in X-Z, such as a segment running only along Y, cannot give a
		' direction and fails.
		If Not IsFiniteNumber(LineLength) OrElse LineLength <= Math.Sqrt(NumericEpsilon) Then Return False

		' A 2D cross product divided by the line length gives the signed perpendicular distance.
		' Example: a line from (x 0, z 0) to (x 100, z 0) and a reference at x 30, z 5 give (100·5
		' − 0·30) / 100 = 5; the sign flips across the line, which the bisection in the search
		' relies on.
		Residual = (DeltaX * (CDbl(GeometryReferencePoint.z) - LineStartZ) - DeltaZ * (CDbl(GeometryReferencePoint.x) - LineStartX)) / LineLength
		Return IsFiniteNumber(Residual)
	End Function

	''' <summary>
	''' Liefert den Punkt auf dem Segment zum angegebenen Parameter.
	''' </summary>
	Private Shared Function DeriveNominalProfileBeneathPoint(ByVal Segment As IFCMemberSegment, ByVal Parameter As Double) As Point3
		' Linear interpolation in double, converted back to Decimal, with no clamping. Example:
		' start (0, 0, 0), end (1000, 0, 0) and parameter -0.05 give (-50, 0, 0).
		Return New Point3(CDec(CDbl(Segment.StartP.x) + Parameter * CDbl(Segment.EndP.x - Segment.StartP.x)),
						  CDec(CDbl(Segment.StartP.y) + Parameter * CDbl(Segment.EndP.y - Segment.StartP.y)),
						  CDec(CDbl(Segment.StartP.z) + Parameter * CDbl(Segment.EndP.z - Segment.StartP.z)),
						  Pat_Language.Instance.DefaultTag)
	End Function

	''' <summary>
	''' A Nothing point never matches, so callers treat missing geometry as a mismatch.
	''' </summary>
	Private Shared Function IsPointMatch(ByVal FirstPoint As Point3, ByVal SecondPoint As Point3, ByVal Tolerance As Double) As Boolean
		If FirstPoint Is Nothing OrElse SecondPoint Is Nothing Then Return False
		Return CDbl(FirstPoint.Distance(SecondPoint.x, SecondPoint.y, SecondPoint.z)) <= Tolerance
	End Function

	''' <summary>
	''' Projiziert den gemeinsamen Arbeitspunkt der Streben auf die Rückseitenmarkierungslinie des ersten Segments
	''' und hält dabei den Randabstand der Schrauben ein.
	''' </summary>
	Private Function TryUpdateBraceCommonWorkingPoint() As Boolean
		Dim OffsetDirection As Vector3D
		' The working point on the body end is used: the start point with a reverse flange,
		' otherwise the end point, matching the side where TryMaterializeRelocatedTopology places
		' the body.
		Dim BraceWorkingPoint As Point3 = If(IsReverseFlange, StartBraceCommonWorkingPoint, EndBraceCommonWorkingPoint)
		' Without a working point or without bolts there is nothing to adjust, and this counts as
		' success.
		If BraceWorkingPoint Is Nothing OrElse DesignGroupData.BoltDia <= 0 Then Return True

		' The first segment starts at the body point, as IsRelocatedTopologyValid checked on the
		' working copy.
		Dim FirstSegment As IFCMemberSegment = IFCSegments(0)
		If Not TryGetSegmentOffsetDirection(FirstSegment, OffsetDirection) Then Return False

		Dim ProjectedPoint As Point3 = Nothing
		Dim Backmark As Decimal = DesignGroupData.TGProfile.FirstBM
		' Moves the working point onto the backmark line of the first segment.
		If Not TryProjectPointToOffsetLine(BraceWorkingPoint, FirstSegment.StartP, FirstSegment.EndP, OffsetDirection, Backmark, ProjectedPoint) Then Return False

		Dim SegmentVector As Vector3D = FirstSegment.EndP - FirstSegment.StartP
		Dim EdgeDistance As Decimal = DesignGroupData.BoltParameters.ShearEdgeDistance
		' The projected point's distance from the segment start is its parameter times the segment
		' length. Example: a 300 mm segment with a 40 mm shear edge distance and parameter 0.1
		' gives 30 < 40, so the point is replaced; a segment shorter than 40 mm fails.
		If ProjectPointOnSegmentParameter(ProjectedPoint, FirstSegment.StartP, FirstSegment.EndP, Pat_Language.Instance.DefaultTag) * SegmentVector.Length < CDbl(EdgeDistance) Then
			If SegmentVector.Length < CDbl(EdgeDistance) Then Return False
			Dim OffsetLineStart As Point3 = Nothing
			Dim OffsetLineEnd As Point3 = Nothing
			' Both segment ends are projected onto the backmark line, so the replacement point is
			' derived from that line and the edge distance by Pat_Math.Point_Along_the_3D_Line.
			If Not TryProjectPointToOffsetLine(FirstSegment.StartP, FirstSegment.StartP, FirstSegment.EndP, OffsetDirection, Backmark, OffsetLineStart) OrElse
				Not TryProjectPointToOffsetLine(FirstSegment.EndP, FirstSegment.StartP, FirstSegment.EndP, OffsetDirection, Backmark, OffsetLineEnd) Then
				Return False
			End If
			ProjectedPoint = Pat_Math.Point_Along_the_3D_Line(OffsetLineStart, OffsetLineEnd, EdgeDistance, False)
		End If

		' The updated point is written back to the same end it was read from.
		If IsReverseFlange Then
			StartBraceCommonWorkingPoint = ProjectedPoint
		Else
			EndBraceCommonWorkingPoint = ProjectedPoint
		End If
		Return True
	End Function

	''' <summary>
	''' Erzeugt eine Vergleichskopie des aktuellen Zustands, deren Segmente den eigenen Segmenten zugeordnet sind.
	''' </summary>
	Private Function CreateBackmarkComparisonMaterialization() As Pat_IFC_Member
		' The map pairs this member's segments with the copy's segments by index, so the copied
		' topology lists refer to the copy's segments instead of this member's. Indices beyond the
		' shorter list, or Nothing entries, stay unmapped and become Nothing in RemapSegments.
		Dim ComparisonMember As Pat_IFC_Member = CreateTopologyMaterialization()
		Dim SegmentMap As New Dictionary(Of IFCMemberSegment, IFCMemberSegment)
		If IFCSegments IsNot Nothing AndAlso ComparisonMember.IFCSegments IsNot Nothing Then
			For Index As Integer = 0 To Math.Min(IFCSegments.Count, ComparisonMember.IFCSegments.Count) - 1
				If IFCSegments(Index) IsNot Nothing AndAlso ComparisonMember.IFCSegments(Index) IsNot Nothing Then
					SegmentMap(IFCSegments(Index)) = ComparisonMember.IFCSegments(Index)
				End If
			Next
		End If
		CopyTopologyState(Me, ComparisonMember, SegmentMap)
		Return ComparisonMember
	End Function

	''' <summary>
	''' Übernimmt Geometrie, Segmente und Topologiedaten aus dem angegebenen Bauteil.
	''' </summary>
	''' <param name="MaterializedTopology">Bauteil, dessen Zustand übernommen wird.</param>
	Private Sub ApplyCanonicalData(ByVal MaterializedTopology As Pat_IFC_Member)
		' A Nothing source leaves this member unchanged.
		If MaterializedTopology Is Nothing Then Return

		StartX = MaterializedTopology.StartX
		StartY = MaterializedTopology.StartY
		StartZ = MaterializedTopology.StartZ
		EndX = MaterializedTopology.EndX
		EndY = MaterializedTopology.EndY
		EndZ = MaterializedTopology.EndZ
		Member_DirVector = MaterializedTopology.Member_DirVector
		OrientationV = MaterializedTopology.OrientationV
		SurfacePlaneNormal = MaterializedTopology.SurfacePlaneNormal
		Slope_PlaneVector = MaterializedTopology.Slope_PlaneVector
		TopologyPrimaryValue = MaterializedTopology.TopologyPrimaryValue
		TopologySecondaryValue = MaterializedTopology.TopologySecondaryValue

		' Only the brace working point on the body end, chosen by this member's IsReverseFlange,
		' is copied; the other end's working point is kept.
		Dim BraceWorkingPoint As Point3 = If(IsReverseFlange, MaterializedTopology.StartBraceCommonWorkingPoint, MaterializedTopology.EndBraceCommonWorkingPoint)
		If IsReverseFlange Then
			StartBraceCommonWorkingPoint = If(BraceWorkingPoint Is Nothing, Nothing, New Point3(BraceWorkingPoint))
		Else
			EndBraceCommonWorkingPoint = If(BraceWorkingPoint Is Nothing, Nothing, New Point3(BraceWorkingPoint))
		End If

		' IFCSegments is replaced by clones parented to this member, and each source segment is
		' mapped to its clone; Nothing entries in the source are skipped.
		Dim SegmentMap As New Dictionary(Of IFCMemberSegment, IFCMemberSegment)
		IFCSegments = New List(Of IFCMemberSegment)
		For Each SourceSegment As IFCMemberSegment In If(MaterializedTopology.IFCSegments, New List(Of IFCMemberSegment))
			If SourceSegment IsNot Nothing Then
				Dim ClonedSegment As IFCMemberSegment = SourceSegment.CloneForTopologyParent(Me)
				IFCSegments.Add(ClonedSegment)
				SegmentMap(SourceSegment) = ClonedSegment
			End If
		Next
		' Runs after the clones exist, so the topology segment lists are redirected to this
		' member's new segments.
		CopyTopologyState(MaterializedTopology, Me, SegmentMap)
	End Sub

	''' <summary>
	''' Kopiert die Topologielisten und ordnet referenzierte Segmente über die Segmentzuordnung neu zu.
	''' </summary>
	Private Shared Sub CopyTopologyState(ByVal Source As Pat_IFC_Member, ByVal Destination As Pat_IFC_Member, ByVal SegmentMap As Dictionary(Of IFCMemberSegment, IFCMemberSegment))
		' Index lists are copied element by element; topology points are copied as new Point3
		' instances, and Nothing entries are dropped.
		Destination.TopologyPrimaryIndices = If(Source.TopologyPrimaryIndices Is Nothing, Nothing, New List(Of Integer)(Source.TopologyPrimaryIndices))
		Destination.TopologySecondaryIndices = If(Source.TopologySecondaryIndices Is Nothing, Nothing, New List(Of Integer)(Source.TopologySecondaryIndices))
		Destination.TopologyPoints = If(Source.TopologyPoints Is Nothing, Nothing, Source.TopologyPoints.Where(Function(TopologyPoint) TopologyPoint IsNot Nothing).Select(Function(TopologyPoint) New Point3(TopologyPoint)).ToList())
		Destination.TopologyPrimarySegments = RemapSegments(Source.TopologyPrimarySegments, SegmentMap)
		Destination.TopologySecondarySegments = RemapSegments(Source.TopologySecondarySegments, SegmentMap)
	End Sub

	''' <summary>
	''' Keeps the count and order of the input list; entries that are Nothing or have no mapping
	''' become Nothing.
	''' </summary>
	Private Shared Function RemapSegments(ByVal Segments As List(Of IFCMemberSegment), ByVal SegmentMap As Dictionary(Of IFCMemberSegment, IFCMemberSegment)) As List(Of IFCMemberSegment)
		If Segments Is Nothing Then Return Nothing

		Dim RemappedSegments As New List(Of IFCMemberSegment)
		For Each Segment As IFCMemberSegment In Segments
			Dim MappedSegment As IFCMemberSegment = Nothing
			If Segment IsNot Nothing AndAlso SegmentMap IsNot Nothing Then
				SegmentMap.TryGetValue(Segment, MappedSegment)
			End If
			RemappedSegments.Add(MappedSegment)
		Next
		Return RemappedSegments
	End Function

	''' <summary>
	''' Klont einen Satz von Ansichtsankern; Verweise auf das Quellbauteil werden auf das Zielbauteil umgelenkt.
	''' </summary>
	Private Shared Function CloneViewAnchorSet(ByVal SourceViewAnchors As SpecialSurfaceViewAnchors, ByVal SourceMember As Pat_IFC_Member, ByVal TargetMember As Pat_IFC_Member, Optional ByVal MemberMapper As Func(Of Pat_IFC_Member, Pat_IFC_Member) = Nothing) As SpecialSurfaceViewAnchors
		' One dictionary is shared by the three points, so an anchor reachable from several of
		' them is cloned once and stays shared in the clone.
		If SourceViewAnchors Is Nothing Then Return Nothing

		Dim ClonedAnchors As New Dictionary(Of SpecialSurfacePointAnchor, SpecialSurfacePointAnchor)
		Return New SpecialSurfaceViewAnchors With {
			.Point1 = CloneViewAnchor(SourceViewAnchors.Point1, SourceMember, TargetMember, ClonedAnchors, MemberMapper),
			.Point2 = CloneViewAnchor(SourceViewAnchors.Point2, SourceMember, TargetMember, ClonedAnchors, MemberMapper),
			.Point3 = CloneViewAnchor(SourceViewAnchors.Point3, SourceMember, TargetMember, ClonedAnchors, MemberMapper)
		}
	End Function

	''' <summary>
	''' Klont einen Ansichtsanker rekursiv; bereits geklonte Anker werden wiederverwendet.
	''' </summary>
	Private Shared Function CloneViewAnchor(ByVal Source As SpecialSurfacePointAnchor, ByVal SourceMember As Pat_IFC_Member, ByVal TargetMember As Pat_IFC_Member, ByVal ClonedAnchors As Dictionary(Of SpecialSurfacePointAnchor, SpecialSurfacePointAnchor), Optional ByVal MemberMapper As Func(Of Pat_IFC_Member, Pat_IFC_Member) = Nothing) As SpecialSurfacePointAnchor
		If Source Is Nothing Then Return Nothing

		Dim ExistingClone As SpecialSurfacePointAnchor = Nothing
		' Returning the existing clone keeps shared sub-anchors shared and ends recursion on
		' repeated references.
		If ClonedAnchors.TryGetValue(Source, ExistingClone) Then Return ExistingClone

		Dim Clone As New SpecialSurfacePointAnchor
		' The clone is registered before its children are cloned, so a cyclic reference returns
		' this partly filled clone instead of recursing without end.
		ClonedAnchors(Source) = Clone
		Clone.Kind = Source.Kind
		' With a mapper, the mapper decides every anchor member; without one, only references to
		' the source member are redirected to the target and all others are kept.
		Clone.AnchorMember = If(MemberMapper Is Nothing, If(Object.ReferenceEquals(Source.AnchorMember, SourceMember), TargetMember, Source.AnchorMember), MemberMapper(Source.AnchorMember))
		Clone.Ratio = Source.Ratio
		Clone.NodeName = Source.NodeName
		Clone.SegmentStartNodeName = Source.SegmentStartNodeName
		Clone.SegmentEndNodeName = Source.SegmentEndNodeName
		Clone.SegmentRatio = Source.SegmentRatio
		Clone.IgnoreAxis = Source.IgnoreAxis
		Clone.FirstPoint = CloneViewAnchor(Source.FirstPoint, SourceMember, TargetMember, ClonedAnchors, MemberMapper)
		Clone.SecondPoint = CloneViewAnchor(Source.SecondPoint, SourceMember, TargetMember, ClonedAnchors, MemberMapper)
		Clone.Line1Start = CloneViewAnchor(Source.Line1Start, SourceMember, TargetMember, ClonedAnchors, MemberMapper)
		Clone.Line1End = CloneViewAnchor(Source.Line1End, SourceMember, TargetMember, ClonedAnchors, MemberMapper)
		Clone.Line2Start = CloneViewAnchor(Source.Line2Start, SourceMember, TargetMember, ClonedAnchors, MemberMapper)
		Clone.Line2End = CloneViewAnchor(Source.Line2End, SourceMember, TargetMember, ClonedAnchors, MemberMapper)
		Return Clone
	End Function

	''' <summary>
	''' Sucht im kanonischen Parameterbereich [0, 1] die Nullstelle der Auswertungsfunktion, die dem Startparameter am nächsten liegt.
	''' Kandidaten sind Randproben innerhalb der Toleranz, Vorzeichenwechsel zwischen benachbarten Proben und lokale Betragsminima.
	''' </summary>
	''' <param name="_EvaluationFunction">Auswertungsfunktion, die zu einem Parameter die Restabweichung liefert.</param>
	''' <param name="InitialCanonicalParameter">Startparameter der Suche.</param>
	''' <param name="_ToleranceMillimeters">Maximal zulässige Restabweichung.</param>
	''' <param name="_Parameter">Gefundener Parameter.</param>
	''' <param name="_Residual">Restabweichung am gefundenen Parameter.</param>
	Friend Shared Function ProbeBestLocalConstrainedRoot(ByVal _EvaluationFunction As Func(Of Double, Double), ByVal InitialCanonicalParameter As Double, ByVal _ToleranceMillimeters As Double, ByRef _Parameter As Double, ByRef _Residual As Double) As Boolean
		_Parameter = 0
		_Residual = Double.NaN
		Dim InitialResidual As Double
		' Non-finite input or a tolerance that is not strictly positive returns False without any
		' evaluation.
		If _EvaluationFunction Is Nothing OrElse Not IsFiniteNumber(InitialCanonicalParameter) OrElse Not IsFiniteNumber(_ToleranceMillimeters) OrElse _ToleranceMillimeters <= 0 Then Return False

		' If the clamped start already meets the tolerance, no sampling is done, so an arm that is
		' already aligned keeps its position.
		Dim ClampedInitialParameter As Double = Math.Max(0, Math.Min(1, InitialCanonicalParameter))
		If TrySafelyEvaluateFrontProjectionResidual(_EvaluationFunction, ClampedInitialParameter, InitialResidual) AndAlso Math.Abs(InitialResidual) <= _ToleranceMillimeters Then
			_Parameter = ClampedInitialParameter
			_Residual = InitialResidual
			Return True
		End If

		' 257 samples at k/256 for k = 0..256, spacing 1/256; each sample runs a full evaluation,
		' and a failed one stores IsValid False with a NaN residual.
		Dim Samples(ProbeSampleCount - 1) As ArmTopBackmarkProbeSample
		Dim SampleResidual As Double
		For SampleIndex As Integer = 0 To 256
			Dim SampleParameter As Double = SampleIndex / 256.0
			Samples(SampleIndex) = New ArmTopBackmarkProbeSample With {.Parameter = SampleParameter,
																		.IsValid = TrySafelyEvaluateFrontProjectionResidual(_EvaluationFunction, SampleParameter, SampleResidual),
																		.Residual = SampleResidual}
		Next

		Dim Candidates As New List(Of ArmTopBackmarkRootCandidate)
		For SampleIndex As Integer = 0 To Samples.Length - 1
			Dim Sample As ArmTopBackmarkProbeSample = Samples(SampleIndex)
			If Sample.IsValid Then
				' Endpoint samples within tolerance are candidates; any sample, interior ones
				' included, at or below min(1e-6, tolerance × 1e-4) counts as an exact zero. With
				' tolerance 0.1 that threshold is 1e-6.
				If SampleIndex = 0 OrElse SampleIndex = Samples.Length - 1 Then
					If Math.Abs(Sample.Residual) <= _ToleranceMillimeters Then
						AddRootCandidate(Candidates, Sample.Parameter, Sample.Residual)
					End If
				End If
				If Math.Abs(Sample.Residual) <= Math.Min(0.000001, _ToleranceMillimeters * 0.0001) Then
					AddRootCandidate(Candidates, Sample.Parameter, Sample.Residual)
				End If
			End If
		Next

		' Vorzeichenwechsel zwischen benachbarten Proben einschließen.
		Dim BracketParameter As Double
		Dim BracketResidual As Double
		For SampleIndex As Integer = 0 To Samples.Length - 2
			Dim LeftSample As ArmTopBackmarkProbeSample = Samples(SampleIndex)
			Dim RightSample As ArmTopBackmarkProbeSample = Samples(SampleIndex + 1)
			' Each pair of valid neighbours with a sign change is refined by TryBisectRoot, and a
			' successful refinement becomes a candidate.
			If LeftSample.IsValid AndAlso RightSample.IsValid AndAlso HasSignChange(LeftSample.Residual, RightSample.Residual) AndAlso TryBisectRoot(_EvaluationFunction, LeftSample.Parameter, RightSample.Parameter, _ToleranceMillimeters, BracketParameter, BracketResidual) Then
				AddRootCandidate(Candidates, BracketParameter, BracketResidual)
			End If
		Next

		' Lokale Betragsminima verfeinern; völlig flache Plateaus außerhalb der Toleranz werden übersprungen.
		Dim MinimumParameter As Double
		Dim MinimumResidual As Double
		' An invalid neighbour counts as infinitely large, and ties count as minima, so a valid
		' sample beside failed evaluations can still be refined.
		For SampleIndex As Integer = 1 To Samples.Length - 2
			Dim PreviousSample As ArmTopBackmarkProbeSample = Samples(SampleIndex - 1)
			Dim CurrentSample As ArmTopBackmarkProbeSample = Samples(SampleIndex)
			Dim NextSample As ArmTopBackmarkProbeSample = Samples(SampleIndex + 1)
			If CurrentSample.IsValid Then
				Dim PreviousMagnitude As Double = If(PreviousSample.IsValid, Math.Abs(PreviousSample.Residual), Double.PositiveInfinity)
				Dim NextMagnitude As Double = If(NextSample.IsValid, Math.Abs(NextSample.Residual), Double.PositiveInfinity)
				If Not (Math.Abs(CurrentSample.Residual) > PreviousMagnitude) AndAlso Not (Math.Abs(CurrentSample.Residual) > NextMagnitude) Then
					If PreviousSample.IsValid AndAlso NextSample.IsValid AndAlso Math.Abs(CurrentSample.Residual) > _ToleranceMillimeters Then
						' Outside tolerance with both neighbours equal within max(1, larger
						' magnitude) × 1e-12 is treated as a flat plateau and not refined.
						Dim FlatnessTolerance As Double = Math.Max(1, Math.Max(PreviousMagnitude, NextMagnitude)) * NumericEpsilon
						If Math.Abs(PreviousMagnitude - Math.Abs(CurrentSample.Residual)) <= FlatnessTolerance AndAlso Math.Abs(NextMagnitude - Math.Abs(CurrentSample.Residual)) <= FlatnessTolerance Then
							Continue For
						End If
					End If
					' The bracket for refining a minimum is the neighbouring sample parameters,
					' even when a neighbour is invalid.
					If TryRefineLocalMinimum(_EvaluationFunction, PreviousSample.Parameter, NextSample.Parameter, _ToleranceMillimeters, MinimumParameter, MinimumResidual) Then
						AddRootCandidate(Candidates, MinimumParameter, MinimumResidual)
					End If
				End If
			End If
		Next

		' Among candidates within tolerance, the nearest to the clamped start wins, then the
		' smaller residual, then the smaller parameter. Example: start 0.45, candidates 0.30 and
		' 0.62 are 0.15 and 0.17 away, so 0.30 is chosen.
		Dim BestCandidate As ArmTopBackmarkRootCandidate = Candidates.Where(Function(Candidate) Math.Abs(Candidate.Residual) <= _ToleranceMillimeters).
																	  OrderBy(Function(Candidate) Math.Abs(Candidate.Parameter - ClampedInitialParameter)).
																	  ThenBy(Function(Candidate) Math.Abs(Candidate.Residual)).
																	  ThenBy(Function(Candidate) Candidate.Parameter).
																	  FirstOrDefault()
		' No candidate within tolerance gives False; the caller then decides from its evaluation
		' flags which failure to report.
		If BestCandidate Is Nothing Then Return False

		_Parameter = BestCandidate.Parameter
		_Residual = BestCandidate.Residual
		Return True
	End Function

	''' <summary>
	''' Wertet die Funktion aus und fängt dabei Ausnahmen ab; gültig ist nur ein endliches Ergebnis.
	''' </summary>
	Private Shared Function TrySafelyEvaluateFrontProjectionResidual(ByVal _EvaluationFunction As Func(Of Double, Double), ByVal Parameter As Double, ByRef _ResidualMillimeters As Double) As Boolean
		' Exceptions and non-finite results both make a sample invalid, with the residual left as
		' NaN.
		_ResidualMillimeters = Double.NaN
		Try
			_ResidualMillimeters = _EvaluationFunction(Parameter)
			Return IsFiniteNumber(_ResidualMillimeters)
		Catch ex As Exception
			Return False
		End Try
	End Function
End Class
