' Computes 3D conductor attachment points and sagging jumper or pilot curves for one clearance of
' a tower arm, and returns them as data for the caller to use. Resolve validates the inputs and
' then sends control to the suspension or tension branch. Each branch turns insulator geometry
' (hangar length, insulator length plus extra links, swing and deviation angles) into bundle
' points through the arm's own point methods, and appends them to one shared result. Tension
' clearances with a pilot or jumper also get polylines from CalculateParabolaPath, which fits
' parabolas through three points. Every helper reports failure by throwing; Resolve catches the
' exception, clears the partial output and stores the message.
Imports System.Windows.Media.Media3D

' Repeats ConductorGeometryMode.vb, ConductorPointRole.vb, ConductorGeometrySource.vb and GeometryModels.vb (built from there):
#If False Then
Public Enum ConductorGeometryMode
    GapSpan
    Tension
End Enum

Public Enum ConductorPointRole
    SpanAttachment
    LocalJumper
End Enum

Public Enum ConductorGeometrySource
    SuspensionIString
    SuspensionVString
    SuspensionYString
    TensionFrontAttachment
    TensionBackAttachment
    TensionPilot
    TensionJumper
End Enum

''' <summary>
''' One conductor position: BundleIndex is its index in the point list the arm returned, and
''' SwingIndex is the index of the swing entry that produced it.
''' </summary>
Public Class ConductorGeometrySample
    Public Property Position As Vector3D
    Public Property Role As ConductorPointRole
    Public Property BundleIndex As Integer
    Public Property SwingIndex As Integer
    Public Property SwingAngle As Decimal
    Public Property SwingRadius As Decimal
    Public Property Source As ConductorGeometrySource
End Class

''' <summary>
''' An ordered polyline for one bundle conductor and one swing; AppendPath gives every path the role
''' LocalJumper, whatever its source.
''' </summary>
Public Class ConductorGeometryPath
    Public Property Points As List(Of Vector3D)
    Public Property Role As ConductorPointRole
    Public Property BundleIndex As Integer
    Public Property SwingIndex As Integer
    Public Property SwingAngle As Decimal
    Public Property SwingRadius As Decimal
    Public Property Source As ConductorGeometrySource
End Class

''' <summary>
''' Resolve sets IsResolved only when at least one sample or path was produced; on any failure both
''' lists are emptied and FailureReason holds the exception message.
''' </summary>
Public Class ConductorGeometryResult
    Public Property IsResolved As Boolean
    Public Property FailureReason As String
    ''' <summary>
    ''' Both lists start out created, so the helpers add to them without null checks.
    ''' </summary>
    Public Property Samples As New List(Of ConductorGeometrySample)
    Public Property Paths As New List(Of ConductorGeometryPath)
End Class
#End If

Public NotInheritable Class ConductorGeometryCalculator

    ' Resolves a UI-independent conductor geometry result for suspension (gap span) or tension modes.
    Public Shared Function Resolve(arm As Pat_Arm, clearanceIndex As Integer, attachmentPanel As Pat_Panel, mode As ConductorGeometryMode, direction As Pat_Enums.PanelPositionEnum) As ConductorGeometryResult
        ' Created outside the Try so a result object can be returned on both success and failure.
        Dim result As New ConductorGeometryResult()

        Try
            ' Runs first so the branch methods can index ClearanceList and read ConductorClearance
            ' and AllNodes without repeating null checks.
            ValidateInputs(arm, clearanceIndex, attachmentPanel, direction)

            ' Any mode other than the two handled cases throws here and becomes a failed result
            ' like any other error.
            Select Case mode
                Case ConductorGeometryMode.Suspension
                    ResolveSuspension(arm, clearanceIndex, attachmentPanel, direction, result)
                Case ConductorGeometryMode.Tension
                    ResolveTension(arm, clearanceIndex, attachmentPanel, direction, result)
                Case Else
                    Throw New InvalidOperationException(Catenary_Msgs.UnsupportedMode)
            End Select

            ' A branch that returns without adding anything is treated as a failure instead of an
            ' empty success.
            If result.Samples.Count = 0 AndAlso result.Paths.Count = 0 Then
                Throw New InvalidOperationException(Catenary_Msgs.NoGeometry)
            End If

            result.IsResolved = True
        Catch ex As Exception
            result.IsResolved = False
            result.FailureReason = ex.Message
            result.Samples.Clear()
            result.Paths.Clear()
        End Try

        Return result
    End Function

    ' Path of a parabola in Syleza coordinates.
    Public Shared Function CalculateParabolaPath(startPoint As Vector3D, vertexPoint As Vector3D, endPoint As Vector3D, Optional plotStart As Boolean = True, Optional plotEnd As Boolean = True, Optional isAuxiliary As Boolean = False) As List(Of Vector3D)
        ' Rejected before any Decimal arithmetic, so the conversions below never see NaN or
        ' infinity.
        If Not IsFinite(startPoint) OrElse Not IsFinite(vertexPoint) OrElse Not IsFinite(endPoint) Then
            Throw New ArgumentException(Catenary_Msgs.InvalidParabolaInput)
        End If

        ' Adjust points relative to Whitesmiths Point
        Const x As Integer = 0
        Const y As Integer = 1
        Const z As Integer = 2

        Dim p1(2) As Decimal ' startPoint
        ' Shifts every point so the vertex is the origin, then scales by 1000; ArrangeDic later
        ' reverses both steps. Example: start (2, 5, 10) with vertex (0, 0, 8.5) gives p1 = (2000,
        ' 5000, 1500).
        p1(x) = (startPoint.X - vertexPoint.X) * 1000
        p1(y) = (startPoint.Y - vertexPoint.Y) * 1000
        p1(z) = (startPoint.Z - vertexPoint.Z) * 1000

        Dim p2(2) As Decimal ' vertexPoint
        ' The vertex is the origin, so p2 is all zeros. The formulas below still use p2
        ' symbolically, and as a result both fitted c coefficients come out as zero.
        p2(x) = 0
        p2(y) = 0
        p2(z) = 0

        Dim p3(2) As Decimal ' endPoint
        p3(x) = (endPoint.X - vertexPoint.X) * 1000
        p3(y) = (endPoint.Y - vertexPoint.Y) * 1000
        p3(z) = (endPoint.Z - vertexPoint.Z) * 1000

        ' Swap X and Y values of 'Points for 2D calculations if needed (using Gap for Angle Calc
        Dim gapX1 As Decimal = If(isAuxiliary, p1(x), p1(y))
        Dim gapY1 As Decimal = If(isAuxiliary, p2(x), p2(y))
        Dim gapX2 As Decimal = If(isAuxiliary, p3(x), p3(y))
        Dim spanX1 As Decimal = If(isAuxiliary, p1(y), p1(x))
        Dim spanY1 As Decimal = If(isAuxiliary, p2(y), p2(x))
        Dim spanX2 As Decimal = If(isAuxiliary, p3(y), p3(x))

        ' Each half is walked in 25 equal height steps toward or away from the vertex height. The
        ' signs make the start half run from p1(z) down to 0 and the end half run from 0 to p3(z).
        ' Example: p1(z) = 1500 gives a step of -60, so the walk is 1500, 1440, …, 0. p1(z) =
        ' -1500 gives +60.
        Dim plotStepStart As Decimal = (p1(z) - p2(z)) / -25
        Dim plotStepEnd As Decimal = (p3(z) - p2(z)) / 25

        ' A zero step would leave the height loop below unable to advance. It is zero when that
        ' endpoint sits at the vertex height, and it only matters for a half that is actually
        ' plotted.
        If plotStart AndAlso plotStepStart = 0 Then
            Throw New InvalidOperationException(Catenary_Msgs.ZeroStartStep)
        End If

        If plotEnd AndAlso plotStepEnd = 0 Then
            Throw New InvalidOperationException(Catenary_Msgs.ZeroEndStep)
        End If

        ' Common denominator is for calculating the coefficients A, B, and C
        Dim commonDenominator As Decimal = (gapX1 - gapY1) * (gapY1 - gapX2) * (gapX1 - gapX2)

        If commonDenominator = 0 Then
            Throw New InvalidOperationException(Catenary_Msgs.ZeroDenominator)
        End If

        ' Calculate the coefficients for the quadratic equation Gaps across to get the perpendicular line length
        Dim a As Decimal = (gapX2 * (p2(z) - p1(z)) + gapY1 * (p1(z) - p3(z)) + gapX1 * (p3(z) - p2(z))) / commonDenominator
        Dim b As Decimal = (gapX2 * gapX2 * (p1(z) - p2(z)) + gapY1 * gapY1 * (p3(z) - p1(z)) + gapX1 * gapX1 * (p2(z) - p3(z))) / commonDenominator
        Dim c As Decimal = (gapY1 * gapX2 * (gapY1 - gapX2) * p1(z) + gapX2 * gapX1 * (gapX2 - gapX1) * p2(z) + gapX1 * gapY1 * (gapX1 - gapY1) * p3(z)) / commonDenominator

        ' a = 0 means the three (gap, height) points are collinear. Calculate_Gap_From_Quadratic
        ' divides by 2a, so this case is rejected first.
        If a = 0 Then
            Throw New InvalidOperationException(Catenary_Msgs.ZeroCoefficient)
        End If

        ' Both maps use the height offset as the key and the gap offset as the value. Repeated
        ' heights overwrite earlier entries, and the path is later built by enumerating these
        ' maps, so the point order follows their enumeration.
        Dim pthStartInDic As New Dictionary(Of Decimal, Decimal) ' Values before reaching the vertex
        Dim pthEndInDic As New Dictionary(Of Decimal, Decimal) ' Values after the vertex

        ' Generate points from the start point to the vertex
        If plotStart Then
            Dim step_value As Decimal = plotStepStart

            Dim startZ As Decimal = p1(z)
            Dim endZ As Decimal = p2(z)
            Dim deltaZ As Decimal = step_value
            Dim currentZ As Decimal = startZ

            ' The comparison direction follows the sign of the step, so the loop works whether the
            ' start lies above or below the vertex.
            Do While If(deltaZ >= 0, currentZ <= endZ, currentZ >= endZ) 'decimal 0.8 < 1
                ' Skips the vertex height, which is added separately as vertexPoint. It also skips
                ' the last height before the vertex, which the block below fills in.
                If currentZ <> p2(z) AndAlso currentZ <> (p2(z) - plotStepStart) Then
                    pthStartInDic(currentZ) = Calculate_Gap_From_Quadratic(a, b, c, currentZ, False)
                End If

                ' special treatment for last points before vertexpoint
                If currentZ = p2(z) - plotStepStart Then

                    Dim halfStepPlusOne As Decimal = Calculate_Gap_From_Quadratic(a, b, c, currentZ, False)
                    ' Reads the sample stored on the previous iteration, one step farther from the
                    ' vertex; that entry was never skipped by the filter above.
                    Dim halfStep As Decimal = pthStartInDic(currentZ - plotStepStart)

                    ' Half the gap distance between the two samples, signed so the For loop moves
                    ' from halfStep toward halfStepPlusOne and adds one midpoint.
                    Dim deltaXExtra As Decimal = (halfStep - halfStepPlusOne) / -2

                    If deltaXExtra <> 0 Then
                        Dim start As Decimal = halfStep
                        Dim [end] As Decimal = halfStepPlusOne

                        For step_valueEx As Decimal = start To [end] Step deltaXExtra 'deltaXExtra everywherein ConvertToDecimal to avoid rounding to 100%
                            ' Excludes both end values, which already have entries. Rounding to 10
                            ' places absorbs the small leftover from adding the step repeatedly.
                            If step_valueEx <> halfStep AndAlso Math.Round(step_valueEx, 10) <> Math.Round(halfStepPlusOne, 10) Then
                                ' The key is the height recomputed from the fitted parabola, so
                                ' each inserted point lies exactly on the curve.
                                pthStartInDic(a * step_valueEx * step_valueEx + b * step_valueEx + c) = step_valueEx
                            End If
                        Next step_valueEx
                    End If

                    ' This height was skipped by the filter above, so its entry is added now,
                    ' after the midpoint. That keeps the enumeration order moving toward the
                    ' vertex.
                    pthStartInDic(currentZ) = halfStepPlusOne

                    ' Splits the remaining stretch from this sample to gap 0 at the vertex into
                    ' thirds.
                    deltaXExtra = (halfStepPlusOne / -3)

                    If deltaXExtra <> 0 Then
                        Dim start As Decimal = halfStepPlusOne
                        Dim [end] As Decimal = 0
                        For step_valueEx As Decimal = start To [end] Step deltaXExtra 'deltaXExtra everywherein ConvertToDecimal to avoid rounding to 100%
                            ' The endpoint at the vertex is left out because the vertex is added
                            ' to the path separately.
                            If step_valueEx <> halfStepPlusOne AndAlso Math.Round(step_valueEx, 10) <> 0 Then
                                pthStartInDic(a * step_valueEx * step_valueEx + b * step_valueEx + c) = step_valueEx
                            End If
                        Next step_valueEx
                    End If
                End If

                currentZ += deltaZ
            Loop
        End If

        ' Generate points from the vertex to the end point
        If plotEnd Then
            Dim step_value As Decimal = plotStepEnd

            Dim vertexZ As Decimal = p2(z)
            Dim finalZ As Decimal = p3(z)
            Dim deltaZ As Decimal = step_value
            Dim currentZ As Decimal = vertexZ

            Do While If(deltaZ >= 0, currentZ <= finalZ, currentZ >= finalZ)

                ' Skips the vertex and the first two heights after it, which the branches below
                ' fill in.
                If currentZ <> p2(z) AndAlso currentZ <> (p2(z) + plotStepEnd) AndAlso currentZ <> (p2(z) + plotStepEnd * 2) Then
                    pthEndInDic(currentZ) = Calculate_Gap_From_Quadratic(a, b, c, currentZ, True)
                End If

                ' special treatment for last points before vertexpoint
                If currentZ = p2(z) + plotStepEnd Then

                    Dim HalfStep As Decimal = Calculate_Gap_From_Quadratic(a, b, c, currentZ, True)
                    Dim deltaXExtra As Decimal = (HalfStep / 3)

                    If deltaXExtra <> 0 Then
                        Dim start As Decimal = 0
                        Dim [end] As Decimal = HalfStep
                        For step_valueEx As Decimal = start To [end] Step deltaXExtra 'deltaXExtra everywherein ConvertToDecimal to avoid rounding to 100%
                            If step_valueEx <> 0 AndAlso Math.Round(step_valueEx, 10) <> Math.Round(HalfStep, 10) Then
                                pthEndInDic(a * step_valueEx * step_valueEx + b * step_valueEx + c) = step_valueEx
                            End If
                        Next step_valueEx
                    End If
                    pthEndInDic(currentZ) = HalfStep

                ElseIf currentZ = p2(z) + plotStepEnd * 2 Then 'last X points predict start curve

                    Dim HalfStep As Decimal = Calculate_Gap_From_Quadratic(a, b, c, currentZ, True)
                    ' Relies on the entry stored for the first step on the previous iteration.
                    Dim HalfStepMinusOne As Decimal = pthEndInDic(currentZ - plotStepEnd)
                    Dim deltaXExtra As Decimal = (HalfStep - HalfStepMinusOne) / 2

                    If deltaXExtra <> 0 Then
                        Dim start As Decimal = HalfStepMinusOne
                        Dim [end] As Decimal = HalfStep
                        For step_valueEx As Decimal = start To [end] Step deltaXExtra 'deltaXExtra everywherein ConvertToDecimal to avoid rounding to 100%
                            If step_valueEx <> HalfStepMinusOne AndAlso step_valueEx <> HalfStep Then
                                pthEndInDic(a * step_valueEx * step_valueEx + b * step_valueEx + c) = step_valueEx
                            End If
                        Next step_valueEx
                    End If
                    pthEndInDic(currentZ) = HalfStep
                End If

                currentZ += deltaZ
            Loop
        End If

        ' Refits with the same gaps, this time using the span offsets as the dependent value, so
        ' the second horizontal coordinate also follows a parabola through the three points. a is
        ' not checked here; collinear spans simply give a straight line.
        a = (gapX2 * (spanY1 - spanX1) + gapY1 * (spanX1 - spanX2) + gapX1 * (spanX2 - spanY1)) / commonDenominator

        b = (gapX2 * gapX2 * (spanX1 - spanY1) + gapY1 * gapY1 * (spanX2 - spanX1) + gapX1 * gapX1 * (spanY1 - spanX2)) / commonDenominator

        c = (gapY1 * gapX2 * (gapY1 - gapX2) * spanX1 + gapX2 * gapX1 * (gapX2 - gapX1) * spanY1 + gapX1 * gapY1 * (gapX1 - gapY1) * spanX2) / commonDenominator

        ' Revert to original points in 3D space
        Dim fullPath As New List(Of Vector3D)

        For Each kvp As KeyValuePair(Of Decimal, Decimal) In pthStartInDic
            Dim gapValue As Decimal = kvp.Value
            Dim spanValue As Decimal = a * gapValue * gapValue + b * gapValue + c
            fullPath.Add(ArrangeDic(gapValue, spanValue, kvp.Key, vertexPoint, isAuxiliary))
        Next

        ' The vertex is inserted unchanged between the halves, so the path passes exactly through
        ' it.
        fullPath.Add(vertexPoint)

        ' Add the RevertToOrigPoint coordinates from the end dictionary
        For Each kvp As KeyValuePair(Of Decimal, Decimal) In pthEndInDic
            Dim gapValue As Decimal = kvp.Value
            Dim spanValue As Decimal = a * gapValue * gapValue + b * gapValue + c
            fullPath.Add(ArrangeDic(gapValue, spanValue, kvp.Key, vertexPoint, isAuxiliary))
        Next

        Return fullPath
    End Function

    ''' <summary>
    ''' Solves a·g² + b·g + c = startZ for g with the quadratic formula. IsLast selects the + root
    ''' (end half) and otherwise the − root (start half). Example: a = 0.001, b = 0, c = 0, z = 40
    ''' gives a discriminant of 0.16, a root of 0.4 and g = ±200.
    ''' </summary>
    Private Shared Function Calculate_Gap_From_Quadratic(coeficientA As Decimal, coeficientB As Decimal, coeficientC As Decimal, startZ As Decimal, IsLast As Boolean) As Decimal
        Dim deltaQ As Decimal = coeficientB * coeficientB - 4 * coeficientA * (coeficientC - startZ)

        ' Negative when the requested height lies beyond the parabola's turning point, where no
        ' gap produces that height.
        If deltaQ < 0 Then
            Throw New InvalidOperationException(Catenary_Msgs.NegativeDiscriminant)
        End If

        ' Math.Sqrt works on Double, so the root is converted through Double and back to Decimal,
        ' with Double precision.
        Dim deltaQRoot As Decimal = Math.Sqrt(deltaQ)

        Return (-coeficientB / (2 * coeficientA)) + If(IsLast, (deltaQRoot / (2 * coeficientA)), (-deltaQRoot / (2 * coeficientA)))
    End Function

    ''' <summary>
    ''' Here x receives the gap offset, z the span offset and y the height offset. With reverse
    ''' (isAuxiliary), gap goes to X and span to Y; otherwise span goes to X and gap to Y. This
    ''' undoes the swap made in CalculateParabolaPath. Dividing by 1000 and adding the vertex
    ''' restores world coordinates.
    ''' </summary>
    Private Shared Function ArrangeDic(x As Decimal, z As Decimal, y As Decimal, vertexPoint As Vector3D, reverse As Boolean) As Vector3D
        Dim arrangedPoint As Vector3D = If(reverse,
                                                  New Vector3D(x / 1000 + vertexPoint.X, z / 1000 + vertexPoint.Y, y / 1000 + vertexPoint.Z),
                                                  New Vector3D(z / 1000 + vertexPoint.X, x / 1000 + vertexPoint.Y, y / 1000 + vertexPoint.Z))

        ' Catches coordinates that became non-finite during the conversion back to Double.
        If Not IsFinite(arrangedPoint) Then
            Throw New InvalidOperationException(Catenary_Msgs.InvalidArrangedPoint)
        End If

        Return arrangedPoint
    End Function

    Private Shared Function IsFinite(point As Vector3D) As Boolean
        ' True only when none of the three components is NaN or infinite.
        Return Not Double.IsNaN(point.X) AndAlso Not Double.IsInfinity(point.X) AndAlso
               Not Double.IsNaN(point.Y) AndAlso Not Double.IsInfinity(point.Y) AndAlso
               Not Double.IsNaN(point.Z) AndAlso Not Double.IsInfinity(point.Z)
    End Function

    ''' <summary>
    ''' Checks the inputs in this order: arm, index within ClearanceList, the clearance entry and
    ''' its ConductorClearance, the panel and its node list, and a direction of LCA, RCA, Horz, BCA
    ''' or FCA.
    ''' </summary>
    Private Shared Sub ValidateInputs(arm As Pat_Arm, clearanceIndex As Integer, attachmentPanel As Pat_Panel, direction As Pat_Enums.PanelPositionEnum)
        If arm Is Nothing Then
            Throw New InvalidOperationException(Catenary_Msgs.ArmMissing)
        End If

        If arm.ClearanceList Is Nothing OrElse clearanceIndex < 0 OrElse clearanceIndex >= arm.ClearanceList.Count Then
            Throw New InvalidOperationException(Catenary_Msgs.ClearanceIndexOutOfRange)
        End If

        If arm.ClearanceList(clearanceIndex) Is Nothing OrElse arm.ClearanceList(clearanceIndex).ConductorClearance Is Nothing Then
            Throw New InvalidOperationException(Catenary_Msgs.ClearanceMissing)
        End If

        If attachmentPanel Is Nothing OrElse attachmentPanel.AllNodes Is Nothing Then
            Throw New InvalidOperationException(Catenary_Msgs.PanelMissing)
        End If

        If Not IsConductorPlanarPosition(direction) AndAlso Not IsConductorVerticalPosition(direction) Then
            Throw New InvalidOperationException(Catenary_Msgs.UnsupportedDirection)
        End If
    End Sub

    Private Shared Sub ResolveSuspension(arm As Pat_Arm, clearanceIndex As Integer, attachmentPanel As Pat_Panel, direction As Pat_Enums.PanelPositionEnum, result As ConductorGeometryResult)
        Dim clearanceData As Pat_Arm.ClearanceData = arm.ClearanceList(clearanceIndex)
        Dim clearance As Pat_Arm.Clearance = clearanceData.ConductorClearance

        ' Each recognised type returns right after appending, so only an unrecognised type reaches
        ' the throw at the end.
        If clearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Istring Then
            Dim clearancePoint As Pat_Node = FindNode(attachmentPanel, clearanceData.Clearance1P)
            If clearancePoint Is Nothing Then
                Throw New InvalidOperationException(Catenary_Msgs.SuspensionPointMissing)
            End If

            ResolveSuspensionComponent(arm, clearanceIndex, clearancePoint, clearance.SuspensionInsulator, direction, ConductorGeometrySource.SuspensionIString, result)
            Return
        End If

        If clearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Vstring Then
            Dim vStringCenterC As Vector3D = BuildSuspensionCenter(clearanceData, attachmentPanel, direction, clearance.VStringInsulator)
            Dim vStringPoints As List(Of Vector3D) = arm.CalculateVStringBundleCondcutorPoints(clearanceIndex, vStringCenterC, IsConductorVerticalPosition(direction), Decimal.One, Decimal.Zero)
            AppendSamples(vStringPoints, ConductorPointRole.SpanAttachment, 0, Decimal.Zero, clearance.VStringRadius, ConductorGeometrySource.SuspensionVString, result)
            Return
        End If

        If clearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Ystring Then
            Dim yInsulatorCenter As Vector3D = BuildSuspensionCenter(clearanceData, attachmentPanel, direction, clearance.YStringInsulator)
            ' Wraps the computed center in a node so ResolveSuspensionComponent can read its
            ' coordinates the same way as a panel node.
            Dim yIStringC As New Pat_Node(CDec(yInsulatorCenter.X), CDec(yInsulatorCenter.Y), CDec(yInsulatorCenter.Z), Decimal.One)
            ResolveSuspensionComponent(arm, clearanceIndex, yIStringC, clearance.YStringInsulator.YIStringInsulator, direction, ConductorGeometrySource.SuspensionYString, result)
            Return
        End If

        Throw New InvalidOperationException(Catenary_Msgs.UnsupportedClearanceType)
    End Sub

    ''' <summary>
    ''' Hangs the insulator straight down from clearancePoint, then gets bundle points from the arm
    ''' once for each swing entry, tagging each set with that entry's index, angle and radius.
    ''' </summary>
    Private Shared Sub ResolveSuspensionComponent(arm As Pat_Arm, clearanceIndex As Integer, clearancePoint As Pat_Node, insulator As Pat_Arm.Clearance.Insulator, direction As Pat_Enums.PanelPositionEnum, source As ConductorGeometrySource, result As ConductorGeometryResult)
        If insulator Is Nothing Then
            Throw New InvalidOperationException(Catenary_Msgs.SuspensionInsulatorMissing)
        End If

        ' With linkPilot False, swing angles are negated for RCA and FCA.
        Dim swingList As List(Of Pat_Arm.ClearanceSwing) = GetSwingList(arm.ClearanceList(clearanceIndex).ConductorClearance, direction, False)
        Dim isVerticalConductorPlane As Boolean = IsConductorVerticalPosition(direction)
        ' The effective length includes the additional links. Example: length 3 plus links 0.2
        ' with hangar 0.5 below z = 30 puts the hangar end at 29.5 and the insulator end at 26.3.
        Dim maxInsulatorLength As Decimal = insulator.MaxInsulatorLength + insulator.AddlInsulatorLinks ' bracketLengthAttached

        Dim conductorCGravityP As Vector3D
        Dim conductorCGravityHangarP As Vector3D

        ' In the vertical plane only Y and Z are kept and X is zeroed; otherwise only X and Z are
        ' kept and Y is zeroed.
        If isVerticalConductorPlane Then
            ' Front Back if panel Direction is vertical
            conductorCGravityP = New Vector3D(0, clearancePoint.y, (clearancePoint.z - insulator.HangarLength))
            conductorCGravityHangarP = New Vector3D(0, clearancePoint.y, ((clearancePoint.z - insulator.HangarLength) - (maxInsulatorLength)))
        Else
            ' Left right if panel direction is horizontal
            conductorCGravityP = New Vector3D(clearancePoint.x, 0, (clearancePoint.z - insulator.HangarLength))
            conductorCGravityHangarP = New Vector3D(clearancePoint.x, 0, ((clearancePoint.z - insulator.HangarLength) - (maxInsulatorLength)))
        End If

        For I As Integer = 0 To swingList.Count - 1
            Dim swing As Pat_Arm.ClearanceSwing = swingList(I)
            Dim bundleCondcutorPoints As List(Of Vector3D) = arm.CalculateSuspensionBundleConductorPoints(clearanceIndex, conductorCGravityP, conductorCGravityHangarP, swing.Angle, isVerticalConductorPlane, Decimal.One, Decimal.Zero)
            AppendSamples(bundleCondcutorPoints, ConductorPointRole.SpanAttachment, I, swing.Angle, swing.Radius, source, result)
        Next I
    End Sub

    ''' <summary>
    ''' Builds strain-insulator geometry for the front and back sides. Each line node is offset by
    ''' the strain plate width, and the insulator is rotated by 90° plus or minus the deviation and
    ''' by the side-facing angle. The arm then returns front attachment points and fills pivotPs
    ''' with back points. Both sets are recorded for each swing, followed by pilot or jumper paths
    ''' when configured.
    ''' </summary>
    Private Shared Sub ResolveTension(arm As Pat_Arm, clearanceIndex As Integer, attachmentPanel As Pat_Panel, direction As Pat_Enums.PanelPositionEnum, result As ConductorGeometryResult)
        Dim clearanceData As Pat_Arm.ClearanceData = arm.ClearanceList(clearanceIndex)
        Dim clearance As Pat_Arm.Clearance = clearanceData.ConductorClearance
        Dim clearancePoint As Pat_Node = FindNode(attachmentPanel, clearanceData.Clearance1P)

        If clearancePoint Is Nothing Then
            Throw New InvalidOperationException(Catenary_Msgs.TensionPointMissing)
        End If

        If clearance.TensionFrontInsulator Is Nothing OrElse clearance.TensionBackInsulator Is Nothing Then
            Throw New InvalidOperationException(Catenary_Msgs.TensionInsulatorMissing)
        End If

        Dim isVerticalConductorPlane As Boolean = IsConductorVerticalPosition(direction)
        Dim deviationSign As Integer = GetDeviationSign(clearance, direction)
        ' The default rotation sign differs by plane and by side: in the vertical plane it is -1
        ' at the front and +1 at the back, otherwise it is +1 at the front and -1 at the back.
        Dim frontSideFacing As Decimal = GetSideFacing(clearance.TensionFrontInsulator, If(isVerticalConductorPlane, Decimal.MinusOne, Decimal.One))
        Dim backSideFacing As Decimal = GetSideFacing(clearance.TensionBackInsulator, If(isVerticalConductorPlane, Decimal.One, Decimal.MinusOne))

        Dim lineNodeFront As Vector3D
        Dim lineNodeBack As Vector3D
        Dim lineNodeFrontVertical As Vector3D
        Dim lineNodeBackVertical As Vector3D
        Dim lineNodeFrontVerticalInsualtor As Vector3D
        Dim lineNodeBackVerticalInsulator As Vector3D
        Dim endingVirtualReactionFront As Vector3D
        Dim endingVirtualReactionBack As Vector3D

        ' Line node whitesmith point
        'Whitesmith offset confirae mercator or whitesmith
        Dim whiteSmithOffSet As Decimal = 90 + deviationSign * clearance.TensionFrontInsulator.DeviationAngle
        Dim backWSOffset As Decimal = 90 - deviationSign * clearance.TensionBackInsulator.DeviationAngle
        If isVerticalConductorPlane Then
            ' Left right if panel direction is horizontal
            lineNodeFront = New Vector3D(clearancePoint.x - clearance.TensionFrontInsulator.StrainPlateWidth, clearancePoint.y, clearancePoint.z)
            lineNodeBack = New Vector3D(-(clearancePoint.x - clearance.TensionBackInsulator.StrainPlateWidth), clearancePoint.y, clearancePoint.z)
            lineNodeFrontVertical = Pat_Math.Rotation_3D(lineNodeFront, New Vector3D(lineNodeFront.X, lineNodeFront.Y + clearance.TensionFrontInsulator.MaxInsulatorLength, lineNodeFront.Z), whiteSmithOffSet, frontSideFacing, 0)
            lineNodeBackVertical = Pat_Math.Rotation_3D(lineNodeBack, New Vector3D(lineNodeBack.X, lineNodeBack.Y - clearance.TensionBackInsulator.MaxInsulatorLength, lineNodeBack.Z), backWSOffset, backSideFacing, 0)
            ' The additional links extend each rotated insulator end along the same axis. Rotating
            ' that extension about the end gives the ending virtual reaction points, which are
            ' used later for the jumper test and its height.
            lineNodeFrontVerticalInsualtor = New Vector3D(lineNodeFrontVertical.X, lineNodeFrontVertical.Y + clearance.TensionFrontInsulator.AddlInsulatorLinks, lineNodeFrontVertical.Z)
            lineNodeBackVerticalInsulator = New Vector3D(lineNodeBackVertical.X, lineNodeBackVertical.Y - clearance.TensionBackInsulator.AddlInsulatorLinks, lineNodeBackVertical.Z)
            endingVirtualReactionFront = Pat_Math.Rotation_3D(lineNodeFrontVertical, lineNodeFrontVerticalInsualtor, whiteSmithOffSet, frontSideFacing, 0)
            endingVirtualReactionBack = Pat_Math.Rotation_3D(lineNodeBackVertical, lineNodeBackVerticalInsulator, backWSOffset, backSideFacing, 0)
        Else
            ' Line node whitesmith point
            ' Front back if panel direction is vertical
            lineNodeFront = New Vector3D(clearancePoint.x, clearancePoint.y - clearance.TensionFrontInsulator.StrainPlateWidth, clearancePoint.z)
            lineNodeBack = New Vector3D(clearancePoint.x, -(clearancePoint.y - clearance.TensionBackInsulator.StrainPlateWidth), clearancePoint.z)
            lineNodeFrontVertical = Pat_Math.Rotation_3D(lineNodeFront, New Vector3D(lineNodeFront.X - clearance.TensionFrontInsulator.MaxInsulatorLength, lineNodeFront.Y, lineNodeFront.Z), whiteSmithOffSet, 0, frontSideFacing)
            lineNodeBackVertical = Pat_Math.Rotation_3D(lineNodeBack, New Vector3D(lineNodeBack.X + clearance.TensionBackInsulator.MaxInsulatorLength, lineNodeBack.Y, lineNodeBack.Z), backWSOffset, 0, backSideFacing)
            lineNodeFrontVerticalInsualtor = New Vector3D(lineNodeFrontVertical.X - clearance.TensionFrontInsulator.AddlInsulatorLinks, lineNodeFrontVertical.Y, lineNodeFrontVertical.Z)
            lineNodeBackVerticalInsulator = New Vector3D(lineNodeBackVertical.X + clearance.TensionBackInsulator.AddlInsulatorLinks, lineNodeBackVertical.Y, lineNodeBackVertical.Z)
            endingVirtualReactionFront = Pat_Math.Rotation_3D(lineNodeFrontVertical, lineNodeFrontVerticalInsualtor, whiteSmithOffSet, 0, frontSideFacing)
            endingVirtualReactionBack = Pat_Math.Rotation_3D(lineNodeBackVertical, lineNodeBackVerticalInsulator, backWSOffset, 0, backSideFacing)
        End If

        ' Passed to the arm empty and filled there with one back point for each front point
        ' returned.
        Dim pivotPs As New List(Of Vector3D)
        Dim mainCCatenairyStartPs As List(Of Vector3D) = arm.CalculateTensionBundleCondcutorPoints(clearanceIndex, lineNodeFrontVertical, lineNodeBackVertical, lineNodeFrontVerticalInsualtor, lineNodeBackVerticalInsulator, pivotPs, deviationSign, isVerticalConductorPlane, Decimal.One, Decimal.Zero, frontSideFacing, backSideFacing)

        ' Equal counts are required because the pilot and jumper loops pair front and back points
        ' by the same index.
        If mainCCatenairyStartPs Is Nothing OrElse pivotPs Is Nothing OrElse mainCCatenairyStartPs.Count = 0 OrElse mainCCatenairyStartPs.Count <> pivotPs.Count Then
            Throw New InvalidOperationException(Catenary_Msgs.TensionPointsInvalid)
        End If

        ' A pilot is drawn only when the clearance has one and this clearance entry also enables
        ' it.
        Dim hasPilot As Boolean = clearance.HasPilot AndAlso clearanceData.UsePilot
        ' A V-string pilot uses a single unswung entry with the V radius. Every other case uses
        ' the swing list with linkPilot True, which negates angles for RCA and BCA.
        Dim swingList As List(Of Pat_Arm.ClearanceSwing) = If(hasPilot AndAlso clearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Vstring,
                                                              New List(Of Pat_Arm.ClearanceSwing) From {New Pat_Arm.ClearanceSwing(Decimal.Zero, clearance.VStringRadius)},
                                                              GetSwingList(clearance, direction, True))

        For I As Integer = 0 To swingList.Count - 1
            Dim swing As Pat_Arm.ClearanceSwing = swingList(I)
            ' The same front and back points are recorded again for each swing; only the swing
            ' index, angle and radius differ.
            AppendSamples(mainCCatenairyStartPs, ConductorPointRole.SpanAttachment, I, swing.Angle, swing.Radius, ConductorGeometrySource.TensionFrontAttachment, result)
            AppendSamples(pivotPs, ConductorPointRole.SpanAttachment, I, swing.Angle, swing.Radius, ConductorGeometrySource.TensionBackAttachment, result)

            If hasPilot Then
                AppendTensionPilotPaths(arm, clearanceIndex, attachmentPanel, clearancePoint, direction, mainCCatenairyStartPs, pivotPs, I, swing, result)
            ElseIf clearance.JumperDepth > 0 Then
                ' The jumper is skipped when the front and back ending reaction points coincide,
                ' within 0.00002, along the plane's horizontal axis (X in the vertical plane,
                ' otherwise Y).
                Dim checkEqualApprox As Boolean = If(isVerticalConductorPlane, Pat_Math.EqualApprox(New Decimal(endingVirtualReactionFront.X), New Decimal(endingVirtualReactionBack.X), 0.00002D), Pat_Math.EqualApprox(New Decimal(endingVirtualReactionFront.Y), New Decimal(endingVirtualReactionBack.Y), 0.00002D))
                If Not checkEqualApprox Then
                    AppendTensionJumperPaths(mainCCatenairyStartPs, pivotPs, endingVirtualReactionFront, clearancePoint, clearance.JumperDepth, isVerticalConductorPlane, I, swing, result)
                End If
            End If
        Next I
    End Sub

    ''' <summary>
    ''' Computes each pilot's lowest bundle points for this swing according to the clearance type,
    ''' checks that they pair one to one with the front points, and hands the result to
    ''' AppendPilotStringConductor.
    ''' </summary>
    Private Shared Sub AppendTensionPilotPaths(arm As Pat_Arm, clearanceIndex As Integer, attachmentPanel As Pat_Panel, clearancePoint As Pat_Node, direction As Pat_Enums.PanelPositionEnum, mainCCatenairyStartPs As List(Of Vector3D), pivotPs As List(Of Vector3D), swingIndex As Integer, swing As Pat_Arm.ClearanceSwing, result As ConductorGeometryResult)
        Dim clearanceData As Pat_Arm.ClearanceData = arm.ClearanceList(clearanceIndex)
        Dim clearance As Pat_Arm.Clearance = clearanceData.ConductorClearance
        Dim isVerticalConductorPlane As Boolean = IsConductorVerticalPosition(direction)
        Dim bundleCondcutorPoints As List(Of Vector3D) = Nothing
        Dim bundleCondcutorPointsSecond As List(Of Vector3D) = Nothing

        If clearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Vstring Then
            Dim bundleConductorCenterCPiloV As Vector3D = BuildSuspensionCenter(clearanceData, attachmentPanel, direction, clearance.VStringInsulator)
            bundleCondcutorPoints = arm.CalculateVStringBundleCondcutorPoints(clearanceIndex, bundleConductorCenterCPiloV, isVerticalConductorPlane, Decimal.One, Decimal.Zero)
        ElseIf clearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Ystring Then
            Dim bundleConductorCenterCPiloV As Vector3D = BuildSuspensionCenter(clearanceData, attachmentPanel, direction, clearance.YStringInsulator)
            Dim ystring As Pat_Arm.Clearance.Insulator = clearance.YStringInsulator.YIStringInsulator
            If ystring Is Nothing Then
                Throw New InvalidOperationException(Catenary_Msgs.YInsulatorMissing)
            End If
            Dim maxInsulatorLength As Decimal = ystring.MaxInsulatorLength + ystring.AddlInsulatorLinks
            Dim bundleConductorCenterCPiloH As Vector3D
            If isVerticalConductorPlane Then
                bundleConductorCenterCPiloH = New Vector3D(0, (bundleConductorCenterCPiloV.Y + (maxInsulatorLength * Pat_Math.Sin(swing.Angle))), bundleConductorCenterCPiloV.Z - ystring.HangarLength - (maxInsulatorLength * Pat_Math.Cos(swing.Angle)))
            Else
                bundleConductorCenterCPiloH = New Vector3D(((bundleConductorCenterCPiloV.X) + (maxInsulatorLength * Pat_Math.Sin(swing.Angle))), 0, bundleConductorCenterCPiloV.Z - ystring.HangarLength - (maxInsulatorLength * Pat_Math.Cos(swing.Angle)))
            End If
            bundleCondcutorPoints = arm.CalculatePilotBundlePoints(clearanceIndex, bundleConductorCenterCPiloH, isVerticalConductorPlane, Decimal.One, Decimal.Zero)
        ElseIf clearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Istring Then
            ' Pilot string
            If clearance.PilotInsulator Is Nothing Then
                Throw New InvalidOperationException(Catenary_Msgs.PilotInsulatorMissing)
            End If
            Dim maxInsulatorLength As Decimal = clearance.PilotInsulator.MaxInsulatorLength + clearance.PilotInsulator.AddlInsulatorLinks
            If isVerticalConductorPlane Then
                ' Left right if panel direction is horizontal when false
                Dim pilotXOffsetLeft As Decimal = If(clearance.IsOnePilot, Decimal.Zero, clearancePoint.x)
                Dim bundleConductorCenterCPilo As New Vector3D(pilotXOffsetLeft, clearancePoint.y + (maxInsulatorLength * Pat_Math.Sin(swing.Angle)), clearancePoint.z - clearance.PilotInsulator.HangarLength - (maxInsulatorLength * Pat_Math.Cos(swing.Angle)))
                bundleCondcutorPoints = arm.CalculatePilotBundlePoints(clearanceIndex, bundleConductorCenterCPilo, True, Decimal.One, Decimal.Zero)
                If Not clearance.IsOnePilot AndAlso pilotXOffsetLeft <> Decimal.Zero Then
                    Dim bundleConductorCenterCSecondPilo As New Vector3D(-pilotXOffsetLeft, bundleConductorCenterCPilo.Y, bundleConductorCenterCPilo.Z)
                    bundleCondcutorPointsSecond = arm.CalculatePilotBundlePoints(clearanceIndex, bundleConductorCenterCSecondPilo, True, Decimal.One, Decimal.Zero)
                End If
            Else
                Dim pilotYOffsetLeft As Decimal = If(clearance.IsOnePilot, Decimal.Zero, clearancePoint.y)
                Dim bundleConductorCenterCPilo As New Vector3D(clearancePoint.x + (maxInsulatorLength * Pat_Math.Sin(swing.Angle)), pilotYOffsetLeft, clearancePoint.z - clearance.PilotInsulator.HangarLength - (maxInsulatorLength * Pat_Math.Cos(swing.Angle)))
                bundleCondcutorPoints = arm.CalculatePilotBundlePoints(clearanceIndex, bundleConductorCenterCPilo, False, Decimal.One, Decimal.Zero)
                If Not clearance.IsOnePilot AndAlso pilotYOffsetLeft <> Decimal.Zero Then
                    Dim bundleConductorCenterCSecondPilo As New Vector3D(bundleConductorCenterCPilo.X, -pilotYOffsetLeft, bundleConductorCenterCPilo.Z)
                    bundleCondcutorPointsSecond = arm.CalculatePilotBundlePoints(clearanceIndex, bundleConductorCenterCSecondPilo, False, Decimal.One, Decimal.Zero)
                End If
            End If
        Else
            Throw New InvalidOperationException(Catenary_Msgs.UnsupportedPilotType)
        End If

        ' Pilot points are paired with front points by index, so the counts must match.
        If bundleCondcutorPoints Is Nothing OrElse bundleCondcutorPoints.Count <> mainCCatenairyStartPs.Count Then
            Throw New InvalidOperationException(Catenary_Msgs.PilotPointsMismatch)
        End If

        If bundleCondcutorPointsSecond IsNot Nothing AndAlso bundleCondcutorPointsSecond.Count <> mainCCatenairyStartPs.Count Then
            Throw New InvalidOperationException(Catenary_Msgs.SecondPilotPointsMismatch)
        End If

        AppendPilotStringConductor(mainCCatenairyStartPs, pivotPs, bundleCondcutorPoints, bundleCondcutorPointsSecond, isVerticalConductorPlane, swingIndex, swing, result)
    End Sub

    ''' <summary>
    ''' For each bundle conductor, the jumper runs from the front point to the paired pivot point.
    ''' The vertex starts at their midpoint, is lowered to the clearance height minus the jumper
    ''' depth, then is swung and turned to face along the pair.
    ''' </summary>
    Private Shared Sub AppendTensionJumperPaths(mainCCatenairyStartPs As List(Of Vector3D), pivotPs As List(Of Vector3D), endingVirtualReactionFront As Vector3D, clearancePoint As Pat_Node, jumperDepth As Decimal, isVerticalConductorPlane As Boolean, swingIndex As Integer, swing As Pat_Arm.ClearanceSwing, result As ConductorGeometryResult)
        For I As Integer = 0 To mainCCatenairyStartPs.Count - 1
            Dim mainCCatenairyStartP As Vector3D = mainCCatenairyStartPs.Item(I)
            Dim pilotCCatenairyStartP As Vector3D = pivotPs.Item(I)
            Dim jumperCenter As Vector3D = New Vector3D((mainCCatenairyStartP.X + pilotCCatenairyStartP.X) / 2, (mainCCatenairyStartP.Y + pilotCCatenairyStartP.Y) / 2, (mainCCatenairyStartP.Z + pilotCCatenairyStartP.Z) / 2)
            Dim newFacing As Decimal

            If isVerticalConductorPlane Then ' rotation around X
                ' Uses absolute values, so the angle lies between 0° and 90° before it is negated.
                ' Example: a front point offset from the center by 3 along X and 3 along Y gives
                ' -45°; an offset along X only gives 0°.
                newFacing = -CDec(Math.Atan2(Math.Abs(mainCCatenairyStartP.Y - jumperCenter.Y), Math.Abs(mainCCatenairyStartP.X - jumperCenter.X)) * 180 / Math.PI)
            Else
                newFacing = -CDec(Math.Atan2(Math.Abs(mainCCatenairyStartP.X - jumperCenter.X), Math.Abs(mainCCatenairyStartP.Y - jumperCenter.Y)) * 180 / Math.PI)
            End If

            Dim startPoint As Vector3D = New Vector3D(jumperCenter.X,
                                                      jumperCenter.Y,
                                                      CDec(clearancePoint.z - jumperDepth) + (mainCCatenairyStartP.Z - endingVirtualReactionFront.Z))

            If isVerticalConductorPlane Then ' rotation around X
                ' The swing is applied about the jumper center, around the axis of the plane,
                ' before the facing rotation.
                startPoint = Pat_Math.Rotation_3D(jumperCenter, startPoint, Decimal.Zero, swing.Angle, Decimal.Zero)
            Else
                startPoint = Pat_Math.Rotation_3D(jumperCenter, startPoint, Decimal.Zero, Decimal.Zero, swing.Angle)
            End If

            startPoint = Pat_Math.Rotation_3D(jumperCenter, startPoint, newFacing, Decimal.Zero, Decimal.Zero)

            ' isVerticalConductorPlane selects which horizontal axis the parabola is fitted
            ' against.
            Dim parabolaPathPs As List(Of Vector3D) = CalculateParabolaPath(mainCCatenairyStartP, startPoint, pilotCCatenairyStartP, True, True, isVerticalConductorPlane)
            AppendPath(parabolaPathPs, I, swingIndex, swing, ConductorGeometrySource.TensionJumper, result)
        Next I
    End Sub

    ''' <summary>
    ''' For each bundle conductor, draws the front point descending to the pilot point as a half
    ''' parabola. Paths are then added so that each one for a bundle index starts where the previous
    ''' one ends: optionally a straight segment to the second pilot, then a half parabola rising to
    ''' the pivot point.
    ''' </summary>
    Private Shared Sub AppendPilotStringConductor(mainCCatenairyStartPs As List(Of Vector3D), pivotPs As List(Of Vector3D), bundleCondcutorPoints As List(Of Vector3D), bundleCondcutorPointsSecond As List(Of Vector3D), isVerticalConductorPlane As Boolean, swingIndex As Integer, swing As Pat_Arm.ClearanceSwing, result As ConductorGeometryResult)
        For I As Integer = 0 To mainCCatenairyStartPs.Count - 1
            Dim mainCCatenairyStartP As Vector3D = mainCCatenairyStartPs.Item(I)
            Dim pilotCCatenairyStartP As Vector3D = pivotPs.Item(I)
            Dim bundleCondcutorPoint As Vector3D = bundleCondcutorPoints.Item(I)

            ' Mirrors the front point horizontally through the pilot point at the same height, so
            ' the pilot becomes the symmetric low point. Example: front (4, 1, 20) and pilot (5,
            ' 1, 18) give (6, 1, 20); only the start half is sampled.
            Dim mccCopy As New Vector3D(-mainCCatenairyStartP.X + (2 * bundleCondcutorPoint.X), -mainCCatenairyStartP.Y + (2 * bundleCondcutorPoint.Y), mainCCatenairyStartP.Z)
            Dim parabolaPathPs As List(Of Vector3D) = CalculateParabolaPath(mainCCatenairyStartP, bundleCondcutorPoint, mccCopy, True, False, isVerticalConductorPlane)

            AppendPath(parabolaPathPs, I, swingIndex, swing, ConductorGeometrySource.TensionPilot, result)

            If bundleCondcutorPointsSecond IsNot Nothing Then
                Dim insPivotPointSecond As Vector3D = bundleCondcutorPointsSecond.Item(I)
                ' add (keep order!) CatenairyEnpath
                AppendPath(New List(Of Vector3D) From {bundleCondcutorPoint, insPivotPointSecond}, I, swingIndex, swing, ConductorGeometrySource.TensionPilot, result)

                ' add (keep order!) second pilot catenirary
                Dim secPilotCCCopy As New Vector3D(-pilotCCatenairyStartP.X + (2 * insPivotPointSecond.X), -pilotCCatenairyStartP.Y + (2 * insPivotPointSecond.Y), pilotCCatenairyStartP.Z)
                ' Only the end half is drawn, from the second pilot up to the pivot point; the
                ' mirrored start serves only to shape the fit.
                Dim secparabolaPathPs As List(Of Vector3D) = CalculateParabolaPath(secPilotCCCopy, insPivotPointSecond, pilotCCatenairyStartP, False, True, isVerticalConductorPlane)
                AppendPath(secparabolaPathPs, I, swingIndex, swing, ConductorGeometrySource.TensionPilot, result)
            Else
                ' add (keep order!) Compelte pilot catenirary
                Dim mccCopyReverse As New Vector3D(-pilotCCatenairyStartP.X + (2 * bundleCondcutorPoint.X), -pilotCCatenairyStartP.Y + (2 * bundleCondcutorPoint.Y), pilotCCatenairyStartP.Z)
                Dim secparabolaPathPs As List(Of Vector3D) = CalculateParabolaPath(mccCopyReverse, bundleCondcutorPoint, pilotCCatenairyStartP, False, True, isVerticalConductorPlane)
                AppendPath(secparabolaPathPs, I, swingIndex, swing, ConductorGeometrySource.TensionPilot, result)
            End If
        Next I
    End Sub

    ''' <summary>
    ''' Stores the given list itself as the path's points after checking that it is non-empty and
    ''' finite.
    ''' </summary>
    Private Shared Sub AppendPath(points As List(Of Vector3D), bundleIndex As Integer, swingIndex As Integer, swing As Pat_Arm.ClearanceSwing, source As ConductorGeometrySource, result As ConductorGeometryResult)
        If points Is Nothing OrElse points.Count = 0 Then
            Throw New InvalidOperationException(Catenary_Msgs.PathEmpty)
        End If

        If points.Any(Function(point) Not IsFinite(point)) Then
            Throw New InvalidOperationException(Catenary_Msgs.PathNotFinite)
        End If

        result.Paths.Add(New ConductorGeometryPath() With {
            .Points = points,
            .Role = ConductorPointRole.LocalJumper,
            .BundleIndex = bundleIndex,
            .SwingIndex = swingIndex,
            .SwingAngle = swing.Angle,
            .SwingRadius = swing.Radius,
            .Source = source
        })
    End Sub

    ''' <summary>
    ''' Adds one sample per point, using the point's list index as its bundle index and sharing the
    ''' swing data and source.
    ''' </summary>
    Private Shared Sub AppendSamples(points As List(Of Vector3D), role As ConductorPointRole, swingIndex As Integer, swingAngle As Decimal, swingRadius As Decimal, source As ConductorGeometrySource, result As ConductorGeometryResult)
        If points Is Nothing OrElse points.Count = 0 Then
            Throw New InvalidOperationException(Catenary_Msgs.SamplesEmpty)
        End If

        If points.Any(Function(point) Not IsFinite(point)) Then
            Throw New InvalidOperationException(Catenary_Msgs.SamplesNotFinite)
        End If

        For bundleIndex As Integer = 0 To points.Count - 1
            result.Samples.Add(New ConductorGeometrySample() With {
                .Position = points.Item(bundleIndex),
                .Role = role,
                .BundleIndex = bundleIndex,
                .SwingIndex = swingIndex,
                .SwingAngle = swingAngle,
                .SwingRadius = swingRadius,
                .Source = source
            })
        Next
    End Sub

    ''' <summary>
    ''' Returns new swing entries with angles multiplied by ±1 and leaves the clearance's own list
    ''' unchanged. RCA always negates; FCA negates only when linkPilot is False, and BCA only when
    ''' it is True. Example: 15° at RCA becomes -15° in both cases.
    ''' </summary>
    Private Shared Function GetSwingList(clearance As Pat_Arm.Clearance, direction As Pat_Enums.PanelPositionEnum, linkPilot As Boolean) As List(Of Pat_Arm.ClearanceSwing)
        If clearance.SwingList Is Nothing OrElse clearance.SwingList.Count = 0 Then
            Throw New InvalidOperationException(Catenary_Msgs.SwingListEmpty)
        End If

        Dim newSwingList As New List(Of Pat_Arm.ClearanceSwing)
        Dim angleMultiplier As Decimal = Decimal.One

        If linkPilot Then ' Istring and Qstring have 2 Pilot conductors
            If direction = Pat_Enums.PanelPositionEnum.RCA OrElse direction = Pat_Enums.PanelPositionEnum.BCA Then
                angleMultiplier = Decimal.MinusOne
            End If
        Else
            If direction = Pat_Enums.PanelPositionEnum.RCA OrElse direction = Pat_Enums.PanelPositionEnum.FCA Then
                angleMultiplier = Decimal.MinusOne
            End If
        End If

        For Each swing As Pat_Arm.ClearanceSwing In clearance.SwingList
            If swing Is Nothing Then
                Throw New InvalidOperationException(Catenary_Msgs.SwingMissing)
            End If
            newSwingList.Add(New Pat_Arm.ClearanceSwing(angleMultiplier * swing.Angle, swing.Radius))
        Next

        Return newSwingList
    End Function

    Private Shared Function GetSideFacing(insulator As Pat_Arm.Clearance.Insulator, rotateAngle As Decimal) As Decimal
        ' With no drop distance, the stored drop angle is used as it is and rotateAngle is
        ' ignored.
        Dim downDropDistance As Decimal = insulator.DownDropDistance
        Dim sideFacing As Decimal

        If downDropDistance = 0 Then
            sideFacing = insulator.DownDropAngle
        Else
            Dim maxInsulatorLength As Decimal = insulator.MaxInsulatorLength + insulator.AddlInsulatorLinks
            If maxInsulatorLength <= 0 OrElse Math.Abs(downDropDistance) > maxInsulatorLength Then
                Throw New InvalidOperationException(Catenary_Msgs.DownDropOutOfRange)
            End If

            ' By the tangent half-angle identity, atan(d / (√(L² − d²) + L)) is half of asin(d /
            ' L). Example: L = 2 and d = 1 give atan(0.268) ≈ 15°, half of 30°. rotateAngle then
            ' supplies the sign.
            Dim x As Decimal = CDec(Math.Sqrt((maxInsulatorLength * maxInsulatorLength) - (downDropDistance * downDropDistance))) + maxInsulatorLength
            If x = 0 Then
                Throw New InvalidOperationException(Catenary_Msgs.SideFacingDivisorZero)
            End If

            sideFacing = rotateAngle * CDec(Math.Atan(downDropDistance / x) * 180 / Math.PI)
        End If

        Return sideFacing
    End Function

    Private Shared Function GetDeviationSign(clearance As Pat_Arm.Clearance, direction As Pat_Enums.PanelPositionEnum) As Integer
        ' Default always gives +1. On LCA and BCA, Inside gives +1; on the other directions,
        ' Outside gives +1.
        If direction = Pat_Enums.PanelPositionEnum.LCA OrElse direction = Pat_Enums.PanelPositionEnum.BCA Then
            Return If(clearance.DeviationDirection = Pat_Enums.DeviationEnum.Default OrElse clearance.DeviationDirection = Pat_Enums.DeviationEnum.Inside, 1, -1)
        End If

        Return If(clearance.DeviationDirection = Pat_Enums.DeviationEnum.Default OrElse clearance.DeviationDirection = Pat_Enums.DeviationEnum.Outside, 1, -1)
    End Function

    ''' <summary>
    ''' Treats two reference nodes as the tops of two insulator legs. Half their distance divided by
    ''' the effective length is the sine of the leg angle, and the center hangs from the first node
    ''' at that angle. Example: a distance of 2 with length 2 gives 0.5, which is 30°.
    ''' </summary>
    Private Shared Function BuildSuspensionCenter(clearanceData As Pat_Arm.ClearanceData, attachmentPanel As Pat_Panel, direction As Pat_Enums.PanelPositionEnum, insulator As Pat_Arm.Clearance.Insulator) As Vector3D
        If insulator Is Nothing Then
            Throw New InvalidOperationException(Catenary_Msgs.CenterInsulatorMissing)
        End If

        Dim points As Tuple(Of Pat_Node, Pat_Node) = GetSuspensionReferencePoints(clearanceData, attachmentPanel, direction)
        Dim clearancePoint As Pat_Node = points.Item1
        Dim otherClearancePoint As Pat_Node = points.Item2
        Dim maxInsulatorLength As Decimal = insulator.MaxInsulatorLength + insulator.AddlInsulatorLinks

        If maxInsulatorLength <= 0 Then
            Throw New InvalidOperationException(Catenary_Msgs.InsulatorLengthInvalid)
        End If

        Dim asinOffset As Decimal = clearancePoint.Distance(otherClearancePoint) / (2 * maxInsulatorLength)
        ' A value above 1 means the legs are too short to span the distance between the nodes.
        If asinOffset < Decimal.Zero OrElse asinOffset > Decimal.One Then
            Throw New InvalidOperationException(Catenary_Msgs.AsinOutOfRange)
        End If

        Dim asinAngle As Decimal = (Math.Asin(asinOffset) * 180) / Math.PI
        ' RCA and FCA use the mirrored angle.
        If direction = Pat_Enums.PanelPositionEnum.RCA OrElse direction = Pat_Enums.PanelPositionEnum.FCA Then
            asinAngle = -asinAngle
        End If

        Dim conductorCenter As Vector3D
        ' In the vertical plane X is zeroed, otherwise Y, matching the suspension I-string
        ' convention.
        If IsConductorVerticalPosition(direction) Then
            conductorCenter = New Vector3D(0, (clearancePoint.y - (maxInsulatorLength * Pat_Math.Sin(asinAngle))), (clearancePoint.z - insulator.HangarLength - (maxInsulatorLength * Pat_Math.Cos(asinAngle))))
        Else
            conductorCenter = New Vector3D(((clearancePoint.x) + (maxInsulatorLength * Pat_Math.Sin(asinAngle))), 0, (clearancePoint.z - insulator.HangarLength - (maxInsulatorLength * Pat_Math.Cos(asinAngle))))
        End If

        Return conductorCenter
    End Function

    ''' <summary>
    ''' The first node is Clearance2P. For Horz, the second is the non-ghost node mirrored across X
    ''' = 0 at the same Y and Z, within 0.00002; otherwise it is Clearance3P. The pair is then
    ''' ordered: smaller X first for LCA and Horz, larger X for RCA, larger Y for BCA and smaller Y
    ''' for FCA.
    ''' </summary>
    Private Shared Function GetSuspensionReferencePoints(clearanceData As Pat_Arm.ClearanceData, attachmentPanel As Pat_Panel, direction As Pat_Enums.PanelPositionEnum) As Tuple(Of Pat_Node, Pat_Node)
        Dim clearancePoint As Pat_Node = FindNode(attachmentPanel, clearanceData.Clearance2P)
        Dim otherClearancePoint As Pat_Node = If(direction = Pat_Enums.PanelPositionEnum.Horz AndAlso clearancePoint IsNot Nothing,
                                                 attachmentPanel.AllNodes.FirstOrDefault(Function(point)
                                                                                             Return point IsNot Nothing AndAlso point.IsGhost = False AndAlso
                                                                                                    Pat_Math.EqualApprox(point.x, -clearancePoint.x, 0.00002D) AndAlso
                                                                                                    Pat_Math.EqualApprox(point.y, clearancePoint.y, 0.00002D) AndAlso
                                                                                                    Pat_Math.EqualApprox(point.z, clearancePoint.z, 0.00002D)
                                                                                         End Function),
                                                 FindNode(attachmentPanel, clearanceData.Clearance3P))

        ' Using the same node twice would give zero distance, so that case is rejected along with
        ' missing nodes.
        If clearancePoint Is Nothing OrElse otherClearancePoint Is Nothing OrElse ReferenceEquals(clearancePoint, otherClearancePoint) Then
            Throw New InvalidOperationException(Catenary_Msgs.ReferencePointsInvalid)
        End If

        If (direction = Pat_Enums.PanelPositionEnum.LCA AndAlso clearancePoint.x > otherClearancePoint.x) OrElse
           (direction = Pat_Enums.PanelPositionEnum.RCA AndAlso clearancePoint.x < otherClearancePoint.x) OrElse
           (direction = Pat_Enums.PanelPositionEnum.BCA AndAlso clearancePoint.y < otherClearancePoint.y) OrElse
           (direction = Pat_Enums.PanelPositionEnum.FCA AndAlso clearancePoint.y > otherClearancePoint.y) OrElse
           (direction = Pat_Enums.PanelPositionEnum.Horz AndAlso clearancePoint.x > otherClearancePoint.x) Then
            Dim swap As Pat_Node = clearancePoint
            clearancePoint = otherClearancePoint
            otherClearancePoint = swap
        End If

        Return Tuple.Create(clearancePoint, otherClearancePoint)
    End Function

    Private Shared Function FindNode(attachmentPanel As Pat_Panel, nodeName As String) As Pat_Node
        ' Blank names return Nothing, which callers turn into their own missing-point errors.
        If String.IsNullOrWhiteSpace(nodeName) Then
            Return Nothing
        End If

        ' Returns the first non-ghost node whose name matches exactly.
        Return attachmentPanel.AllNodes.FirstOrDefault(Function(point)
                                                           Return point IsNot Nothing AndAlso point.IsGhost = False AndAlso point.Name = nodeName
                                                       End Function)
    End Function

    Private Shared Function IsConductorPlanarPosition(direction As Pat_Enums.PanelPositionEnum) As Boolean
        ' LCA, RCA and Horz count as planar; BCA and FCA are handled by
        ' IsConductorVerticalPosition.
        Select Case direction
            Case Pat_Enums.PanelPositionEnum.LCA,
                 Pat_Enums.PanelPositionEnum.RCA
                Return True
        End Select
        Return direction = Pat_Enums.PanelPositionEnum.Horz
    End Function

    Private Shared Function IsConductorVerticalPosition(direction As Pat_Enums.PanelPositionEnum) As Boolean
        Return direction = Pat_Enums.PanelPositionEnum.BCA OrElse direction = Pat_Enums.PanelPositionEnum.FCA
    End Function
End Class
