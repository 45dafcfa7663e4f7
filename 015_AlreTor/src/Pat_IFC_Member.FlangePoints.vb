' Works out flange-aware and backmark-offset geometry for an IFC member. It decides whether a
' connection point should move onto a flange edge, picks the member segment that a connection line
' crosses, and builds backmark lines offset along flange directions. It also projects and clamps
' points on segments, keeps points clear of segment ends and snaps points onto the member's
' surface plane. Segment choice runs from FindConnectionSegment into GetBackmarkLine, which
' offsets the chosen segment by the profile's FirstBM along GetConnectionFlangeVector. Projections
' share ComputeProjectionRatio with a plane key that drops one axis; GetProjectionPlane chooses
' that key. Backmark data can be parked in the pending fields and applied later, and
' CopyEndpointsFrom refuses a source that still holds such data.
Imports System.Windows.Media.Media3D
Imports System.ComponentModel
Imports Serilog
Imports AlreTor.Pat_Common
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports syleza_api.SylezaProject
Imports System.Collections.ObjectModel
Imports AlreTor.AlreTor.Pat_CommonFunctions

Partial Public Class Pat_IFC_Member
    Inherits Pat_Member
    Implements IDisposable, INotifyPropertyChanged

#Region "IFC Member  Properties"

    'After Assigning IFC path ( of each member)
    'saving here, IFC Path will have 
    'any kind of considerations like IFC path alredy reversed , or merged with 
    'flamged portions..

    Private pendingStartBackmarkPoint As Point3
    ''' <summary>
    ''' The pending start/end points and offsets are written only by StorePendingBackmarkOffset and
    ''' reset together by ClearPendingCommonPointBackmarkOffsets. A non-Nothing point is what
    ''' HasPendingBackmarkOffsets treats as pending; the offset alone does not count.
    ''' </summary>
    Private pendingEndBackmarkPoint As Point3
    Private pendingStartBackmarkOffset As Decimal
    Private pendingEndBackmarkOffset As Decimal

    Private internalFlag As Boolean

    ''' <summary>
    ''' FinalPoint starts as a copy of point and is replaced only when the winning flange candidate
    ''' lies toward the target. FlangeName and FlangeAngle are filled whenever either candidate is
    ''' valid. Missing inputs, a parent of the excluded class, or a missing profile return the
    ''' unchanged copy, or no FinalPoint at all when point is Nothing.
    ''' </summary>
    Private Function ResolveFlangePoint(point As Point3, target As Point3, connection As hq) As hr
        Dim result = New hr()
        If point IsNot Nothing Then
            result.FinalPoint = New Point3(point)
        End If

        If point Is Nothing OrElse target Is Nothing OrElse connection Is Nothing OrElse connection.ParentMember Is Nothing OrElse connection.ConnectedSegment Is Nothing Then
            Return result
        End If

        Dim parentMember = connection.ParentMember
        If parentMember.MClass = hd.ij.BA() OrElse parentMember.DesignGroupData Is Nothing OrElse parentMember.DesignGroupData.TGProfile Is Nothing Then
            Return result
        End If

        ' Each flange is tried by offsetting point along that flange's direction vector by its own
        ' profile width, WidthA or WidthB. The suffix only feeds the candidate's name.
        Dim flangeA = Me.EvaluateFlangeCandidate(point, target, connection.ConnectedSegment.FlangeA_DirVector, parentMember.DesignGroupData.TGProfile.WidthA, hd.ij.CR())
        Dim flangeB = Me.EvaluateFlangeCandidate(point, target, connection.ConnectedSegment.FlangeB_DirVector, parentMember.DesignGroupData.TGProfile.WidthB, hd.ij.Cr())

        Dim best As hs = Nothing
        ' With both flanges valid, the smaller deviation angle wins. The comparison is strict, so
        ' an exact tie picks flange B.
        If flangeA.IsValid AndAlso flangeB.IsValid Then
            best = If(flangeA.Angle < flangeB.Angle, flangeA, flangeB)
        ElseIf flangeA.IsValid Then
            best = flangeA
        ElseIf flangeB.IsValid Then
            best = flangeB
        End If

        If best Is Nothing Then
            Return result
        End If

        ' A candidate that points away from the target still reports its name and angle, but the
        ' point stays where it was.
        If best.MoveToFlange Then
            result.FinalPoint = New Point3(best.FlangePoint)
        End If

        result.FlangeName = best.FlangeName
        result.FlangeAngle = best.Angle

        Return result
    End Function

    ''' <summary>
    ''' The flange point is point plus flangeWidth times flangeDirection. The direction is not
    ''' normalized here, so the offset length is the width times the vector's length. The candidate
    ''' is invalid for a zero width, a zero direction, coincident points or a non-finite angle.
    ''' </summary>
    Private Function EvaluateFlangeCandidate(point As Point3, target As Point3, flangeDirection As Vector3D, flangeWidth As Decimal, flangeSuffix As String) As hs
        Dim candidate As New hs()
        If point Is Nothing OrElse target Is Nothing Then
            Return candidate
        End If
        If Math.Abs(CDbl(flangeWidth)) <= ZeroTolerance OrElse flangeDirection.LengthSquared <= ZeroTolerance Then
            Return candidate
        End If

        Dim flangePoint As New Point3(point.x + (flangeWidth * flangeDirection.X), point.y + (flangeWidth * flangeDirection.Y), point.z + (flangeWidth * flangeDirection.Z), hd.ij.A())
        Dim pointDistance = point.Distance(target.x, target.y, target.z)
        ' The comparison is "<=", so a target equally far from both points counts as toward the
        ' flange and the point will be moved.
        Dim towardFlange = flangePoint.Distance(target.x, target.y, target.z) <= pointDistance

        Dim firstVector, secondVector As Vector3D

        ' Toward the flange, the angle's vertex is the flange point, with vectors back to the
        ' original point and out to the target. Otherwise the vertex is the original point, with
        ' vectors to the flange point and to the target.
        If towardFlange Then
            firstVector = point - flangePoint
            secondVector = target - flangePoint
        Else
            firstVector = flangePoint - point
            secondVector = target - point
        End If

        If firstVector.LengthSquared <= ZeroTolerance OrElse secondVector.LengthSquared <= ZeroTolerance Then
            Return candidate
        End If

        ' AngleBetween gives degrees, so this is the deviation from a straight line. Example: a
        ' target directly beyond the flange point makes the two vectors opposite (180°), giving 0;
        ' a target at a right angle gives 90.
        Dim angle = 180.0 - Vector3D.AngleBetween(firstVector, secondVector)
        If Double.IsNaN(angle) OrElse Double.IsInfinity(angle) Then
            Return candidate
        End If

        candidate.Angle = CDec(angle)
        ' The two branches build the name differently: prefix plus suffix toward the flange, or
        ' another prefix, the suffix and a trailing part away from it.
        candidate.FlangeName = If(towardFlange, hd.ij.FZ() & flangeSuffix, hd.ij.FY() & flangeSuffix & hd.ij.Fy())
        candidate.FlangePoint = flangePoint
        candidate.IsValid = True
        candidate.MoveToFlange = towardFlange

        Return candidate
    End Function

    Private Function IsPlanSurface() As Boolean
        Return Me.Surface = hd.ij.BR()
    End Function

    ''' <summary>
    ''' A plan surface uses the segment's FlangeH vector and any other surface uses FlangeE. A
    ''' Nothing segment yields a zero vector, so offsets built from it leave points where they are.
    ''' </summary>
    Private Function GetSegmentFlangeVector(segment As IFCMemberSegment) As Vector3D
        If segment Is Nothing Then
            Return New Vector3D(0.0, 0.0, 0.0)
        End If

        If Me.IsPlanSurface() Then
            Return segment.FlangeH_DirVector
        End If

        Return segment.FlangeE_DirVector
    End Function

    Private Function GetEndFlangeVector(atStart As Boolean) As Vector3D
        Dim segment = Me.FindIFCSegmentAtSide(atStart)
        Return Me.GetSegmentFlangeVector(segment)
    End Function

    ''' <summary>
    ''' Measures squared distance to the clamped closest point on each segment. The comparison is
    ''' strict, so on ties the earliest segment is kept. Returns Nothing when the point or the list
    ''' is missing, or when every entry is Nothing.
    ''' </summary>
    Private Function FindNearestSegment(point As Point3) As IFCMemberSegment
        If point Is Nothing OrElse Me.IFCSegments Is Nothing OrElse Me.IFCSegments.Count = 0 Then
            Return Nothing
        End If

        Dim nearest As IFCMemberSegment = Nothing
        Dim nearestDistance = Double.MaxValue

        For Each segment In Me.IFCSegments
            If segment Is Nothing Then
                Continue For
            End If

            Dim closestPoint = Me.ClosestPointOnSegment(point, segment.StartP, segment.EndP)
            Dim distance = point.DistanceSquared(closestPoint)
            If distance < nearestDistance Then
                nearestDistance = distance
                nearest = segment
            End If
        Next

        Return nearest
    End Function

    ''' <summary>
    ''' Gets the flange direction of the start or end segment for a given connection.
    ''' </summary>
    Private Function GetConnectionFlangeVector(connection As IFCMemConnect, atStart As Boolean) As Vector3D
        Dim segment = Me.FindIFCSegmentAtSide(atStart)
        Return Me.GetConnectionFlangeVector(connection, segment)
    End Function

    ''' <summary>
    ''' On non-plan surfaces, a connection whose MClass contains the hd.ij.aR() text overrides the
    ''' surface flange vector. It takes FlangeA or FlangeB, whichever has the larger X component
    ''' when MemDirection equals hd.ij.co(), otherwise the larger Y component. Ties go to FlangeB.
    ''' </summary>
    Private Function GetConnectionFlangeVector(connection As IFCMemConnect, segment As IFCMemberSegment) As Vector3D
        If segment Is Nothing Then
            Return New Vector3D(0.0, 0.0, 0.0)
        End If

        Dim flangeVector = Me.GetSegmentFlangeVector(segment)
        If Not Me.IsPlanSurface() AndAlso connection IsNot Nothing AndAlso InStr(connection.MClass, hd.ij.aR()) <> 0 Then
            flangeVector = If(Me.MemDirection = hd.ij.co(), If(Math.Abs(segment.FlangeA_DirVector.X) > Math.Abs(segment.FlangeB_DirVector.X), segment.FlangeA_DirVector, segment.FlangeB_DirVector), If(Math.Abs(segment.FlangeA_DirVector.Y) > Math.Abs(segment.FlangeB_DirVector.Y), segment.FlangeA_DirVector, segment.FlangeB_DirVector))
        End If
        Return flangeVector
    End Function

    ''' <summary>
    ''' Applies only to leg-slope-change members whose MClass contains the hd.ij.aR() text and that
    ''' own the node. A segment qualifies only when one of its endpoints Equals the node scaled by
    ''' 1000.
    ''' </summary>
    Private Function FindSteepestSegmentAtNode(node As Pat_Node) As IFCMemberSegment
        If Not Me.IsLegSlopeChange OrElse InStr(If(Me.MClass, hd.ij.A()), hd.ij.aR()) = 0 OrElse node Is Nothing OrElse Not Me.HasMemberNode(node) OrElse Me.IFCSegments Is Nothing Then
            Return Nothing
        End If

        Dim nodePoint = node * 1000D

        Dim steepest As IFCMemberSegment = Nothing
        Dim steepestSlope As Double = -1.0

        For Each segment In Me.IFCSegments
            If segment Is Nothing OrElse segment.StartP Is Nothing OrElse segment.EndP Is Nothing Then
                Continue For
            End If

            If Not segment.StartP.Equals(nodePoint) AndAlso Not segment.EndP.Equals(nodePoint) Then
                Continue For
            End If

            Dim direction = segment.EndP - segment.StartP
            If direction.LengthSquared <= ZeroTolerance Then
                Continue For
            End If

            ' The slope is |dz| divided by length, the sine of the inclination: 1 for vertical and
            ' 0 for level. Example: direction (3,0,4) gives 4/5 = 0.8. The 1e-9 margin keeps the
            ' earlier segment on near ties.
            Dim slope = Math.Abs(direction.Z) / direction.Length
            If slope > steepestSlope + 0.000000001 Then
                steepestSlope = slope
                steepest = segment
            End If
        Next

        Return steepest
    End Function

    ''' <summary>
    ''' Strategies run in order: the steepest segment at the node, then the best-scoring crossing of
    ''' the backmark-offset segments, then the segment nearest the node, then the first non-Nothing
    ''' segment. A missing profile returns Nothing before any search.
    ''' </summary>
    Private Function FindConnectionSegment(connection As IFCMemConnect, node As Pat_Node, lineStart As Point3, lineEnd As Point3) As IFCMemberSegment
        If Me.IFCSegments Is Nothing OrElse Me.IFCSegments.Count = 0 OrElse Me.DesignGroupData?.TGProfile Is Nothing Then
            Return Nothing
        End If

        Dim steepSegment = Me.FindSteepestSegmentAtNode(node)
        If steepSegment IsNot Nothing Then
            Return steepSegment
        End If

        Dim nodePoint As Point3
        If node IsNot Nothing Then
            nodePoint = node * 1000D
        Else
            nodePoint = Nothing
        End If

        Dim best As IFCMemberSegment = Nothing
        Dim bestScore = Double.MaxValue
        Dim backmark = Me.DesignGroupData.TGProfile.FirstBM

        For Each segment In Me.IFCSegments
            If segment Is Nothing Then
                Continue For
            End If

            Dim flangeVector = Me.GetConnectionFlangeVector(connection, segment)
            ' Each segment is offset by the backmark along the same flange vector GetBackmarkLine
            ' uses, so the crossing test runs against the line that will actually be built.
            Dim offsetStart = New Point3(segment.StartP.x + (backmark * flangeVector.X), segment.StartP.y + (backmark * flangeVector.Y), segment.StartP.z + (backmark * flangeVector.Z), hd.ij.A())
            Dim offsetEnd = New Point3(segment.EndP.x + (backmark * flangeVector.X), segment.EndP.y + (backmark * flangeVector.Y), segment.EndP.z + (backmark * flangeVector.Z), hd.ij.A())

            Dim found = False
            Dim score = Double.MaxValue

            If lineStart IsNot Nothing AndAlso lineEnd IsNot Nothing Then
                Try
                    ' This uses the same plane-key choice as GetProjectionPlane's non-plan branch,
                    ' so the intersection and ratio ignore the same axis.
                    Dim plane = If(Me.MemDirection = hd.ij.co() OrElse Me.PanelID.Contains(hd.ij.cP()) OrElse Me.PanelID.Contains(hd.ij.cp()), hd.ij.cw(), hd.ij.cX())
                    Dim crossPoint = Pat_Math.ComputeCrossPoint(lineStart, lineEnd, offsetStart, offsetEnd, plane)
                    Dim ratio = ComputeProjectionRatio(crossPoint, offsetStart, offsetEnd, plane)
                    ' The small tolerance accepts crossings just past either end. With a node, the
                    ' score is the squared distance from the crossing to the node. Without one, it
                    ' is the distance from the midpoint, e.g. ratio 0.9 scores 0.4 and ratio 0.5
                    ' scores 0.
                    If Not Double.IsNaN(ratio) AndAlso Not Double.IsInfinity(ratio) AndAlso ratio >= -0.000001 AndAlso ratio <= 1.000001 Then
                        found = True
                        If nodePoint IsNot Nothing Then
                            score = CDbl(crossPoint.DistanceSquared(nodePoint))
                        Else
                            score = Math.Abs(ratio - 0.5)
                        End If
                    End If
                Catch ex As Exception

                End Try
            End If

            ' A segment that is not crossed, or whose cross-point computation threw (the exception
            ' is swallowed above), still competes by the distance from the node to the un-offset
            ' segment. With a node, every segment therefore gets a score, and both kinds of score
            ' are compared together.
            If Not found AndAlso nodePoint IsNot Nothing Then
                Dim closestPoint = Me.ClosestPointOnSegment(nodePoint, segment.StartP, segment.EndP)
                found = True
                score = CDbl(closestPoint.DistanceSquared(nodePoint))
            End If

            If found AndAlso score < bestScore Then
                bestScore = score
                best = segment
            End If
        Next

        If best IsNot Nothing Then
            Return best
        End If

        ' Reached only when nothing scored, which needs the node to be Nothing or every segment to
        ' fail both tests.
        If nodePoint IsNot Nothing Then
            Return Me.FindNearestSegment(nodePoint)
        End If

        Return Me.IFCSegments.FirstOrDefault(Function(candidate) candidate IsNot Nothing)
    End Function

    ''' <summary>
    ''' Works entirely on the passed member rather than Me, and reads its profile's FirstBM before
    ''' searching, so that member must have DesignGroupData and a TGProfile. Without a segment, the
    ''' line is built from the member's own end coordinates, each offset by the flange vector of its
    ''' end segment.
    ''' </summary>
    Private Sub GetBackmarkLine(member As Pat_IFC_Member, connection As IFCMemConnect, node As Pat_Node, lineStart As Point3, lineEnd As Point3, ByRef backmarkStart As Point3, ByRef backmarkEnd As Point3)
        Dim backmark = member.DesignGroupData.TGProfile.FirstBM
        Dim segment = member.FindConnectionSegment(connection, node, lineStart, lineEnd)
        If segment IsNot Nothing Then
            Dim flangeVector = member.GetConnectionFlangeVector(connection, segment)
            backmarkStart = New Point3(segment.StartP.x + (backmark * flangeVector.X), segment.StartP.y + (backmark * flangeVector.Y), segment.StartP.z + (backmark * flangeVector.Z), hd.ij.A())
            backmarkEnd = New Point3(segment.EndP.x + (backmark * flangeVector.X), segment.EndP.y + (backmark * flangeVector.Y), segment.EndP.z + (backmark * flangeVector.Z), hd.ij.A())
        Else
            Dim startVector = member.GetConnectionFlangeVector(connection, True)
            Dim endVector = member.GetConnectionFlangeVector(connection, False)
            backmarkStart = New Point3(member.StartX + (backmark * startVector.X), member.StartY + (backmark * startVector.Y), member.StartZ + (backmark * startVector.Z), hd.ij.A())
            backmarkEnd = New Point3(member.EndX + (backmark * endVector.X), member.EndY + (backmark * endVector.Y), member.EndZ + (backmark * endVector.Z), hd.ij.A())
        End If
    End Sub


    ''' <summary>
    ''' Returns the parameter t of the orthogonal projection of point onto the segment, after
    ''' zeroing the axis named by the lowercased plane key. Example: segment (0,0,0)-(10,0,0) and
    ''' point (4,3,0) give 40/100 = 0.4. If the projected segment collapses, it retries with the
    ''' hd.ij.A() key and then returns 0. Missing points also return 0.
    ''' </summary>
    Friend Shared Function ComputeProjectionRatio(point As Point3, segmentStart As Point3, segmentEnd As Point3, Optional plane As String = "") As Double
        If point Is Nothing OrElse segmentStart Is Nothing OrElse segmentEnd Is Nothing Then
            Return 0.0
        End If

        Dim planeKey = If(plane, hd.ij.A()).ToLowerInvariant()

        Dim dx = CDbl(segmentEnd.x - segmentStart.x)
        Dim dy = CDbl(segmentEnd.y - segmentStart.y)
        Dim dz = CDbl(segmentEnd.z - segmentStart.z)
        Dim px = CDbl(point.x - segmentStart.x)
        Dim py = CDbl(point.y - segmentStart.y)
        Dim pz = CDbl(point.z - segmentStart.z)

        If planeKey = hd.ij.cX() Then
            dx = 0.0
            px = 0.0
        ElseIf planeKey = hd.ij.cw() Then
            dy = 0.0
            py = 0.0
        ElseIf planeKey = hd.ij.db() Then
            dz = 0.0
            pz = 0.0
        End If

        Dim lengthSquared = (dx * dx) + (dy * dy) + (dz * dz)

        If lengthSquared <= ZeroTolerance AndAlso planeKey <> hd.ij.A() Then
            Return Pat_IFC_Member.ComputeProjectionRatio(point, segmentStart, segmentEnd, hd.ij.A())
        End If

        If lengthSquared <= ZeroTolerance Then
            Return 0.0
        End If

        Return ((px * dx) + (py * dy) + (pz * dz)) / lengthSquared
    End Function

    ''' <summary>
    ''' The ratio is taken without dropping an axis and clamped to [0,1]. Example: t = 1.3 returns
    ''' the end point and t = -0.2 returns the start.
    ''' </summary>
    Private Function ClosestPointOnSegment(point As Point3, segmentStart As Point3, segmentEnd As Point3) As Point3
        Dim ratio = Pat_IFC_Member.ComputeProjectionRatio(point, segmentStart, segmentEnd, hd.ij.A())
        If ratio < 0.0 Then
            ratio = 0.0
        ElseIf ratio > 1.0 Then
            ratio = 1.0
        End If

        Return New Point3(segmentStart.x + (ratio * CDbl(segmentEnd.x - segmentStart.x)), segmentStart.y + (ratio * CDbl(segmentEnd.y - segmentStart.y)), segmentStart.z + (ratio * CDbl(segmentEnd.z - segmentStart.z)), hd.ij.A())
    End Function

    ''' <summary>
    ''' Intersects the line with the backmark endpoints of the first non-Nothing member. Only a
    ''' DivideByZeroException from that attempt falls back to the supplied fallback line. Other
    ''' exceptions, and any exception from the fallback call, reach the caller.
    ''' </summary>
    Private Function ComputeMemberCrossPoint(lineStart As Point3, lineEnd As Point3, fallbackStart As Point3, fallbackEnd As Point3, members As List(Of Pat_IFC_Member)) As Point3
        Dim firstMember = members?.FirstOrDefault(Function(candidate) candidate IsNot Nothing)
        Dim plane = Me.GetProjectionPlane(members)
        If firstMember IsNot Nothing Then
            Dim memberStart As New Point3()
            Dim memberEnd As New Point3()
            Dim memberOffset As Decimal
            Me.GetBackmarkEndpoints(firstMember, memberStart, memberEnd, memberOffset)
            Try
                Return Pat_Math.ComputeCrossPoint(memberStart, memberEnd, lineStart, lineEnd, plane)
            Catch ex As DivideByZeroException
            End Try
        End If
        Return Pat_Math.ComputeCrossPoint(fallbackStart, fallbackEnd, lineStart, lineEnd, plane)
    End Function

    ''' <summary>
    ''' A plan surface always gives +Z. Otherwise the stored surface normal is used, replaced by the
    ''' T or L ortho vector when it is zero, with the same direction and panel test as the plane-key
    ''' choice. The result is normalized unless it is still zero; a Nothing member gives a zero
    ''' vector.
    ''' </summary>
    Private Shared Function GetSurfaceNormal(member As Pat_IFC_Member) As Vector3D
        Dim normal As Vector3D
        If member Is Nothing Then
            Return New Vector3D()
        End If

        If member.Surface = hd.ij.BR() Then
            Return New Vector3D(0.0, 0.0, 1.0)
        End If

        normal = member.SurfacePlaneNormal
        If normal.LengthSquared <= ZeroTolerance Then
            Dim panel = If(member.PanelID, hd.ij.A())
            normal = If(member.MemDirection = hd.ij.co() OrElse panel.Contains(hd.ij.cP()) OrElse panel.Contains(hd.ij.cp()), member.T_OrthoVector, member.L_OrthoVector)
        End If

        If normal.LengthSquared > ZeroTolerance Then
            normal.Normalize()
        End If
        Return normal
    End Function

    ''' <summary>
    ''' The key names the axis that projections drop and that AlignPointToSurfacePlane solves from
    ''' the plane, so it must match the normal's dominant component. The initial key is kept if its
    ''' axis is within 1e-6 of the largest component. Otherwise the dominant axis wins, with ties
    ''' preferring X, then Y. Example: normal (0.1, 0.9, 0.3) with an initial hd.ij.cX() key
    ''' switches to hd.ij.cw().
    ''' </summary>
    Private Function GetProjectionPlane(members As List(Of Pat_IFC_Member)) As String
        Dim panel = If(Me.PanelID, hd.ij.A())
        Dim surfaceName = If(Me.Surface, hd.ij.A())
        Dim hasMembers = members IsNot Nothing AndAlso members.Any(Function(candidate) candidate IsNot Nothing)
        Dim plane As String = If(surfaceName = hd.ij.BR(), hd.ij.db(), If(hasMembers OrElse Not surfaceName.Contains(hd.ij.Bl()), If(Me.MemDirection = hd.ij.co() OrElse panel.Contains(hd.ij.cP()) OrElse panel.Contains(hd.ij.cp()), hd.ij.cw(), hd.ij.cX()), hd.ij.db()))

        Dim normal = Pat_IFC_Member.GetSurfaceNormal(Me)
        If normal.LengthSquared <= ZeroTolerance Then
            Return plane
        End If

        Dim absX = Math.Abs(normal.X)
        Dim absY = Math.Abs(normal.Y)
        Dim absZ = Math.Abs(normal.Z)
        Dim maxComponent = Math.Max(absX, Math.Max(absY, absZ))

        If (plane = hd.ij.cX() AndAlso absX >= (maxComponent - 0.000001)) OrElse (plane = hd.ij.cw() AndAlso absY >= (maxComponent - 0.000001)) OrElse (plane = hd.ij.db() AndAlso absZ >= (maxComponent - 0.000001)) Then
            Return plane
        End If

        If absX >= absY AndAlso absX >= absZ Then
            Return hd.ij.cX()
        ElseIf absY >= absZ Then
            Return hd.ij.cw()
        Else
            Return hd.ij.db()
        End If
    End Function

    ''' <summary>
    ''' A point whose ratio lies within minDistance of either end is replaced by that end, moved
    ''' inward by that distance along direction, or along the segment when direction is zero. The
    ''' distance is capped at half the segment length. Example: length 100 and minDistance 20 give
    ''' endRatio 0.2, so ratio 0.1 becomes start plus 20 along the direction, and ratio 0.5 is
    ''' returned as a copy.
    ''' </summary>
    Private Function KeepPointAwayFromEnds(point As Point3, segmentStart As Point3, segmentEnd As Point3, direction As Vector3D, minDistance As Decimal, plane As String) As Point3
        Dim result = New Point3(point)
        If minDistance <= 0D Then
            Return result
        End If

        Dim segmentVector = segmentEnd - segmentStart
        Dim segmentLength = segmentVector.Length
        If segmentLength <= ZeroTolerance Then
            Return result
        End If

        Dim moveDirection = direction
        If moveDirection.LengthSquared <= ZeroTolerance Then
            moveDirection = segmentVector
        End If

        moveDirection.Normalize()

        Dim moveDistance = Math.Min(CDbl(minDistance), segmentLength / 2.0)
        If moveDistance <= 0.0 Then
            Return result
        End If

        Dim endRatio = moveDistance / segmentLength
        Dim ratio = Pat_IFC_Member.ComputeProjectionRatio(point, segmentStart, segmentEnd, plane)

        If ratio <= endRatio + 0.000001 Then
            result = New Point3(segmentStart)
            result.x += moveDistance * moveDirection.X
            result.y += moveDistance * moveDirection.Y
            result.z += moveDistance * moveDirection.Z
        ElseIf ratio >= 1.0 - endRatio - 0.000001 Then
            result = New Point3(segmentEnd)
            result.x -= moveDistance * moveDirection.X
            result.y -= moveDistance * moveDirection.Y
            result.z -= moveDistance * moveDirection.Z
        End If

        Return result
    End Function

    ''' <summary>
    ''' Shifts sourcePoint by offset along the normalized offsetDirection and copies the two kept
    ''' coordinates into point. It then solves the dropped coordinate so point lies on the surface
    ''' plane through planePoint. If the normal has no component on that axis, the dropped
    ''' coordinate keeps point's previous value. An unknown key copies all three coordinates.
    ''' </summary>
    Private Sub AlignPointToSurfacePlane(ByRef point As Point3, planePoint As Point3, sourcePoint As Point3, offsetDirection As Vector3D, offset As Decimal, plane As String, Optional member As Pat_IFC_Member = Nothing)
        Dim targetMember = If(member, Me)
        Dim shifted = New Point3(sourcePoint.x, sourcePoint.y, sourcePoint.z, hd.ij.A())
        If offset <> 0D Then
            Dim direction = offsetDirection
            If direction.Length > 0 Then
                direction.Normalize()
                shifted.x += CDbl(offset) * direction.X
                shifted.y += CDbl(offset) * direction.Y
                shifted.z += CDbl(offset) * direction.Z
            End If
        End If

        Dim normal = Pat_IFC_Member.GetSurfaceNormal(targetMember)
        Dim planeKey = If(plane, hd.ij.A()).ToLowerInvariant()

        If planeKey = hd.ij.cX() Then
            point.y = shifted.y
            point.z = shifted.z
            If Math.Abs(normal.X) > ZeroTolerance Then
                point.x = Pat_Math.Find_Node_Position_In_a_Given_Plane(planePoint, normal, Nothing, point.y, point.z)
            End If
        ElseIf planeKey = hd.ij.cw() Then
            point.x = shifted.x
            point.z = shifted.z
            If Math.Abs(normal.Y) > ZeroTolerance Then
                point.y = Pat_Math.Find_Node_Position_In_a_Given_Plane(planePoint, normal, point.x, Nothing, point.z)
            End If
        ElseIf planeKey = hd.ij.db() Then
            point.x = shifted.x
            point.y = shifted.y
            If Math.Abs(normal.Z) > ZeroTolerance Then
                point.z = Pat_Math.Find_Node_Position_In_a_Given_Plane(planePoint, normal, point.x, point.y, Nothing)
            End If
        Else
            point.x = shifted.x
            point.y = shifted.y
            point.z = shifted.z
        End If
    End Sub

    ''' <summary>
    ''' The order matters: first align without offset, then let SnapPointToNodeElevation adjust the
    ''' point, then re-align from the snapped point with the offset. The offset is therefore applied
    ''' after snapping rather than being lost to it, and it is skipped when the offset or direction
    ''' is zero.
    ''' </summary>
    Private Sub AlignAndOffsetPoint(members As ObservableCollection(Of Pat_IFC_Member), member As Pat_IFC_Member, ByRef point As Point3, planePoint As Point3, sourcePoint As Point3, direction As Vector3D, offset As Decimal, plane As String, firstOption As Boolean, secondOption As Boolean, Optional memberLookup As Func(Of IFCMemConnect, Pat_IFC_Member) = Nothing)
        Me.AlignPointToSurfacePlane(point, planePoint, sourcePoint, direction, 0D, plane, member)
        Me.SnapPointToNodeElevation(members, member, point, direction, firstOption, secondOption, memberLookup)
        If offset <> 0D AndAlso direction.LengthSquared > ZeroTolerance Then
            Dim alignedPoint As New Point3(point)
            Me.AlignPointToSurfacePlane(point, planePoint, alignedPoint, direction, offset, plane, member)
        End If
    End Sub


    ''' <summary>
    ''' Moves the start backward or the end forward along the line's unit direction; a zero-length
    ''' line is left unchanged. Example: (0,0,0)-(10,0,0) extended at the end by 5 ends at (15,0,0).
    ''' </summary>
    Private Sub ExtendLine(ByRef lineStart As Point3, ByRef lineEnd As Point3, atStart As Boolean, distance As Decimal)
        Dim direction = GetUnitDirection(lineStart, lineEnd)
        If direction.LengthSquared <= ZeroTolerance Then
            Return
        End If

        If atStart Then
            lineStart.x -= distance * CDbl(direction.X)
            lineStart.y -= distance * CDbl(direction.Y)
            lineStart.z -= distance * CDbl(direction.Z)
        Else
            lineEnd.x += distance * CDbl(direction.X)
            lineEnd.y += distance * CDbl(direction.Y)
            lineEnd.z += distance * CDbl(direction.Z)
        End If
    End Sub

    ''' <summary>
    ''' Stores a copy, so later edits to the caller's point do not leak in. A Nothing point is
    ''' ignored and any earlier pending value for that end stays.
    ''' </summary>
    Private Sub StorePendingBackmarkOffset(point As Point3, atStart As Boolean, offset As Decimal)
        If point Is Nothing Then
            Return
        End If

        If atStart Then
            Me.pendingStartBackmarkPoint = New Point3(point)
            Me.pendingStartBackmarkOffset = offset
        Else
            Me.pendingEndBackmarkPoint = New Point3(point)
            Me.pendingEndBackmarkOffset = offset
        End If
    End Sub

    ''' <summary>
    ''' Only ends with a pending point are replaced. The stored offsets are not applied here and
    ''' nothing is cleared.
    ''' </summary>
    Private Sub ApplyPendingBackmarkPoints(ByRef startPoint As Point3, ByRef endPoint As Point3)
        If Me.pendingStartBackmarkPoint IsNot Nothing Then
            startPoint = New Point3(Me.pendingStartBackmarkPoint)
        End If
        If Me.pendingEndBackmarkPoint IsNot Nothing Then
            endPoint = New Point3(Me.pendingEndBackmarkPoint)
        End If
    End Sub

    Private Function HasPendingBackmarkOffsets() As Boolean
        Return Me.pendingStartBackmarkPoint IsNot Nothing OrElse Me.pendingEndBackmarkPoint IsNot Nothing
    End Function

    ''' <summary>
    ''' Clear deferred CalibrateCoordinates backmark data before refreshing this member
    ''' from persistent endpoints.
    ''' </summary>
    Public Sub ClearPendingCommonPointBackmarkOffsets()
        Me.pendingStartBackmarkPoint = Nothing
        Me.pendingEndBackmarkPoint = Nothing
        Me.pendingStartBackmarkOffset = 0D
        Me.pendingEndBackmarkOffset = 0D
    End Sub

    ''' <summary>
    ''' A Nothing source throws, and so does a source still holding pending backmark data, because
    ''' those points would not be carried over. The change test runs before copying, so the sync and
    ''' the bend-point recompute for the two listed classes happen only when coordinates really
    ''' differ. Working points are deep-copied, and this member's own pending data is cleared.
    ''' </summary>
    Private Sub CopyEndpointsFrom(source As Pat_IFC_Member, bendStartValue As Decimal, bendEndValue As Decimal)
        If source Is Nothing Then
            Throw New ArgumentNullException(hd.ij.Fz())
        End If

        If source.HasPendingBackmarkOffsets() Then
            Throw New InvalidOperationException(String.Format(hd.ij.fA(), Me.Name))
        End If

        Dim endpointsChanged = Me.StartX <> source.StartX OrElse Me.StartY <> source.StartY OrElse Me.StartZ <> source.StartZ OrElse Me.EndX <> source.EndX OrElse Me.EndY <> source.EndY OrElse Me.EndZ <> source.EndZ

        Me.StartX = source.StartX
        Me.StartY = source.StartY
        Me.StartZ = source.StartZ
        Me.EndX = source.EndX
        Me.EndY = source.EndY
        Me.EndZ = source.EndZ
        Me.StartBraceCommonWorkingPoint = If(source.StartBraceCommonWorkingPoint Is Nothing, Nothing, New Point3(source.StartBraceCommonWorkingPoint))
        Me.EndBraceCommonWorkingPoint = If(source.EndBraceCommonWorkingPoint Is Nothing, Nothing, New Point3(source.EndBraceCommonWorkingPoint))
        Me.Already_Start_CommonPoint_Offset_Included = source.Already_Start_CommonPoint_Offset_Included
        Me.Already_End_CommonPoint_Offset_Included = source.Already_End_CommonPoint_Offset_Included
        Me.Already_Start_Used_In_2BraceConnection = source.Already_Start_Used_In_2BraceConnection
        Me.Already_End_Used_In_2BraceConnection = source.Already_End_Used_In_2BraceConnection
        Me.UI_AxisStartOffset = source.UI_AxisStartOffset
        Me.UI_AxisEndOffset = source.UI_AxisEndOffset
        Me.ClearPendingCommonPointBackmarkOffsets()

        If endpointsChanged Then
            Me.SyncMemberFromEndpoints()
            If Me.MClass = hd.ij.av() OrElse Me.MClass = hd.ij.aw() Then
                Me.SetBendConnectingPoints(bendStartValue, bendEndValue)
            End If
        End If
    End Sub

#End Region
    '------------------------------------------------------------------------------------------------------------------------------------------


End Class
