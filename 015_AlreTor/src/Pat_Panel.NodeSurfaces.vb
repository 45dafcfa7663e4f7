' Works out which named surfaces of a panel a node lies on, and stores them on the node as a
' string of codes. SetNodeSurface reuses one Pat_View and loads it with three reference points
' before each check. Most points are nodes fetched by default name through FindNode; others are
' built from the panel dimensions or from crossing points. Each time MemberViewCheck accepts the
' node, a surface code is appended. PanelType, IsLongDirection, IsAuxilary, KinkWidth, LegCorner,
' HasGirder and the body slope nodes decide which point sets are tried, and the panel's Views with
' Width 1000 are tried after them. GetMemberMidpointSurface runs the same logic on a temporary
' node built from a member's two ends, and SetAllNodesSurfaces runs it over the basic nodes and
' passes the result to nodes at the same location.
Partial Public Class Pat_Panel
    Inherits PanelsInfo


    ''' <summary>
    ''' Replace default surface code for node
    ''' </summary>
    Public Sub SetNodeSurface(ByRef PNode As Pat_Node, Optional Arm_Invert As Boolean? = False)

        ' The code string starts at f_Nothing and only grows by concatenation, in the order the
        ' checks run. A code can appear more than once: a long-direction PanelTypeB panel with a
        ' kink appends SurfaceA twice if both leg planes accept the node.
        Dim NodeSurfaceList As String = f_Nothing
        ' Pan_T is the name suffix used in names such as PrefixA & Pan_T. It is SuffixA for an
        ' auxiliary panel and SuffixC otherwise, so the two kinds of panel reach different nodes
        ' with the same code.
        Dim Pan_T As String = If(IsAuxilary, clsStrings.SuffixA, clsStrings.SuffixC)

        ' One view serves every plane check below, so each check must set all three points before
        ' calling MemberViewCheck; a point left over from an earlier check would join the next
        ' plane. Using disposes this view before the loop over the panel's own Views.
        Using PView As New Pat_View
            ' The first group is chosen by an exact match on PanelTypeA, then a substring match on
            ' PanelTypeB, then everything else. Because Contains matches substrings, the order of
            ' these tests decides which group a type falls into.
            If PanelType = clsStrings.PanelTypeA Then

                'Bot control 1
                If PNode.InBetween(FindNode(clsStrings.NodeA, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(clsStrings.NodeD, Pat_Enums.NodeNameEnum.DefaultName, False), True, 0.00002D) Then
                    NodeSurfaceList += clsStrings.SurfaceA
                End If

                'bot control 2
                If PNode.InBetween(FindNode(clsStrings.NodeA, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(clsStrings.NodeE, Pat_Enums.NodeNameEnum.DefaultName, False), True, 0.00002D) Then
                    NodeSurfaceList += clsStrings.SurfaceB
                End If

            ElseIf PanelType.Contains(clsStrings.PanelTypeB) Then
                'Leg Control 1  
                PView.Point1 = FindNode(clsStrings.NodeA, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point2 = FindNode(clsStrings.NodeB, Pat_Enums.NodeNameEnum.DefaultName, False)
                ' The third point depends on direction. A long-direction panel uses NodeG for
                ' PanelTypeC and NodeH for any other type, while a panel that is not long uses
                ' NodeD.
                PView.Point3 = FindNode(If(IsLongDirection, If(PanelType = clsStrings.PanelTypeC, clsStrings.NodeG, clsStrings.NodeH), clsStrings.NodeD), Pat_Enums.NodeNameEnum.DefaultName, False)

                If PView.MemberViewCheck(PNode, Nothing) Then
                    NodeSurfaceList += clsStrings.SurfaceA
                End If

                ' With a nonzero KinkWidth on a long-direction panel, a second plane through
                ' NodeD, NodeC and the same NodeG or NodeH can also add SurfaceA.
                If KinkWidth <> 0 And IsLongDirection Then
                    PView.Point1 = FindNode(clsStrings.NodeD, Pat_Enums.NodeNameEnum.DefaultName, False)
                    PView.Point2 = FindNode(clsStrings.NodeC, Pat_Enums.NodeNameEnum.DefaultName, False)
                    PView.Point3 = FindNode(If(PanelType = clsStrings.PanelTypeC, clsStrings.NodeG, clsStrings.NodeH), Pat_Enums.NodeNameEnum.DefaultName, False)

                    'Leg Control 1

                    If PView.MemberViewCheck(PNode, Nothing) Then
                        NodeSurfaceList += clsStrings.SurfaceA
                    End If
                End If

                'Control2

                PView.Point1 = FindNode(clsStrings.NodeA, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point2 = FindNode(clsStrings.NodeB, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point3 = FindNode(clsStrings.NodeE, Pat_Enums.NodeNameEnum.DefaultName, False)

                'Leg Control 2
                PView.Point3 = FindNode(If(IsLongDirection, clsStrings.NodeE, If(PanelType = clsStrings.PanelTypeC, clsStrings.NodeG, clsStrings.NodeH)), Pat_Enums.NodeNameEnum.DefaultName, False)

                If PView.MemberViewCheck(PNode, Nothing) Then
                    NodeSurfaceList += clsStrings.SurfaceB
                End If

                ' This mirrors the kink check for SurfaceA. Only when KinkWidth is nonzero and the
                ' panel is not long does a plane through NodeE, NodeF and NodeG or NodeH add
                ' SurfaceB.
                If KinkWidth <> 0 And IsLongDirection = False Then
                    PView.Point1 = FindNode(clsStrings.NodeE, Pat_Enums.NodeNameEnum.DefaultName, False)
                    PView.Point2 = FindNode(clsStrings.NodeF, Pat_Enums.NodeNameEnum.DefaultName, False)
                    PView.Point3 = FindNode(If(PanelType = clsStrings.PanelTypeC, clsStrings.NodeG, clsStrings.NodeH), Pat_Enums.NodeNameEnum.DefaultName, False)

                    'Leg Control 2
                    If PView.MemberViewCheck(PNode, Nothing) Then
                        NodeSurfaceList += clsStrings.SurfaceB
                    End If
                End If

            Else
                PView.Point1 = FindNode(clsStrings.NodeA, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point2 = FindNode(clsStrings.NodeB, Pat_Enums.NodeNameEnum.DefaultName, False)
                ' In this group, types containing PanelTypeD, or equal to PanelTypeE or
                ' PanelTypeF, close the SurfaceA plane with NodeG. Every other type uses NodeD.
                PView.Point3 = FindNode(If(PanelType.Contains(clsStrings.PanelTypeD) Or PanelType = clsStrings.PanelTypeE Or PanelType = clsStrings.PanelTypeF, clsStrings.NodeG, clsStrings.NodeD), Pat_Enums.NodeNameEnum.DefaultName, False)

                If PView.MemberViewCheck(PNode, Nothing) Then
                    NodeSurfaceList += clsStrings.SurfaceA
                End If

                PView.Point1 = FindNode(clsStrings.NodeA, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point2 = FindNode(clsStrings.NodeB, Pat_Enums.NodeNameEnum.DefaultName, False)
                ' PanelTypeF closes the SurfaceB plane with NodeH. All other types use the node
                ' named PrefixA & Pan_T, which depends on IsAuxilary.
                PView.Point3 = FindNode(If(PanelType = clsStrings.PanelTypeF, clsStrings.NodeH, clsStrings.PrefixA & Pan_T), Pat_Enums.NodeNameEnum.DefaultName, False)

                If PView.MemberViewCheck(PNode, Nothing) Then
                    NodeSurfaceList += clsStrings.SurfaceB
                End If


            End If

            ' A second, independent chain adds the SurfaceC, SurfaceD and SurfaceE controls, on
            ' top of whatever the first chain appended.
            If PanelType = clsStrings.PanelTypeG Then

                'Control 1
                PView.Point1 = FindNode(clsStrings.NodeA, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point2 = FindNode(clsStrings.NodeG, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point3 = FindNode(clsStrings.NodeH, Pat_Enums.NodeNameEnum.DefaultName, False)

                If PView.MemberViewCheck(PNode, Nothing) Then
                    NodeSurfaceList += clsStrings.SurfaceC
                End If


                'Control 2 
                PView.Point1 = FindNode(clsStrings.NodeB, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point2 = FindNode(clsStrings.NodeC, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point3 = FindNode(clsStrings.NodeF, Pat_Enums.NodeNameEnum.DefaultName, False)
                If PView.MemberViewCheck(PNode, Nothing) Then
                    NodeSurfaceList += clsStrings.SurfaceD
                End If


            ElseIf PanelType.Contains(clsStrings.PanelTypeH) Then


                'First control
                PView.Point1 = FindNode(clsStrings.NodeA, Pat_Enums.NodeNameEnum.DefaultName, False)
                ' For types containing PanelTypeH, four planes can append SurfaceC: (A, G, E), (G,
                ' I, J), (M, I, N) and (D, M, K). The code is repeated for each plane that accepts
                ' the node.
                PView.Point2 = FindNode(clsStrings.NodeG, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point3 = FindNode(clsStrings.NodeE, Pat_Enums.NodeNameEnum.DefaultName, False)
                If PView.MemberViewCheck(PNode, Nothing) Then
                    NodeSurfaceList += clsStrings.SurfaceC
                End If

                'Second control
                PView.Point1 = FindNode(clsStrings.NodeG, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point2 = FindNode(clsStrings.NodeI, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point3 = FindNode(clsStrings.NodeJ, Pat_Enums.NodeNameEnum.DefaultName, False)
                If PView.MemberViewCheck(PNode, Nothing) Then
                    NodeSurfaceList += clsStrings.SurfaceC
                End If

                'Third control
                PView.Point1 = FindNode(clsStrings.NodeM, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point2 = FindNode(clsStrings.NodeI, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point3 = FindNode(clsStrings.NodeN, Pat_Enums.NodeNameEnum.DefaultName, False)
                If PView.MemberViewCheck(PNode, Nothing) Then
                    NodeSurfaceList += clsStrings.SurfaceC
                End If

                '4e control
                PView.Point1 = FindNode(clsStrings.NodeD, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point2 = FindNode(clsStrings.NodeM, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point3 = FindNode(clsStrings.NodeK, Pat_Enums.NodeNameEnum.DefaultName, False)
                If PView.MemberViewCheck(PNode, Nothing) Then
                    NodeSurfaceList += clsStrings.SurfaceC
                End If

                '5e control
                PView.Point1 = FindNode(clsStrings.NodeB, Pat_Enums.NodeNameEnum.DefaultName, False)
                ' The next four planes can append SurfaceD: (B, H, F), (H, L, O), (P, L, Q) and
                ' the arm plane.
                PView.Point2 = FindNode(clsStrings.NodeH, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point3 = FindNode(clsStrings.NodeF, Pat_Enums.NodeNameEnum.DefaultName, False)
                If PView.MemberViewCheck(PNode, Nothing) Then
                    NodeSurfaceList += clsStrings.SurfaceD
                End If

                '6e control
                PView.Point1 = FindNode(clsStrings.NodeH, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point2 = FindNode(clsStrings.NodeL, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point3 = FindNode(clsStrings.NodeO, Pat_Enums.NodeNameEnum.DefaultName, False)
                If PView.MemberViewCheck(PNode, Nothing) Then
                    NodeSurfaceList += clsStrings.SurfaceD
                End If

                '7e control
                PView.Point1 = FindNode(clsStrings.NodeP, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point2 = FindNode(clsStrings.NodeL, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point3 = FindNode(clsStrings.NodeQ, Pat_Enums.NodeNameEnum.DefaultName, False)
                If PView.MemberViewCheck(PNode, Nothing) Then
                    NodeSurfaceList += clsStrings.SurfaceD
                End If


                ' PanelTypeM closes the arm plane with NodeT and NodeS instead of NodeC and NodeR.
                ' NodeP is used in both cases.
                PView.Point1 = If(PanelType = clsStrings.PanelTypeM, FindNode(clsStrings.NodeT, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(clsStrings.NodeC, Pat_Enums.NodeNameEnum.DefaultName, False))
                PView.Point2 = FindNode(clsStrings.NodeP, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point3 = If(PanelType = clsStrings.PanelTypeM, FindNode(clsStrings.NodeS, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(clsStrings.NodeR, Pat_Enums.NodeNameEnum.DefaultName, False))
                'Arm Control
                If PView.MemberViewCheck(PNode, Nothing) Then
                    NodeSurfaceList += clsStrings.SurfaceD
                End If

            ElseIf Not (PanelType.Contains(clsStrings.PanelTypeD) Or PanelType.Contains(clsStrings.PanelTypeI) Or PanelType.Contains(clsStrings.PanelTypeJ) Or PanelType = clsStrings.PanelTypeF) Then
                With PView
                    ' This branch covers types that do not contain PanelTypeD, PanelTypeI or
                    ' PanelTypeJ and are not PanelTypeF. They get a SurfaceE plane through three
                    ' nodes that share one prefix, with the suffixes SuffixB, SuffixA and SuffixC.
                    ' The prefix is PrefixA only for PanelTypeA.
                    Dim NodePrefix As String = If(PanelType = clsStrings.PanelTypeA, clsStrings.PrefixA, clsStrings.PrefixB)
                    .Point1 = FindNode(NodePrefix & clsStrings.SuffixB, Pat_Enums.NodeNameEnum.DefaultName, False)
                    .Point2 = FindNode(NodePrefix & clsStrings.SuffixA, Pat_Enums.NodeNameEnum.DefaultName, False)
                    .Point3 = FindNode(NodePrefix & clsStrings.SuffixC, Pat_Enums.NodeNameEnum.DefaultName, False)
                    If .MemberViewCheck(PNode, Nothing) Then
                        NodeSurfaceList += clsStrings.SurfaceE
                    End If
                End With
            End If

            ' A third chain covers SurfaceF. Types starting with SuffixA are tested first, so such
            ' a type never reaches the later SurfaceF branches. Both of its planes use two points
            ' from Pat_Math.ComputeCrossPoint: one from NodeA, NodeC, NodeB and NodeD, and one
            ' from NodeA, NodeF, NodeB and NodeE. The two planes differ only in starting at NodeA
            ' or NodeB.
            If PanelType.StartsWith(clsStrings.SuffixA) Then
                PView.Point1 = FindNode(clsStrings.NodeA, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point2 = Pat_Math.ComputeCrossPoint(FindNode(clsStrings.NodeA, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(clsStrings.NodeC, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(clsStrings.NodeB, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(clsStrings.NodeD, Pat_Enums.NodeNameEnum.DefaultName, False))
                PView.Point3 = Pat_Math.ComputeCrossPoint(FindNode(clsStrings.NodeA, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(clsStrings.NodeF, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(clsStrings.NodeB, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(clsStrings.NodeE, Pat_Enums.NodeNameEnum.DefaultName, False))
                If PView.MemberViewCheck(PNode, Nothing) Then
                    NodeSurfaceList += clsStrings.SurfaceF
                End If

                PView.Point1 = FindNode(clsStrings.NodeB, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point2 = Pat_Math.ComputeCrossPoint(FindNode(clsStrings.NodeA, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(clsStrings.NodeC, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(clsStrings.NodeB, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(clsStrings.NodeD, Pat_Enums.NodeNameEnum.DefaultName, False))
                PView.Point3 = Pat_Math.ComputeCrossPoint(FindNode(clsStrings.NodeA, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(clsStrings.NodeF, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(clsStrings.NodeB, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(clsStrings.NodeE, Pat_Enums.NodeNameEnum.DefaultName, False))
                If PView.MemberViewCheck(PNode, Nothing) Then
                    NodeSurfaceList += clsStrings.SurfaceF
                End If

            ElseIf PanelType = clsStrings.PanelTypeG Then

                ' The first point is a node built from NodeG and NodeH. The other two sit at
                ' TopHeightZ, half a width from the centre: with TopWidthY 4 and TopWidthX 6 they
                ' are (0, -2) and (-3, 0) in their first two coordinates.
                PView.Point1 = New Pat_Node(FindNode(clsStrings.NodeG, Pat_Enums.NodeNameEnum.DefaultName, False), FindNode(clsStrings.NodeH, Pat_Enums.NodeNameEnum.DefaultName, False))
                PView.Point2 = New Pat_Node(0D, -TopWidthY / 2, TopHeightZ, 1D)
                PView.Point3 = New Pat_Node(-TopWidthX / 2, 0D, TopHeightZ, 1D)
                If PView.MemberViewCheck(PNode, Nothing) Then
                    NodeSurfaceList += clsStrings.SurfaceF
                End If

            ElseIf PanelType = clsStrings.PanelTypeO Or PanelType = clsStrings.PanelTypeF Then
                Dim FNode As Pat_Node
                Dim FNode2 As Pat_Node
                ' With a girder, PanelTypeF takes its two top points from NodeG and NodeH. Without
                ' one, the points are placed from the top widths according to LegCorner.
                If PanelType = clsStrings.PanelTypeF AndAlso HasGirder Then
                    FNode = FindNode(clsStrings.NodeG, Pat_Enums.NodeNameEnum.DefaultName, False)
                    FNode2 = FindNode(clsStrings.NodeH, Pat_Enums.NodeNameEnum.DefaultName, False)
                Else
                    ' LegCorner picks the signs, with Y meaning TopWidthY and X meaning TopWidthX.
                    ' A value of 1 gives (0, -Y/2) and (X/2, 0), 3 gives (0, Y/2) and (-X/2, 0),
                    ' and 4 gives (0, Y/2) and (X/2, 0). Any other value, 2 or 0 included, gives
                    ' (0, -Y/2) and (-X/2, 0).
                    If LegCorner = 1 Then
                        FNode = New Pat_Node(0D, -TopWidthY / 2, TopHeightZ, 1D)
                        FNode2 = New Pat_Node(TopWidthX / 2, 0D, TopHeightZ, 1D)
                    ElseIf LegCorner = 3 Then
                        FNode = New Pat_Node(0D, TopWidthY / 2, TopHeightZ, 1D)
                        FNode2 = New Pat_Node(-TopWidthX / 2, 0D, TopHeightZ, 1D)
                    ElseIf LegCorner = 4 Then
                        FNode = New Pat_Node(0D, TopWidthY / 2, TopHeightZ, 1D)
                        FNode2 = New Pat_Node(TopWidthX / 2, 0D, TopHeightZ, 1D)
                    Else
                        FNode = New Pat_Node(0D, -TopWidthY / 2, TopHeightZ, 1D)
                        FNode2 = New Pat_Node(-TopWidthX / 2, 0D, TopHeightZ, 1D)
                    End If
                End If

                ' With a slope node named, the face is tested as two planes. The first runs from
                ' NodeA through the slope node and its face node. The second runs from a node
                ' built from those two to FNode and FNode2. Either plane can append SurfaceF on
                ' its own, and SurfaceF appears twice if both accept the node.
                If BodySlopeNode <> f_Nothing Then   'There are nodes in base which are not factory nodes
                    Dim RailNode As Pat_Node = FindNode(BodySlopeNode, Pat_Enums.NodeNameEnum.DefaultName, False)
                    Dim RailFace As Pat_Node = FindNode(BodySlopeFaceNode, Pat_Enums.NodeNameEnum.DefaultName, False)
                    PView.Point1 = FindNode(clsStrings.NodeA, Pat_Enums.NodeNameEnum.DefaultName, False)
                    PView.Point2 = RailNode
                    PView.Point3 = RailFace
                    If PView.MemberViewCheck(PNode, Nothing) Then
                        NodeSurfaceList += clsStrings.SurfaceF
                    End If

                    PView.Point1 = New Pat_Node(RailNode, RailFace)
                    PView.Point2 = FNode
                    PView.Point3 = FNode2
                    If PView.MemberViewCheck(PNode, Nothing) Then
                        NodeSurfaceList += clsStrings.SurfaceF
                    End If
                Else
                    ' Without a slope node, one plane from NodeA to the two top points decides
                    ' SurfaceF.
                    PView.Point1 = FindNode(clsStrings.NodeA, Pat_Enums.NodeNameEnum.DefaultName, False)
                    PView.Point2 = FNode
                    PView.Point3 = FNode2

                    If PView.MemberViewCheck(PNode, Nothing) Then
                        NodeSurfaceList += clsStrings.SurfaceF
                    End If

                End If
            ElseIf PanelType = clsStrings.PanelTypeP Then
                ' PanelTypeP uses the base dimensions with fixed signs: BaseWidthY 8 and
                ' BaseWidthX 10 give (0, -4) and (-5, 0) at BaseHeightZ. Its planes start at NodeB
                ' rather than NodeA.
                Dim FNode As Pat_Node = New Pat_Node(0D, -BaseWidthY / 2, BaseHeightZ, 1D)
                Dim FNode2 As Pat_Node = New Pat_Node(-BaseWidthX / 2, 0D, BaseHeightZ, 1D)

                If BodySlopeNode <> f_Nothing Then   'There are nodes in base which are not factory nodes
                    Dim RailNode As Pat_Node = FindNode(BodySlopeNode, Pat_Enums.NodeNameEnum.DefaultName, False)
                    Dim RailFace As Pat_Node = FindNode(BodySlopeFaceNode, Pat_Enums.NodeNameEnum.DefaultName, False)
                    PView.Point1 = FindNode(clsStrings.NodeB, Pat_Enums.NodeNameEnum.DefaultName, False)
                    PView.Point2 = RailNode
                    PView.Point3 = RailFace
                    If PView.MemberViewCheck(PNode, Nothing) Then
                        NodeSurfaceList += clsStrings.SurfaceF
                    End If

                    PView.Point1 = New Pat_Node(RailNode, RailFace)
                    PView.Point2 = FNode
                    PView.Point3 = FNode2
                    If PView.MemberViewCheck(PNode, Nothing) Then
                        NodeSurfaceList += clsStrings.SurfaceF
                    End If
                Else
                    PView.Point1 = FindNode(clsStrings.NodeB, Pat_Enums.NodeNameEnum.DefaultName, False)
                    PView.Point2 = FNode
                    PView.Point3 = FNode2

                    If PView.MemberViewCheck(PNode, Nothing) Then
                        NodeSurfaceList += clsStrings.SurfaceF
                    End If
                End If
            Else

                ' Any other type takes its SurfaceF plane from the first member whose Surface
                ' equals MemberSurfaceA. Exit For stops after that member, so later matches are
                ' never checked, and if no member matches, nothing is appended.
                For Each MemberO In Members
                    If MemberO.Surface = clsStrings.MemberSurfaceA Then
                        With PView
                            ' Point1 becomes the lower end by z and Point2 the higher end; with
                            ' equal z, the end node becomes Point1. The order must be set first
                            ' because Point3 is looked up from Point2's FacePoint.
                            If MemberO.StartNode.z < MemberO.EndNode.z Then
                                .Point1 = MemberO.StartNode
                                .Point2 = MemberO.EndNode
                            Else
                                .Point1 = MemberO.EndNode
                                .Point2 = MemberO.StartNode
                            End If
                            .Point3 = FindNode(.Point2.FacePoint, Pat_Enums.NodeNameEnum.DefaultName, False)

                            If .MemberViewCheck(PNode, Nothing) Then
                                NodeSurfaceList += clsStrings.SurfaceF
                            End If
                        End With
                        Exit For
                    End If
                Next

            End If

            ' InStr returns the 1-based position of a match, and any nonzero result counts as
            ' True. This block therefore runs whenever PanelType contains PanelTypeJ.
            If InStr(PanelType, clsStrings.PanelTypeJ) Then

                'accisible view to the nodes located in the side profile 
                PView.Point1 = FindNode(clsStrings.NodeA, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point2 = FindNode(clsStrings.NodeG, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point3 = FindNode(clsStrings.NodeE, Pat_Enums.NodeNameEnum.DefaultName, False)
                If PView.MemberViewCheck(PNode, Nothing) Then
                    NodeSurfaceList += clsStrings.SurfaceG
                End If


                ' Only PanelTypeK adds a second SurfaceG plane, through NodeB, NodeG and NodeJ.
                If PanelType = clsStrings.PanelTypeK Then
                    PView.Point1 = FindNode(clsStrings.NodeB, Pat_Enums.NodeNameEnum.DefaultName, False)
                    PView.Point2 = FindNode(clsStrings.NodeG, Pat_Enums.NodeNameEnum.DefaultName, False)
                    PView.Point3 = FindNode(clsStrings.NodeJ, Pat_Enums.NodeNameEnum.DefaultName, False)
                    If PView.MemberViewCheck(PNode, Nothing) Then
                        NodeSurfaceList += clsStrings.SurfaceG
                    End If
                End If
            End If

            If PanelType = clsStrings.PanelTypeE Or InStr(PanelType, clsStrings.PanelTypeB) Then

                ' The side-view flag is set for an auxiliary panel, or for a type containing
                ' PanelTypeB that is not long. It selects SuffixA instead of SuffixC in the third
                ' point's name.
                Dim Is_SideView As Boolean = (PanelType.Contains(clsStrings.PanelTypeB) And Not IsLongDirection) Or IsAuxilary

                With PView
                    ' Point2 and Point3 are reset to new nodes because the branches below fill
                    ' them only for PanelTypeC, PanelTypeE and PanelTypeL. Any other matching type
                    ' is checked against these new nodes instead of points left from earlier
                    ' checks. Point1 is NodeB in every case.
                    .Point2 = New Pat_Node
                    .Point3 = New Pat_Node

                    .Point1 = FindNode(clsStrings.NodeB, Pat_Enums.NodeNameEnum.DefaultName, False)

                    If PanelType = clsStrings.PanelTypeC Or PanelType = clsStrings.PanelTypeE Then
                        .Point2 = FindNode(clsStrings.NodeG, Pat_Enums.NodeNameEnum.DefaultName, False)
                        .Point3 = FindNode(clsStrings.PrefixC & If(Is_SideView, clsStrings.SuffixA, clsStrings.SuffixC), Pat_Enums.NodeNameEnum.DefaultName, False)

                    ElseIf PanelType = clsStrings.PanelTypeL Then
                        .Point2 = FindNode(clsStrings.NodeH, Pat_Enums.NodeNameEnum.DefaultName, False)
                        .Point3 = FindNode(clsStrings.PrefixD & If(Is_SideView, clsStrings.SuffixA, clsStrings.SuffixC), Pat_Enums.NodeNameEnum.DefaultName, False)
                    End If
                    If .MemberViewCheck(PNode, Nothing) Then
                        NodeSurfaceList += clsStrings.SurfaceH
                    End If
                End With

                ' PanelTypeL gets a second SurfaceH plane, from NodeG and NodeH to the same
                ' PrefixD node.
                If PanelType = clsStrings.PanelTypeL Then
                    PView.Point1 = FindNode(clsStrings.NodeG, Pat_Enums.NodeNameEnum.DefaultName, False)
                    PView.Point2 = FindNode(clsStrings.NodeH, Pat_Enums.NodeNameEnum.DefaultName, False)
                    With PView
                        .Point3 = FindNode(clsStrings.PrefixD & If(Is_SideView, clsStrings.SuffixA, clsStrings.SuffixC), Pat_Enums.NodeNameEnum.DefaultName, False)
                        If .MemberViewCheck(PNode, Nothing) Then
                            NodeSurfaceList += clsStrings.SurfaceH
                        End If
                    End With
                End If
            End If


            ' Types containing PanelTypeD get two planes that share NodeG. NodeA with PrefixA &
            ' Pan_T gives SurfaceI, and NodeB with PrefixB & Pan_T gives SurfaceJ.
            If PanelType.Contains(clsStrings.PanelTypeD) Then

                'Control 1
                PView.Point1 = FindNode(clsStrings.NodeA, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point2 = FindNode(clsStrings.NodeG, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point3 = FindNode(clsStrings.PrefixA & Pan_T, Pat_Enums.NodeNameEnum.DefaultName, False)
                If PView.MemberViewCheck(PNode, Nothing) Then
                    NodeSurfaceList += clsStrings.SurfaceI
                End If


                'Control 2
                PView.Point1 = FindNode(clsStrings.NodeB, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point2 = FindNode(clsStrings.NodeG, Pat_Enums.NodeNameEnum.DefaultName, False)
                PView.Point3 = FindNode(clsStrings.PrefixB & Pan_T, Pat_Enums.NodeNameEnum.DefaultName, False)
                If PView.MemberViewCheck(PNode, Nothing) Then
                    NodeSurfaceList += clsStrings.SurfaceJ
                End If

                If PanelType.Contains(clsStrings.PanelTypeN) Then 'Arm's Under members

                    Dim CornerNode, FaceNode As String
                    Dim Carriage As String
                    ' Arm_Invert is nullable, and the If treats Nothing as False, so Nothing takes
                    ' the second branch. The inverted side checks NodeH, NodeA and the PrefixA
                    ' node for SurfaceI; the other side checks NodeI, NodeB and the PrefixB node
                    ' for SurfaceJ.
                    If Arm_Invert Then
                        CornerNode = clsStrings.NodeG
                        FaceNode = clsStrings.NodeH
                        Carriage = clsStrings.PrefixD & Pan_T

                        PView.Point1 = FindNode(clsStrings.NodeH, Pat_Enums.NodeNameEnum.DefaultName, False)
                        PView.Point2 = FindNode(clsStrings.NodeA, Pat_Enums.NodeNameEnum.DefaultName, False)
                        PView.Point3 = FindNode(clsStrings.PrefixA & Pan_T, Pat_Enums.NodeNameEnum.DefaultName, False)

                        If PView.MemberViewCheck(PNode, Nothing) Then
                            NodeSurfaceList += clsStrings.SurfaceI
                        End If
                    Else
                        CornerNode = clsStrings.NodeG
                        FaceNode = clsStrings.NodeI

                        Carriage = clsStrings.PrefixE & Pan_T
                        PView.Point1 = FindNode(clsStrings.NodeI, Pat_Enums.NodeNameEnum.DefaultName, False)
                        PView.Point2 = FindNode(clsStrings.NodeB, Pat_Enums.NodeNameEnum.DefaultName, False)
                        PView.Point3 = FindNode(clsStrings.PrefixB & Pan_T, Pat_Enums.NodeNameEnum.DefaultName, False)

                        If PView.MemberViewCheck(PNode, Nothing) Then
                            NodeSurfaceList += clsStrings.SurfaceJ
                        End If
                    End If


                    ' This plane uses the corner, face and carriage names set in whichever branch
                    ' ran above, so both branches must assign all three.
                    PView.Point1 = FindNode(CornerNode, Pat_Enums.NodeNameEnum.DefaultName, False)
                    PView.Point2 = FindNode(FaceNode, Pat_Enums.NodeNameEnum.DefaultName, False)
                    PView.Point3 = FindNode(Carriage, Pat_Enums.NodeNameEnum.DefaultName, False)

                    If PView.MemberViewCheck(PNode, Nothing) Then
                        ' When Arm_Invert is Nothing, the comparison yields Nothing and the false
                        ' part, SurfaceJ, is chosen. This matches the branch taken above.
                        NodeSurfaceList += If(Arm_Invert = True, clsStrings.SurfaceI, clsStrings.SurfaceJ)
                    End If

                End If

            End If

        End Using



        ' After the fixed planes, every panel view whose Width equals 1000 is tried. Each
        ' accepting view appends ViewSurfacePrefix followed by its SNum, so a view with SNum 3
        ' adds ViewSurfacePrefix & 3.
        For Each PView As Pat_View In Views.Where(Function(x) x.Width = 1000)

            If PView.MemberViewCheck(PNode, Nothing) Then
                NodeSurfaceList += clsStrings.ViewSurfacePrefix & PView.SNum
            End If
        Next


        ' The result replaces any earlier NodeSurface, so calling this again recomputes from
        ' scratch instead of adding to the old string.
        PNode.NodeSurface = NodeSurfaceList

    End Sub

    ''' <summary>
    ''' Returns the surface codes for a node built from the two given ends. If either end is
    ''' Nothing, it returns f_Nothing.
    ''' </summary>
    Public Function GetMemberMidpointSurface(_StartNode As Pat_Node, _EndNode As Pat_Node, Optional Arm_Invert As Boolean? = False) As String

        If _StartNode Is Nothing OrElse _EndNode Is Nothing Then Return f_Nothing
        ' The temporary node only receives a NodeSurface value. This code does not add it to the
        ' panel's node lists.
        Dim tmpnode As New Pat_Node(_StartNode, _EndNode)

        SetNodeSurface(tmpnode, Arm_Invert)

        ' If NodeSurface is Nothing, f_Nothing is used instead, so Trim is never called on
        ' Nothing. Trim removes any leading or trailing spaces from the concatenated codes.
        Return If(tmpnode.NodeSurface, f_Nothing).Trim
    End Function

    Public Sub SetAllNodesSurfaces()
        ' Each basic node is computed once. Every node in AllNodes at the same location then
        ' either gets its own computation or a copy of the basic node's string.
        For Each b_node In BasicNodes

            SetNodeSurface(b_node, False)

            For Each l_node In AllNodes.Where(Function(x) x.SameLocation(b_node))
                ' For PanelTypeA, each coincident node goes through SetNodeSurface itself. For
                ' every other type, it is given the basic node's result.
                If PanelType = clsStrings.PanelTypeA Then
                    SetNodeSurface(l_node, False)
                Else
                    l_node.NodeSurface = b_node.NodeSurface
                End If
            Next
        Next
    End Sub


End Class
