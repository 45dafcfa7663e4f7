Imports System.Windows.Media.Media3D

''' <summary>
''' Each flange is modelled as a parallelepiped, called a flange frame prism. Pairs of moving and
''' target prisms are tested along separating directions. A pair counts as clear when, along some
''' unit direction, the vertex ranges of the two prisms lie at least the clearance gap apart.
''' Lengths are in meters and are converted from Decimal to Double for the geometry.
''' </summary>
Public NotInheritable Class FlangeClearanceCalculator
#Region " CONSTANTS "

	Private Const ZeroLengthLimit As Double = 0.000000000001	' Value below which a squared length, a volume or a dot product is considered zero.
	Private Const NormalDotProductLimit As Double = 0.00001		' Largest absolute dot product of two unit vectors that are considered normal to each other.
	Private Const CoincidenceLimit As Double = 0.00000001

#End Region

#Region " PUBLIC METHODS - CLEARANCE "

	''' <summary>
	''' Check whether the moving segments are separated from the target segments.
	''' </summary>
	''' <param name="MovingSegments">IFCMemberSegments that are considered to 'move'.</param>
	''' <param name="TargetSegments">IFCMemberSegments that are considered to 'remain fixed'.</param>
	''' <param name="ClearanceGap">Minimum clearance gap [m].</param>
	''' <param name="IsClear">Output variable that receives the clear/blocked status of the segments.</param>
	''' <param name="FailureReason">Output variable that receives the failure reason; this variable is always cleared before any processing begins.</param>
	''' <param name="PairResults">Output list that receives the calculation results for each pair of moving and target segments.</param>
	''' <param name="Tolerance">Optional tolerance gap [m].</param>
	''' <returns>True if the segments could be checked; False if the segments could not be checked due to bad input data.</returns>
	Public Shared Function TryCheckClearance(ByVal MovingSegments As IEnumerable(Of IFCMemberSegment), ByVal TargetSegments As IEnumerable(Of IFCMemberSegment), ByVal ClearanceGap As Decimal, ByRef IsClear As Boolean, ByRef FailureReason As String, Optional ByVal PairResults As IList(Of FlangeClearancePairResult) = Nothing, Optional ByVal Tolerance As Decimal = 0.001D) As Boolean
		IsClear = False
		FailureReason = String.Empty

		Dim movingFramePrisms As List(Of FlangeFramePrism) = Nothing
		Dim targetFramePrisms As List(Of FlangeFramePrism) = Nothing
		If Not TryCreateFramePrisms(MovingSegments, TargetSegments, ClearanceGap, Tolerance, movingFramePrisms, targetFramePrisms, FailureReason) Then Return False

		' An empty target list leaves this True, so no targets means clear.
		IsClear = True

		For Each movingFramePrism As FlangeFramePrism In movingFramePrisms
			For Each targetFramePrism As FlangeFramePrism In targetFramePrisms
				' A shift of 0 tests the prisms where they are now.
				Dim isPairClear As Boolean = ArePrismsSeparated(movingFramePrism, targetFramePrism, Convert.ToDouble(ClearanceGap), Convert.ToDouble(Tolerance), 0.0R, Nothing)

				If Not isPairClear Then IsClear = False

				' No blocked interval is computed here, so the interval fields are reported as
				' absent and zero. Every pair is recorded, because the loop never exits early.
				AddPairResult(PairResults, movingFramePrism, targetFramePrism, False, 0.0R, 0.0R, Not isPairClear)
			Next targetFramePrism
		Next movingFramePrism

		Return True
	End Function

	''' <summary>
	''' Check whether the moving segments are separated from the target segments when both are projected to a plane.
	''' </summary>
	''' <param name="MovingSegments">IFCMemberSegments that are considered to 'move'.</param>
	''' <param name="TargetSegments">IFCMemberSegments that are considered to 'remain fixed'.</param>
	''' <param name="ProjectionNormal">Normal of the projection plane onto which the flanges are projected; the vector is normalized before use.</param>
	''' <param name="ClearanceGap">Minimum clearance gap [m].</param>
	''' <param name="IsClear">Output variable that receives the clear/blocked status of the segments.</param>
	''' <param name="FailureReason">Output variable that receives the failure reason; this variable is always cleared before any processing begins.</param>
	''' <param name="Tolerance">Optional tolerance gap [m].</param>
	''' <returns>True if the projected segments could be checked; False if the segments could not be checked due to bad input data.</returns>
	Public Shared Function TryCheckProjectedClearance(ByVal MovingSegments As IEnumerable(Of IFCMemberSegment), ByVal TargetSegments As IEnumerable(Of IFCMemberSegment), ByVal ProjectionNormal As Vector3D, ByVal ClearanceGap As Decimal, ByRef IsClear As Boolean, ByRef FailureReason As String, Optional ByVal Tolerance As Decimal = 0.001D) As Boolean
		IsClear = False
		FailureReason = String.Empty

		' Make sure the ProjectionNormal is a unit vector.
		Dim projectionNormalDirection As Vector3D = ProjectionNormal
		If Not IsValidVector(projectionNormalDirection) OrElse Not IsValidValue(projectionNormalDirection.LengthSquared) OrElse projectionNormalDirection.LengthSquared <= ZeroLengthLimit Then
			FailureReason = My.Resources.EP_39_ProjectionNormalVectorInvalid
			Return False
		End If
		projectionNormalDirection.Normalize()

		Dim movingFramePrisms As List(Of FlangeFramePrism) = Nothing
		Dim targetFramePrisms As List(Of FlangeFramePrism) = Nothing
		If Not TryCreateFramePrisms(MovingSegments, TargetSegments, ClearanceGap, Tolerance, movingFramePrisms, targetFramePrisms, FailureReason) Then Return False

		' Unlike the other checks, the projected check treats an empty target list as failure.
		' TryCheckClearance reports such a list as clear.
		If targetFramePrisms.Count = 0 Then
			FailureReason = My.Resources.EP_40_NoPrismFromTargetSegments
			Return False
		End If

		' The Decimal subtraction happens before the conversion. Example: gap 0.010 and tolerance
		' 0.001 give 0.009, while gap 0 gives 0.001, so a positive in-plane gap is always
		' required.
		Dim requiredClearanceGapInPlane As Double = Math.Max(Convert.ToDouble(Tolerance), Convert.ToDouble(ClearanceGap - Tolerance))

		' Check each pair of flanges.
		For Each movingFramePrism As FlangeFramePrism In movingFramePrisms
			For Each targetFramePrism As FlangeFramePrism In targetFramePrisms
				' Collect the directions in the projection plane that are perpendicular to the edges of the two prisms.
				Dim perpendicularDirections As New List(Of Vector3D)
				' Both vectors of the cross product are perpendicular to the projection normal, so
				' the result lies in the plane and is normal to the projected edge. Projecting a
				' vertex onto it equals projecting the projected vertex. Edges parallel to the
				' normal give a zero vector and are skipped.
				For Each movingFramePrismEdge As Vector3D In movingFramePrism.Edges
					AddUniqueDirection(Vector3D.CrossProduct(projectionNormalDirection, movingFramePrismEdge), perpendicularDirections)
				Next movingFramePrismEdge
				For Each targetFramePrismEdge As Vector3D In targetFramePrism.Edges
					AddUniqueDirection(Vector3D.CrossProduct(projectionNormalDirection, targetFramePrismEdge), perpendicularDirections)
				Next targetFramePrismEdge

				If perpendicularDirections.Count = 0 Then
					FailureReason = My.Resources.EP_41_FlangeDirectionVectorInvalid
					Return False
				End If

				Dim pairIsCurrentlyClear As Boolean = False
				For Each perpendicularDirection As Vector3D In perpendicularDirections
					' Project every vertex to the perpendicular direction and compare the ranges of the two prisms.
					Dim movingFramePrismMinProjectionValue As Double
					Dim movingFramePrismMaxProjectionValue As Double
					GetProjectionBounds(movingFramePrism.Vertices, perpendicularDirection, movingFramePrismMinProjectionValue, movingFramePrismMaxProjectionValue)

					Dim targetFramePrismMinProjectionValue As Double
					Dim targetFramePrismMaxProjectionValue As Double
					GetProjectionBounds(targetFramePrism.Vertices, perpendicularDirection, targetFramePrismMinProjectionValue, targetFramePrismMaxProjectionValue)

					' The comparison is strict, unlike the 3D check, so ranges exactly
					' requiredClearanceGapInPlane apart count as blocked.
					If targetFramePrismMinProjectionValue - movingFramePrismMaxProjectionValue > requiredClearanceGapInPlane OrElse movingFramePrismMinProjectionValue - targetFramePrismMaxProjectionValue > requiredClearanceGapInPlane Then
						pairIsCurrentlyClear = True
						Exit For
					End If
				Next perpendicularDirection

				' A single blocked pair means the segments are blocked.
				If Not pairIsCurrentlyClear Then
					' The first blocked pair ends the check with IsClear still False, so later
					' pairs are not examined.
					Return True
				End If
			Next targetFramePrism
		Next movingFramePrism

		IsClear = True
		Return True
	End Function

	''' <summary>
	''' Calculate the translation required to produce clearance in a given direction.
	''' </summary>
	''' <param name="MovingSegments">IFCMemberSegments that are considered to 'move'.</param>
	''' <param name="TargetSegments">IFCMemberSegments that are considered to 'remain fixed'.</param>
	''' <param name="MovementDirection">The unit vector that determines the direction of the required movement.</param>
	''' <param name="ClearanceGap">The minimum clearance gap [m].</param>
	''' <param name="RequiredTranslation">Output variable that receives the required translation [m].</param>
	''' <param name="IsCurrentlyClear">Output variable that receives the current clear/blocked status.</param>
	''' <param name="FailureReason">Output variable that receives the failure reason; this variable is always cleared before any processing begins.</param>
	''' <param name="PairResults">Output list that receives the calculation results for each pair of moving and target member segments.</param>
	''' <param name="Tolerance">Optional tolerance gap [m].</param>
	''' <returns>True if the required translation could be calculated; False if the the calculation failed due to bad input data.</returns>
	Public Shared Function TryCalculateRequiredTranslation(ByVal MovingSegments As IEnumerable(Of IFCMemberSegment), ByVal TargetSegments As IEnumerable(Of IFCMemberSegment), ByVal MovementDirection As Vector3D, ByVal ClearanceGap As Decimal, ByRef RequiredTranslation As Decimal, ByRef IsCurrentlyClear As Boolean, ByRef FailureReason As String, Optional ByVal PairResults As IList(Of FlangeClearancePairResult) = Nothing, Optional ByVal Tolerance As Decimal = 0.001D) As Boolean
		RequiredTranslation = 0
		IsCurrentlyClear = False
		FailureReason = String.Empty

		Dim movingFramePrisms As List(Of FlangeFramePrism) = Nothing
		Dim targetFramePrisms As List(Of FlangeFramePrism) = Nothing
		If Not TryCreateFramePrisms(MovingSegments, TargetSegments, ClearanceGap, Tolerance, movingFramePrisms, targetFramePrisms, FailureReason) Then Return False

		' For each pair of moving and target frame prism, calculate the translation interval in which the flanges block each other.
		Dim blockedTranslationIntervals As New List(Of BlockedInterval)
		' IsCurrentlyClear comes from the tolerant check. A pair short of the gap by less than
		' Tolerance therefore counts as clear even though its interval contains zero.
		IsCurrentlyClear = True
		For Each movingFramePrism As FlangeFramePrism In movingFramePrisms
			For Each targetFramePrism As FlangeFramePrism In targetFramePrisms
				' Test whether the flanges are separated at the current position.
				Dim prismsAreSeparated As Boolean = ArePrismsSeparated(movingFramePrism, targetFramePrism, Convert.ToDouble(ClearanceGap), Convert.ToDouble(Tolerance), 0.0R, Nothing)

				' Calculate the blocked interval. If the calculation fails, exit here.
				Dim hasBlockedTranslationInterval As Boolean
				Dim blockedTranslationInterval As BlockedInterval = Nothing
				' The interval is computed for every pair, including pairs that are separated now,
				' because the movement can run into them. A failure here returns with the results
				' of earlier pairs already added to PairResults.
				If Not TryCalculateBlockedInterval(movingFramePrism, targetFramePrism, MovementDirection, Convert.ToDouble(ClearanceGap), hasBlockedTranslationInterval, blockedTranslationInterval, FailureReason) Then Return False

				' Store the interval in the list.
				If hasBlockedTranslationInterval Then blockedTranslationIntervals.Add(blockedTranslationInterval)

				' Change the IsCurrentlyClear flag if necessary.
				If Not prismsAreSeparated Then IsCurrentlyClear = False

				' Store the results in the list.
				AddPairResult(PairResults, movingFramePrism, targetFramePrism, hasBlockedTranslationInterval, If(hasBlockedTranslationInterval, blockedTranslationInterval.LowerBound, 0.0R), If(hasBlockedTranslationInterval, blockedTranslationInterval.UpperBound, 0.0R), Not prismsAreSeparated)
			Next targetFramePrism
		Next movingFramePrism

		' In case of already clear objects, the required translation is 0.
		If IsCurrentlyClear Then Return True

		' Starting from zero, move the trial position to the upper bound of every blocked interval that contains it, until no interval contains it.
		Dim requiredTranslationValue As Double = 0.0R
		' The position starts at zero and only moves forward, so the result is the smallest
		' non-negative translation that lies outside every open interval.
		Dim hasFoundCriticalPosition As Boolean = False
		' The position only grows, and each move lands on the upper bound of an interval that
		' contained it, so that interval can never contain it again. At most Count passes can move
		' the position, so Count + 2 passes always include one that moves nothing. Example:
		' intervals (-1, 0.5), (0.3, 1.2) and (2, 3) move 0 to 0.5 and then to 1.2 in the first
		' pass, and the second pass moves nothing, giving 1.2.
		For trialIndex As Integer = 0 To blockedTranslationIntervals.Count + 1

			Dim hasFoundUpperBound As Boolean = False
			For Each blockedTranslationInterval As BlockedInterval In blockedTranslationIntervals

				' Check whether the trial position lies strictly within the interval.
				If requiredTranslationValue > blockedTranslationInterval.LowerBound AndAlso requiredTranslationValue < blockedTranslationInterval.UpperBound Then

					' Advance to the next trial position.
					requiredTranslationValue = blockedTranslationInterval.UpperBound

					' Mark that the position has been moved.
					hasFoundUpperBound = True

				End If
			Next blockedTranslationInterval

			' If the position has not been moved, it lies outside every blocked interval.
			If Not hasFoundUpperBound Then
				hasFoundCriticalPosition = True
				Exit For
			End If
		Next trialIndex

		' If the critical position has not been found, exit the function.
		If Not hasFoundCriticalPosition Then
			FailureReason = My.Resources.EP_42_NoCriticalPositionFound
			Return False
		End If

		' Check that every pair of prisms is separated at this position.
		If Not AreAllPrismsSeparated(movingFramePrisms, targetFramePrisms, Convert.ToDouble(ClearanceGap), Convert.ToDouble(Tolerance), requiredTranslationValue, MovementDirection) Then
			' The intervals use the full ClearanceGap, while ArePrismsSeparated accepts
			' ClearanceGap - Tolerance. At an interval bound the binding direction shows exactly
			' the gap, and the Tolerance margin absorbs the rounding of that boundary value.
			FailureReason = My.Resources.EP_43_CriticalPositionVerificationFailed
			Return False
		End If

		' Set the output result.
		RequiredTranslation = CDec(requiredTranslationValue)
		' RequiredTranslation counts multiples of MovementDirection, which is not normalized here,
		' so it is in meters only for a unit vector. It is never negative.
		Return True
	End Function

#End Region

#Region " PRIVATE METHODS - CLEARANCE "

	''' <summary>
	''' Generate the 'flange frame prisms' for the moving and target IFCMemberSegments.
	''' </summary>
	''' <param name="MovingSegments">IFCMemberSegments that are considered to 'move'.</param>
	''' <param name="TargetSegments">IFCMemberSegments that are considered to 'remain fixed'.</param>
	''' <param name="ClearanceGap">The minimum clearance gap [m].</param>
	''' <param name="Tolerance">The tolerance gap [m].</param>
	''' <param name="MovingFramePrisms">Output variable that receives the moving 'flange frame prisms'; this variable is always initialized before any processing is done.</param>
	''' <param name="TargetFramePrisms">Output variable that receives the target 'flange frame prisms'; this variable is always initialized before any processing is done.</param>
	''' <param name="FailureReason">Output variable that receives the failure reason.</param>
	''' <returns>True if the 'flange frame prisms' could be generated; False if the calculation failed due to bad input data.</returns>
	Private Shared Function TryCreateFramePrisms(ByVal MovingSegments As IEnumerable(Of IFCMemberSegment), ByVal TargetSegments As IEnumerable(Of IFCMemberSegment), ByVal ClearanceGap As Decimal, ByVal Tolerance As Decimal, ByRef MovingFramePrisms As List(Of FlangeFramePrism), ByRef TargetFramePrisms As List(Of FlangeFramePrism), ByRef FailureReason As String) As Boolean
		' The lists are created before validation, so callers get non-null lists even when this
		' returns False.
		MovingFramePrisms = New List(Of FlangeFramePrism)
		TargetFramePrisms = New List(Of FlangeFramePrism)

		' Negative clearance gaps are not allowed; a zero value is accepted.
		If ClearanceGap < 0 Then
			FailureReason = My.Resources.EP_59_FlangeClearaneGapInvalid
			Return False
		End If

		' Zero or negative tolerance is not allowed.
		If Tolerance <= 0 Then
			FailureReason = My.Resources.EP_60_FlangeToleranceInvalid
			Return False
		End If

		' Convert the input values to Double.
		Dim requiredClearanceGap As Double = ClearanceGap
		Dim requiredTolerance As Double = Tolerance

		' The converted values have to be valid numbers.
		If Not IsValidValue(requiredClearanceGap) OrElse Not IsValidValue(requiredTolerance) Then
			FailureReason = My.Resources.EP_61_CalculationInvalid
			Return False
		End If

		' Make sure that the segments exist and store the lists.
		Dim movingMemberSegments As List(Of IFCMemberSegment) = Nothing
		Dim targetMemberSegments As List(Of IFCMemberSegment) = Nothing
		' Moving segments must be non-empty, while target segments may be empty.
		If Not TryGetSegmentList(MovingSegments, My.Resources.EP_03_MovingSegments, True, movingMemberSegments, FailureReason) Then Return False
		If Not TryGetSegmentList(TargetSegments, My.Resources.EP_04_TargetSegments, False, targetMemberSegments, FailureReason) Then Return False

		' Create the frame prisms of every segment.
		If Not TryAddFramePrisms(movingMemberSegments, My.Resources.EP_03_MovingSegments, requiredTolerance, MovingFramePrisms, FailureReason) Then Return False
		If Not TryAddFramePrisms(targetMemberSegments, My.Resources.EP_04_TargetSegments, requiredTolerance, TargetFramePrisms, FailureReason) Then Return False

		' Exit the function, all the segments have been processed successfully.
		Return True
	End Function

	''' <summary>
	''' Check whether a list of IFCMemberSegments is valid.
	''' </summary>
	''' <param name="MemberSegments">The list of IFCMemberSegments.</param>
	''' <param name="VariableName">Variable name, used for the error message.</param>
	''' <param name="IsRequired">Flag indicating whether the list has to be non-empty; if False, an empty list is also valid input data.</param>
	''' <param name="List">Output variable that receives the list converted to a .NET List.</param>
	''' <param name="FailureReason">Output variable that receives the failure reason.</param>
	''' <returns>True if the list is valid and can be processed; False if the list is missing, cannot be converted, is empty although required, or contains empty entries.</returns>
	Private Shared Function TryGetSegmentList(ByVal MemberSegments As IEnumerable(Of IFCMemberSegment), ByVal VariableName As String, ByVal IsRequired As Boolean, ByRef List As List(Of IFCMemberSegment), ByRef FailureReason As String) As Boolean
		List = Nothing

		' Check if the list exists.
		If MemberSegments Is Nothing Then
			FailureReason = String.Format(My.Resources.EP_01_MissingVariable, VariableName)
			Return False
		End If

		' Convert the list to a .NET List.
		Try
			' ToList enumerates the sequence once, inside the Try, so an exception raised by a
			' lazy source becomes a failure reason. Later loops then see a fixed snapshot.
			List = MemberSegments.ToList
		Catch ex As Exception
			FailureReason = String.Format(My.Resources.EP_02_ListCannotBeConverted, VariableName, ex.Message)
			Return False
		End Try

		' Check if the list is empty, if a non-empty list is required.
		If IsRequired AndAlso List.Count = 0 Then
			FailureReason = String.Format(My.Resources.EP_05_ListIsEmpty, VariableName)
			Return False
		End If

		' Check if the list contains empty items.
		If List.Any(Function(u) u Is Nothing) Then
			FailureReason = String.Format(My.Resources.EP_06_ListContainsInvalidItems, VariableName)
			Return False
		End If

		' Exit the function - all input data has been accepted.
		Return True
	End Function

	''' <summary>
	''' Generate the 'flange frame prisms' for every IFCMemberSegment in a list.
	''' </summary>
	''' <param name="MemberSegments">The list of IFCMemberSegments.</param>
	''' <param name="VariableName">Variable name, used for the error message.</param>
	''' <param name="Tolerance">The flange tolerance gap [m].</param>
	''' <param name="FramePrisms">List that receives the flange frame prisms.</param>
	''' <param name="FailureReason">Output variable that receives the failure reason.</param>
	''' <returns>True if all segments could be processed; False if one of the segments could not be processed due to bad input data.</returns>
	Private Shared Function TryAddFramePrisms(ByVal MemberSegments As IList(Of IFCMemberSegment), ByVal VariableName As String, ByVal Tolerance As Double, ByVal FramePrisms As IList(Of FlangeFramePrism), ByRef FailureReason As String) As Boolean

		' Analyze every segment.
		For segmentIndex As Integer = 0 To MemberSegments.Count - 1

			' Analyze the segment.
			If Not TryAddSegmentFramePrisms(MemberSegments(segmentIndex), segmentIndex, VariableName, Tolerance, FramePrisms, FailureReason) Then Return False
		Next segmentIndex

		' Exit the function, all the segments have been processed successfully.
		Return True
	End Function

	''' <summary>
	''' Analyze an IFCMemberSegment and generate the 'flange frame prisms' of its two flanges.
	''' </summary>
	''' <param name="MemberSegment">The IFCMemberSegment.</param>
	''' <param name="SegmentIndex">Segment index within the list.</param>
	''' <param name="VariableName">Variable name, used for the error message.</param>
	''' <param name="Tolerance">The flange tolerance gap [m].</param>
	''' <param name="FramePrisms">List that receives the flange frame prisms.</param>
	''' <param name="FailureReason">Output variable that receives the failure reason.</param>
	''' <returns>True if the segment could be processed; False if the segment could not be processed due to bad input data.</returns>
	Private Shared Function TryAddSegmentFramePrisms(ByVal MemberSegment As IFCMemberSegment, ByVal SegmentIndex As Integer, ByVal VariableName As String, ByVal Tolerance As Double, ByVal FramePrisms As IList(Of FlangeFramePrism), ByRef FailureReason As String) As Boolean

		' Test whether the segment has valid points.
		If MemberSegment.StartP Is Nothing OrElse MemberSegment.EndP Is Nothing Then
			FailureReason = String.Format(My.Resources.EP_14_IFCMemberSegmentInvalidPoints, VariableName, SegmentIndex)
			Return False
		End If

		' Test whether the segment contains the six flange points.
		If MemberSegment.Flange3DPoints Is Nothing OrElse MemberSegment.Flange3DPoints.Count <> 6 Then
			' Exactly six points are required, because indexes 0 to 5 are read below.
			FailureReason = String.Format(My.Resources.EP_15_IFCMemberSegmentInvalidFlanges, VariableName, SegmentIndex)
			Return False
		End If

		' Test whether every point of the segment is valid.
		If MemberSegment.Flange3DPoints.Any(Function(u) u Is Nothing OrElse Not IsValidPoint(u)) Then
			FailureReason = String.Format(My.Resources.EP_16_IFCMemberSegmentInvalidFlangeCoordinates, VariableName, SegmentIndex)
			Return False
		End If

		' Convert the points to Vector3D.
		Dim vS1 As Vector3D = ToVector(MemberSegment.Flange3DPoints(0))
		Dim vS2 As Vector3D = ToVector(MemberSegment.Flange3DPoints(1))
		Dim vS3 As Vector3D = ToVector(MemberSegment.Flange3DPoints(2))

		Dim vS4 As Vector3D = ToVector(MemberSegment.Flange3DPoints(3))
		Dim vS5 As Vector3D = ToVector(MemberSegment.Flange3DPoints(4))
		Dim vS6 As Vector3D = ToVector(MemberSegment.Flange3DPoints(5))

		' Get the segment axis and the edge vectors of the flanges.
		Dim vSegment As Vector3D = MemberSegment.EndP - MemberSegment.StartP
		' S1 + Upper1 = S2 and S2 + Curve1 = S3; likewise S1 + Upper2 = S6 and S6 + Curve2 = S5.
		' The checks below require Upper1 to be normal to Curve1, to Upper2 and to the segment
		' axis, with Upper1 parallel to Curve2 and Upper2 parallel to Curve1.
		Dim vSegmentUpper1 As Vector3D = vS2 - vS1
		Dim vSegmentCurve1 As Vector3D = vS3 - vS2
		Dim vSegmentUpper2 As Vector3D = vS6 - vS1
		Dim vSegmentCurve2 As Vector3D = vS5 - vS6

		' Check whether the vectors are valid and have length.
		If Not IsValidNonZero(vSegment) OrElse Not IsValidNonZero(vSegmentUpper1) OrElse Not IsValidNonZero(vSegmentCurve1) OrElse Not IsValidNonZero(vSegmentUpper2) OrElse Not IsValidNonZero(vSegmentCurve2) Then
			FailureReason = String.Format(My.Resources.EP_17_IFCMemberSegmentInvalidFlangeVectors, VariableName, SegmentIndex)
			Return False
		End If

		' Check that the edge vectors are normal to each other and to the segment axis.
		If Not AreNormal(vSegmentUpper1, vSegmentCurve1) OrElse Not AreNormal(vSegmentUpper1, vSegmentUpper2) OrElse Not AreNormal(vSegment, vSegmentUpper1) OrElse Not AreNormal(vSegment, vSegmentUpper2) Then
			FailureReason = String.Format(My.Resources.EP_18_IFCMemberSegmentInvalidFlangeDirection, VariableName, SegmentIndex)
			Return False
		End If

		' Check that the corresponding edges of the two flanges are parallel.
		If Not AreParallel(vSegmentUpper1, vSegmentCurve2) OrElse Not AreParallel(vSegmentUpper2, vSegmentCurve1) Then
			FailureReason = String.Format(My.Resources.EP_19_IFCMemberSegmentNotParallelFlanges, VariableName, SegmentIndex)
			Return False
		End If

		' Check that the two edges have the same length.
		If Math.Abs(vSegmentCurve1.Length - vSegmentCurve2.Length) > Tolerance Then
			' Lengths must agree within Tolerance, e.g. 0.001 m by default.
			FailureReason = String.Format(My.Resources.EP_20_IFCMemberSegmentUnsymmetricFlanges, VariableName, SegmentIndex)
			Return False
		End If

		' Check that the fourth point completes the parallelogram spanned by the edges.
		Dim upperVertex1 As Vector3D = vS1 + vSegmentCurve1 + vSegmentCurve2
		' S4 is only checked, not used for a prism. It must lie within Tolerance of S1 + Curve1 +
		' Curve2.
		If (vS4 - upperVertex1).Length > Tolerance Then
			FailureReason = String.Format(My.Resources.EP_21_IFCMemberSegmentNotParallelogramFlanges, VariableName, SegmentIndex)
			Return False
		End If

		' Create the frame prisms of the two flanges.
		Dim frameFramePrism1 As FlangeFramePrism = Nothing
		Dim frameFramePrism2 As FlangeFramePrism = Nothing
		' Both prisms start at S1 and run along the full segment axis. The first spans S1, S2 and
		' S3, and the second spans S1, S6 and S5.
		If Not TryCreateFramePrism(MemberSegment, SegmentIndex, My.Resources.EP_22_IFCMemberSegmentFlangeRF1U1, vS1, vSegmentUpper1, vSegmentCurve1, vSegment, frameFramePrism1, FailureReason) Then Return False
		If Not TryCreateFramePrism(MemberSegment, SegmentIndex, My.Resources.EP_23_IFCMemberSegmentFlangeRF1U2, vS1, vSegmentUpper2, vSegmentCurve2, vSegment, frameFramePrism2, FailureReason) Then Return False

		' Store the two flange frame prisms.
		FramePrisms.Add(frameFramePrism1)
		FramePrisms.Add(frameFramePrism2)

		' Exit the function; the data has been accepted.
		Return True
	End Function

	''' <summary>
	''' Create the flange frame prism spanned by three edge vectors from a base point.
	''' </summary>
	''' <param name="MemberSegment">The IFCMemberSegment.</param>
	''' <param name="SegmentIndex">Segment index within the list.</param>
	''' <param name="FlangeName">Flange name.</param>
	''' <param name="BaseVector">The base point of the new frame prism.</param>
	''' <param name="Edge1">The first edge vector.</param>
	''' <param name="Edge2">The second edge vector.</param>
	''' <param name="Edge3">The third edge vector.</param>
	''' <param name="FramePrism">Output variable that receives the frame prism.</param>
	''' <param name="FailureReason">Output variable that receives the failure reason.</param>
	''' <returns>True if the frame prism could be computed; False if the edges do not span a volume.</returns>
	Private Shared Function TryCreateFramePrism(ByVal MemberSegment As IFCMemberSegment, ByVal SegmentIndex As Integer, ByVal FlangeName As String, ByVal BaseVector As Vector3D, ByVal Edge1 As Vector3D, ByVal Edge2 As Vector3D, ByVal Edge3 As Vector3D, ByRef FramePrism As FlangeFramePrism, ByRef FailureReason As String) As Boolean

		' Store the member details.
		Dim ifcDetails As Pat_IFC_Member = MemberSegment?.IFCParent
		' A segment without a parent gives empty member texts rather than Nothing.
		FramePrism = New FlangeFramePrism With {.IFCMember = ifcDetails, .IFCMemberName = If(ifcDetails?.Name, String.Empty), .IFCPanelID = If(ifcDetails?.PanelID, String.Empty), .IFCMemberNum = If(ifcDetails?.MemberNum, String.Empty), .IFCMemberClass = If(ifcDetails?.MClass, String.Empty), .SegmentIndex = SegmentIndex, .FlangeName = FlangeName, .Edges = New List(Of Vector3D) From {Edge1, Edge2, Edge3}, .Vertices = New List(Of Vector3D)}

		' Get the coordinates of the vertices by shifting the base point along every edge.
		For shift1 As Integer = 0 To 1
			For shift2 As Integer = 0 To 1
				For shift3 As Integer = 0 To 1
					' Vertex index = 4*shift1 + 2*shift2 + shift3, so vertex 0 is the base point
					' and vertex 7 the opposite corner. Every prism has eight vertices.
					FramePrism.Vertices.Add(BaseVector + (shift1 * Edge1) + (shift2 * Edge2) + (shift3 * Edge3))
				Next shift3
			Next shift2
		Next shift1

		' Check whether the edge vectors span a parallelepiped with volume.
		Dim parallelepipedVolume As Double = Math.Abs(Vector3D.DotProduct(Edge1, Vector3D.CrossProduct(Edge2, Edge3)))
		' The triple product gives the volume in cubic meters. For example, edges of 0.01, 0.1 and
		' 1 m at right angles give 0.001, far above ZeroLengthLimit.
		If Not IsValidValue(parallelepipedVolume) OrElse parallelepipedVolume <= ZeroLengthLimit Then
			FailureReason = String.Format(My.Resources.EP_24_IFCMemberSegmentFlangeIsNotPaellelograme, SegmentIndex, FlangeName)
			FramePrism = Nothing
			Return False
		End If

		' Exit the function, the frame prism has been created.
		Return True
	End Function

	''' <summary>
	''' Check if two flange frame prisms are separated from each other.
	''' </summary>
	''' <param name="MovingFramePrism">Moving flange frame prism.</param>
	''' <param name="TargetFramePrism">Target flange frame prism.</param>
	''' <param name="ClearanceGap">Minimum clearance gap [m].</param>
	''' <param name="Tolerance">Tolerance gap [m].</param>
	''' <param name="ShiftMovingFrame">Shift of the moving prism in the direction of <paramref name="ShiftDirection"/> [m].</param>
	''' <param name="ShiftDirection">Unit vector that has the direction of the shift.</param>
	''' <returns>True if the flange frames are separated, False if the flange frames block each other.</returns>
	''' <remarks>The shift can be used to test a movement before conducting it.</remarks>
	Private Shared Function ArePrismsSeparated(ByVal MovingFramePrism As FlangeFramePrism, ByVal TargetFramePrism As FlangeFramePrism, ByVal ClearanceGap As Double, ByVal Tolerance As Double, ByVal ShiftMovingFrame As Double, ByVal ShiftDirection As Vector3D) As Boolean

		' The prisms are separated if their projections to any separation direction are apart by the clearance gap.
		Dim spaces As List(Of Vector3D) = GetSeparationDirections(MovingFramePrism, TargetFramePrism)

		' Face normals and edge cross products are the candidate separating directions for two
		' convex prisms. Distances are measured along one direction at a time, so two corners that
		' are diagonally apart by more than the gap can still count as blocked.
		For Each space As Vector3D In spaces
			' Project the vertices of both prisms to the direction.
			Dim movingFramePrismMinProjectionValue As Double
			Dim movingFramePrismMaxProjectionValue As Double
			GetProjectionBounds(MovingFramePrism.Vertices, space, movingFramePrismMinProjectionValue, movingFramePrismMaxProjectionValue)

			Dim targetFramePrismMinProjectionValue As Double
			Dim targetFramePrismMaxProjectionValue As Double
			GetProjectionBounds(TargetFramePrism.Vertices, space, targetFramePrismMinProjectionValue, targetFramePrismMaxProjectionValue)

			' Compute the shift, if any.
			Dim dotProductValue As Double = ShiftMovingFrame * Vector3D.DotProduct(ShiftDirection, space)

			' Apply the shift to the moving prism.
			movingFramePrismMinProjectionValue += dotProductValue
			' A Vector3D passed as Nothing is the zero vector, so callers that pass a shift of 0
			' with Nothing test the current position.
			movingFramePrismMaxProjectionValue += dotProductValue

			' Check for a gap on either side.
			If movingFramePrismMaxProjectionValue <= targetFramePrismMinProjectionValue - ClearanceGap + Tolerance Then
				' Touching at exactly ClearanceGap - Tolerance counts as separated. Example: gap
				' 0.010, tolerance 0.001, moving max 1.000 and target min 1.009 give 1.000 <=
				' 1.000.
				Return True
			ElseIf targetFramePrismMaxProjectionValue <= movingFramePrismMinProjectionValue - ClearanceGap + Tolerance Then
				Return True
			End If
		Next space

		' Exit the function - no separation has been found.
		Return False
	End Function

	''' <summary>
	''' Calculate the translation interval in which two flange frame prisms block each other.
	''' </summary>
	''' <param name="MovingFramePrism">Moving flange frame prism.</param>
	''' <param name="TargetFramePrism">Target flange frame prism.</param>
	''' <param name="MovementDirection">The unit vector that determines the direction of the movement.</param>
	''' <param name="ClearanceGap">The minimum clearance gap required.</param>
	''' <param name="IsMovedFrameBlocked">Output variable that receives whether a blocked interval exists.</param>
	''' <param name="BlockedTranslationInterval">Output variable that receives the interval in which the moving prism is blocked.</param>
	''' <param name="FailureReason">Output variable that receives the failure reason.</param>
	''' <returns>True if the calculation was successful; False if it was unsuccessful.</returns>
	Private Shared Function TryCalculateBlockedInterval(ByVal MovingFramePrism As FlangeFramePrism, ByVal TargetFramePrism As FlangeFramePrism, ByVal MovementDirection As Vector3D, ByVal ClearanceGap As Double, ByRef IsMovedFrameBlocked As Boolean, ByRef BlockedTranslationInterval As BlockedInterval, ByRef FailureReason As String) As Boolean
		IsMovedFrameBlocked = False
		BlockedTranslationInterval = Nothing

		' Initialize the bounds of the interval.
		Dim lambdaMin As Double = Double.NegativeInfinity
		' Each direction narrows these bounds, so the result is the intersection of the
		' per-direction intervals.
		Dim lambdaMax As Double = Double.PositiveInfinity

		' Get the unique separation directions of the two prisms.
		Dim vectors As List(Of Vector3D) = GetSeparationDirections(MovingFramePrism, TargetFramePrism)

		If vectors.Count = 0 Then
			FailureReason = String.Format(My.Resources.EP_45_FlangePairHasNoNonParallelVectors, MovingFramePrism.SegmentIndex, MovingFramePrism.FlangeName, TargetFramePrism.SegmentIndex, TargetFramePrism.FlangeName)
			Return False
		End If

		For Each space As Vector3D In vectors

			' Project the vertices of both prisms to the direction.
			Dim movingFramePrismMinProjectionValue As Double
			Dim movingFramePrismMaxProjectionValue As Double
			GetProjectionBounds(MovingFramePrism.Vertices, space, movingFramePrismMinProjectionValue, movingFramePrismMaxProjectionValue)

			Dim targetFramePrismMinProjectionValue As Double
			Dim targetFramePrismMaxProjectionValue As Double
			GetProjectionBounds(TargetFramePrism.Vertices, space, targetFramePrismMinProjectionValue, targetFramePrismMaxProjectionValue)

			' Get the component of the movement in this direction.
			Dim dotProduct As Double = Vector3D.DotProduct(MovementDirection, space)

			' Gaps between the projected ranges, including the clearance gap.
			Dim lowerGap As Double = targetFramePrismMinProjectionValue - ClearanceGap - movingFramePrismMaxProjectionValue
			' Overlap here means lowerGap < 0 < upperGap. In the zero-movement branch below,
			' ranges exactly ClearanceGap apart (a gap of 0) count as apart. That test is written
			' with Not so that a NaN gap counts as overlap rather than as apart.
			Dim upperGap As Double = targetFramePrismMaxProjectionValue + ClearanceGap - movingFramePrismMinProjectionValue

			' If the movement has no component in this direction, the movement cannot change the overlap here.
			If Math.Abs(dotProduct) <= ZeroLengthLimit Then
				' The ranges overlap: the direction gives no bound.
				If Not (0.0R <= lowerGap) AndAlso Not (0.0R >= upperGap) Then Continue For
				' The ranges are apart: the prisms never block each other.
				Return True
			End If

			' Translations between these values make the ranges overlap in this direction.
			Dim minimizationValue As Double = lowerGap / dotProduct
			Dim maximizationValue As Double = upperGap / dotProduct

			' Shifting the moving prism by t times MovementDirection moves its range by
			' t*dotProduct, so the ranges come within ClearanceGap while lowerGap < t*dotProduct <
			' upperGap. Dividing by a negative dotProduct reverses the order, hence Min and Max.
			' Example: moving [0, 1], target [2, 3], gap 0.1, dotProduct 1 gives lowerGap 0.9 and
			' upperGap 3.1, so translations between 0.9 and 3.1 block. With dotProduct -0.5 the
			' range is -6.2 to -1.8.
			Dim minimumMinimizationValue As Double = Math.Min(minimizationValue, maximizationValue)
			Dim maximumMinimizationValue As Double = Math.Max(minimizationValue, maximizationValue)

			' The prisms are blocked only where every direction overlaps, so intersect the intervals.
			lambdaMin = Math.Max(lambdaMin, minimumMinimizationValue)
			' The bounds are open. If the intersection shrinks to nothing, or to a single point
			' where lambdaMin equals lambdaMax, the pair is reported with no interval, and a
			' translation exactly at a bound is not blocked.
			lambdaMax = Math.Min(lambdaMax, maximumMinimizationValue)

			' If the interval is empty, the prisms never block each other.
			If lambdaMin >= lambdaMax Then Return True
		Next space

		' Return False if no bounds have been found.
		If Double.IsNegativeInfinity(lambdaMin) OrElse Double.IsPositiveInfinity(lambdaMax) Then
			' The three face normals of a prism with volume are independent, so every direction
			' gives a bound unless MovementDirection is zero or too short for any dot product to
			' exceed ZeroLengthLimit.
			FailureReason = String.Format(My.Resources.EP_50_FrameBoundsCalculationFailed, MovingFramePrism.SegmentIndex, MovingFramePrism.FlangeName, TargetFramePrism.SegmentIndex, TargetFramePrism.FlangeName)
			Return False
		End If

		' Store the blocked interval.
		IsMovedFrameBlocked = True
		BlockedTranslationInterval = New BlockedInterval With {.LowerBound = lambdaMin, .UpperBound = lambdaMax, .MovingPrism = MovingFramePrism, .TargetPrism = TargetFramePrism}
		Return True
	End Function

	''' <summary>
	''' Check whether every pair of moving and target frame prisms is separated.
	''' </summary>
	''' <param name="MovingFramePrisms">Moving frame prisms.</param>
	''' <param name="TargetFramePrisms">Target frame prisms.</param>
	''' <param name="ClearanceGap">The minimum clearance gap required.</param>
	''' <param name="Tolerance">The tolerance gap.</param>
	''' <param name="ShiftMovingFrame">Shift of the moving prisms.</param>
	''' <param name="ShiftDirection">Unit vector that has the direction of the shift.</param>
	''' <returns>True if every pair is separated; False if any pair blocks each other.</returns>
	Private Shared Function AreAllPrismsSeparated(ByVal MovingFramePrisms As IList(Of FlangeFramePrism), ByVal TargetFramePrisms As IList(Of FlangeFramePrism), ByVal ClearanceGap As Double, ByVal Tolerance As Double, ByVal ShiftMovingFrame As Double, ByVal ShiftDirection As Vector3D) As Boolean

		' Go through every pair of prisms.
		For Each movingFramePrism As FlangeFramePrism In MovingFramePrisms
			For Each targetFramePrism As FlangeFramePrism In TargetFramePrisms

				If Not ArePrismsSeparated(movingFramePrism, targetFramePrism, ClearanceGap, Tolerance, ShiftMovingFrame, ShiftDirection) Then Return False
			Next targetFramePrism
		Next movingFramePrism

		' Exit the function - no blockage has been found.
		Return True
	End Function

	''' <summary>
	''' Retrieve the set of unique separation directions of two flange frame prisms.
	''' </summary>
	''' <param name="FramePrism1">The first flange frame prism.</param>
	''' <param name="FramePrism2">The second flange frame prism.</param>
	''' <returns>A list of unique unit vectors.</returns>
	Private Shared Function GetSeparationDirections(ByVal FramePrism1 As FlangeFramePrism, ByVal FramePrism2 As FlangeFramePrism) As List(Of Vector3D)
		' The list holds up to 3 + 3 face normals plus 9 edge cross products, so at most 15
		' directions.
		Dim uniqueVectors As New List(Of Vector3D)

		' Add the face normals of both prisms.
		AddFaceNormals(FramePrism1, uniqueVectors)
		AddFaceNormals(FramePrism2, uniqueVectors)

		' Add the cross products of the edges of the two prisms.
		For Each edge1 As Vector3D In FramePrism1.Edges
			For Each edge2 As Vector3D In FramePrism2.Edges
				AddUniqueDirection(Vector3D.CrossProduct(edge1, edge2), uniqueVectors)
			Next edge2
		Next edge1

		' Return the set of vectors.
		Return uniqueVectors
	End Function

	''' <summary>
	''' Add the face normals of a flange frame prism to the list of unique vectors.
	''' </summary>
	''' <param name="FramePrism">The flange frame prism.</param>
	''' <param name="UniqueVectors">The list of unique vectors.</param>
	Private Shared Sub AddFaceNormals(ByVal FramePrism As FlangeFramePrism, ByVal UniqueVectors As IList(Of Vector3D))
		' The cross product of two edges is normal to the face they span, so the order of Edges
		' decides which face each normal belongs to.
		AddUniqueDirection(Vector3D.CrossProduct(FramePrism.Edges(1), FramePrism.Edges(2)), UniqueVectors)
		AddUniqueDirection(Vector3D.CrossProduct(FramePrism.Edges(2), FramePrism.Edges(0)), UniqueVectors)
		AddUniqueDirection(Vector3D.CrossProduct(FramePrism.Edges(0), FramePrism.Edges(1)), UniqueVectors)
	End Sub

	''' <summary>
	''' Normalize a vector and add it to the list unless it is zero or parallel to a vector already in the list.
	''' </summary>
	''' <param name="Vector">The vector to be added.</param>
	''' <param name="UniqueVectors">The list of vectors.</param>
	Private Shared Sub AddUniqueDirection(ByVal Vector As Vector3D, ByVal UniqueVectors As IList(Of Vector3D))

		' Normalize and test the vector.
		Dim compareVector As Vector3D = Vector
		' Normalizing makes projected values true distances in meters. A zero vector, such as the
		' cross product of parallel edges, adds no direction.
		If Not IsValidVector(compareVector) OrElse compareVector.LengthSquared <= ZeroLengthLimit Then Return
		' The absolute value treats opposite vectors as one direction, because they give the same
		' separation test. The limit 0.99999999 merges vectors within about 0.00014 rad of each
		' other.
		compareVector.Normalize()

		' Skip the vector if the list already contains a parallel one.
		If UniqueVectors.Any(Function(u) Math.Abs(Vector3D.DotProduct(u, compareVector)) >= 0.99999999) Then Return

		' Add the vector.
		UniqueVectors.Add(compareVector)
	End Sub

	''' <summary>
	''' Get the lower and upper bounds of the vertices projected to the given direction.
	''' </summary>
	''' <param name="Vertices">The vertices that are projected.</param>
	''' <param name="SeparatingDirection">The direction of the projection.</param>
	''' <param name="LowerBound">The lower bound of the projected values.</param>
	''' <param name="UpperBound">The upper bound of the projected values.</param>
	Private Shared Sub GetProjectionBounds(ByVal Vertices As IList(Of Vector3D), ByVal SeparatingDirection As Vector3D, ByRef LowerBound As Double, ByRef UpperBound As Double)
		' Initialize the bounds.
		LowerBound = Double.PositiveInfinity
		' With no vertices the bounds stay inverted, at +Infinity and -Infinity.
		UpperBound = Double.NegativeInfinity

		' Get the minimum and maximum of the projected values.
		For Each vertex As Vector3D In Vertices
			Dim value As Double = Vector3D.DotProduct(vertex, SeparatingDirection)
			LowerBound = Math.Min(LowerBound, value)
			UpperBound = Math.Max(UpperBound, value)
		Next vertex
	End Sub

	''' <summary>
	''' Add the result of a pair of prisms to the list of results.
	''' </summary>
	''' <param name="Results">The list of results; nothing is done if it is Nothing.</param>
	''' <param name="InMovedFrames">The moving frame prism.</param>
	''' <param name="InTargetFrames">The target frame prism.</param>
	''' <param name="IsBlocked">True if the pair has a blocked translation interval.</param>
	''' <param name="BlockedIntoRange">The lower bound of the blocked translation interval.</param>
	''' <param name="BlockedFromRange">The upper bound of the blocked translation interval.</param>
	''' <param name="IsBlockedClear">True if the pair blocks each other at the current position.</param>
	Private Shared Sub AddPairResult(ByVal Results As IList(Of FlangeClearancePairResult), ByVal InMovedFrames As FlangeFramePrism, ByVal InTargetFrames As FlangeFramePrism, ByVal IsBlocked As Boolean, ByVal BlockedIntoRange As Double, ByVal BlockedFromRange As Double, ByVal IsBlockedClear As Boolean)
		If Results Is Nothing Then Return

		' Add the result to the list.
		Results.Add(New FlangeClearancePairResult With {
					.MovingMemberName = InMovedFrames.IFCMemberName, .MovingPanelID = InMovedFrames.IFCPanelID, .MovingMemberNum = InMovedFrames.IFCMemberNum, .MovingMemberClass = InMovedFrames.IFCMemberClass, .MovingSegmentIndex = InMovedFrames.SegmentIndex, .MovingFlange = InMovedFrames.FlangeName,
					.TargetMemberName = InTargetFrames.IFCMemberName, .TargetPanelID = InTargetFrames.IFCPanelID, .TargetMemberNum = InTargetFrames.IFCMemberNum, .TargetMemberClass = InTargetFrames.IFCMemberClass,
		 .TargetSegmentIndex = InTargetFrames.SegmentIndex, .TargetFlange = InTargetFrames.FlangeName,
					.HasBlockedTranslationInterval = IsBlocked, .BlockedFromTranslation = ToDecimal(BlockedIntoRange), .BlockedUntilTranslation = ToDecimal(BlockedFromRange), .IsBlockingAtCurrentPosition = IsBlockedClear}
				   )
	End Sub

	''' <summary>
	''' Convert a value to a Decimal.
	''' </summary>
	''' <param name="Value">The input Double value.</param>
	''' <returns>A Decimal representing the Double value.</returns>
	Private Shared Function ToDecimal(ByVal Value As Double) As Decimal
		' Infinite and out-of-range values are clamped to the limits of Decimal.
		If Double.IsNegativeInfinity(Value) Then
			Return Decimal.MinValue
		ElseIf Double.IsPositiveInfinity(Value) Then
			Return Decimal.MaxValue
		ElseIf Value <= -7.922816251426434E+28 Then
			Return Decimal.MinValue
		ElseIf Value >= 7.922816251426434E+28 Then
			Return Decimal.MaxValue
		Else
			' New Decimal(Double) throws OverflowException outside the Decimal range, so infinite
			' and out-of-range values are clamped first. The limit is the Double nearest
			' Decimal.MaxValue.
			Return New Decimal(Value)
		End If
	End Function

#End Region

#Region " PRIVATE METHODS - INTERNAL "

	''' <summary>
	''' Test if a vector is valid (no NaN or Infinity values) and has sufficient length.
	''' </summary>
	''' <param name="InVector">The vector to be tested.</param>
	''' <returns>True if the vector has valid coordinate values and is of sufficient length.</returns>
	Private Shared Function IsValidNonZero(ByVal InVector As Vector3D) As Boolean
		Return IsValidVector(InVector) AndAlso InVector.LengthSquared > ZeroLengthLimit
	End Function

	''' <summary>
	''' Check if two vectors are normal to each other, allowing a small deviation.
	''' </summary>
	''' <param name="Vector1">The first vector.</param>
	''' <param name="Vector2">The second vector.</param>
	''' <returns>Return True if the vectors are normal and False if they are not.</returns>
	Private Shared Function AreNormal(ByVal Vector1 As Vector3D, ByVal Vector2 As Vector3D) As Boolean
		' Make unit vectors.
		Dim uVector1 As Vector3D = Vector1
		Dim uVector2 As Vector3D = Vector2
		' Inputs must be non-zero, and callers check this first with IsValidNonZero. The limit
		' 0.00001 on the cosine allows about 0.00057 degrees from a right angle.
		uVector1.Normalize()
		uVector2.Normalize()

		' Check if the dot product of the unit vectors is close to zero.
		Return Math.Abs(Vector3D.DotProduct(uVector1, uVector2)) <= NormalDotProductLimit
	End Function

	''' <summary>
	''' Check if two vectors are parallel to each other, allowing a small deviation.
	''' </summary>
	''' <param name="Vector1">The first vector.</param>
	''' <param name="Vector2">The second vector.</param>
	''' <returns>Return True if the vectors are parallel and False if they are not.</returns>
	Private Shared Function AreParallel(ByVal Vector1 As Vector3D, ByVal Vector2 As Vector3D) As Boolean
		' Make unit vectors.
		Dim uVector1 As Vector3D = Vector1
		Dim uVector2 As Vector3D = Vector2
		' Inputs must be non-zero. The limit 0.99999 allows about 0.0045 rad (0.26 degrees), and
		' opposite vectors also count as parallel.
		uVector1.Normalize()
		uVector2.Normalize()

		' Check if the absolute dot product of the unit vectors is close to one.
		Return Math.Abs(Vector3D.DotProduct(uVector1, uVector2)) >= 0.99999
	End Function

	''' <summary>
	''' Convert a 3D point to .NET Vector3D.
	''' </summary>
	''' <param name="Point3D">The 3D point.</param>
	''' <returns>The input 3D point as .NET Vector3D.</returns>
	Private Shared Function ToVector(ByVal Point3D As Point3) As Vector3D
		Return New Vector3D(Convert.ToDouble(Point3D.x), Convert.ToDouble(Point3D.y), Convert.ToDouble(Point3D.z))
	End Function

#Region " PRIVATE METHODS - DATA CHECK "

	''' <summary>
	''' Test if a vector has only valid coordinate values (no NaN or Infinity values).
	''' </summary>
	''' <param name="InVector">The vector to be tested.</param>
	''' <returns>True if the vector has valid coordinate values.</returns>
	Private Shared Function IsValidVector(ByVal InVector As Vector3D) As Boolean
		Return IsValidValue(InVector.X) AndAlso IsValidValue(InVector.Y) AndAlso IsValidValue(InVector.Z)
	End Function

	''' <summary>
	''' Test if a Double value is valid (neither NaN nor Infinity).
	''' </summary>
	''' <param name="Value">The value to be tested.</param>
	''' <returns>True if the value is not NaN or Infinity, False if it is.</returns>
	Private Shared Function IsValidValue(ByVal Value As Double) As Boolean
		Return Not Double.IsNaN(Value) AndAlso Not Double.IsInfinity(Value)
	End Function

	''' <summary>
	''' Check whether the coordinates of a 3D point are valid Double values.
	''' </summary>
	''' <param name="Coord">The 3D point to be checked.</param>
	''' <returns>True if no coordinate is NaN or Infinity, False otherwise.</returns>
	Private Shared Function IsValidPoint(ByVal Coord As Point3) As Boolean
		Return IsValidValue(Convert.ToDouble(Coord.x)) AndAlso IsValidValue(Convert.ToDouble(Coord.y)) AndAlso IsValidValue(Convert.ToDouble(Coord.z))
	End Function

#End Region

#End Region

#Region " DIAGNOSTICS "

	''' <summary>
	''' Edges holds exactly three vectors in creation order, and Vertices holds the eight corners
	''' built from them.
	''' </summary>
	<Diagnostics.DebuggerDisplay("{IFCMemberDetails,nq}, segment {SegmentIndex}, flange {FlangeName,nq}")>
	Private NotInheritable Class FlangeFramePrism

		Public Property IFCMember As Pat_IFC_Member

		Public Property IFCMemberName As String

		Public Property IFCPanelID As String

		Public Property IFCMemberNum As String

		Public Property IFCMemberClass As String

		Public Property SegmentIndex As Integer

		Public Property FlangeName As String

		Public Property Edges As List(Of Vector3D)

		Public Property Vertices As List(Of Vector3D)

		Public ReadOnly Property IFCMemberDetails As String
			Get
				' The member class alone does not count as details. Only a blank name, panel ID
				' and number give the no-details text.
				If String.IsNullOrWhiteSpace(IFCMemberName) AndAlso String.IsNullOrWhiteSpace(IFCPanelID) AndAlso String.IsNullOrWhiteSpace(IFCMemberNum) Then
					Return My.Resources.GU_NoMemberDetails
				Else
					Return String.Format(My.Resources.GU_IFCMemberDetails, If(IFCMemberName, String.Empty), If(IFCPanelID, String.Empty), If(IFCMemberNum, String.Empty), If(IFCMemberClass, String.Empty))
				End If
			End Get
		End Property

	End Class

	''' <summary>
	''' An open range of translations, in multiples of the movement vector, in which the pair is
	''' within the clearance gap. Both bounds are finite.
	''' </summary>
	<Diagnostics.DebuggerDisplay("{MovingIFCMemberDetails,nq}, segment {MovingPrism.SegmentIndex}, flange {MovingPrism.FlangeName,nq} -> {TargetIFCMemberDetails,nq}, segment {TargetPrism.SegmentIndex}, flange {TargetPrism.FlangeName,nq} [{LowerBound}, {UpperBound}]")>
	Private NotInheritable Class BlockedInterval

		Public Property LowerBound As Double

		Public Property UpperBound As Double

		Public Property MovingPrism As FlangeFramePrism

		Public Property TargetPrism As FlangeFramePrism

		Public ReadOnly Property MovingIFCMemberName As String
			Get
				Return If(MovingPrism IsNot Nothing, MovingPrism.IFCMemberName, String.Empty)
			End Get
		End Property

		Public ReadOnly Property MovingIFCMemberDetails As String
			Get
				Return If(MovingPrism IsNot Nothing, MovingPrism.IFCMemberDetails, My.Resources.GU_NoMemberDetails)
			End Get
		End Property

		Public ReadOnly Property TargetIFCMemberName As String
			Get
				Return If(TargetPrism IsNot Nothing, TargetPrism.IFCMemberName, String.Empty)
			End Get
		End Property

		Public ReadOnly Property TargetIFCMemberDetails As String
			Get
				Return If(TargetPrism IsNot Nothing, TargetPrism.IFCMemberDetails, My.Resources.GU_NoMemberDetails)
			End Get
		End Property

	End Class

#End Region

End Class
