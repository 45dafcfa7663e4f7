' Provides the numeric root searches, connection field filling, mark numbering, splice linking,
' family codes and flange bolt centre used for Pat_IFC_Member marking output. The two root
' searches share the dI width limit, and TryAddRootCandidate collects their results per parameter.
' AssignSpliceJointToMember clears the splice links on a member's segments, then calls
' GetSpliceMemConnectAtEnd, which calls IsPointInSpliceMemConnect to match endpoints scaled by
' 1/1000. The public GetSylezaMemberFamily picks one of two private overloads, and the panel-aware
' one falls back to the other through the public entry. AssignSylezaMark zeroes every mark number
' before renumbering, so members left out of the ordering keep 0.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Media.Media3D

Partial Public Class Pat_IFC_Member
    Inherits Pat_Member
    Implements IDisposable, INotifyPropertyChanged



    Private dG As Decimal

    ''' <summary>
    ''' Only strictly opposite signs count, so an exact zero at either end gives False, and so does
    ''' a NaN.
    ''' </summary>
    Private Shared Function HasSignChange(first As Double, second As Double) As Boolean
        Return first < 0.0 AndAlso second > 0.0 OrElse first > 0.0 AndAlso second < 0.0
    End Function

    ''' <summary>
    ''' Bracket width at or below which both root searches stop narrowing, checked once per pass.
    ''' </summary>
    Private Const dI As Double = 1E-12

    ''' <summary>
    ''' Bisection over a bracket whose ends have strictly opposite signs. It always reports the
    ''' sampled point with the smallest absolute value, not just the last midpoint, and succeeds
    ''' only when that residual is within tolerance.
    ''' </summary>
    Private Shared Function TryFindRootInterval(
    evaluate As Func(Of Double, Double),
    lower As Double,
    upper As Double,
    tolerance As Double,
    ByRef root As Double,
    ByRef residual As Double) As Boolean

        Dim lowerValue As Double = Nothing
        Dim upperValue As Double = Nothing

        ' On a failed end evaluation or no sign change it returns False before root and residual
        ' are written, so callers must not read them in that case.
        If Not TryEvaluateFunction(evaluate, lower, lowerValue) OrElse Not TryEvaluateFunction(evaluate, upper, upperValue) OrElse HasSignChange(lowerValue, upperValue) = False Then
            Return False
        End If

        ' On a tie in absolute value the lower end wins as the first best guess.
        Dim bestX As Double = If(Math.Abs(lowerValue) <= Math.Abs(upperValue), lower, upper)
        Dim bestValue As Double = If(Math.Abs(lowerValue) <= Math.Abs(upperValue), lowerValue, upperValue)

        Dim low As Double = lower
        Dim high As Double = upper
        Dim iteration As Double = Nothing

        ' Capped at 64 halvings. A failed midpoint evaluation ends the loop early and keeps the
        ' best point found so far.
        For iteration = 0 To 63
            Dim midPoint As Double = (low + high) / 2.0
            Dim midValue As Double = Nothing

            If Not TryEvaluateFunction(evaluate, midPoint, midValue) Then
                Exit For
            End If

            If Math.Abs(midValue) < Math.Abs(bestValue) Then
                bestX = midPoint
                bestValue = midValue
            End If

            ' The early exit needs a residual of at most 1e-9 or tolerance/10000, whichever is
            ' larger. For tolerance 0.001 that limit is 1e-7.
            If Math.Abs(midValue) <= Math.Max(1e-09, tolerance * 0.0001) OrElse (high - low) <= dI Then
                Exit For
            End If

            ' For f(x)=x-0.3 on [0,1], f(0)=-0.3 and f(0.5)=0.2 have opposite signs, so high
            ' becomes 0.5. Next f(0.25)=-0.05 has the same sign as -0.3, so low becomes 0.25 and
            ' lowerValue becomes -0.05.
            If HasSignChange(lowerValue, midValue) Then
                high = midPoint
                upperValue = midValue
            Else
                low = midPoint
                lowerValue = midValue
            End If
        Next

        ' These are written on every run that passes the bracket check, including runs that end
        ' with False.
        root = bestX
        residual = bestValue
        Return Math.Abs(residual) <= tolerance
    End Function

    ''' <summary>
    ''' Golden-section search for the point with the smallest absolute function value, so no sign
    ''' change is needed. It finds a root only if one lies at a minimum of the absolute value in the
    ''' interval. Root and residual are always written, even when it returns False.
    ''' </summary>
    Private Shared Function TryFindRootByGoldenSearch(
        evaluate As Func(Of Double, Double),
        lower As Double,
        upper As Double,
        tolerance As Double,
        ByRef root As Double,
        ByRef residual As Double) As Boolean

        Dim leftX As Double = lower
        Dim rightX As Double = upper
        ' The inner points sit at 0.382 and 0.618 of the interval. For [0,1] that gives innerLeft
        ' 0.382 and innerRight 0.618.
        Dim innerLeft As Double = rightX - 0.6180339887498949 * (rightX - leftX)
        Dim innerRight As Double = leftX + 0.6180339887498949 * (rightX - leftX)

        Dim leftValue As Double = Nothing
        Dim rightValue As Double = Nothing
        ' A failed evaluation scores positive infinity, so that point always loses the comparison.
        Dim leftScore As Double = If(TryEvaluateFunction(evaluate, innerLeft, leftValue), Math.Abs(leftValue), Double.PositiveInfinity)
        Dim rightScore As Double = If(TryEvaluateFunction(evaluate, innerRight, rightValue), Math.Abs(rightValue), Double.PositiveInfinity)
        Dim iteration As Integer = Nothing

        For iteration = 0 To 63
            ' The worse inner point becomes the new outer bound, and the better one is reused as
            ' the other inner point, so each pass needs only one new evaluation. From [0,1] with
            ' the left point better, the interval becomes [0,0.618], innerRight becomes 0.382 and
            ' the new innerLeft is 0.236.
            If leftScore <= rightScore Then
                rightX = innerRight
                innerRight = innerLeft
                rightValue = leftValue
                rightScore = leftScore
                innerLeft = rightX - 0.6180339887498949 * (rightX - leftX)
                leftScore = If(TryEvaluateFunction(evaluate, innerLeft, leftValue), Math.Abs(leftValue), Double.PositiveInfinity)
            Else
                leftX = innerLeft
                innerLeft = innerRight
                leftValue = rightValue
                leftScore = rightScore
                innerRight = leftX + 0.6180339887498949 * (rightX - leftX)
                rightScore = If(TryEvaluateFunction(evaluate, innerRight, rightValue), Math.Abs(rightValue), Double.PositiveInfinity)
            End If

            ' The width shrinks by a factor of 0.618 per pass, so a unit interval reaches 1e-12
            ' after about 58 passes, within the 64-pass cap.
            If (rightX - leftX) <= dI Then
                Exit For
            End If
        Next

        ' The better of the two final inner points is reported, with the left one winning a tie.
        If leftScore <= rightScore Then
            root = innerLeft
            residual = leftValue
        Else
            root = innerRight
            residual = rightValue
        End If

        ' The residual must pass the one-argument TryEvaluateFunction check as well as the
        ' tolerance.
        Return TryEvaluateFunction(residual) AndAlso Math.Abs(residual) <= tolerance
    End Function

    ''' <summary>
    ''' Records a root at a parameter in the closed range 0 to 1, keeping one entry per parameter. A
    ''' null list, an out-of-range parameter, or a parameter or residual that fails the one-argument
    ''' TryEvaluateFunction check is silently dropped.
    ''' </summary>
    Private Shared Sub TryAddRootCandidate(
        candidates As List(Of IFCFunctionRootCandidate),
        parameterValue As Double,
        residual As Double)

        Dim probe As New IFCFunctionRootCandidate With {.Parameter = parameterValue}

        If candidates Is Nothing OrElse Not TryEvaluateFunction(probe.Parameter) OrElse Not TryEvaluateFunction(residual) OrElse probe.Parameter < 0.0 OrElse probe.Parameter > 1.0 Then
            Return
        End If

        ' probe only carries the parameter, so that IsSameParameter can find an existing entry for
        ' it.
        Dim existing = candidates.FirstOrDefault(AddressOf probe.IsSameParameter)

        ' When a match exists, it is updated only if the new residual is strictly smaller in
        ' absolute value. For example, residual 0.001 replaces 0.01, and an equal residual leaves
        ' the entry unchanged.
        If existing Is Nothing Then
            candidates.Add(New IFCFunctionRootCandidate With {
                .Parameter = probe.Parameter,
                .Residual = residual
            })
        ElseIf Math.Abs(residual) < Math.Abs(existing.Residual) Then
            existing.Parameter = probe.Parameter
            existing.Residual = residual
        End If
    End Sub

    ''' <summary>
    ''' The setter raises PropertyChanged on every assignment, even when the value does not change,
    ''' so the reset pass in AssignSylezaMark notifies for each member.
    ''' </summary>
    Public Property SylezaMarkNo As Integer
        Get
            Return _SylezaMarkNo
        End Get
        Set(value As Integer)
            _SylezaMarkNo = value
            OnPropertyChanged(SylezaHelper.PROP_SYLEZA_MARK_NO)
        End Set
    End Property

    ''' <summary>
    ''' Builds an angle profile label from the design group's angle data: one width and the
    ''' thickness for equal legs, both widths and the thickness otherwise. DesignGroupData is read
    ''' without a null check, so it must be set before calling.
    ''' </summary>
    Friend Function GetGroupProfileRepresentation() As String
        Dim listAngles As AnglesDB = DesignGroupData.TGProfile
        If listAngles IsNot Nothing Then
            If listAngles.WidthA = listAngles.WidthB Then
                Return String.Format(SylezaHelper.LANG_LMT2_1, listAngles.WidthA, listAngles.Thickness)
            Else
                Return String.Format(SylezaHelper.LANG_LMT2_2, listAngles.WidthA, listAngles.WidthB, listAngles.Thickness)
            End If
        Else
            Return SylezaHelper.LBL_NOT_AVAIL
        End If
    End Function

    ''' <summary>
    ''' Fills the string fields of a connection according to its Name. Brace gussets and clamps are
    ''' left untouched, braces get per-group bolt lists plus fixed labels, and splices get values
    ''' from one design group. Any other name changes nothing.
    ''' </summary>
    Friend Shared Sub InitializeBracingBySegmentBrace(ByRef _Conn As SylezaConnection, Optional _DG As DesignGroup = Nothing,
                           Optional _DGList_Upper As List(Of DesignGroup) = Nothing,
                           Optional _DGList_Lower As List(Of DesignGroup) = Nothing)
        If _Conn.Name = SylezaHelper.WORDS_TO_DETECT_BRACEGUSSET Then Exit Sub
        If _Conn.Name = SylezaHelper.LBL_CLAMP Then Exit Sub
        If _Conn.Name = SylezaHelper.WORDS_TO_DETECT_BRACE Then
            ' With the name matched, the connection must actually be a SylezaBraceConnection, or
            ' the implicit conversion throws.
            Dim myConnBrace As SylezaBraceConnection = _Conn
            ' Upper groups come first and lower groups second, with nulls skipped, so the n-th
            ' entry of each bolt list below belongs to the same group.
            Dim allDGs As IEnumerable(Of DesignGroup) = Enumerable.Empty(Of DesignGroup)

            If _DGList_Upper IsNot Nothing Then
                allDGs = allDGs.Concat(_DGList_Upper.Where(Function(grp) grp IsNot Nothing))
            End If

            If _DGList_Lower IsNot Nothing Then
                allDGs = allDGs.Concat(_DGList_Lower.Where(Function(grp) grp IsNot Nothing))
            End If

            For Each item As DesignGroup In allDGs
                ' Each group's value is appended to the existing text. The joiner is the separator
                ' label unless the field still equals the dash label, in which case the dash label
                ' is used. Numbers use the invariant culture, so the decimal mark is always a
                ' point.
                myConnBrace.BoltSize &= If(myConnBrace.BoltSize <> SylezaHelper.LBL_DASH, SylezaHelper.LBL_SEPARATOR, SylezaHelper.LBL_DASH) & SylezaHelper.WORDS_TO_ASSIGN_BOLT_DIAMETER & item.BoltDia.ToString(SylezaHelper.FORMAT_DECIMAL_SIMPLE, CultureInfo.InvariantCulture)
                myConnBrace.BoltQuantity &= If(myConnBrace.BoltQuantity <> SylezaHelper.LBL_DASH, SylezaHelper.LBL_SEPARATOR, SylezaHelper.LBL_DASH) & item.BoltCount
                myConnBrace.BoltForcedOutsideQuantity &= If(myConnBrace.BoltForcedOutsideQuantity <> SylezaHelper.LBL_DASH, SylezaHelper.LBL_SEPARATOR, SylezaHelper.LBL_DASH) & SylezaHelper.LBL_ONE_C
                myConnBrace.BoltDistance &= If(myConnBrace.BoltDistance <> SylezaHelper.LBL_DASH, SylezaHelper.LBL_SEPARATOR, SylezaHelper.LBL_DASH) & item.BoltParameters.Pitch.ToString(SylezaHelper.FORMAT_DECIMAL_SIMPLE, CultureInfo.InvariantCulture)
                myConnBrace.BoltDistanceA_Edge &= If(myConnBrace.BoltDistanceA_Edge <> SylezaHelper.LBL_DASH, SylezaHelper.LBL_SEPARATOR, SylezaHelper.LBL_DASH) & item.BoltParameters.ShearEdgeDistance.ToString(SylezaHelper.FORMAT_DECIMAL_SIMPLE, CultureInfo.InvariantCulture)
            Next

            ' These labels are set whether or not any groups were supplied.
            myConnBrace.BoltOMQuantity = SylezaHelper.LBL_ONE_C
            myConnBrace.BoltMTQuantity = SylezaHelper.LBL_ONE_C
            myConnBrace.Gusset_Profile = SylezaHelper.LBL_SEE
            myConnBrace.Gusset_QU = SylezaHelper.LBL_ONE_C
            myConnBrace.GaugeDistance1_Main = SylezaHelper.LBL_ONE_C
            myConnBrace.GaugeDistance2_Main = SylezaHelper.LBL_EIGHT_C
            myConnBrace.StaggerMode_Main = SylezaHelper.LBL_ONE_C
            myConnBrace.GaugeDistance1_Side = SylezaHelper.LBL_ONE_C
            myConnBrace.GaugeDistance2_Side = SylezaHelper.LBL_ONE_C
            myConnBrace.StaggerMode_Side = SylezaHelper.LBL_ONE_C
            myConnBrace.Gusset_BEN = SylezaHelper.LBL_5mm_QU
            myConnBrace.Gusset_GraMode = SylezaHelper.LBL_ONE_C
        ElseIf _Conn.Name = SylezaHelper.WORDS_TO_DETECT_SPLICE Then
            ' The first group of the upper list, or else the single group, drives every splice value below.
            Dim fDG As DesignGroup = If(_DGList_Upper?.FirstOrDefault(), _DG)
            ' fDG already falls back to _DG, so the 16 default applies only when neither group is
            ' available. Even then fDG is dereferenced on the next line, so one of them must be
            ' non-null.
            Dim bDia = If(fDG IsNot Nothing, fDG.BoltDia, If(_DG IsNot Nothing, _DG.BoltDia, New Decimal(16)))

            ' The bolt count is rounded up to a whole number and then up to an even one. For
            ' example, 5 becomes 6 and 4 stays 4.
            Dim bCount As Integer = CInt(Math.Ceiling(New Decimal(fDG.BoltCount)))
            If bCount Mod 2 <> 0 Then bCount += 1

            ' Because the count is even, a single gauge line results only for 2 bolts (or 0); 4 or
            ' more give two gauge lines.
            Dim bGaugeCount = If(bCount <= 3, 1, 2)
            ' A missing profile or a gap of zero or less gives 6. A missing profile gives a width
            ' of -1.
            Dim splGap = If(fDG?.TGProfile IsNot Nothing AndAlso fDG.TGProfile.SpliceGap > 0, fDG.TGProfile.SpliceGap, New Decimal(6))
            Dim splWdt = If(fDG?.TGProfile IsNot Nothing, fDG.TGProfile.CleatClearance, New Decimal(-1))

            Dim myConnSpl As SylezaSpliceConnection = _Conn
            myConnSpl.BoltSize = SylezaHelper.WORDS_TO_ASSIGN_BOLT_DIAMETER & bDia.ToString(SylezaHelper.FORMAT_DECIMAL_SIMPLE, CultureInfo.InvariantCulture)
            myConnSpl.BoltQuantity = bCount
            myConnSpl.GaugeQuantity = String.Format(SylezaHelper.FORMAT_INT_1, bGaugeCount)
            ' Without a profile, the gauge distance fields keep whatever they held before.
            If bGaugeCount = 1 AndAlso fDG.TGProfile IsNot Nothing Then
                myConnSpl.GaugeDistance1 = String.Format(SylezaHelper.FORMAT_INT_1, fDG.TGProfile.BM11)
            ElseIf bGaugeCount = 2 AndAlso fDG.TGProfile IsNot Nothing Then
                myConnSpl.GaugeDistance1 = String.Format(SylezaHelper.FORMAT_INT_1, fDG.TGProfile.BM21)
                myConnSpl.GaugeDistance2 = String.Format(SylezaHelper.FORMAT_INT_1, fDG.TGProfile.BM22)
            End If
            myConnSpl.BoltDistanceA_Edge = fDG.BoltParameters.ShearEdgeDistance.ToString(SylezaHelper.FORMAT_DECIMAL_SIMPLE, CultureInfo.InvariantCulture)
            myConnSpl.BoltDistance = fDG.BoltParameters.Pitch.ToString(SylezaHelper.FORMAT_DECIMAL_SIMPLE, CultureInfo.InvariantCulture)
            ' The invariant culture keeps the decimal point fixed regardless of the machine's
            ' locale.
            myConnSpl.Splice_Gap = splGap.ToString(CultureInfo.InvariantCulture)
            myConnSpl.Splice_Profile = SylezaHelper.LBL_SEE
            myConnSpl.Splice_Width = splWdt.ToString(CultureInfo.InvariantCulture)
            myConnSpl.Splice_BEN = SylezaHelper.LBL_5mm
            myConnSpl.Splice_QU = SylezaHelper.LBL_TWO_C
            myConnSpl.Splice_LGT = SylezaHelper.WORDS_TO_ASSIGN_GENERAL
            myConnSpl.Splice_ThckMin = SylezaHelper.WORDS_TO_ASSIGN_BOLT_GAUGE
            myConnSpl.Splice_TKG = SylezaHelper.PRE_TO_GDM_BRACEGUSSET
            myConnSpl.BoltDistanceUp = SylezaHelper.WORDS_TO_ASSIGN_BOLT_GAUGE
            myConnSpl.GrindingDim = "1"
            myConnSpl.Tolerance = "1"
            myConnSpl.Printing = SylezaHelper.LBL_ONE_C
            myConnSpl.Filler_ThckMin = SylezaHelper.WORDS_TO_ASSIGN_RECTANGULAR_PLATE
            myConnSpl.Filler_Profile = SylezaHelper.LBL_UNI_MKGSL
            myConnSpl.Filler_Width = "1"
            myConnSpl.Filler_BEN = SylezaHelper.LBL_NUMBER_NUMBER
            myConnSpl.Filler_QU = SylezaHelper.WORDS_TO_ASSIGN_BOLT_GAUGE
            myConnSpl.Cover_MOD = SylezaHelper.PRE_TO_GDM_BRACEGUSSET
            myConnSpl.Cover_Profile = SylezaHelper.LBL_SEE
            myConnSpl.Cover_Width = "1"
            myConnSpl.Cover_BEN = SylezaHelper.LBL_5mm
            myConnSpl.Cover_QU = SylezaHelper.LBL_TWO_C

        End If
    End Sub


    ''' <summary>
    ''' Resets each member's SylezaMarkNo and then numbers the members in elevation order,
    ''' beginning with the given starting number.
    ''' </summary>
    Friend Shared Sub AssignSylezaMark(ByVal _Members As IEnumerable(Of Pat_IFC_Member), ByVal _StartingNumber As Integer)
        ' The input is copied to a list once, so the reset pass and the ordering see the same
        ' members.
        If _Members Is Nothing Then Exit Sub

        Dim memberList = _Members.ToList()
        Dim assignedNo = _StartingNumber

        ' The reset comes first, so any member that GetOrderedSylezaMarkMembersByElevation does
        ' not return is left at 0.
        For Each member In memberList
            member.SylezaMarkNo = 0
        Next

        ' Numbers rise by one in the returned order. With a start of 10 and three ordered members,
        ' they get 10, 11 and 12.
        For Each member In GetOrderedSylezaMarkMembersByElevation(memberList)
            member.SylezaMarkNo = assignedNo
            assignedNo += 1
        Next
    End Sub

    ''' <summary>
    ''' Determines and assigns the start and/or end splice connection for each external bracing member,
    ''' based on the endpoints of the members that have segments. If a member's start or end matches such an endpoint,
    ''' this method creates an IFCMemConnect and links it to the first or last segment.
    ''' </summary>
    Friend Shared Sub AssignSpliceJointToMember(ByVal _Members As IEnumerable(Of Pat_IFC_Member))
        ' The input is listed once, and members with at least one segment become the candidate
        ' connection targets.
        If _Members Is Nothing Then Exit Sub

        Dim memberList = _Members.ToList()
        Dim verticalMembers = memberList.Where(Function(f) f.IFCSegments IsNot Nothing AndAlso f.IFCSegments.Any()).ToList()

        For Each mem In memberList
            If mem.IFCSegments Is Nothing OrElse Not mem.IFCSegments.Any() Then Continue For

            ' Links are cleared on every segmented member, including non-external ones, so a rerun
            ' never leaves stale links. Only external bracing gets new links below.
            For Each seg In mem.IFCSegments
                seg.StartSpliceMemConn = Nothing
                seg.EndSpliceMemConn = Nothing
            Next

            ' "External" here is decided by IsExternalBracing, which tests MClass for the
            ' SylezaHelper.INNER_BRACE text.
            If Not IsExternalBracing(mem) Then Continue For

            ' The member itself is excluded so that its own ends never match. A start match goes
            ' to the first segment and an end match to the last segment.
            Dim startColumn = GetSpliceMemConnectAtEnd(mem, verticalMembers.Where(Function(v) v IsNot mem))
            Dim endColumn = GetSpliceMemConnectAtEnd(mem, verticalMembers.Where(Function(v) v IsNot mem), False)

            If startColumn IsNot Nothing Then mem.IFCSegments.First.StartSpliceMemConn = startColumn
            If endColumn IsNot Nothing Then mem.IFCSegments.Last.EndSpliceMemConn = endColumn
        Next
    End Sub

    Friend Shared Sub AssignSpliceJointToMember(ByVal _Members As IEnumerable(Of Pat_IFC_Member), ByVal _ColumnMembers As IEnumerable(Of Pat_IFC_Member))
        ' This overload links splices for bracing columns and for the plain columns that touch
        ' them.
        If _Members Is Nothing OrElse _ColumnMembers Is Nothing Then Exit Sub

        Dim memberList = _Members.ToList()
        ' Plain columns are the members that are neither external bracing nor bracing. They are
        ' both the candidates to link and the connection targets.
        Dim columnList = memberList.Where(Function(f) Not IsExtBracingByMem(f) AndAlso Not IsBracingByMem(f)).ToList()
        ' Only the second list's bracing members act as join columns. If there are none, nothing
        ' is cleared or assigned.
        Dim joinColumns As New HashSet(Of Pat_IFC_Member)(_ColumnMembers.Where(Function(f) IsBracingByMem(f)))
        If joinColumns.Any = True Then

            ' The HashSet keeps each member once, even if a join column also appears among the
            ' plain columns.
            Dim listColumns As New HashSet(Of Pat_IFC_Member)(joinColumns)

            For Each mem In columnList
                Dim memCheck As Pat_IFC_Member = mem
                ' A plain column joins the set when one of its ends coincides with an end of any
                ' join column.
                If joinColumns.Any(Function(joinColumn) HasOverLapBetweenEnd(memCheck, joinColumn)) Then listColumns.Add(memCheck)
            Next

            For Each mem In listColumns
                If mem.IFCSegments Is Nothing OrElse Not mem.IFCSegments.Any() Then Continue For

                For Each seg In mem.IFCSegments
                    seg.StartSpliceMemConn = Nothing
                    seg.EndSpliceMemConn = Nothing
                Next

                ' Targets are always plain columns, never the member itself. A join column that is
                ' not in the first list can still receive links here.
                Dim startColumn = GetSpliceMemConnectAtEnd(mem, columnList.Where(Function(c) c IsNot mem))
                Dim endColumn = GetSpliceMemConnectAtEnd(mem, columnList.Where(Function(c) c IsNot mem), False)

                If startColumn IsNot Nothing Then mem.IFCSegments.First.StartSpliceMemConn = startColumn
                If endColumn IsNot Nothing Then mem.IFCSegments.Last.EndSpliceMemConn = endColumn
            Next

        End If
    End Sub

    ''' <summary>
    ''' InStr returns the 1-based position of the text, or 0 when it is absent or MClass is Nothing,
    ''' so a null class gives False.
    ''' </summary>
    Friend Shared Function IsExternalBracing(ByVal _Member As Pat_IFC_Member) As Boolean
        If _Member Is Nothing Then Return False
        Return InStr(_Member.MClass, SylezaHelper.INNER_BRACE) > 0
    End Function

    ''' <summary>
    ''' Finds the first member in COLUMNS with an end at the given end of _Member, and describes it
    ''' by panel, number, class and surface. It returns Nothing when there is no match or an
    ''' argument is null.
    ''' </summary>
    Private Shared Function GetSpliceMemConnectAtEnd(ByVal _Member As Pat_IFC_Member, _
                                      ByVal COLUMNS As IEnumerable(Of Pat_IFC_Member), _
                                      Optional ByVal IsStartPoint As Boolean = True) _
                                      As IFCMemConnect
        If _Member Is Nothing OrElse COLUMNS Is Nothing Then Return Nothing
        ' Coordinates are divided by 1000, the same scaling IsPointInSpliceMemConnect applies, so
        ' both points are compared on one scale.
        Dim memPoint3d As Pat_Node = If(IsStartPoint,
                                        New Pat_Node(_Member.StartX / 1000,
                                                     _Member.StartY / 1000,
                                                     _Member.StartZ / 1000,
                                                     1),
                                        New Pat_Node(_Member.EndX / 1000,
                                                     _Member.EndY / 1000,
                                                     _Member.EndZ / 1000,
                                                     1)
                                       )
        ' If several members share the point, the order of COLUMNS decides which one is linked.
        Dim matchedColumn As Pat_IFC_Member = COLUMNS.FirstOrDefault(Function(c) IsPointInSpliceMemConnect(c, memPoint3d))
        If matchedColumn Is Nothing Then Return Nothing

        Return New IFCMemConnect(
                matchedColumn.PanelID,
                matchedColumn.MemberNum,
                matchedColumn.MClass,
                matchedColumn.Surface
            )
    End Function

    ''' <summary>
    ''' True when the point coincides with either end of _Member, with the start checked first.
    ''' </summary>
    Private Shared Function IsPointInSpliceMemConnect(ByVal _Member As Pat_IFC_Member, ByVal _MemPoint3D As Pat_Node) As Boolean
        If _Member Is Nothing OrElse _MemPoint3D Is Nothing Then Return False

        Dim startPoint = New Pat_Node(_Member.StartX / 1000, _Member.StartY / 1000, _Member.StartZ / 1000, 1)
        ' The 0.00002 tolerance applies to the scaled coordinates, which equals 0.02 in the
        ' members' raw coordinate units.
        If startPoint.IsEqual(_MemPoint3D, 0.00002D) Then Return True

        Dim endPoint = New Pat_Node(_Member.EndX / 1000, _Member.EndY / 1000, _Member.EndZ / 1000, 1)
        Return endPoint.IsEqual(_MemPoint3D, 0.00002D)
    End Function

    ''' <summary>
    ''' Tests whether the two members share an endpoint in any of the four end-to-end pairings, not
    ''' whether their lengths overlap.
    ''' </summary>
    Private Shared Function HasOverLapBetweenEnd(ByVal MEMBER As Pat_IFC_Member, ByVal COLUMN As Pat_IFC_Member) As Boolean
        If MEMBER Is Nothing OrElse COLUMN Is Nothing Then Return False

        Dim memStartPoint As Pat_Node = New Pat_Node(MEMBER.StartX / 1000,
                                                     MEMBER.StartY / 1000,
                                                     MEMBER.StartZ / 1000,
                                                     1)

        Dim memEndPoint As Pat_Node = New Pat_Node(MEMBER.EndX / 1000,
                                                   MEMBER.EndY / 1000,
                                                   MEMBER.EndZ / 1000,
                                                   1)

        Return IsPointInSpliceMemConnect(COLUMN, memStartPoint) OrElse IsPointInSpliceMemConnect(COLUMN, memEndPoint)

    End Function

    ''' <summary>
    ''' Type2 uses the panel-aware overload. Every other assignment type uses the surface, direction
    ''' and class overload.
    ''' </summary>
    Public Shared Function GetSylezaMemberFamily(ByVal _AssignmentType As SylezaMemberFamilyAssignmentType,
                                               ByVal _PanelID As String,
                                               ByVal _MemSurface As String,
                                               ByVal _MemDirection As String,
                                               ByVal _MClass As String) As Integer

        Select Case _AssignmentType
            Case SylezaMemberFamilyAssignmentType.Type2
                Return GetSylezaMemberFamily(_PanelID, _MemSurface, _MemDirection, _MClass)
            Case Else
                Return GetSylezaMemberFamily(_MemSurface, _MemDirection, _MClass)
        End Select
    End Function
    ''' <summary>
    ''' Panel-aware family lookup. The order of the checks decides the result, and anything
    ''' unmatched falls back to the three-argument overload.
    ''' </summary>
    Private Shared Function GetSylezaMemberFamily(ByVal _PanelID As String,
                                               ByVal _MemSurface As String,
                                               ByVal _MemDirection As String,
                                               ByVal _MClass As String) As Integer

        ' Null texts become the dash label so that Contains cannot throw. _MemDirection is
        ' compared with = only, so a null direction simply matches neither direction.
        Dim panelValue = If(_PanelID Is Nothing, SylezaHelper.LBL_DASH, _PanelID)
        Dim surfaceValue = If(_MemSurface Is Nothing, SylezaHelper.LBL_DASH, _MemSurface)
        Dim classValue = If(_MClass Is Nothing, SylezaHelper.LBL_DASH, _MClass)

        ' A panel ID containing SylezaHelper.CW_BRACE_CONTAINED switches off the facade table
        ' below and turns on the special-surface rules.
        Dim isSpecialSurface As Boolean = panelValue.Contains(SylezaHelper.CW_BRACE_CONTAINED)

        ' If no class test matches here, control falls through to the later checks instead of
        ' returning.
        If Not isSpecialSurface AndAlso surfaceValue.Contains(SylezaHelper.FACADE_BRACE) Then
            If _MemDirection = SylezaHelper.DIRECTION_HORIZONTAL Then
                ' The class tests run in order, so a class holding both INNER_BRACE and
                ' MIDDLE_BRACE gives 1. A middle brace gives 52 when horizontal and 50 when
                ' vertical.
                If classValue.Contains(SylezaHelper.INNER_BRACE) Then Return 1
                If classValue.Contains(SylezaHelper.MIDDLE_BRACE) Then Return 52
                If classValue.Contains(SylezaHelper.OUTER_BRACE) Then Return 42
                If classValue.Contains(SylezaHelper.CLAMP) Then Return 2
            ElseIf _MemDirection = SylezaHelper.DIRECTION_VERTICAL Then
                If classValue.Contains(SylezaHelper.INNER_BRACE) Then Return 1
                If classValue.Contains(SylezaHelper.MIDDLE_BRACE) Then Return 50
                If classValue.Contains(SylezaHelper.OUTER_BRACE) Then Return 40
                If classValue.Contains(SylezaHelper.CLAMP) Then Return 0
            End If
        End If

        ' These two class tests use exact equality, unlike the Contains tests above.
        If isSpecialSurface AndAlso classValue = SylezaHelper.WORDS_TO_ASSIGN_BEAM Then Return 1
        If isSpecialSurface AndAlso classValue = SylezaHelper.BEAM Then Return 1

        ' This test applies whether or not the panel is special, and it runs before the chevron
        ' test.
        If NormalizeSpecialSurfaceFamily(surfaceValue) = SylezaHelper.I_PROFILE_56 Then Return 5

        ' Any chevron surface gives 3 before the special-facade rule is reached.
        If surfaceValue.Contains(SylezaHelper.CHEVRON_BRACE) Then Return 3
        If isSpecialSurface AndAlso surfaceValue.Contains(SylezaHelper.FACADE_BRACE) Then Return 2
        If isSpecialSurface AndAlso NormalizeSpecialSurfaceFamily(surfaceValue) = SylezaHelper.CHEVRON_BRACE Then Return 3
        If isSpecialSurface AndAlso NormalizeSpecialSurfaceFamily(surfaceValue) = SylezaHelper.BEAM Then Return 5

        ' The fallback passes Type1 so that dispatch reaches the three-argument overload. Passing
        ' Type2 here would call this method again without end.
        Return GetSylezaMemberFamily(_AssignmentType:=SylezaMemberFamilyAssignmentType.Type1,
                                    _PanelID:=_PanelID,
                                    _MemSurface:=_MemSurface,
                                    _MemDirection:=_MemDirection,
                                    _MClass:=_MClass)
    End Function
    ''' <summary>
    ''' Builds a text from one part chosen by surface, one by direction and one by class, each test
    ''' taking the first matching branch.
    ''' </summary>
    Private Shared Function GetSylezaMemberFamily(ByVal _MemSurface As String,
                                               ByVal _MemDirection As String,
                                               ByVal _MClass As String) As Integer
        Dim surfaceValue = If(_MemSurface Is Nothing, SylezaHelper.LBL_DASH, _MemSurface)
        Dim classValue = If(_MClass Is Nothing, SylezaHelper.LBL_DASH, _MClass)

        Dim nameBase As String = SylezaHelper.LBL_DASH
        If surfaceValue.Contains(SylezaHelper.FACADE_BRACE) Then
            nameBase = SylezaHelper.EN_200430_350CT
        ElseIf surfaceValue.Contains(SylezaHelper.CHEVRON_BRACE) Then
            nameBase = SylezaHelper.EN_100250_175CT
        Else
            nameBase = SylezaHelper.EN_OTHERS
        End If

        ' A null or unrecognised direction takes the SylezaHelper.EN_OTHERS part.
        If _MemDirection = SylezaHelper.DIRECTION_HORIZONTAL Then
            nameBase &= SylezaHelper.EN_200430_350CT
        ElseIf _MemDirection = SylezaHelper.DIRECTION_VERTICAL Then
            nameBase &= SylezaHelper.EN_100250_175CT
        Else
            nameBase &= SylezaHelper.EN_OTHERS
        End If

        ' Class tests run in order, so inner beats side, outer, middle and clamp when a class
        ' holds several.
        If classValue.Contains(SylezaHelper.INNER_BRACE) Then
            nameBase &= SylezaHelper.EN_200430_350CT
        ElseIf classValue.Contains(SylezaHelper.SIDE_BRACE) Then
            nameBase &= SylezaHelper.EN_100250_175CT
        ElseIf classValue.Contains(SylezaHelper.OUTER_BRACE) Then
            nameBase &= SylezaHelper.EN_OTHERS
        ElseIf classValue.Contains(SylezaHelper.MIDDLE_BRACE) Then
            nameBase &= SylezaHelper.EN_140
        ElseIf classValue.Contains(SylezaHelper.CLAMP) Then
            nameBase &= SylezaHelper.WORDS_TO_ASSIGN_BOLT_GAUGE
        Else
            nameBase &= SylezaHelper.EN_160
        End If

        ' The joined text is converted to Integer on return, so the three parts must together read
        ' as a whole number, or the conversion throws.
        Return nameBase
    End Function




    ''' <summary>
    ''' Finds the first gauge-line bolt centre at one end of a facade member and returns False when
    ''' it cannot.
    ''' </summary>
    Public Function TryGetElevationFlangeBoltCenterAtSide(ByVal _IsStartSide As Boolean, ByRef _Center As Point3) As Boolean
        ' Cleared first, so every False return leaves _Center as Nothing.
        _Center = Nothing
        If DesignGroupData?.TGProfile Is Nothing OrElse DesignGroupData.BoltDia <= 0 Then Return False
        ' The facade test here ignores case, unlike the case-sensitive Contains tests in the
        ' family lookup.
        If String.IsNullOrWhiteSpace(Surface) OrElse Surface.IndexOf(SylezaHelper.FACADE_BRACE, StringComparison.OrdinalIgnoreCase) < 0 Then Return False
        Dim _FirstBm = DesignGroupData.TGProfile.FirstBM
        If _FirstBm <= 0 Then Return False

        ' The start side uses StartBraceCommonWorkingPoint and the first-side segment, while the
        ' end side uses the end ones. Both the point and the segment ends must exist.
        Dim startPoint = If(_IsStartSide, StartBraceCommonWorkingPoint, EndBraceCommonWorkingPoint)
        Dim segment = GetIFCSegmentAtSide(_IsStartSide)
        If startPoint Is Nothing OrElse segment?.StartP Is Nothing OrElse segment.EndP Is Nothing Then Return False

        Dim direction As Vector3D
        If Not TryGetIFCSegmentDirection(segment, direction) Then Return False
        ' The working point, the segment's end points, its direction and FirstBM go to
        ' TryProjectPointToOffsetLine, whose success becomes the result and which sets _Center.
        Return TryProjectPointToOffsetLine(startPoint, segment.StartP, segment.EndP, direction, _FirstBm, _Center)
    End Function

End Class
