' Builds the bolt and gusset report for a brace connection, and builds and runs the bolt command
' list for a splice between two members. BuildBraceConnectionReport finds the node a brace shares
' with its connected members and reads the brace's own segment there. It loads the connection data
' from the design groups and returns formatted lines, or an empty list when anything is missing.
' TryAddSpliceConnection finds the member on the far side of a splice end and orders the pair
' through TryResolveSplicePair, which uses FindSegmentAtPoint and GetOppositeEnd. It then runs the
' commands through the shared SylezaModel.Commands and records a pair label in a caller-owned set,
' so each pair is executed at most once per set. FormatDisplayValue and RepeatTextLines shape
' single values into the text the command and report lines expect.
Imports Tekla.Structures.Model
Imports Tekla.Structures.Catalogs
Imports Fluent
Imports PatGen
Imports System.Windows.Input
Imports API_Interface
Imports API_Interface.FunctionalityLayer
Imports API_Interface.Geometry
Imports AlreTor
Imports Serilog
Imports KeyCabinet
Imports MahApps.Metro
Imports MemberTopology
Imports BoltExport
Imports Resources2

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow
#Region "Global Objects -----------------------------------------------------------"
#End Region
#Region "Main Functions Section --------------------------------------------------------------"
    ''' <summary>
    ''' Every early exit returns the same empty list, so a caller can treat Count = 0 as "no
    ''' report". The work runs in stages: merge the connected lists, find the shared node, read
    ''' memberPart's segment there, sort the connected parts, fill the brace data, then format.
    ''' boltQTY appears only in one trailer line.
    ''' </summary>
    Private Shared Function BuildBraceConnectionReport(memberPart As Pat_IFC_Member,
                                                       connectedAIndex As List(Of Pat_IFC_Member),
                                                       connectedBIndex As List(Of Pat_IFC_Member),
                                                       boltQTY As Integer) As List(Of String)

        Dim reportLines As New List(Of String)()
        ' A missing brace member or a bolt count of zero or less gives no report.
        If memberPart Is Nothing OrElse boltQTY <= 0 Then Return reportLines

        ' Either list may be Nothing; the two are merged with null entries dropped, so later steps
        ' see one clean list.
        Dim connectedRelevant As New List(Of Pat_IFC_Member)()
        If connectedAIndex IsNot Nothing Then
            connectedRelevant.AddRange(connectedAIndex.Where(Function(p) p IsNot Nothing))
        End If
        If connectedBIndex IsNot Nothing Then
            connectedRelevant.AddRange(connectedBIndex.Where(Function(p) p IsNot Nothing))
        End If
        If Not connectedRelevant.Any() Then Return reportLines

        ' For each connected member the brace's start node is tried before its end node, within
        ' 0.00002, and the first hit ends the search. For example, if the first connected member
        ' touches only the end node, commonPoint is the end node even when a later member touches
        ' the start node.
        Dim commonPoint As Point3 = Nothing
        For Each connected In connectedRelevant
            If connected.PG_StartNode.IsEqual(memberPart.PG_StartNode, 0.00002D) OrElse connected.PG_EndNode.IsEqual(memberPart.PG_StartNode, 0.00002D) Then
                commonPoint = New Point3(memberPart.PG_StartNode)
                Exit For
            End If
            If connected.PG_StartNode.IsEqual(memberPart.PG_EndNode, 0.00002D) OrElse connected.PG_EndNode.IsEqual(memberPart.PG_EndNode, 0.00002D) Then
                commonPoint = New Point3(memberPart.PG_EndNode)
                Exit For
            End If
        Next
        ' With no touching member the start node is used, or the end node if the start node is
        ' Nothing.
        If commonPoint Is Nothing Then commonPoint = New Point3(If(memberPart.PG_StartNode, memberPart.PG_EndNode))

        ' Segment ends are matched to commonPoint with Equals, not with the toleranced IsEqual
        ' used in the search above.
        Dim touchesCommonPoint = Function(seg As IFCMemberSegment) seg IsNot Nothing AndAlso (seg.StartP.Equals(commonPoint) OrElse seg.EndP.Equals(commonPoint))
        ' Gives the SylezaID of a part's first segment that touches commonPoint, or 0 when the
        ' part has no segments or none touch.
        Dim segmentSylezaId = Function(part As Pat_IFC_Member) As Integer
                                 Dim seg = part.IFCSegments?.FirstOrDefault(touchesCommonPoint)
                                 Return If(seg Is Nothing, 0, seg.SylezaID)
                             End Function
        ' This ID of the brace's own segment at the node heads the report; an ID of 0 or less ends
        ' with an empty list.
        Dim segCountA As Integer = segmentSylezaId(memberPart)
        If segCountA <= 0 Then Return reportLines

        ' The merged list is split back by membership, so a member listed in both A and B appears
        ' in both groups. segmentSylezaId is the sort key, and each key becomes a printed name.
        Dim connectedAParts = DesignGroupSorter.SortByKey(connectedRelevant.Where(Function(p) connectedAIndex IsNot Nothing AndAlso connectedAIndex.Contains(p)), segmentSylezaId)
        Dim connectedBParts = DesignGroupSorter.SortByKey(connectedRelevant.Where(Function(p) connectedBIndex IsNot Nothing AndAlso connectedBIndex.Contains(p)), segmentSylezaId)
        Dim namesA = connectedAParts.Select(Function(kv) kv.Key.ToString()).ToList()
        Dim namesB = connectedBParts.Select(Function(kv) kv.Key.ToString()).ToList()
        ' Both sides may be empty here even though the merged list was not, for example when
        ' neither side's sorting yields any entries.
        If Not namesA.Any() AndAlso Not namesB.Any() Then Return reportLines

        Dim bBrC As New SylezaBraceConnection(ResourceStrings.Lq())
        Dim groupsA = connectedAParts.Select(Function(kv) kv.Value.DesignGroupData).ToList()
        Dim groupsB = connectedBParts.Select(Function(kv) kv.Value.DesignGroupData).ToList()
        ' The brace data is filled from the brace's own design group and the ordered A and B
        ' groups.
        Pat_IFC_Member.InitializeBracingBySegmentBrace(bBrC, memberPart.DesignGroupData, groupsA, groupsB)
        ' These eight fields are required; the gauge, stagger and distance fields are not checked
        ' and may come out blank in the report.
        If String.IsNullOrWhiteSpace(bBrC.BoltSize) OrElse String.IsNullOrWhiteSpace(bBrC.BoltQuantity) OrElse
            String.IsNullOrWhiteSpace(bBrC.BoltForcedOutsideQuantity) OrElse String.IsNullOrWhiteSpace(bBrC.BoltOMQuantity) OrElse
            String.IsNullOrWhiteSpace(bBrC.BoltMTQuantity) OrElse String.IsNullOrWhiteSpace(bBrC.Gusset_Profile) OrElse
            String.IsNullOrWhiteSpace(bBrC.Gusset_BEN) OrElse String.IsNullOrWhiteSpace(bBrC.Gusset_QU) Then
            Return reportLines
        End If

        ' Splits comma-separated text into trimmed items; "2, 3 ,4" gives "2", "3" and "4", and
        ' Nothing gives a single empty item.
        Dim splitNames = Function(text As String) If(text, String.Empty).Split(","c).Select(Function(part) part.Trim()).ToList()

        ' The line order is fixed: the header with the brace segment ID, the A names or their
        ' placeholder line, the B names or theirs, then the bolt, gauge, distance and gusset
        ' lines, and last the trailer block.
        reportLines.Add(String.Format(ResourceStrings.oW(), segCountA))
        If namesA.Any() Then
            reportLines.AddRange(WrapLines(ResourceStrings.ow(), namesA, ResourceStrings.oL()))
        Else
            reportLines.Add(ResourceStrings.oX())
        End If
        If namesB.Any() Then
            reportLines.AddRange(WrapLines(ResourceStrings.ox(), namesB, ResourceStrings.oL()))
        Else
            reportLines.Add(ResourceStrings.oY())
        End If
        ' BoltSize is the only value here formatted with joinList set, so its comma list is
        ' re-joined with the ResourceStrings.u separator.
        reportLines.Add(String.Format(ResourceStrings.oy(), FormatDisplayValue(bBrC.BoltSize, True)))
        reportLines.AddRange(WrapLines(ResourceStrings.oZ(), splitNames(bBrC.BoltQuantity), ResourceStrings.oL()))
        reportLines.AddRange(WrapLines(ResourceStrings.oz(), splitNames(bBrC.BoltForcedOutsideQuantity), ResourceStrings.oL()))
        reportLines.AddRange(WrapLines(ResourceStrings.PA(), splitNames(bBrC.BoltOMQuantity), ResourceStrings.oL()))
        reportLines.Add(String.Format(ResourceStrings.Pa(), bBrC.BoltMTQuantity))
        reportLines.Add(String.Format(ResourceStrings.PB(), FormatDisplayValue(bBrC.Gusset_Profile, False)))
        reportLines.Add(String.Format(ResourceStrings.Pb(), FormatDisplayValue(bBrC.Gusset_QU, False)))
        reportLines.AddRange(WrapLines(ResourceStrings.PC(), splitNames(bBrC.GaugeDistance1_Main), ResourceStrings.oL()))
        reportLines.AddRange(WrapLines(ResourceStrings.Pc(), splitNames(bBrC.GaugeDistance2_Main), ResourceStrings.oL()))
        reportLines.Add(String.Format(ResourceStrings.PD(), bBrC.StaggerMode_Main))
        reportLines.AddRange(WrapLines(ResourceStrings.Pd(), splitNames(bBrC.GaugeDistance1_Side), ResourceStrings.oL()))
        reportLines.AddRange(WrapLines(ResourceStrings.PE(), splitNames(bBrC.GaugeDistance2_Side), ResourceStrings.oL()))
        reportLines.Add(String.Format(ResourceStrings.Pe(), bBrC.StaggerMode_Side))
        reportLines.AddRange(WrapLines(ResourceStrings.PF(), splitNames(bBrC.BoltDistance), ResourceStrings.oL()))
        reportLines.AddRange(WrapLines(ResourceStrings.Pf(), splitNames(bBrC.BoltDistanceA_Edge), ResourceStrings.oL()))
        reportLines.Add(String.Format(ResourceStrings.PG(), FormatDisplayValue(bBrC.Gusset_BEN, False)))
        reportLines.Add(String.Format(ResourceStrings.Pg(), bBrC.Gusset_GraMode))
        reportLines.Add(ResourceStrings.PH())
        reportLines.Add(ResourceStrings.Ph())
        ' Of the trailer lines, only the one built from PJ carries data, namely boltQTY.
        Dim trailerLines As New List(Of String) From {ResourceStrings.PI(), ResourceStrings.Pi(), String.Format(ResourceStrings.PJ(), boltQTY), ResourceStrings.Pj(),
            ResourceStrings.PK(), ResourceStrings.Pk(), ResourceStrings.PL(), ResourceStrings.Pl(), ResourceStrings.PM(), ResourceStrings.Pm(),
            ResourceStrings.PN(), ResourceStrings.Pn(), ResourceStrings.PO(), ResourceStrings.Po(), ResourceStrings.PP(), ResourceStrings.Pp(),
            ResourceStrings.PQ(), ResourceStrings.Pq(), ResourceStrings.PR(), ResourceStrings.Pr(), ResourceStrings.PS(), ResourceStrings.Ps(),
            ResourceStrings.PT(), ResourceStrings.Pt(), ResourceStrings.PU(), ResourceStrings.Pu(), ResourceStrings.PV(), ResourceStrings.Pv(),
            ResourceStrings.PW()}
        reportLines.AddRange(WrapLines(ResourceStrings.Pw(), trailerLines, ResourceStrings.oo()))

        Return reportLines
    End Function
    ''' <summary>
    ''' Returns the trimmed text repeated count times, with count raised to at least 1. A leading
    ''' "N:" with N a positive integer replaces count, so "3: M20" gives three "M20" lines. "0:x",
    ''' "-1:x" and ":x" keep the whole text, colon included, and use count.
    ''' </summary>
    Private Shared Function RepeatTextLines(text As String, Optional formatValue As Boolean = False, Optional count As Integer = 1) As List(Of String)
        Dim lines As New List(Of String)()
        Dim repeatCount As Integer = Math.Max(count, 1)
        Dim value As String = If(text, ResourceStrings.c()).Trim()
        Dim separatorIndex As Integer = value.IndexOf(":"c)
        Dim parsedCount As Integer
        If separatorIndex > 0 AndAlso Integer.TryParse(value.Substring(0, separatorIndex), parsedCount) AndAlso parsedCount > 0 Then
            repeatCount = parsedCount
            value = value.Substring(separatorIndex + 1).Trim()
        End If
        ' The count prefix is removed before formatting, so FormatDisplayValue sees only the value
        ' part.
        If formatValue Then
            value = FormatDisplayValue(value, False)
        End If
        For i As Integer = 1 To repeatCount
            lines.Add(value)
        Next
        Return lines
    End Function
    ''' <summary>
    ''' Returns True only when the commands ran without an exception and the pair label was stored.
    ''' b_vvl selects the start or end splice of connSegB. bolt_cnnctns must be the same set across
    ''' all calls of one run for the duplicate check to work.
    ''' </summary>
    Private Function TryAddSpliceConnection(memberPart As Pat_IFC_Member, connSegB As IFCMemberSegment, b_vvl As Boolean, mip As IEnumerable(Of Pat_IFC_Member), bolt_cnnctns As HashSet(Of String)) As Boolean
        If memberPart Is Nothing OrElse connSegB Is Nothing OrElse mip Is Nothing OrElse bolt_cnnctns Is Nothing Then Return False
        ' A segment end with no splice connection has nothing to do.
        Dim connSegA = If(b_vvl, connSegB.StartSpliceMemConn, connSegB.EndSpliceMemConn)
        If connSegA Is Nothing Then Return False
        ' Members are matched by the first five characters of their SylezaId.
        Dim cntPart = mip.FirstOrDefault(Function(p) p.SylezaId.ToString.Substring(0, 5) = connSegA.AssignedToSylezaId)
        ' No member in mip carries the matching ID prefix.
        If cntPart Is Nothing Then Return False

        Dim cntConnSegP As IFCMemberSegment = Nothing, cntConnSegA As IFCMemberSegment = Nothing
        Dim posNPl As Plane3D = Nothing, grDsgn As DesignGroup = Nothing

        ' One message, naming the member, panel and splice end, is reused by every warning and
        ' error below.
        Dim messExecErr = String.Format(ResourceStrings.PX(), memberPart.MemberNum, memberPart.PanelID, If(b_vvl, ResourceStrings.bF(), ResourceStrings.be()))
        ' On success this fills the lower segment, the other segment, the design group and the
        ' placement plane.
        If Not TryResolveSplicePair(memberPart, connSegB, b_vvl, cntPart, cntConnSegP, cntConnSegA, grDsgn, posNPl) Then
            AppGlobals.LoggerFor(ResourceStrings.Px()).Warning(ResourceStrings.PY(), messExecErr)
            Return False
        End If

        ' The label puts the smaller SylezaID first, so the same pair found from either member
        ' gives the same key. For example, IDs 12 and 7 give the label for (7, 12) both ways, and
        ' the second visit stops here.
        Dim cnntnInfoLbl = If(cntConnSegP.SylezaID <= cntConnSegA.SylezaID, String.Format(ResourceStrings.cH(), cntConnSegP.SylezaID, cntConnSegA.SylezaID), String.Format(ResourceStrings.cH(), cntConnSegA.SylezaID, cntConnSegP.SylezaID))
        If bolt_cnnctns.Contains(cnntnInfoLbl) Then Return False

        Dim bSpC As New SylezaSpliceConnection(ResourceStrings.Py())
        ' Only the design group chosen by TryResolveSplicePair is passed, as the single A-side
        ' group, with no main group or B side.
        Pat_IFC_Member.InitializeBracingBySegmentBrace(bSpC, Nothing, New List(Of DesignGroup) From {grDsgn}, Nothing)
        ' These four fields are required for the command lines; the other splice fields may be
        ' blank.
        If String.IsNullOrWhiteSpace(bSpC.BoltSize) OrElse String.IsNullOrWhiteSpace(bSpC.BoltQuantity) OrElse
            String.IsNullOrWhiteSpace(bSpC.GaugeQuantity) OrElse String.IsNullOrWhiteSpace(bSpC.GaugeDistance1) Then

            AppGlobals.LoggerFor(ResourceStrings.Px()).Warning(ResourceStrings.PZ(), messExecErr)
            Return False
        End If
        ' A blank second gauge distance repeats the first one.
        Dim gDt2 = If(String.IsNullOrWhiteSpace(bSpC.GaugeDistance2), bSpC.GaugeDistance1, bSpC.GaugeDistance2)
        Dim boltCnrsCmds As New List(Of String) From {ResourceStrings.Pz(), String.Format(ResourceStrings.pA(), cntConnSegP.SylezaID, cntConnSegA.SylezaID)}
        ' Bolt size is emitted once; quantity and gauge values are emitted twice each unless the
        ' value carries its own "N:" prefix.
        boltCnrsCmds.AddRange(WrapLines(ResourceStrings.pa(), RepeatTextLines(bSpC.BoltSize, True, 1), ResourceStrings.oL()))
        boltCnrsCmds.AddRange(WrapLines(ResourceStrings.pB(), RepeatTextLines(bSpC.BoltQuantity, False, 2), ResourceStrings.oL()))
        boltCnrsCmds.Add(String.Format(ResourceStrings.pb(), bSpC.BoltDistance))
        boltCnrsCmds.Add(String.Format(ResourceStrings.pC(), bSpC.BoltDistanceA_Edge))
        boltCnrsCmds.Add(String.Format(ResourceStrings.pc(), bSpC.Splice_Gap))
        boltCnrsCmds.AddRange(WrapLines(ResourceStrings.pD(), RepeatTextLines(bSpC.GaugeQuantity, False, 2), ResourceStrings.oL()))
        boltCnrsCmds.AddRange(WrapLines(ResourceStrings.pd(), RepeatTextLines(bSpC.GaugeDistance1, False, 2), ResourceStrings.oL()))
        boltCnrsCmds.AddRange(WrapLines(ResourceStrings.pE(), RepeatTextLines(gDt2, False, 2), ResourceStrings.oL()))
        boltCnrsCmds.Add(String.Format(ResourceStrings.pe(), FormatDisplayValue(bSpC.Splice_Profile, False)))
        boltCnrsCmds.Add(String.Format(ResourceStrings.pF(), bSpC.Splice_Width))
        boltCnrsCmds.Add(String.Format(ResourceStrings.PD(), bSpC.Splice_LGT))
        boltCnrsCmds.Add(String.Format(ResourceStrings.pf(), FormatDisplayValue(bSpC.Splice_BEN, False)))
        boltCnrsCmds.Add(String.Format(ResourceStrings.pG(), FormatDisplayValue(bSpC.Splice_QU, False)))
        boltCnrsCmds.Add(String.Format(ResourceStrings.pg(), FormatDisplayValue(bSpC.GrindingDim, False)))
        boltCnrsCmds.Add(String.Format(ResourceStrings.pH(), bSpC.Tolerance))
        boltCnrsCmds.Add(String.Format(ResourceStrings.ph(), FormatDisplayValue(bSpC.Printing, False)))
        boltCnrsCmds.Add(String.Format(ResourceStrings.pI(), bSpC.Filler_ThckMin))
        boltCnrsCmds.Add(String.Format(ResourceStrings.pi(), FormatDisplayValue(bSpC.Filler_Profile, False)))
        boltCnrsCmds.Add(String.Format(ResourceStrings.pJ(), bSpC.Filler_Width))
        boltCnrsCmds.Add(String.Format(ResourceStrings.pj(), FormatDisplayValue(bSpC.Filler_BEN, False)))
        boltCnrsCmds.Add(String.Format(ResourceStrings.pK(), FormatDisplayValue(bSpC.Filler_QU, False)))
        boltCnrsCmds.Add(String.Format(ResourceStrings.pk(), bSpC.Cover_MOD))
        boltCnrsCmds.Add(String.Format(ResourceStrings.pL(), FormatDisplayValue(bSpC.Cover_Profile, False)))
        boltCnrsCmds.Add(String.Format(ResourceStrings.pl(), bSpC.Cover_Width))
        boltCnrsCmds.Add(String.Format(ResourceStrings.pM(), FormatDisplayValue(bSpC.Cover_BEN, False)))
        boltCnrsCmds.Add(String.Format(ResourceStrings.pm(), FormatDisplayValue(bSpC.Cover_QU, False)))
        boltCnrsCmds.Add(String.Format(ResourceStrings.PG(), bSpC.BoltDistanceUp))
        boltCnrsCmds.Add(String.Format(ResourceStrings.pN(), bSpC.Splice_ThckMin))
        boltCnrsCmds.Add(String.Format(ResourceStrings.Pg(), bSpC.Splice_TKG))
        Dim trailerCmds As New List(Of String) From {ResourceStrings.pn(), ResourceStrings.pO(), ResourceStrings.po(), ResourceStrings.pP(),
            ResourceStrings.pp(), ResourceStrings.pQ(), ResourceStrings.pq(), ResourceStrings.pR(), ResourceStrings.pr(), ResourceStrings.pS(),
            ResourceStrings.ps(), ResourceStrings.pT(), ResourceStrings.pt(), ResourceStrings.pU(), ResourceStrings.pu(), ResourceStrings.pV(),
            ResourceStrings.pv(), ResourceStrings.pW(), ResourceStrings.pw(), ResourceStrings.pX(), ResourceStrings.px(), ResourceStrings.pY(),
            ResourceStrings.py(), ResourceStrings.pZ(), ResourceStrings.pz(), ResourceStrings.QA(), ResourceStrings.Qa(), ResourceStrings.QB(),
            ResourceStrings.Qb(), ResourceStrings.QC(), ResourceStrings.Qc(), ResourceStrings.QD(), ResourceStrings.Qd(), ResourceStrings.QE(),
            ResourceStrings.Qe(), ResourceStrings.PW()}
        boltCnrsCmds.AddRange(WrapLines(ResourceStrings.QF(), trailerCmds, ResourceStrings.oo()))

        ' Only the first line at or above VisionA.cmdMaxLength is logged, with its length, and the
        ' commands still run.
        Dim propertyError = boltCnrsCmds.FirstOrDefault(Function(c) c.Length >= VisionA.cmdMaxLength)
        If propertyError IsNot Nothing Then AppGlobals.LoggerFor(ResourceStrings.Px()).Warning(ResourceStrings.Qf(), messExecErr, propertyError.Length, propertyError)

        ' The shared command object is reset to a single action with posNPl in local coordinates
        ' before the list is added, so no commands from an earlier call are reused. The label is
        ' stored only after Execute returns, so a pair that throws can be tried again by a later
        ' call.
        Try
            SylezaModel.Commands.ActionType = CommandsActionType.Single
            SylezaModel.Commands.Initialize(posNPl, CoordinateType.Local, 1, ResourceStrings.c())
            SylezaModel.Commands.CommandList.AddRange(boltCnrsCmds)
            SylezaModel.Commands.Execute(2, True, True)
            bolt_cnnctns.Add(cnntnInfoLbl)
        Catch ex As Exception
            AppGlobals.LoggerFor(ResourceStrings.Px()).Error(ex, String.Format(ResourceStrings.Eo(), messExecErr, ex.Message))
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' All ByRef outputs are cleared first, so each False return leaves them Nothing.
    ''' </summary>
    Private Shared Function TryResolveSplicePair(memberPart As Pat_IFC_Member, connSegB As IFCMemberSegment, b_vvl As Boolean,
                                                 connMemPart As Pat_IFC_Member, ByRef connSegP As IFCMemberSegment, ByRef connSegA As IFCMemberSegment,
                                                 ByRef grDsgn As DesignGroup, ByRef posNPl As Plane3D) As Boolean
        connSegP = Nothing : connSegA = Nothing : grDsgn = Nothing : posNPl = Nothing
        If IsNothing(memberPart) OrElse IsNothing(connSegB) OrElse IsNothing(connMemPart) Then Return False

        ' The splice point is the chosen end of connSegB; the other member must own a segment that
        ' ends exactly there.
        Dim strtPSegB As Point3 = If(b_vvl, connSegB.StartP, connSegB.EndP)
        Dim connSegO As IFCMemberSegment = FindSegmentAtPoint(connMemPart, strtPSegB)
        ' Both segment IDs must be positive, because they form the pair label and the command
        ' text.
        If IsNothing(strtPSegB) OrElse IsNothing(connSegO) OrElse connSegB.SylezaID <= 0 OrElse connSegO.SylezaID <= 0 Then Return False
        ' These are the far ends of both segments, away from the splice point.
        Dim strtPSegA = GetOppositeEnd(connSegB, strtPSegB)
        Dim endPSegA = GetOppositeEnd(connSegO, strtPSegB)
        If IsNothing(strtPSegA) OrElse IsNothing(endPSegA) Then Return False

        Dim img_np As Boolean
        ' Compares the far ends of the two segments, away from the shared splice point. The
        ' segment whose far end is lower becomes connSegP. When the heights are equal, the smaller
        ' SylezaID wins, so the choice never depends on which member is visited first.
        If strtPSegA.z < endPSegA.z Then
            img_np = True
        ElseIf endPSegA.z < strtPSegA.z Then
            img_np = False
        Else 'If equal
            img_np = connSegB.SylezaID <= connSegO.SylezaID
        End If
        ' The design group always comes from the member that owns connSegA. For example, if
        ' connSegB's far end is at z = 0 and connSegO's at z = 3, connSegB becomes connSegP and
        ' the group is taken from connMemPart.
        If img_np Then
            connSegP = connSegB
            connSegA = connSegO
            grDsgn = connMemPart.DesignGroupData
        Else
            connSegP = connSegO
            connSegA = connSegB
            grDsgn = memberPart.DesignGroupData
        End If
        ' The chosen group must have a TGProfile, or the splice data cannot be filled.
        If IsNothing(grDsgn) OrElse IsNothing(grDsgn.TGProfile) Then Return False

        ' The plane is built from the lower segment; Nothing fails the whole pair.
        posNPl = PlaneFromSegment(connSegP)
        Return posNPl IsNot Nothing
    End Function
    ''' <summary>
    ''' Only the first and last segments are checked, with exact Equals; when both match, the first
    ''' wins, and a single segment counts as both. Interior segments are never returned.
    ''' </summary>
    Private Shared Function FindSegmentAtPoint(memberPart As Pat_IFC_Member, cornerP As Point3) As IFCMemberSegment
        If IsNothing(memberPart) OrElse IsNothing(cornerP) OrElse IsNothing(memberPart.IFCSegments) OrElse Not memberPart.IFCSegments.Any Then Return Nothing

        Dim cnrnrSTS = memberPart.IFCSegments.First
        If Not IsNothing(cnrnrSTS) AndAlso (cnrnrSTS.StartP.Equals(cornerP) OrElse cnrnrSTS.EndP.Equals(cornerP)) Then
            Return cnrnrSTS
        End If
        Dim cnrnrEND = memberPart.IFCSegments.Last
        If Not IsNothing(cnrnrEND) AndAlso (cnrnrEND.StartP.Equals(cornerP) OrElse cnrnrEND.EndP.Equals(cornerP)) Then
            Return cnrnrEND
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The start point is compared first, so a segment whose ends both equal pt returns EndP.
    ''' </summary>
    Private Shared Function GetOppositeEnd(seg As IFCMemberSegment, pt As Point3) As Point3
        If IsNothing(seg) OrElse IsNothing(pt) Then Return Nothing
        If seg.StartP.Equals(pt) Then Return seg.EndP
        If seg.EndP.Equals(pt) Then Return seg.StartP
        Return Nothing
    End Function

    ''' <summary>
    ''' Nothing is read as ResourceStrings.c before trimming. With joinList set, the value is split
    ''' on commas, trimmed and re-joined with ResourceStrings.u. Otherwise a value that already
    ''' starts and ends with ResourceStrings.cy is returned unchanged, and any other value is
    ''' wrapped by the QG format.
    ''' </summary>
    Private Shared Function FormatDisplayValue(text As String, Optional joinList As Boolean = False) As String
        Dim value As String = If(text, ResourceStrings.c()).Trim()
        If joinList Then
            Dim separator As String = ResourceStrings.u()
            Dim parts As String() = value.Split(","c)
            Return String.Join(separator, parts.Select(Function(part) part.Trim()).ToList())
        ElseIf value.StartsWith(ResourceStrings.cy()) AndAlso value.EndsWith(ResourceStrings.cy()) Then
            Return value
        Else
            Return String.Format(ResourceStrings.QG(), value)
        End If
    End Function

    ''' <summary>
    ''' At least three underscore-separated parts are needed, and only the second is parsed.
    ''' "A_12_B" gives 12 and True, "A_12" gives False, and "A_x_B" gives False with number at 0.
    ''' </summary>
    Private Shared Function TryParseNumberedId(text As String, ByRef number As Integer) As Boolean
        number = 0
        If String.IsNullOrWhiteSpace(text) Then Return False
        Dim parts As String() = text.Split("_"c)
        If parts.Length < 3 Then Return False
        Return Integer.TryParse(parts(1), number)
    End Function
#End Region
End Class
End Namespace
