' Propagates panel edits across the panel's symmetric counterparts and classifies nodes against a
' reference plane, all driven by the panel's shared AllMembers, AllNodes, UnModifiedAllNodes and
' BasicNodes collections. Symmetric members and nodes are never linked by reference; they are
' found by rewriting name fragments of the edited object, so the naming convention is what ties
' mirrors together. UpdateNodesArray gathers the nodes lying on a segment, ordered from start to
' end. GetDirection builds a plane from BasicNodes and returns a side keyword whose East/West
' meaning flips with LegCorner.
Imports System.Math
Imports System.Xml.Serialization
Imports AlreTor.Pat_Enums
Imports Serilog.Events

Partial Public Class Pat_Panel
    Inherits PanelsInfo
#Region "Properties2"
#End Region

    ''' <summary>
    ''' Copies one attribute value to the given member and then to its mirrors, each chosen by
    ''' swapping "PZ" in both end-node names for the code of the symmetry. Every mirror looked up
    ''' must exist, because the result of FirstOrDefault is assigned to directly. An Attribute that
    ''' matches none of the four keywords changes nothing.
    ''' </summary>
    Public Sub UpdateSymmetryMembers(MemberObj As Pat_Member, Attribute As String, Value As String)
        If Attribute = Pat_Keywords.Surface Then
            ' Surface finds the member by reference, while the other attributes find the first
            ' member whose start and end node names match, so a duplicate-named member earlier in
            ' AllMembers would receive those values instead.
            AllMembers.FirstOrDefault(Function(o) o Is MemberObj).Surface = Value
            If MemberObj.Symmetry = Pat_Keywords.TopBottomSymmetry Then
                ' Replace swaps every "PZ" occurrence, so a member from "PZ1" to "PZ4" maps to
                ' "TZ1" to "TZ4". A name without "PZ" is unchanged and resolves back to the edited
                ' member itself.
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "TZ") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "TZ")).Surface = Value
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "SZ") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "SZ")).Surface = Value
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "BZ") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "BZ")).Surface = Value
            ElseIf MemberObj.Symmetry = Pat_Keywords.LeftRightSymmetry Then
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "PJ") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "PJ")).Surface = Value
            ElseIf MemberObj.Symmetry = Pat_Keywords.FrontBackSymmetry Then
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "HG") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "HG")).Surface = Value
            ElseIf MemberObj.Symmetry = Pat_Keywords.OverallSymmetry Then
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "BJ") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "BJ")).Surface = Value
            End If
        ElseIf Attribute = Pat_Keywords.GroupNumber Then
            ' Same lookup by node names as the other non-Surface attributes, with the same four
            ' symmetry branches below.
            AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = MemberObj.StartNode.Name AndAlso o.EndNode.Name = MemberObj.EndNode.Name).GroupNum = Value
            If MemberObj.Symmetry = Pat_Keywords.TopBottomSymmetry Then
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "TZ") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "TZ")).GroupNum = Value
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "SZ") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "SZ")).GroupNum = Value
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "BZ") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "BZ")).GroupNum = Value
            ElseIf MemberObj.Symmetry = Pat_Keywords.LeftRightSymmetry Then
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "PJ") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "PJ")).GroupNum = Value
            ElseIf MemberObj.Symmetry = Pat_Keywords.FrontBackSymmetry Then
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "HG") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "HG")).GroupNum = Value
            ElseIf MemberObj.Symmetry = Pat_Keywords.OverallSymmetry Then
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "BJ") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "BJ")).GroupNum = Value
            End If
        ElseIf Attribute = Pat_Keywords.DesignType Then
            AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = MemberObj.StartNode.Name AndAlso o.EndNode.Name = MemberObj.EndNode.Name).DesignType = Value
            If MemberObj.Symmetry = Pat_Keywords.TopBottomSymmetry Then
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "TZ") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "TZ")).DesignType = Value
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "SZ") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "SZ")).DesignType = Value
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "BZ") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "BZ")).DesignType = Value
            ElseIf MemberObj.Symmetry = Pat_Keywords.LeftRightSymmetry Then
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "PJ") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "PJ")).DesignType = Value
            ElseIf MemberObj.Symmetry = Pat_Keywords.FrontBackSymmetry Then
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "HG") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "HG")).DesignType = Value
            ElseIf MemberObj.Symmetry = Pat_Keywords.OverallSymmetry Then
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "BJ") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "BJ")).DesignType = Value
            End If
        ElseIf Attribute = Pat_Keywords.MemberClass Then
            AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = MemberObj.StartNode.Name AndAlso o.EndNode.Name = MemberObj.EndNode.Name).MClass = Value
            If MemberObj.Symmetry = Pat_Keywords.TopBottomSymmetry Then
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "TZ") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "TZ")).MClass = Value
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "SZ") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "SZ")).MClass = Value
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "BZ") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "BZ")).MClass = Value
            ElseIf MemberObj.Symmetry = Pat_Keywords.LeftRightSymmetry Then
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "PJ") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "PJ")).MClass = Value
            ElseIf MemberObj.Symmetry = Pat_Keywords.FrontBackSymmetry Then
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "HG") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "HG")).MClass = Value
            ElseIf MemberObj.Symmetry = Pat_Keywords.OverallSymmetry Then
                AllMembers.FirstOrDefault(Function(o) o.StartNode.Name = Replace(MemberObj.StartNode.Name, "PZ", "BJ") AndAlso o.EndNode.Name = Replace(MemberObj.EndNode.Name, "PZ", "BJ")).MClass = Value
            End If
        End If

    End Sub

    ''' <summary>
    ''' Pushes a node's FullPLSName onto its mirror nodes. Each symmetry flag is tested on its own,
    ''' so a node with several flags updates several mirrors. The optional panels let the name also
    ''' reach mirrors stored in other panels.
    ''' </summary>
    Public Sub SetFullPLSName(point As Pat_Node, Optional _SameRightIP As Pat_Panel = Nothing, Optional _SameFrontIP As Pat_Panel = Nothing)
        If point.Symmetry.Contains(Pat_Symmetry.LeftRightSym) Then
            ' Left-right mirrors drop every "P" from the name, for example "PZ3" becomes "Z3".
            ' Top-bottom rewrites "Z" as "J" and front-back rewrites "Z" as "G".
            Dim MirrorNode = AllNodes.FirstOrDefault(Function(o) o.Name = Replace(point.Name, "P", ""))
            If MirrorNode IsNot Nothing Then
                ' The last character of FullPLSName is treated as the symmetry suffix and
                ' replaced, so FullPLSName must be non-empty or Remove fails. For example, a name
                ' ending in the top-bottom suffix gets the left-right suffix in its place.
                MirrorNode.FullPLSName = point.FullPLSName.Remove(point.FullPLSName.Length - 1) & Pat_Symmetry.LeftRightSym
            End If
        End If
        If point.Symmetry.Contains(Pat_Symmetry.TopBottomSym) Then
            Dim MirrorNode = AllNodes.FirstOrDefault(Function(o) o.Name = Replace(point.Name, "Z", "J"))
            If MirrorNode IsNot Nothing Then
                MirrorNode.FullPLSName = point.FullPLSName.Remove(point.FullPLSName.Length - 1) & Pat_Symmetry.TopBottomSym
            End If
        End If
        If point.Symmetry.Contains(Pat_Symmetry.FrontBackSym) Then
            Dim MirrorNode = AllNodes.FirstOrDefault(Function(o) o.Name = Replace(point.Name, "Z", "G"))
            If MirrorNode IsNot Nothing Then
                MirrorNode.FullPLSName = point.FullPLSName.Remove(point.FullPLSName.Length - 1) & Pat_Symmetry.FrontBackSym
            End If
        End If
        ' A top-bottom node also names its "P"-less counterpart in the panel passed as
        ' _SameRightIP, using the front-back suffix.
        If _SameRightIP IsNot Nothing AndAlso point.Symmetry.Contains(Pat_Symmetry.TopBottomSym) Then
            Dim MirrorNode = _SameRightIP.AllNodes.FirstOrDefault(Function(o) o.Name = Replace(point.Name, "P", ""))
            If MirrorNode IsNot Nothing Then
                MirrorNode.FullPLSName = point.FullPLSName.Remove(point.FullPLSName.Length - 1) & Pat_Symmetry.FrontBackSym
            End If
        End If
        If _SameFrontIP IsNot Nothing AndAlso point.Symmetry.Contains(Pat_Symmetry.LeftRightSym) Then
            Dim MirrorNode = _SameFrontIP.AllNodes.FirstOrDefault(Function(o) o.Name = Replace(point.Name, "G", ""))
            If MirrorNode IsNot Nothing Then
                ' Here two suffix characters are appended: the left-right suffix, then the overall
                ' suffix if the source already ended with the top-bottom suffix, otherwise the
                ' top-bottom suffix.
                MirrorNode.FullPLSName = point.FullPLSName.Remove(point.FullPLSName.Length - 1) & Pat_Symmetry.LeftRightSym & If(point.FullPLSName.EndsWith(Pat_Symmetry.TopBottomSym), Pat_Symmetry.OverallSym, Pat_Symmetry.TopBottomSym)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Convenience overload that takes the segment ends and division count from a member.
    ''' </summary>
    Public Function UpdateNodesArray(_Member As Pat_Member, Optional CheckFlag As Boolean = False, Optional _CheckUnmodified As Boolean = False) As Pat_Node()
        Return UpdateNodesArray(_Member.StartNode, _Member.EndNode, _Member.Divisions, CheckFlag, _CheckUnmodified)
    End Function
    ''' <summary>
    ''' Returns the nodes lying on the segment, sorted by their fraction of the way from start to
    ''' end. The array is empty when CheckFlag is set and a framework node lies on the segment.
    ''' </summary>
    Public Function UpdateNodesArray(_StartNode As Pat_Node, _EndNode As Pat_Node, _Divisions As Integer, Optional CheckFlag As Boolean = False, Optional _CheckUnmodified As Boolean = False) As Pat_Node()
        Dim Length = _StartNode.Distance(_EndNode), Factor As Decimal
        Dim NodesTable = New Dictionary(Of Decimal, Pat_Node)
        ' Keys are fractions of the length, so the ends sit at 0 and 1. Any node landing on an
        ' existing key replaces that entry.
        NodesTable(0) = _StartNode
        NodesTable(1) = _EndNode
        ' The unmodified snapshot is used only when asked for and non-empty; otherwise the current
        ' nodes are scanned.
        Dim SourceAllNodes = If(_CheckUnmodified And UnModifiedAllNodes.Any, UnModifiedAllNodes, AllNodes)
        For i = 0 To SourceAllNodes.Count - 1
            If Not SourceAllNodes(i).IsGhost AndAlso SourceAllNodes(i).InBetween(_StartNode, _EndNode, False, 0.0016D) Then
                ' With CheckFlag, a single framework node on the segment aborts the whole
                ' collection.
                If SourceAllNodes(i).FrameWorkNode And CheckFlag Then
                    Return (New Pat_Node() {})
                End If
                ' Example: with length 10 and a node 2.5 from the start, the factor is 0.25.
                Factor = _StartNode.Distance(SourceAllNodes(i)) / Length
                ' The stored node is looked up again by name through FindNode, rather than taken
                ' directly from the scanned list.
                NodesTable(Factor) = FindNode(SourceAllNodes(i).Name, Pat_Enums.NodeNameEnum.DefaultName, False)
                ' -1 means no limit. Otherwise scanning stops once Divisions + 1 entries exist,
                ' counting both ends, so Divisions = 3 keeps at most two intermediate nodes.
                If _Divisions <> -1 AndAlso NodesTable.Count = _Divisions + 1 Then
                    Exit For
                End If
            End If

        Next
        Dim Keys = NodesTable.Keys.ToList
        ' Ascending fractions give the start-to-end order of the returned array.
        Keys.Sort()
        Dim Nodes(Keys.Count - 1) As Pat_Node
        For i = 0 To Keys.Count - 1
            Nodes(i) = NodesTable(Keys(i))
        Next
        Return Nodes
    End Function
    ''' <summary>
    ''' Classifies a node, or the segment SNode to ENode, as lying on one side of a reference plane
    ''' or on it. The plane passes through A, B and C, and its normal (Delta1, Delta2, Delta3) is
    ''' the cross product of AB and AC.
    ''' </summary>
    Public Function GetDirection(SNode As Pat_Node, Optional ENode As Pat_Node = Nothing) As String
        'A (X1, Y1, Z1) B(X2, Y2, Z2) C(X3, Y3, Z3)
        Dim X1 As Decimal, X2 As Decimal, X3 As Decimal
        Dim Y1 As Decimal, Y2 As Decimal, Y3 As Decimal
        Dim Z1 As Decimal, Z2 As Decimal, Z3 As Decimal
        'It is possible to find the plan equation from  3 points not placed on the same line by means of Cartesian equation of it are (x-x1)*Delta1+(y-y1)*Delta2+(z-z1)*Delta3=0 where Delta1, Delta2 and Delta3 are determinants obtained by the matrix components of the vectors of the straight. Given three points not collinear A B e C, we can build the two vectors having as components the coordinates of the Points as follows: BC [X3-X2 Y3-Y2 Z3-Z2) and AB [X3-X1 Y3-Y1 Z3-Z1]. Determinant of the plan are:
        'Delta1=(Y2-Y1)*(Z3-Z1)-(Y3-Y1)*(Z2-Z1)
        'Delta2=(Z2-Z1)*(X3-X1)-(X2-X1)*(Z3-Z1)
        'Delta3=(X2-X1)*(Y3-Y1)-(Y2-Y1)*(X3-X1)
        'Cartesian equation of the Plan casts is: (x-X1)*Delta1 + (y-Y1)*Delta2 + (z-Z1)*Delta3 = 0
        X1 = BasicNodes(0).x : Y1 = BasicNodes(0).y : Z1 = BasicNodes(0).z
        If PanelType = Pat_PanelsType.Body Then        'There are cases where for the X1, Y1, Z1 values we need to get them from BasicNodes(2) otherwise we have Pat_Math problem as the cutting model command is adding the error
            If If(IsAuxilary, BasicNodes(0).y < BasicNodes(2).y, BasicNodes(0).x > BasicNodes(2).x) Then
                X1 = BasicNodes(2).x : Y1 = BasicNodes(2).y : Z1 = BasicNodes(2).z
            End If
        End If
        If PanelType = Pat_PanelsType.Roof Then
            ' For roofs, B is a point above the origin, which makes the plane vertical through the
            ' origin and A. For example, A = (2, 3, z) gives the normal (3, -2, 0) and a constant
            ' of 0.
            X2 = 0 : Y2 = 0 : Z2 = Z1 + 1
        Else
            X2 = BasicNodes(1).x : Y2 = BasicNodes(1).y : Z2 = BasicNodes(1).z
        End If

        ' Because C shares A's Z, AC is horizontal.
        X3 = 0 : Y3 = 0 : Z3 = Z1 ' So they are on the same plan in respect of Z value.
        Dim Delta1 As Decimal = (Y2 - Y1) * (Z3 - Z1) - (Y3 - Y1) * (Z2 - Z1)
        Dim Delta2 As Decimal = (Z2 - Z1) * (X3 - X1) - (X2 - X1) * (Z3 - Z1)
        Dim Delta3 As Decimal = (X2 - X1) * (Y3 - Y1) - (Y2 - Y1) * (X3 - X1)
        ' Evaluating the normal at A gives the constant, so any point's value minus it is zero on
        ' the plane and its sign shows the side.
        Dim ConstantPart As Decimal = X1 * Delta1 + Y1 * Delta2 + Z1 * Delta3
        Dim SValue As Decimal = (SNode.x * Delta1 + SNode.y * Delta2 + SNode.z * Delta3) - ConstantPart
        Dim EValue As Decimal
        ' When ENode is omitted, EValue keeps the Decimal default of 0, so the result rests on
        ' SValue alone.
        If ENode IsNot Nothing Then EValue = (ENode.x * Delta1 + ENode.y * Delta2 + ENode.z * Delta3) - ConstantPart
        ' Both ends lie within 0.00002 of the plane, so the result is MidDirection, and so is a
        ' lone SNode on the plane.
        If Pat_Math.EqualApprox(SValue, 0, 0.00002D) And Pat_Math.EqualApprox(EValue, 0, 0.00002D) Then
            'General case if you round at four decimal number you get 0 in SV or EV.
            Return Pat_Keywords.MidDirection
        ElseIf Not Pat_Math.EqualApprox(SValue, 0, 0.00002D) And Not Pat_Math.EqualApprox(EValue, 0, 0.00002D) Then
            ' Both ends are on the same side. A negative side gives East for LegCorner 0, 2 or 4
            ' and West otherwise; the positive branch below is the reverse.
            If Math.Round(SValue, 4) < 0 And Math.Round(EValue, 4) < 0 Then
                Return If(LegCorner = 0 Or LegCorner = 2 Or LegCorner = 4, Pat_Keywords.EastDirection, Pat_Keywords.WestDirection)
            ElseIf Math.Round(SValue, 4) > 0 And Math.Round(EValue, 4) > 0 Then
                Return If(LegCorner = 0 Or LegCorner = 2 Or LegCorner = 4, Pat_Keywords.WestDirection, Pat_Keywords.EastDirection)
            ElseIf Math.Abs(SValue) > Math.Abs(EValue) Then
                ' The ends straddle the plane, and the end farther from it decides the side. For
                ' example, SValue = -3 and EValue = 1 with LegCorner 2 gives East.
                If LegCorner = 0 Or LegCorner = 2 Or LegCorner = 4 Then
                    Return If(Math.Round(SValue, 4) < 0, Pat_Keywords.EastDirection, Pat_Keywords.WestDirection)
                Else
                    Return If(Math.Round(SValue, 4) < 0, Pat_Keywords.WestDirection, Pat_Keywords.EastDirection)
                End If
            ElseIf Math.Abs(SValue) < Math.Abs(EValue) Then
                If LegCorner = 0 Or LegCorner = 2 Or LegCorner = 4 Then
                    Return If(Math.Round(EValue, 4) < 0, Pat_Keywords.EastDirection, Pat_Keywords.WestDirection)
                Else
                    Return If(Math.Round(EValue, 4) < 0, Pat_Keywords.WestDirection, Pat_Keywords.EastDirection)
                End If
            Else
                ' Ends equally far on opposite sides count as the middle.
                Return Pat_Keywords.MidDirection
            End If

        Else
            ' Exactly one end is on the plane, so the other end's sign decides. For example, ENode
            ' omitted and SValue = -0.5 gives East for LegCorner 0, 2 or 4.
            If LegCorner = 0 Or LegCorner = 2 Or LegCorner = 4 Then
                Return If(Math.Round(SValue, 4) < 0 Or Math.Round(EValue, 4) < 0, Pat_Keywords.EastDirection, Pat_Keywords.WestDirection)
            Else
                Return If(Math.Round(SValue, 4) < 0 Or Math.Round(EValue, 4) < 0, Pat_Keywords.WestDirection, Pat_Keywords.EastDirection)
            End If
        End If
    End Function

End Class
