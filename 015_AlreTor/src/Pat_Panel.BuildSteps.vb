' Fields and steps of Pat_Panel that its files use.

Partial Public Class Pat_Panel
    ' The three nodes of the inclined three-point peak plane and the nodes picked for it.
    Private Ip3NodeA As Pat_Node
    Private Ip3NodeB As Pat_Node
    Private Ip3NodeTop As Pat_Node
    Private Ip3StartNode As Pat_Node
    Private Ip3PeakNode As Pat_Node
    Private Ip3MidNode As Pat_Node
    ' Point numbers (as text) of the three-point peak edge, whose node names take the sEd suffix.
    Private Ip3EdgePoints As New List(Of String)
    ' Set False while CreateBasicNodes runs and True once it has built every basic node.
    Private CreateBasNode As Boolean
    ' The member-number separator of the panel text; a global namespace MS would hide the imported
    ' Pat_Common.MS, so the class names it.
    Private Const MS As String = Pat_Common.MS

    ''' <summary>
    ''' Number of member records read from the panel text (MemData holds 0 to this count).
    ''' </summary>
    Private ReadOnly Property MaxMemNum As Integer
        Get
            Return _MemberCount
        End Get
    End Property

    ''' <summary>
    ''' A closed section is a panel whose basic nodes close on themselves: its first and last basic
    ''' nodes are the same point.
    ''' </summary>
    Private ReadOnly Property IsClosedSection As Boolean
        Get
            Return BasicNodes IsNot Nothing AndAlso BasicNodes.Count > 2 AndAlso BasicNodes(0).IsEqual(BasicNodes(BasicNodes.Count - 1), 0.00002D)
        End Get
    End Property
End Class

''' <summary>
''' Which end of a member a thickness or vertical offset is computed for.
''' </summary>
Friend NotInheritable Class memEndPoint
    Public Shared ReadOnly Property StartPoint As String = hd.ij.ea()
    Public Const EndPoint As String = "End"
End Class

Partial Public Class Pat_Panel

    ''' <summary>
    ''' Lines of this panel's pattern in the panel library file: name, shape, type, then the data
    ''' blocks. The library is read once into PanelLibraryCache.
    ''' </summary>
    Private Function ReadPatternFile(ByVal FilePath As String) As String()
        Dim lines As String() = Nothing
        If Not PanelLibraryCache.TryGetPanel(FilePath, Me.PanelPattern, lines) Then
            PanelLibraryCache.Reload(FilePath)
            lines = PanelLibraryCache.GetPanel(FilePath, Me.PanelPattern)
        End If
        Return lines
    End Function

    ' The steps that build a panel from its pattern text, in the order CreateGeometry runs them.
    Private Sub BuildNodes()
        CreateNodesFromNodeData()
    End Sub

    Private Sub BuildMembers()
        CreateMembers()
    End Sub

    Private Sub BuildSurfaces()
        SetAllNodesSurfaces()
    End Sub

    ''' <summary>
    ''' Reads the effective-length factors of every member from the effective-length block.
    ''' </summary>
    Private Sub AddEffectiveLength()
        If Me.EffecLenData Is Nothing Then Exit Sub
        For Each member As Pat_Member In Me.Members.ToList()
            If member Is Nothing Then Continue For
            ReadEffectiveLengFacVariableAnalysis(member, Me.EffecLenData, member.StartNode, member.EndNode)
        Next
    End Sub

    Private Sub BuildSubMembers()
        CreatePartnerMembers()
    End Sub

    Private Sub BuildViews()
        CreateViews()
    End Sub

    Private Sub BuildIFCMembers()
        AssignFlangeDirections()
    End Sub

    Private Sub BuildEffectiveLengths()
        FixEffectiveLength()
    End Sub

    Private Sub AddEffectiveLength(ByRef _Member As Pat_Member, ByVal _EffecLenData As String(), ByVal _StartNode As Pat_Node, ByVal _EndNode As Pat_Node)
        ReadEffectiveLengFacVariableAnalysis(_Member, _EffecLenData, _StartNode, _EndNode)
    End Sub

    ''' <summary>
    ''' Fills the node arrays of the members (start, division nodes, end).
    ''' </summary>
    Private Sub FillNodes()
        For Each member As Pat_Member In Me.Members
            If member Is Nothing OrElse member.StartNode Is Nothing OrElse member.EndNode Is Nothing Then Continue For
            member.OrderNodesArray = UpdateNodesArray(member)
        Next
    End Sub

    Private Sub InitializeArm(ByVal _Arm As Pat_Arm)
        CreateBasicNodes(_Arm)
    End Sub

    ''' <summary>
    ''' Members of a redundant class are taken out of the panel (the Red option is off).
    ''' </summary>
    Private Sub RemoveRedundantMembers()
        Dim isRedundant = Function(m As Pat_Member) m IsNot Nothing AndAlso InStr(If(m.MClass, ""), BaseOperationContract.SectionMark.Redundant_Member_Labeling_Marker) > 0
        Members.RemoveAll(Function(m) isRedundant(m))
        AllMembers.RemoveAll(Function(m) isRedundant(m))
        Dim redundantIFC = IFC_Members.Where(Function(m) isRedundant(m)).ToList()
        For Each m In redundantIFC
            IFC_Members.Remove(m)
        Next
    End Sub

    ''' <summary>
    ''' A member on an edge of the inclined three-point plane is mirrored only about the plane's
    ''' axis.
    ''' </summary>
    Private Shared Function AdjustSymmetry(ByVal _Symmetry As String, ByVal _Axis As Char) As String
        If _Axis = ControlChars.NullChar Then Return _Symmetry
        Return If(_Symmetry = SymmetryXY OrElse _Symmetry = SymmetryFull, CStr(_Axis), _Symmetry)
    End Function

    ''' <summary>
    ''' Mirroring about the inclined-plane axis swaps an X symmetry for Y and Y for X.
    ''' </summary>
    Private Shared Function ReverseSymmAxisSymm(ByVal _Symmetry As String, ByVal _Axis As Char) As String
        If _Axis = ControlChars.NullChar Then Return _Symmetry
        If _Symmetry = SymmetryX Then Return SymmetryY
        If _Symmetry = SymmetryY Then Return SymmetryX
        Return _Symmetry
    End Function

    ''' <summary>
    ''' Record fields beyond the fixed ones: field 13, when present, is the connector tag.
    ''' </summary>
    Private Shared Sub ApplyMemberData(ByVal _Member As Pat_Member, ByVal _Data As String)
        If _Member Is Nothing OrElse _Data Is Nothing Then Exit Sub
        Dim fields As String() = Split(_Data, SP)
        If fields.Length > 13 Then _Member.PG_EffecLenType = fields(13)
    End Sub

    ''' <summary>
    ''' Three-point body slope: the slope ratios are taken over as they are read.
    ''' </summary>
    Private Sub ChangeBodySlopeRatiosForThreePoint(ByVal ReferencePoint As String, ByVal FacePointIndex As Integer)
        Dim before As New List(Of String), after As New List(Of String)
        AdjustSlopeChangeRatios(FacePointIndex - 1, ReferencePoint, ReferencePoint.Split(","c), before, after, Nothing)
    End Sub

    ''' <summary>
    ''' The line text holds two points as six comma separated numbers; True when the point lies on
    ''' the segment between them.
    ''' </summary>
    Private Shared Function IsPointOnLine(ByVal point As Point3, ByVal inp_str As String) As Boolean
        If point Is Nothing OrElse String.IsNullOrWhiteSpace(inp_str) Then Return False
        Dim values = inp_str.Split(New Char() {","c, ";"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
        If values.Length < 6 Then Return False
        Dim n(5) As Decimal
        For i As Integer = 0 To 5
            If Not Decimal.TryParse(values(i), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, n(i)) Then Return False
        Next
        Dim startNode As New Pat_Node With {.x = n(0), .y = n(1), .z = n(2)}
        Dim endNode As New Pat_Node With {.x = n(3), .y = n(4), .z = n(5)}
        Dim node As New Pat_Node With {.x = point.x, .y = point.y, .z = point.z}
        Return node.InBetween(startNode, endNode, True)
    End Function

    ''' <summary>
    ''' Extent of the panel's real nodes (ghost nodes left out).
    ''' </summary>
    Private Function GetNodeExtent(ByRef minX As Decimal, ByRef maxX As Decimal, ByRef minY As Decimal, ByRef maxY As Decimal) As Boolean
        Dim nodes = AllNodes.Where(Function(n) n IsNot Nothing AndAlso Not n.IsGhost).ToList()
        If Not nodes.Any() Then Return False
        minX = nodes.Min(Function(n) n.x) : maxX = nodes.Max(Function(n) n.x)
        minY = nodes.Min(Function(n) n.y) : maxY = nodes.Max(Function(n) n.y)
        Return True
    End Function

    ''' <summary>
    ''' A point is on the left, right, back or front connection side when it lies on that edge of
    ''' the panel (least x, greatest x, greatest y, least y).
    ''' </summary>
    Private Function IsOnConnectionSide(ByVal point As Point3, ByVal side As String) As Boolean
        Dim minX, maxX, minY, maxY As Decimal
        If point Is Nothing OrElse Not GetNodeExtent(minX, maxX, minY, maxY) Then Return False
        Const tol As Decimal = 0.00002D
        Select Case side
            Case LCA, S_LCA : Return Math.Abs(point.x - minX) <= tol
            Case RCA, S_RCA : Return Math.Abs(point.x - maxX) <= tol
            Case BCA, S_BCA : Return Math.Abs(point.y - maxY) <= tol
            Case FCA, S_FCA : Return Math.Abs(point.y - minY) <= tol
        End Select
        Return False
    End Function

    Private Function CAConnectionCondition(ByVal node As Pat_Node, ByVal side As String) As Boolean
        Return node IsNot Nothing AndAlso Not node.IsGhost AndAlso IsOnConnectionSide(New Point3(node.x, node.y, node.z, String.Empty), side)
    End Function

    ''' <summary>
    ''' An inner point connects to no side of the panel.
    ''' </summary>
    Private Function IPConnectionCondition(ByVal node As Pat_Node) As Boolean
        If node Is Nothing OrElse node.IsGhost Then Return False
        Return Not ({LCA, RCA, BCA, FCA}.Any(Function(side) CAConnectionCondition(node, side)))
    End Function
End Class

Partial Public Class Pat_View
    ''' <summary>
    ''' Width of the view window (the views the panel draws at full size have 1000).
    ''' </summary>
    Public Property Width As Decimal

    Public Function NodeOnViewPlane(ByVal PNode As Pat_Node) As Boolean
        If PNode Is Nothing Then Return False
        CalculateConstants()
        Return NodeViewCheck(PNode)
    End Function
End Class

Partial Public Class Pat_Node
    Public Function SameLocation(ByVal other As Pat_Node) As Boolean
        Return other IsNot Nothing AndAlso IsEqual(other)
    End Function
End Class
