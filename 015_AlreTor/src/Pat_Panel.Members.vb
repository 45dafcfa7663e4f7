' Turns each delimited record in MemData into a Pat_Member, resolves its end nodes through
' FindNode or the symmetry lookups, and appends the result to Members. While walking the records,
' it also adds reference views to Views the first time a member meets a surface and panel-type
' condition; local Seq flags keep each kind of view to one per call. Face2 records also produce an
' inside member built on the face points, and crossing records also produce a rear member. Every
' member is cut into submembers along its ordered node array, and every member and submember goes
' through CreateSymmetryMembers. Open sections then have their member lists sorted.
Imports Mapping
Imports AlreTor.CommonCatalogs

Partial Public Class Pat_Panel
    Inherits PanelsInfo

    ''' <summary>
    ''' Reads MemData(1) through MemData(MaxMemNum) and only appends to Members and Views; nothing
    ''' is cleared first, so both collections grow on top of whatever they already hold.
    ''' </summary>
    Private Sub CreateMembers()
        ' Create Pat_Member from the member data:
        Dim Seq1, Seq2, Seq3, Seq4, Seq5, Seq6 As Integer
        ' Number of the rear member created for a crossing record (outside and inside), handed to
        ' CreateSymmetryMembers for the front member; NoNode means there is no rear partner.
        Dim MemRearNum, InsideMemRearNum As String
        ' Each record is SP-separated: field 0 holds MS-separated member numbers, 1 the creation
        ' type, 2 and 3 the end node names, 4 the divisions, 5 the face, 6 the symmetry, 7 the
        ' class, 8 the design type, 9 the group, 10 the surface, and 11 and 12 the crossing nodes.
        For MemNum = 1 To MaxMemNum
            ' The swapped record is written back into MemData, so every later Split in this pass
            ' and any later reader sees the X/Y-swapped text.
            If ReplaceXYSymm Then MemData(MemNum) = Replace_X_Y_Symmetry(MemData(MemNum))
            Dim CrossP1Line, CrossP2Line As String
            Dim Mem As New Pat_Member
            ' Filled only for Face2 records; otherwise this fresh object is discarded at the end
            ' of the iteration.
            Dim InsidePanel As New Pat_Member
            With Mem
                ' Field 0 can hold several numbers (one per division, plus rear and inside
                ' numbers); the whole member takes the first.
                .MemberNum = Split(Split(MemData(MemNum), SP)(0), MS)(0)   ' take the first member number 
                .CreationType = Split(MemData(MemNum), SP)(1)
                Dim Node1Line = Split(MemData(MemNum), SP)(2)
                Dim Node2Line = Split(MemData(MemNum), SP)(3)
                .Symmetry = Split(MemData(MemNum), SP)(6)
                .Surface = Split(MemData(MemNum), SP)(10)

                Dim CurrentNode1, CurrentNode2 As Pat_Node

                ' When Arm is Nothing, the null-conditional yields no value and the Else branch
                ' runs. Mirrored arms take their ends from the symmetry node of the named node: X
                ' symmetry for auxiliary panels, Y otherwise. Nodes on a surface containing
                ' BodySurface are never mirrored.
                If Arm?.IsMirrored AndAlso Not .Surface.Contains(BodySurface) Then
                    If IsAuxilary Then
                        .StartNode = Get_XSymmetryNode(Node1Line)
                    Else
                        .StartNode = Get_YSymmetryNode(Node1Line)
                    End If
                    ' A symmetry result without a Name counts as not found, and the plain node of
                    ' that name is used instead.
                    If .StartNode.Name Is Nothing Then .StartNode = FindNode(Node1Line, Pat_Enums.NodeNameEnum.DefaultName, False)
                    If IsAuxilary Then
                        .EndNode = Get_XSymmetryNode(Node2Line)
                    Else
                        .EndNode = Get_YSymmetryNode(Node2Line)
                    End If
                    If .EndNode.Name Is Nothing Then .EndNode = FindNode(Node2Line, Pat_Enums.NodeNameEnum.DefaultName, False)
                Else
                    ' Three-point inclined peak: FindNode is called here with True, unlike the
                    ' lookups below, and the nodes are only used to classify the member before the
                    ' final lookup.
                    If IsThreePointInclinedPeak Then
                        CurrentNode1 = FindNode(Node1Line, Pat_Enums.NodeNameEnum.DefaultName, True)
                        CurrentNode2 = FindNode(Node2Line, Pat_Enums.NodeNameEnum.DefaultName, True)
                        ' Both ends must lie on the same peak edge (A–Top or B–Top), within a
                        ' tolerance of 0.00002, for the symmetry to be re-based on Ip3Axis. And/Or
                        ' do not short-circuit, so all four InBetween tests run.
                        If (CurrentNode1.InBetween(Ip3NodeA, Ip3NodeTop, True, 0.00002D) And CurrentNode2.InBetween(Ip3NodeA, Ip3NodeTop, True, 0.00002D)) Or (CurrentNode1.InBetween(Ip3NodeB, Ip3NodeTop, True, 0.00002D) And CurrentNode2.InBetween(Ip3NodeB, Ip3NodeTop, True, 0.00002D)) Then
                            .Symmetry = AdjustSymmetry(.Symmetry, Ip3Axis)
                        ElseIf CurrentNode1.IsNodeOnThreePointPlane(Ip3NodeA, Ip3NodeTop, Ip3NodeB, False) And CurrentNode2.IsNodeOnThreePointPlane(Ip3NodeA, Ip3NodeTop, Ip3NodeB, False) Then
                            ' A member with both ends in the A–Top–B plane (but not on one edge)
                            ' is dropped entirely: no member, submembers or views come from this
                            ' record.
                            Continue For
                        End If

                        'Duplicates in Edge distance points just branch out
                        Dim StartPointNumber As Integer = ExtractNumber(Node1Line)
                        ' Not binds looser than =, so this test reads Not (Contains = False),
                        ' which is the same test as the one for the end point. For example, with
                        ' start "12" listed in Ip3EdgePoints, Node1Line becomes "12" & sEd, and
                        ' the edge-distance duplicate node is used.
                        If Not Ip3EdgePoints.Contains(CStr(StartPointNumber)) = False Then Node1Line = CStr(StartPointNumber) & sEd
                        Dim EndPointNumber As Integer = ExtractNumber(Node2Line)
                        If Ip3EdgePoints.Contains(CStr(EndPointNumber)) = True Then Node2Line = CStr(EndPointNumber) & sEd
                    End If
                    ' Mem is the With object, so this sets the same StartNode as the mirrored
                    ' branch would.
                    Mem.StartNode = FindNode(Node1Line, Pat_Enums.NodeNameEnum.DefaultName, False)
                    Mem.EndNode = FindNode(Node2Line, Pat_Enums.NodeNameEnum.DefaultName, False)
                End If

                ' Runs after the end nodes are set and before fields 4–9 are read, so the
                ' assignments just below override anything ApplyMemberData puts into those
                ' properties.
                ApplyMemberData(Mem, MemData(MemNum))
                ' CInt throws if field 4 is not numeric; the value later decides how many
                ' submembers are cut from OrderNodesArray.
                .Divisions = CInt(Split(MemData(MemNum), SP)(4))
                .Face = Split(MemData(MemNum), SP)(5)
                .MClass = Split(MemData(MemNum), SP)(7)
                .DesignType = Split(MemData(MemNum), SP)(8)
                ' With WithoutRed set, a member split into two or more divisions always gets
                ' design type "X", whatever field 8 says.
                If WithoutRed AndAlso .Divisions > 1 Then .DesignType = "X"
                .GroupNum = CInt(Split(MemData(MemNum), SP)(9))


                ' adding Views in case of the for than one type of panel (1st type eg for outside and 2nd for INSIDE view)
                If Not IsClosedSection Then
                    ' InStr returning 1 means PanelType starts with AddDistanceX. BasicNodes(0)
                    ' and (1) are read below, so more than two basic nodes are required.
                    If InStr(PanelType, AddDistanceX) = 1 And BasicNodes.Count > 2 Then
                        Dim Pt = Pat_Math.ComputeCrossPoint(FindNode(A10, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(A20, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(A30, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(A40, Pat_Enums.NodeNameEnum.DefaultName, False))
                        ' An active-surface member lying wholly at or below the crossing height
                        ' Pt.z yields the left view. A member exactly at Pt.z matches this branch
                        ' first, and one that straddles Pt.z yields neither view.
                        If .Surface = ActivePanelsurface And .StartNode.z <= Pt.z And .EndNode.z <= Pt.z And Seq2 = 0 Then
                            Seq2 = 1
                            ' SNum is taken before Add, so it equals the index the new view will
                            ' occupy in Views.
                            Views.Add(New Pat_View() With {.Point1 = BasicNodes(0), .Point2 = Pt, .Point3 = Pat_Math.ComputeCrossPoint(FindNode(A10, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(A3Z, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(A30, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(A4Z, Pat_Enums.NodeNameEnum.DefaultName, False)), .Name = "LeftView", .SNum = Views.Count})
                            ' The mapping lists, point by point, the node names each view point
                            ' was built from, in the same order as Point1, Point2 and Point3;
                            ' Views(Views.Count - 1) is the view just added.
                            Views(Views.Count - 1).SetMapping(NodeMapping.Create(BasicNodes(0).Name), NodeMapping.Create(A10, A20, A30, A40, NoNode), NodeMapping.Create(A10, A3Z, A30, A4Z, NoNode))
                        ' Mirror case of the left view: a member wholly at or above Pt.z starts at
                        ' BasicNodes(1) and reverses the direction.
                        ElseIf .Surface = ActivePanelsurface And .StartNode.z >= Pt.z And .EndNode.z >= Pt.z And Seq3 = 0 Then
                            Seq3 = 1
                            Views.Add(New Pat_View() With {.Point1 = BasicNodes(1), .Point2 = Pt, .Point3 = Pat_Math.ComputeCrossPoint(FindNode(A10, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(A3Z, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(A30, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(A4Z, Pat_Enums.NodeNameEnum.DefaultName, False)), .Name = "RightView", .ReverseDirection = True, .SNum = Views.Count})
                            Views(Views.Count - 1).SetMapping(NodeMapping.Create(BasicNodes(1).Name), NodeMapping.Create(A10, A20, A30, A40, NoNode), NodeMapping.Create(A10, A3Z, A30, A4Z, NoNode))
                        End If
                    Else
                        ' The first active-surface member picks a single view by PanelType. Seq1
                        ' is set even when the chosen branch adds no view, so no later member
                        ' retries.
                        If .Surface = ActivePanelsurface And Seq1 = 0 Then
                            Seq1 = 1
                            If PanelType = Prefix Then
                                ' The two top points sit on the axes at half the top width: with
                                ' TopWidthY = 4 and TopHeightZ = 10, the first is (0, −2, 10),
                                ' tagged with direction A1X.
                                Views.Add(New Pat_View(New Pat_Node(BasicNodes(2), BasicNodes(3)), New Pat_Node(0, -TopWidthY / 2, TopHeightZ, 1) With {.Direction = A1X}, New Pat_Node(-TopWidthX / 2, 0, TopHeightZ, 1) With {.Direction = A1Y}, 0, True) With {.Name = ActivePanelsurface})
                                Views(Views.Count - 1).SetMapping(NodeMapping.Create(BasicNodes(2).Name, BasicNodes(3).Name), NodeMapping.Create(A30, A20), NodeMapping.Create(A30, A3Z))
                            ElseIf PanelType = CoreVersion Then
                                Dim TopPoint = New Pat_Node(0, -TopWidthY / 2, TopHeightZ, 1) With {.Direction = A1X}
                                Dim TopPointvertical = New Pat_Node(-TopWidthX / 2, 0, TopHeightZ, 1) With {.Direction = A1Y}
                                ' With a body slope node present, two views replace the single
                                ' one: the slope face seen from BasicNodes(0), then a partial view
                                ' from the point built from the slope pair up to the top points.
                                If BodySlopeNode <> NoNode Then
                                    Dim SlopeNode As Pat_Node = FindNode(BodySlopeNode, Pat_Enums.NodeNameEnum.DefaultName, False)
                                    Dim SlopeFaceNode As Pat_Node = FindNode(BodySlopeFaceNode, Pat_Enums.NodeNameEnum.DefaultName, False)
                                    Views.Add(New Pat_View(BasicNodes(0), SlopeNode, SlopeFaceNode, 0, True) With {.Name = ActiveBodySlopeView, .SNum = Views.Count})
                                    Views(Views.Count - 1).SetMapping(NodeMapping.Create(BasicNodes(0).Name), NodeMapping.Create(SlopeNode.Name), NodeMapping.Create(SlopeFaceNode.Name))
                                    Views.Add(New Pat_View(New Pat_Node(SlopeNode, SlopeFaceNode), TopPoint, TopPointvertical, 0, True) With {.Name = BodySlopePartialView, .SNum = Views.Count})
                                    Views(Views.Count - 1).SetMapping(NodeMapping.Create(SlopeNode.Name, SlopeFaceNode.Name), NodeMapping.Create(A30, A20), NodeMapping.Create(A30, A3Z))
                                Else
                                    Views.Add(New Pat_View(BasicNodes(0), TopPoint, TopPointvertical, 0, True) With {.Name = ActivePanelsurface})
                                    Views(Views.Count - 1).SetMapping(NodeMapping.Create(BasicNodes(0).Name), NodeMapping.Create(A30, A20), NodeMapping.Create(A30, A3Z))
                                End If
                            ElseIf PanelType = BaseVersion Then
                                ' Same layout as CoreVersion, but with base dimensions,
                                ' BasicNodes(1), A10/A40 mappings and reversed direction.
                                Dim BaseVertexPoint = New Pat_Node(0, -BaseWidthY / 2, BaseHeightZ, 1) With {.Direction = A1X}
                                Dim BaseVertexPointvertical = New Pat_Node(-BaseWidthX / 2, 0, BaseHeightZ, 1) With {.Direction = A1Y}
                                If BodySlopeNode <> NoNode Then
                                    Dim SlopeNode As Pat_Node = FindNode(BodySlopeNode, Pat_Enums.NodeNameEnum.DefaultName, False)
                                    Dim SlopeFaceNode As Pat_Node = FindNode(BodySlopeFaceNode, Pat_Enums.NodeNameEnum.DefaultName, False)
                                    Views.Add(New Pat_View(BasicNodes(1), SlopeNode, SlopeFaceNode, 0, True) With {.Name = ActiveBodySlopeView, .SNum = Views.Count, .ReverseDirection = True})
                                    Views(Views.Count - 1).SetMapping(NodeMapping.Create(BasicNodes(1).Name), NodeMapping.Create(SlopeNode.Name), NodeMapping.Create(SlopeFaceNode.Name))
                                    Views.Add(New Pat_View(New Pat_Node(SlopeNode, SlopeFaceNode), BaseVertexPoint, BaseVertexPointvertical, 0, True) With {.Name = BodySlopePartialView, .SNum = Views.Count, .ReverseDirection = True})
                                    Views(Views.Count - 1).SetMapping(NodeMapping.Create(SlopeNode.Name, SlopeFaceNode.Name), NodeMapping.Create(A10, A40), NodeMapping.Create(A10, A4Z))
                                Else
                                    Views.Add(New Pat_View(BasicNodes(1), BaseVertexPoint, BaseVertexPointvertical, 0, True) With {.Name = ActivePanelsurface, .ReverseDirection = True})
                                    Views(Views.Count - 1).SetMapping(NodeMapping.Create(BasicNodes(1).Name), NodeMapping.Create(A10, A40), NodeMapping.Create(A10, A4Z))
                                End If
                            ElseIf PanelType = OpeningPrefix Then
                                ' Inside the initializer the dot refers to the new view; for leg
                                ' corners 1 and 4 the direction flag is negated, and for the
                                ' others it is kept.
                                Views.Add(New Pat_View(BasicNodes(0), BasicNodes(2), BasicNodes(3), 0, True) With {.Name = ActivePanelsurface, .ReverseDirection = If(PanelType = OpeningPrefix AndAlso (LegCorner = 1 Or LegCorner = 4), Not .ReverseDirection, .ReverseDirection)})
                                Views(Views.Count - 1).SetMapping(NodeMapping.Create(BasicNodes(0).Name), NodeMapping.Create(BasicNodes(2).Name), NodeMapping.Create(BasicNodes(3).Name))
                            Else
                                ' Only members from earlier records are in Members at this point.
                                ' If none lies on Surface4 yet, no view is added, and Seq1 still
                                ' blocks later tries.
                                For M = 0 To Members.Count - 1
                                    If Members(M).Surface = Surface4 Then
                                        Dim View As Pat_View = New Pat_View
                                        ' Orders the ends by height so that Point1 is the lower
                                        ' one; when both heights are equal, EndNode becomes
                                        ' Point1.
                                        If Members(M).StartNode.z < Members(M).EndNode.z Then
                                            View.Point1 = Members(M).StartNode
                                            View.Point2 = Members(M).EndNode
                                        Else
                                            View.Point1 = Members(M).EndNode
                                            View.Point2 = Members(M).StartNode
                                        End If
                                        ' Point3 is the face-side counterpart of the upper end,
                                        ' found through its FacePoint name.
                                        View.Point3 = FindNode(View.Point2.FacePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                                        View.Name = ActivePanelsurface
                                        View.SNum = Views.Count
                                        View.SetMapping(NodeMapping.Create(View.Point1.Name), NodeMapping.Create(View.Point2.Name), NodeMapping.Create(View.Point3.Name))
                                        Views.Add(View)
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' Skipped when an earlier view already set Seq1, or for a three-point peak
                    ' whose middle prefix is the base vertical one.
                    If PanelType = TrapezoidalPrefix And Seq1 = 0 And Not (IsThreePointInclinedPeak And Ip3MidPrefix = BaseVertikalPrefix) Then
                        Seq1 = 1
                        ' Auxiliary panels take A40 as the third point, the others A4Z.
                        Views.Add(New Pat_View() With {.Point1 = FindNode(A30, Pat_Enums.NodeNameEnum.DefaultName, False), .Point2 = FindNode(A10, Pat_Enums.NodeNameEnum.DefaultName, False), .Point3 = If(IsAuxilary, FindNode(A40, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(A4Z, Pat_Enums.NodeNameEnum.DefaultName, False)), .Name = VerticalView, .SNum = Views.Count})
                    End If

                    ' InStr returns a position and And is bitwise here, so the result is nonzero
                    ' exactly when PanelType contains ArmSlopePrefix and Seq6 is still 0; AndAlso
                    ' then treats nonzero as True.
                    If .Surface = ArmSurface AndAlso (InStr(PanelType, ArmSlopePrefix) And (Seq6 = 0)) Then
                        Seq6 = 1
                        Views.Add(New Pat_View() With {.Point1 = New Pat_Node(-BaseWidthX / 2, 0, BaseHeightZ, 1), .Point2 = FindNode(ArmSlopePoint, Pat_Enums.NodeNameEnum.DefaultName, False), .Point3 = FindNode(ArmSlopeV2, Pat_Enums.NodeNameEnum.DefaultName, False), .Name = ArmSurface, .SNum = Views.Count})
                        Views(Views.Count - 1).SetMapping(NodeMapping.Create(A10, A4Z), NodeMapping.Create(ArmSlopePoint), NodeMapping.Create(ArmSlopeV2))
                        ' Kinked panels with a nonzero kink height get a second arm view, started
                        ' from the top half-width point instead of the base one.
                        If PanelType = KinkedPrefix And KinkHeight <> 0 Then
                            Views.Add(New Pat_View() With {.Point1 = New Pat_Node(-TopWidthX / 2, 0, TopHeightZ, 1), .Point2 = FindNode(ArmSlopePoint, Pat_Enums.NodeNameEnum.DefaultName, False), .Point3 = FindNode(ArmSlopeV2, Pat_Enums.NodeNameEnum.DefaultName, False), .Name = ArmSurface, .SNum = Views.Count})
                            Views(Views.Count - 1).SetMapping(NodeMapping.Create(A30, A3Z), NodeMapping.Create(ArmSlopePoint), NodeMapping.Create(ArmSlopeV2))
                        End If
                    End If

                    ' The vertical node suffix here uses AddDistanceX when ReplaceXYSymm is off;
                    ' the slope views below choose the other way round.
                    If PanelType = BaseTransisionPrefix And Seq4 = 0 Then
                        Seq4 = 1
                        Views.Add(New Pat_View() With {.Point1 = FindNode(ArmSlopePoint, Pat_Enums.NodeNameEnum.DefaultName, False), .Point2 = FindNode(BaseVertikalPrefix & If(Not ReplaceXYSymm, AddDistanceX, AddDistanceY), Pat_Enums.NodeNameEnum.DefaultName, False), .Point3 = FindNode(ArmSlopeV1, Pat_Enums.NodeNameEnum.DefaultName, False), .ReverseDirection = IsLongDirection, .Name = ModVertTransV2View, .SNum = Views.Count})
                    End If

                    ' Only one slope view set per call, and none for a three-point peak whose
                    ' middle prefix is the top vertical one.
                    If .Surface = SlopeSurface And Seq5 = 0 And Not (IsThreePointInclinedPeak And Ip3MidPrefix = TopVertikalPrefix) Then
                        Seq5 = 1
                        Dim SlopeView As New Pat_View() With {.Point1 = FindNode(A30, Pat_Enums.NodeNameEnum.DefaultName, False)}
                        ' Top transition and trapezoidal panels span the slope from the arm slope
                        ' point to the top vertical node; the other types use the body slope point
                        ' and the opening node.
                        If PanelType = TopTransisionPrefix Or PanelType = TrapezoidalPrefix Then
                            SlopeView.Point2 = FindNode(ArmSlopePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                            SlopeView.Point3 = FindNode(TopVertikalPrefix & If(ReplaceXYSymm, AddDistanceX, AddDistanceY), Pat_Enums.NodeNameEnum.DefaultName, False)
                        Else
                            SlopeView.Point2 = FindNode(BodySlopePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                            SlopeView.Point3 = FindNode(OpeningNodePrefix & If(ReplaceXYSymm, AddDistanceX, AddDistanceY), Pat_Enums.NodeNameEnum.DefaultName, False)
                        End If
                        SlopeView.SNum = Views.Count
                        SlopeView.ReverseDirection = IsLongDirection
                        SlopeView.Name = SlopeSurface
                        SlopeView.SetMapping(NodeMapping.Create(A30), NodeMapping.Create(SlopeView.Point2.Name), NodeMapping.Create(SlopeView.Point3.Name))
                        Views.Add(SlopeView)
                        ' Base transition panels also get the opening slope view, with its
                        ' direction opposite to the slope view's.
                        If PanelType = BaseTransisionPrefix Then
                            Views.Add(New Pat_View() With {.Point1 = FindNode(ArmSlopePoint, Pat_Enums.NodeNameEnum.DefaultName, False), .Point2 = FindNode(BodySlopePoint, Pat_Enums.NodeNameEnum.DefaultName, False), .Point3 = FindNode(OpeningNodePrefix & If(ReplaceXYSymm, AddDistanceX, AddDistanceY), Pat_Enums.NodeNameEnum.DefaultName, False), .ReverseDirection = Not IsLongDirection, .Name = OpeningSlopeView, .SNum = Views.Count})
                            Views(Views.Count - 1).SetMapping(NodeMapping.Create(ArmSlopePoint), NodeMapping.Create(BodySlopePoint), NodeMapping.Create(OpeningNodePrefix & If(ReplaceXYSymm, AddDistanceX, AddDistanceY)))
                        End If
                        ' A kink adds arm/opening views: two for base transition panels (one per
                        ' side) and one for the other types.
                        If KinkHeight <> 0 Then
                            If PanelType = BaseTransisionPrefix Then
                                ' With swapped X/Y, the base point lies on the Y axis (0,
                                ' −BaseWidthY/2); otherwise it lies on the X axis, and the mapping
                                ' pair changes to match.
                                Views.Add(New Pat_View() With {.Point1 = If(ReplaceXYSymm, New Pat_Node(0, -BaseWidthY / 2, BaseHeightZ, 1), New Pat_Node(-BaseWidthX / 2, 0, BaseHeightZ, 1)), .Point2 = FindNode(BodySlopePoint, Pat_Enums.NodeNameEnum.DefaultName, False), .Point3 = FindNode(OpeningNodePrefix & If(ReplaceXYSymm, AddDistanceX, AddDistanceY), Pat_Enums.NodeNameEnum.DefaultName, False), .ReverseDirection = Not IsLongDirection, .Name = ArmOpenSlope1Vert1View, .SNum = Views.Count})
                                Views(Views.Count - 1).SetMapping(If(ReplaceXYSymm, NodeMapping.Create(A10, A40), NodeMapping.Create(A10, A4Z)), NodeMapping.Create(BodySlopePoint), NodeMapping.Create(OpeningNodePrefix & If(ReplaceXYSymm, AddDistanceX, AddDistanceY)))
                                Views.Add(New Pat_View() With {.Point1 = If(ReplaceXYSymm, New Pat_Node(0, BaseWidthY / 2, BaseHeightZ, 1), New Pat_Node(BaseWidthX / 2, 0, BaseHeightZ, 1)), .Point2 = FindNode(BodySlopePoint, Pat_Enums.NodeNameEnum.DefaultName, False), .Point3 = FindNode(OpeningNodePrefix & If(ReplaceXYSymm, AddDistanceX, AddDistanceY), Pat_Enums.NodeNameEnum.DefaultName, False), .ReverseDirection = Not IsLongDirection, .Name = ArmOpenSlope1Vert2View, .SNum = Views.Count})
                                Views(Views.Count - 1).SetMapping(If(ReplaceXYSymm, NodeMapping.Create(A4Z, ArmSlopeV1), NodeMapping.Create(A40, ArmSlopeV1)), NodeMapping.Create(BodySlopePoint), NodeMapping.Create(OpeningNodePrefix & If(ReplaceXYSymm, AddDistanceX, AddDistanceY)))
                            Else
                                Views.Add(New Pat_View() With {.Point1 = New Pat_Node(-BaseWidthX / 2, 0, BaseHeightZ, 1), .Point2 = FindNode(ArmSlopePoint, Pat_Enums.NodeNameEnum.DefaultName, False), .Point3 = FindNode(TopVertikalPrefix & If(ReplaceXYSymm, AddDistanceX, AddDistanceY), Pat_Enums.NodeNameEnum.DefaultName, False), .ReverseDirection = Not IsLongDirection, .Name = ArmOpenSlope1Vert1View, .SNum = Views.Count})
                                Views(Views.Count - 1).SetMapping(NodeMapping.Create(A10, A4Z), NodeMapping.Create(ArmSlopePoint), NodeMapping.Create(TopVertikalPrefix & If(ReplaceXYSymm, AddDistanceX, AddDistanceY)))
                            End If
                        End If
                    End If

                    ' Arm is dereferenced without a null check in this block, so ArmBody panels
                    ' rely on Arm being set.
                    If PanelType.Contains(ArmBody) And Seq1 = 0 Then
                        If PanelType.Contains(OpenSlope) Then
                            Seq1 = 1
                            Dim beginNode As String
                            Dim EndNode As String
                            Dim beginDistance As String
                            Dim SlopePlane As String
                            ' An inverted arm uses the body slope side (BodySlopePoint to A10);
                            ' otherwise the view runs from the arm slope end to A30. Both branches
                            ' also fix the three node names for the slope plane view below.
                            If Arm.IsInverted Then
                                beginNode = ArmSlopePoint
                                EndNode = BodySlopePoint
                                beginDistance = OpeningNodePrefix & If(IsAuxilary, AddDistanceX, AddDistanceY)
                                SlopePlane = BodySlopeView
                                Views.Add(New Pat_View() With {.Name = ArmSlope2View, .Point1 = FindNode(BodySlopePoint, Pat_Enums.NodeNameEnum.DefaultName, False), .Point2 = FindNode(A10, Pat_Enums.NodeNameEnum.DefaultName, False), .Point3 = FindNode(BaseVertikalPrefix & If(IsAuxilary, AddDistanceX, AddDistanceY), Pat_Enums.NodeNameEnum.DefaultName, False), .SNum = Views.Count})
                                Views(Views.Count - 1).SetMapping(NodeMapping.Create(BodySlopePoint), NodeMapping.Create(A10), NodeMapping.Create(BaseVertikalPrefix & If(IsAuxilary, AddDistanceX, AddDistanceY)))
                            Else
                                beginNode = ArmSlopePoint
                                EndNode = ArmSlopeEndPoint
                                beginDistance = FreeSlopePrefix & If(IsAuxilary, AddDistanceX, AddDistanceY)
                                SlopePlane = ArmSlopePlaneView
                                Views.Add(New Pat_View() With {.Name = SPView2RightView, .Point1 = FindNode(ArmSlopeEndPoint, Pat_Enums.NodeNameEnum.DefaultName, False), .Point2 = FindNode(A30, Pat_Enums.NodeNameEnum.DefaultName, False), .Point3 = FindNode(FirstFreeBasePoint & If(IsAuxilary, AddDistanceX, AddDistanceY), Pat_Enums.NodeNameEnum.DefaultName, False), .SNum = Views.Count})
                                Views(Views.Count - 1).SetMapping(NodeMapping.Create(ArmSlopeEndPoint), NodeMapping.Create(A30), NodeMapping.Create(FirstFreeBasePoint & If(IsAuxilary, AddDistanceX, AddDistanceY)))
                            End If
                            ' The slope plane view is added only when the arm slope height is not
                            ' computed automatically.
                            If Not Arm.OArmSlope.IsAutoSlopeHeight Then
                                Views.Add(New Pat_View() With {.Name = SlopePlane, .Point1 = FindNode(beginNode, Pat_Enums.NodeNameEnum.DefaultName, False), .Point2 = FindNode(EndNode, Pat_Enums.NodeNameEnum.DefaultName, False), .Point3 = FindNode(beginDistance, Pat_Enums.NodeNameEnum.DefaultName, False), .SNum = Views.Count})
                                Views(Views.Count - 1).SetMapping(NodeMapping.Create(beginNode), NodeMapping.Create(EndNode), NodeMapping.Create(beginDistance))
                            End If
                        ElseIf Arm.IsInverted And .Surface = BodySurfaceView Then
                            Seq1 = 1
                            ' Needs at least two entries in AllNodes and three in BasicNodes; the
                            ' ArmBodySurface case reads AllNodes(3).
                            Views.Add(New Pat_View() With {.Point1 = BasicNodes(2), .Point2 = BasicNodes(0), .Point3 = AllNodes(1), .Name = BodySurfaceView, .SNum = Views.Count})
                            Views(Views.Count - 1).SetMapping(NodeMapping.Create(BasicNodes(2).Name), NodeMapping.Create(BasicNodes(0).Name), NodeMapping.Create(AllNodes(1).Name))
                        ElseIf Not Arm.IsInverted And .Surface = ArmBodySurface Then
                            Seq1 = 1
                            Views.Add(New Pat_View() With {.Point1 = BasicNodes(2), .Point2 = BasicNodes(1), .Point3 = AllNodes(3), .Name = ArmBodySurface, .SNum = Views.Count})
                            Views(Views.Count - 1).SetMapping(NodeMapping.Create(BasicNodes(2).Name), NodeMapping.Create(BasicNodes(1).Name), NodeMapping.Create(AllNodes(3).Name))
                        End If
                    End If

                End If
                ' ArmBody members keep whatever direction they already carry; the others get it
                ' from their two end nodes.
                If Not PanelType.Contains(ArmBody) Then .MemDirection = GetDirection(.StartNode, .EndNode)
                ' A Face2 member gets an inside twin on the face points, made from a copy taken
                ' after all the settings above.
                If .Face = Face2 Then
                    InsidePanel = .Clone(False)
                    ' The inside numbers start halfway along the list: with four numbers, CInt(4 /
                    ' 2) = 2 picks the third. With three, 1.5 rounds to even and also gives 2.
                    InsidePanel.MemberNum = Split(Split(MemData(MemNum), SP)(0), MS)(CInt(Split(Split(MemData(MemNum), SP)(0), MS).Length / 2))
                    InsidePanel.StartNode = FindNode(.StartNode.FacePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                    InsidePanel.EndNode = FindNode(.EndNode.FacePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                    ' Directions are swapped for the inside face: A1X becomes A1Y, and any other
                    ' value becomes A1X.
                    InsidePanel.MemDirection = If(.MemDirection = A1X, A1Y, A1X)
                    ' A three-axis symmetry is split between the pair: the outside member keeps
                    ' Sym2Axis and the inside member gets Sym1Axis.
                    If .Symmetry = Sym3Axis Then
                        .Symmetry = Sym2Axis
                        InsidePanel.Symmetry = Sym1Axis
                    End If
                End If
                MemRearNum = NoNode
                InsideMemRearNum = NoNode
                ' An ordered member spans only its two ends, so it supports one division;
                ' Divisions = 2 would need three nodes and ends in the division error below.
                If .CreationType = OrderedMember Then
                    .OrderNodesArray = {.StartNode, .EndNode}
                    If .Face = Face2 Then
                        InsidePanel.OrderNodesArray = {InsidePanel.StartNode, InsidePanel.EndNode}
                    End If
                ' Extended members get intermediate nodes from UpdateNodesArray, which is told
                ' whether either body slope node lies between the two record nodes.
                ElseIf .CreationType = ExtendedMember Or .CreationType = ExtendedOrderedMember Then
                    ' Evaluates only when a body slope node exists; Or makes both InBetween checks
                    ' run, using FindNode with True.
                    Dim IsStartEndOnSlope As Boolean = BodySlopeNode <> NoNode AndAlso (FindNode(BodySlopeNode, Pat_Enums.NodeNameEnum.DefaultName, True).InBetween(FindNode(Node1Line, Pat_Enums.NodeNameEnum.DefaultName, True), FindNode(Node2Line, Pat_Enums.NodeNameEnum.DefaultName, True), False, 0.00002D) Or FindNode(BodySlopeFaceNode, Pat_Enums.NodeNameEnum.DefaultName, True).InBetween(FindNode(Node1Line, Pat_Enums.NodeNameEnum.DefaultName, True), FindNode(Node2Line, Pat_Enums.NodeNameEnum.DefaultName, True), False, 0.00002D))
                    Mem.OrderNodesArray = UpdateNodesArray(Mem, False, IsStartEndOnSlope)
                    If .Face = Face2 Then
                        ' The inside array has the same length as the outside one, with each node
                        ' replaced by its face point, so both sides divide alike.
                        ReDim InsidePanel.OrderNodesArray(.OrderNodesArray.Length - 1)
                        For I = 0 To .OrderNodesArray.Length - 1
                            InsidePanel.OrderNodesArray(I) = FindNode(.OrderNodesArray(I).FacePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                        Next
                    End If
                ' A crossing record yields the front member plus a rear member along the crossing
                ' pair from fields 11 and 12.
                ElseIf .CreationType = CrossingMember Then
                    .OrderNodesArray = {.StartNode, .EndNode}
                    Dim RearMem As Pat_Member = Mem.Clone(False)
                    Dim InsideRearMem As New Pat_Member
                    CrossP1Line = Split(MemData(MemNum), SP)(11)
                    CrossP2Line = Split(MemData(MemNum), SP)(12)
                    ' Rear ends follow the same mirroring rule as the front ends, except that the
                    ' fallback here fires when the symmetry lookup returns Nothing.
                    If (Arm IsNot Nothing AndAlso Arm.IsMirrored) And Not .Surface.Contains(BodySurface) Then
                        If IsAuxilary Then
                            RearMem.StartNode = Get_XSymmetryNode(CrossP1Line)
                        Else
                            RearMem.StartNode = Get_YSymmetryNode(CrossP1Line)
                        End If
                        If RearMem.StartNode Is Nothing Then RearMem.StartNode = FindNode(CrossP1Line, Pat_Enums.NodeNameEnum.DefaultName, False)
                        If IsAuxilary Then
                            RearMem.EndNode = Get_XSymmetryNode(CrossP2Line)
                        Else
                            RearMem.EndNode = Get_YSymmetryNode(CrossP2Line)
                        End If
                        If RearMem.EndNode Is Nothing Then RearMem.EndNode = FindNode(CrossP2Line, Pat_Enums.NodeNameEnum.DefaultName, False)
                    Else
                        RearMem.StartNode = FindNode(CrossP1Line, Pat_Enums.NodeNameEnum.DefaultName, False)
                        RearMem.EndNode = FindNode(CrossP2Line, Pat_Enums.NodeNameEnum.DefaultName, False)
                    End If
                    ' The rear member always spans exactly its two ends.
                    RearMem.OrderNodesArray = {RearMem.StartNode, RearMem.EndNode}
                    ' The rear member takes the second number in field 0; its inside twin takes
                    ' the fourth (index 3).
                    RearMem.MemberNum = Split(Split(MemData(MemNum), SP)(0), MS)(1)
                    ' From here on the front member is marked as crossed, which later selects
                    ' MemRearNum as its partner in CreateSymmetryMembers.
                    Mem.CreationType = CrossedMember
                    RearMem.SubMembers = New List(Of Pat_Member)
                    ' The rear member's single submember records the front member's ends as its
                    ' crossing points.
                    Dim SubRear As New Pat_Member With {.StartNode = RearMem.OrderNodesArray(0), .EndNode = RearMem.OrderNodesArray(1), .MemberNum = Split(Split(MemData(MemNum), SP)(0), MS)(1), .MClass = RearMem.MClass, .Symmetry = RearMem.Symmetry, .MemDirection = RearMem.MemDirection, .Surface = RearMem.Surface, .Face = RearMem.Face, .CrossP1 = Mem.StartNode, .CrossP2 = Mem.EndNode}
                    RearMem.SubMembers.Add(SubRear)
                    ' Submembers are registered with True and whole members with False throughout
                    ' this method.
                    CreateSymmetryMembers(SubRear, True, NoNode)
                    ' The inside rear member is a copy of the inside twin, moved onto the face
                    ' points of the rear ends.
                    If .Face = Face2 Then
                        InsidePanel.OrderNodesArray = {InsidePanel.StartNode, InsidePanel.EndNode}
                        InsideRearMem = InsidePanel.Clone(False)
                        InsideRearMem.StartNode = FindNode(RearMem.StartNode.FacePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                        InsideRearMem.EndNode = FindNode(RearMem.EndNode.FacePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                        InsideRearMem.OrderNodesArray = {InsideRearMem.StartNode, InsideRearMem.EndNode}
                        InsideRearMem.MemberNum = Split(Split(MemData(MemNum), SP)(0), MS)(3)
                        InsidePanel.CreationType = CrossedMember
                        InsideRearMem.SubMembers = New List(Of Pat_Member)
                        Dim InsideSub As New Pat_Member With {.StartNode = InsideRearMem.OrderNodesArray(0), .EndNode = InsideRearMem.OrderNodesArray(1), .MemberNum = Split(Split(MemData(MemNum), SP)(0), MS)(3), .MClass = InsideRearMem.MClass, .Symmetry = InsideRearMem.Symmetry, .MemDirection = InsideRearMem.MemDirection, .Surface = InsideRearMem.Surface, .Face = InsideRearMem.Face, .CrossP1 = InsidePanel.StartNode, .CrossP2 = InsidePanel.EndNode}
                        InsideRearMem.SubMembers.Add(InsideSub)
                        CreateSymmetryMembers(InsideSub, True, NoNode)
                    End If
                    ' The rear member (and its inside twin below) enters Members before the front
                    ' member, which is only added after its submembers are cut.
                    RearMem.ComputeLengths()
                    Members.Add(RearMem)
                    CreateSymmetryMembers(RearMem, False, NoNode)
                    MemRearNum = RearMem.MemberNum
                    If .Face = Face2 Then
                        InsideRearMem.ComputeLengths()
                        Members.Add(InsideRearMem)
                        CreateSymmetryMembers(InsideRearMem, False, NoNode)
                        InsideMemRearNum = InsideRearMem.MemberNum
                    End If
                End If

                ' NodeA and NodeB carry the crossing points from the outside submember loop to the
                ' inside one, where their face points are used.
                Dim NodeA = New Pat_Node
                Dim NodeB = New Pat_Node
                ' Both a short node array and a short number list raise IndexOutOfRangeException
                ' inside this block.
                Try ' divide the member into submembers:
                    .SubMembers = New List(Of Pat_Member)
                    ' Submember k runs from node k to node k+1. For example, with Divisions = 2
                    ' and nodes [N1, N5, N9], you get N1–N5 with number 0 and N5–N9 with number 1.
                    ' Divisions of 0 or less leaves SubMembers empty.
                    For SubM = 0 To Mem.Divisions - 1
                        Dim SubMem As New Pat_Member
                        SubMem.StartNode = Mem.OrderNodesArray(SubM)
                        SubMem.EndNode = Mem.OrderNodesArray(SubM + 1)
                        SubMem.MemberNum = Split(Split(MemData(MemNum), SP)(0), MS)(SubM)
                        SubMem.MClass = .MClass
                        SubMem.Face = .Face
                        SubMem.Symmetry = .Symmetry
                        SubMem.Surface = .Surface
                        SubMem.Symm = .Symm
                        SubMem.MultFactor = .MultFactor
                        SubMem.MemDirection = .MemDirection
                        SubMem.IsSymmetrySide = .IsSymmetrySide
                        SubMem.DesignType = .DesignType

                        ' Tests the creation type text as it stands now, after a crossing record
                        ' has been re-marked CrossedMember.
                        If InStr(.CreationType, CrossingMember) Then
                            CrossP1Line = Split(MemData(MemNum), SP)(11)
                            CrossP2Line = Split(MemData(MemNum), SP)(12)
                            If (Arm IsNot Nothing AndAlso Arm.IsMirrored) And Not .Surface.Contains(BodySurface) Then
                                If IsAuxilary Then
                                    SubMem.CrossP1 = Get_XSymmetryNode(CrossP1Line)
                                Else
                                    SubMem.CrossP1 = Get_YSymmetryNode(CrossP1Line)
                                End If
                                If SubMem.CrossP1 Is Nothing Then SubMem.CrossP1 = FindNode(CrossP1Line, Pat_Enums.NodeNameEnum.DefaultName, False)
                                If IsAuxilary Then
                                    SubMem.CrossP2 = Get_XSymmetryNode(CrossP2Line)
                                Else
                                    SubMem.CrossP2 = Get_YSymmetryNode(CrossP2Line)
                                End If
                                If SubMem.CrossP2 Is Nothing Then SubMem.CrossP2 = FindNode(CrossP2Line, Pat_Enums.NodeNameEnum.DefaultName, False)
                            Else
                                SubMem.CrossP1 = FindNode(CrossP1Line, Pat_Enums.NodeNameEnum.DefaultName, False)
                                SubMem.CrossP2 = FindNode(CrossP2Line, Pat_Enums.NodeNameEnum.DefaultName, False)
                            End If
                            ' Every pass sets the same pair, since the crossing fields do not
                            ' change within one record.
                            NodeA = SubMem.CrossP1
                            NodeB = SubMem.CrossP2
                        End If
                        SubMem.ComputeLengths()
                        .SubMembers.Add(SubMem)
                        CreateSymmetryMembers(SubMem, True, NoNode)
                    Next
                Catch ex As IndexOutOfRangeException
                    ' Reports the group, the requested divisions and the number of segments
                    ' available; for example, 3 divisions over 3 nodes reports 3 against 2.
                    Throw New Exception(String.Format(DivisionErrorFormat, Mem.GroupNum, DivisionErrorLabel, Mem.Divisions, Mem.OrderNodesArray.Length - 1))
                End Try
                If .Face = Face2 Then
                    Try ' divide the member into submembers:
                        InsidePanel.SubMembers = New List(Of Pat_Member)
                        For SubM = 0 To InsidePanel.Divisions - 1
                            ' Same cut as the outside loop, with member numbers offset by half the
                            ' number list.
                            Dim SubMem As New Pat_Member With {.StartNode = InsidePanel.OrderNodesArray(SubM), .EndNode = InsidePanel.OrderNodesArray(SubM + 1), .MemberNum = Split(Split(MemData(MemNum), SP)(0), MS)(CInt(Split(Split(MemData(MemNum), SP)(0), MS).Length / 2) + SubM), .MClass = InsidePanel.MClass, .Face = InsidePanel.Face, .Symmetry = InsidePanel.Symmetry, .Surface = InsidePanel.Surface, .Symm = InsidePanel.Symm, .MultFactor = InsidePanel.MultFactor, .MemDirection = InsidePanel.MemDirection, .IsSymmetrySide = InsidePanel.IsSymmetrySide, .DesignType = InsidePanel.DesignType}
                            If InStr(.CreationType, CrossingMember) Then
                                ' Uses the face points of the outside crossing nodes, so it relies
                                ' on the outside loop having set NodeA and NodeB.
                                SubMem.CrossP1 = FindNode(NodeA.FacePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                                SubMem.CrossP2 = FindNode(NodeB.FacePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                            End If
                            SubMem.ComputeLengths()
                            InsidePanel.SubMembers.Add(SubMem)
                            CreateSymmetryMembers(SubMem, True, NoNode)
                        Next
                    Catch ex As IndexOutOfRangeException
                        Throw New Exception(String.Format(DivisionErrorFormat, InsidePanel.GroupNum, DivisionErrorLabel, InsidePanel.Divisions, InsidePanel.OrderNodesArray.Length - 1))
                    End Try
                End If
            End With
            ' Lengths of the whole member are computed after its submembers exist, then it is
            ' stored and registered with its rear partner, if any.
            Mem.ComputeLengths()
            Members.Add(Mem)
            CreateSymmetryMembers(Mem, False, If(Mem.CreationType = CrossedMember, MemRearNum, NoNode))
            ' The inside twin follows the outside member into Members, so the pair stays next to
            ' each other in insertion order.
            If Mem.Face = Face2 Then
                InsidePanel.ComputeLengths()
                Members.Add(InsidePanel)
                CreateSymmetryMembers(InsidePanel, False, If(InsidePanel.CreationType = CrossedMember, InsideMemRearNum, NoNode))
            End If
        Next
        ' Sorting happens once, after every record is read; closed sections keep insertion order.
        If Not IsClosedSection Then
            Members = SortMembers(Members)
            AllMembers = SortMembers(AllMembers)
            AllSubMembers = SortMembers(AllSubMembers)
            QuadMembers = SortMembers(QuadMembers)
            QuadSubMembers = SortMembers(QuadSubMembers)
            DSymmMembers = SortMembers(DSymmMembers)
            ' The IFC list uses its own sort; each collection is replaced by the sorted result
            ' rather than sorted in place.
            IFC_Members = SortIFCMembers(IFC_Members)
        End If
    End Sub

End Class
