' Builds the starting node set of one panel by choosing a layout from PanelType. Each node is
' placed in a local frame centred on the panel axis, using the base and top widths and heights.
' Most branches define only the nodes on the negative x / negative y side and pass each one to
' CreateSymmetryNodes with a symmetry tag. The ij.BT branch instead adds its four nodes straight
' to AllNodes. In the double-slope arm case, derived slope widths and heights are written back
' onto the Pat_Arm, and CreateBasNode is only set to True after a branch has finished.
Imports hd

Partial Public Class Pat_Panel
    Inherits PanelsInfo


    ''' <summary>
    ''' Arm is read only by the ij.BG branch, and in its double-slope case SlopeBotWidth,
    ''' SlopeHeight and SlopeTopWidth on Arm.OArmSlope may be filled in when they are zero. Every
    ''' other branch ignores Arm.
    ''' </summary>
    Private Sub CreateBasicNodes(Arm As Pat_Arm)
        CreateBasNode = False
        ' Local copies let the ij.BT branch negate widths for its leg corner without touching the
        ' panel's own properties.
        Dim BaseWid As Decimal = BaseWidthX
        Dim BaseLen As Decimal = BaseWidthY
        Dim BaseHg As Decimal = BaseHeightZ
        Dim TopWid As Decimal = TopWidthX
        Dim TopLen As Decimal = TopWidthY
        Dim TopHg As Decimal = TopHeightZ

        Dim Node1 As New Pat_Node
        Dim Node2 As New Pat_Node

        ' A single node at the base corner; its counterparts come from CreateSymmetryNodes.
        If PanelType = ij.BR Then
            Node1.NID = 1
            Node1.Name = ij.fX
            Node1.x = -BaseWid / 2
            Node1.y = -BaseLen / 2
            Node1.z = BaseHg
            Node1.Symmetry = ij.Bw
            Node1.FacePoint = ij.fX
            Node1.NodeSurface = ij.Gn
            BasicNodes.Add(Node1)
            CreateSymmetryNodes(Node1, False, False)
        ElseIf PanelType.StartsWith(ij.BG) Then
            Dim Node3 As New Pat_Node

            Node1.NID = 1
            Node1.Name = ij.fX
            Node1.x = -BaseWid / 2
            Node1.y = -BaseLen / 2 * If(IsAuxilary, -1, 1)
            Node1.z = BaseHg
            Node1.Symmetry = If(IsAuxilary, ij.BX, ij.By)
            Node1.FacePoint = ij.fX
            ' These flags go to whichever of base or top is lower, and Node2 gets the opposite
            ' pair. When BaseHg equals TopHg, both flags are False on both nodes.
            Node1.IPConnection = (BaseHg > TopHg)
            Node1.InsulatorAllConnection = (BaseHg < TopHg)
            Node1.FacePoint = ij.fX
            Node1.NodeSurface = ij.GO
            BasicNodes.Add(Node1)
            CreateSymmetryNodes(Node1, False, False)

            Node2.NID = 2
            Node2.Name = ij.fY
            ' Unless UnequalPeak equals ij.A, its value is taken as a number and pushes the top
            ' corner further along -x. For example, TopWid 3 with UnequalPeak "0.5" gives x = -1.5
            ' - 0.5 = -2.
            Node2.x = -TopWid / 2 - If(UnequalPeak = ij.A, 0, UnequalPeak)
            Node2.y = -TopLen / 2 * If(IsAuxilary, -1, 1)
            Node2.z = TopHg
            Node2.Symmetry = If(IsAuxilary, ij.BX, ij.By)
            Node2.FacePoint = ij.fY
            Node2.IPConnection = (BaseHg < TopHg)
            Node2.InsulatorAllConnection = (BaseHg > TopHg)
            Node2.NodeSurface = ij.Go
            BasicNodes.Add(Node2)
            CreateSymmetryNodes(Node2, False, False)

            Node3.NID = 3
            Node3.Name = ij.Gc

            ' An auxiliary arm projects along +y with half its end width across x; otherwise it
            ' projects along -x with half its end width across y. For example, Projection 5 and
            ' EndWidth 1 give a normal tip at (-5, -0.5).
            If IsAuxilary Then
                Node3.x = -Arm.EndWidth / 2
                Node3.y = Arm.Projection
            Else
                Node3.x = -Arm.Projection
                Node3.y = -Arm.EndWidth / 2
            End If

            ' TipHeight is measured up from the base, or down from the top when the arm is
            ' inverted.
            Node3.z = BaseHg + Arm.TipHeight
            If Arm.IsInverted Then
                Node3.z = TopHg - Arm.TipHeight
            End If

            Node3.Symmetry = If(IsAuxilary, ij.BX, ij.By)
            ' For types containing ij.GP, the tip is moved onto the centre line by zeroing its
            ' cross coordinate and is tagged ij.bM with a mid connection.
            If PanelType.Contains(ij.GP) Then
                Node3.Symmetry = ij.bM
                Node3.InsulatorMidConnection = True
                If IsAuxilary Then
                    Node3.x = 0
                Else
                    Node3.y = 0
                End If

            End If
            Node3.InsulatorAllConnection = True
            Node3.FacePoint = ij.Gc
            Node3.IPConnection = True
            Node3.NodeSurface = ij.Gp
            BasicNodes.Add(Node3)
            CreateSymmetryNodes(Node3, False, False)

            ' Node4 and Node5 sit SlopeBotLength and SlopeTopLength back from the tip toward the
            ' panel, at the low and high ends of the slope.
            If Arm.WithDoubleSlope Then
                Dim Node4 As New Pat_Node
                Dim Node5 As New Pat_Node


                Node4.NID = 4
                Node4.Name = ij.GG

                If IsAuxilary Then
                    Node4.y = Arm.Projection - Arm.OArmSlope.SlopeBotLength
                Else
                    Node4.x = -Arm.Projection + Arm.OArmSlope.SlopeBotLength
                End If

                ' A zero SlopeBotWidth means the width is derived. Node4 is interpolated in plan
                ' along the line from Node1 to Node3. Example (normal): Node1 (-2,-2), Node3
                ' (-5,-0.5), Projection 5 and SlopeBotLength 1 give Node4.x = -4, then Node4.y =
                ' (1.5/-3)*(-2) - 2 = -1.
                If Arm.OArmSlope.SlopeBotWidth = 0 Then
                    If IsAuxilary Then
                        Node4.x = ((Node3.x - Node1.x) / (Node3.y - Node1.y)) * (Node4.y - Node1.y) + Node1.x
                    Else
                        Node4.y = ((Node3.y - Node1.y) / (Node3.x - Node1.x)) * (Node4.x - Node1.x) + Node1.y
                    End If
                    ' Writing the full width (2 in the example above) back onto the arm means any
                    ' later read of SlopeBotWidth sees the derived value rather than zero.
                    Arm.OArmSlope.SlopeBotWidth = Math.Abs(2 * If(IsAuxilary, Node4.x, Node4.y))
                Else
                    If IsAuxilary Then
                        Node4.x = -Arm.OArmSlope.SlopeBotWidth / 2
                    Else
                        Node4.y = -Arm.OArmSlope.SlopeBotWidth / 2
                    End If
                End If

                ' This is the non-inverted height; the inverted case is overwritten further down.
                Node4.z = BaseHg + Arm.OArmSlope.SlopeHeightShift
                Node4.Symmetry = If(IsAuxilary, ij.BX, ij.By)
                Node4.FacePoint = ij.GG
                Node4.IPConnection = (BaseHg > TopHg)
                Node4.NodeSurface = ij.GO

                Node5.NID = 5
                Node5.Name = ij.Gj

                If IsAuxilary Then
                    Node5.y = Arm.Projection - Arm.OArmSlope.SlopeTopLength
                Else
                    Node5.x = -Arm.Projection + Arm.OArmSlope.SlopeTopLength
                End If

                ' A zero SlopeHeight means Node5's height is found on the edge rising to the tip:
                ' from Node2 to Node3 normally, or from Node1 to Node3 when inverted. The height
                ' is interpolated against the projection coordinate, and the resulting SlopeHeight
                ' is then stored on the arm.
                If Arm.OArmSlope.SlopeHeight = 0 Then
                    If Arm.IsInverted Then
                        Node5.z = If(IsAuxilary, ((Node3.z - Node1.z) / (Node3.y - Node1.y)) * (Node5.y - Node1.y) + Node1.z, ((Node3.z - Node1.z) / (Node3.x - Node1.x)) * (Node5.x - Node1.x) + Node1.z)
                        Arm.OArmSlope.SlopeHeight = TopHg - Arm.OArmSlope.SlopeHeightShift - Node5.z
                    Else
                        Node5.z = If(IsAuxilary, ((Node3.z - Node2.z) / (Node3.y - Node2.y)) * (Node5.y - Node2.y) + Node2.z, ((Node3.z - Node2.z) / (Node3.x - Node2.x)) * (Node5.x - Node2.x) + Node2.z)
                        Arm.OArmSlope.SlopeHeight = Node5.z - (BaseHg + Arm.OArmSlope.SlopeHeightShift)
                    End If

                Else
                    Node5.z = BaseHg + Arm.OArmSlope.SlopeHeightShift + Arm.OArmSlope.SlopeHeight
                End If

                ' When inverted, the slope hangs from the top: Node5 sits SlopeHeightShift below
                ' TopHg and Node4 a further SlopeHeight lower, replacing the heights set above.
                If Arm.IsInverted Then
                    Node4.z = TopHg - Arm.OArmSlope.SlopeHeightShift - Arm.OArmSlope.SlopeHeight
                    Node5.z = TopHg - Arm.OArmSlope.SlopeHeightShift
                End If

                ' A zero SlopeTopWidth means Node5's cross coordinate is solved on the plane
                ' through Node1, Node2 and Node4. The value returned is assigned to the coordinate
                ' passed as Nothing. The result is then written back as the full width.
                If Arm.OArmSlope.SlopeTopWidth = 0 Then
                    If IsAuxilary Then
                        Node5.x = Pat_Math.Find_Node_Position_In_a_Given_Plane(Node1, Node2, Node4, Nothing, Node5.y, Node5.z)
                    Else
                        Node5.y = Pat_Math.Find_Node_Position_In_a_Given_Plane(Node1, Node2, Node4, Node5.x, Nothing, Node5.z)
                    End If
                    Arm.OArmSlope.SlopeTopWidth = Math.Abs(2 * If(IsAuxilary, Node5.x, Node5.y))
                Else
                    If IsAuxilary Then
                        Node5.x = -Arm.OArmSlope.SlopeTopWidth / 2
                    Else
                        Node5.y = -Arm.OArmSlope.SlopeTopWidth / 2
                    End If

                    ' With BotWbasedonTopW, Node4's cross coordinate is recomputed on the plane
                    ' through Node1, Node2 and Node5. This replaces the value fixed from
                    ' SlopeBotWidth above.
                    If Arm.OArmSlope.BotWbasedonTopW Then
                        If IsAuxilary Then
                            Node4.x = Pat_Math.Find_Node_Position_In_a_Given_Plane(Node1, Node2, Node5, Nothing, Node4.y, Node4.z)
                        Else
                            Node4.y = Pat_Math.Find_Node_Position_In_a_Given_Plane(Node1, Node2, Node5, Node4.x, Nothing, Node4.z)
                        End If
                    End If
                End If
                Node5.Symmetry = If(IsAuxilary, ij.BX, ij.By)
                Node5.FacePoint = ij.Gj
                Node5.IPConnection = (BaseHg < TopHg)
                Node5.NodeSurface = ij.Go

                ' Node4 carries the insulator flag only when the base is the lower level and Node4
                ' lies exactly at BaseHg. That happens when the shift is zero and the arm is not
                ' inverted.
                Node4.InsulatorAllConnection = ((BaseHg < TopHg) AndAlso (Node4.z = BaseHg))
                Node5.InsulatorAllConnection = ((BaseHg > TopHg) AndAlso (Node5.z = TopHg))
                ' Both nodes are added only now, because Node4's position can still change after
                ' Node5 is solved.
                BasicNodes.Add(Node4)
                CreateSymmetryNodes(Node4, False, False)
                BasicNodes.Add(Node5)
                CreateSymmetryNodes(Node5, False, False)
            End If
        ElseIf InStr(PanelType, ij.BL) Then
            Dim Node3 As New Pat_Node
            Dim Node4 As New Pat_Node

            Node1.NID = 1
            Node1.Name = ij.fX
            Node1.x = -BaseWid / 2
            Node1.y = -BaseLen / 2
            Node1.z = BaseHg
            Node1.Symmetry = ij.Bw
            Node1.FacePoint = ij.fX
            Node1.LCAConnection = True
            Node1.FCAConnection = True
            Node1.NodeSurface = ij.Bg
            BasicNodes.Add(Node1)
            CreateSymmetryNodes(Node1, True, False)

            Node2.NID = 2
            Node2.Name = ij.fY
            ' IsLongDirection runs the ridge along x at y = 0; otherwise the ridge runs along y at
            ' x = 0.
            If IsLongDirection Then
                Node2.x = -TopWid / 2
                ' An unequal peak is given as ij.b-separated text whose first part is numeric.
                ' With ij.cP present, that part is the offset from centre; otherwise it is TopWid
                ' minus that part. For example, TopWid 6 and a first part of 2 give x = -2 or x =
                ' -4.
                If UnequalPeak <> ij.A And InStr(UnequalPeak, ij.aq) = 0 Then
                    Node2.x = If(InStr(UnequalPeak, ij.cP), -Split(UnequalPeak, ij.b)(0), -(TopWid - Split(UnequalPeak, ij.b)(0)))
                End If
                Node2.y = 0
                ' ij.Gf panels tag this ridge end ij.BX; every other type uses ij.bM.
                If PanelType = ij.Gf Then
                    Node2.Symmetry = ij.BX
                Else
                    Node2.Symmetry = ij.bM
                End If

                Node2.BCAConnection = True
            Else
                Node2.x = 0
                Node2.y = -TopLen / 2
                If UnequalPeak <> ij.A And InStr(UnequalPeak, ij.aq) = 0 Then
                    Node2.y = If(InStr(UnequalPeak, ij.cP), -Split(UnequalPeak, ij.b)(0), -(TopLen - Split(UnequalPeak, ij.b)(0)))
                End If
                If PanelType = ij.Gf Then Node2.Symmetry = ij.By Else Node2.Symmetry = ij.bM
                Node2.RCAConnection = True
            End If
            Node2.z = TopHg
            Node2.FacePoint = ij.fY
            Node2.LCAConnection = True
            Node2.FCAConnection = True
            Node2.NodeSurface = ij.GQ
            BasicNodes.Add(Node2)
            CreateSymmetryNodes(Node2, True, False)


            Node3.NID = 3
            Node3.Name = ij.Gc
            ' Node3 is the opposite ridge end, on the positive side, with its own unequal-peak
            ' test.
            If IsLongDirection Then
                Node3.x = TopWid / 2
                If UnequalPeak <> ij.A And InStr(UnequalPeak, ij.aq) = 0 Then
                    Node3.x = If(InStr(UnequalPeak, ij.cp), Split(UnequalPeak, ij.b)(0), TopWid - Split(UnequalPeak, ij.b)(0))
                End If
                Node3.y = 0
            Else
                Node3.x = 0
                Node3.y = TopLen / 2
                If UnequalPeak <> ij.A And InStr(UnequalPeak, ij.aq) = 0 Then
                    Node3.y = If(InStr(UnequalPeak, ij.cp), Split(UnequalPeak, ij.b)(0), TopLen - Split(UnequalPeak, ij.b)(0))
                End If
            End If
            Node3.z = TopHg
            Node3.Symmetry = ij.bM
            Node3.FacePoint = ij.Gc
            Node3.NodeSurface = ij.GQ
            Node3.RCAConnection = True
            ' Only ij.GE panels keep Node3, adding it to BasicNodes and AllNodes without
            ' CreateSymmetryNodes. For other types it serves only as a plane point for Node4.
            If PanelType = ij.GE Then
                BasicNodes.Add(Node3)
                AllNodes.Add(Node3)
            End If


            ' ij.Gf panels give the kink node NID 3 and Node3's name and face point instead of NID
            ' 4.
            If PanelType = ij.Gf Then
                Node4.NID = 3
                Node4.Name = ij.Gc
                Node4.FacePoint = ij.Gc
            Else
                Node4.NID = 4
                Node4.Name = ij.GG
                Node4.FacePoint = ij.GG
            End If

            If IsLongDirection Then
                Node4.x = 0
                ' With no KinkHeight, the kink lies where the line from a base corner to the
                ' opposite top corner crosses the centre. For example, BaseWid 8, TopWid 4, BaseHg
                ' 0 and TopHg 6 give z = (4*6)/(2+4) = 4.
                If KinkHeight = 0 Then
                    Node4.z = (((BaseWid / 2) * (TopHg - BaseHg)) / ((TopWid / 2) + (BaseWid / 2))) + BaseHg
                Else
                    Node4.z = KinkHeight + BaseHg
                End If
                ' With no KinkWidth, the kink's cross coordinate is solved on the face plane
                ' through Node1, Node2 and Node3 at the chosen height.
                If KinkWidth = 0 Then
                    Node4.y = Pat_Math.Find_Node_Position_In_a_Given_Plane(Node1, Node2, Node3, Node4.x, Nothing, Node4.z)
                Else
                    Node4.y = -KinkWidth / 2
                End If
                Node4.Symmetry = ij.By
                Node4.Direction = ij.co
            Else
                Node4.y = 0
                If KinkHeight = 0 Then
                    Node4.z = (((BaseLen / 2) * (TopHg - BaseHg)) / ((TopLen / 2) + (BaseLen / 2))) + BaseHg
                Else
                    Node4.z = KinkHeight + BaseHg
                End If
                If KinkWidth = 0 Then
                    Node4.x = Pat_Math.Find_Node_Position_In_a_Given_Plane(Node1, Node2, Node3, Nothing, Node4.y, Node4.z)
                Else
                    Node4.x = -KinkWidth / 2
                End If
                Node4.Symmetry = ij.BX
                Node4.Direction = ij.EZ
            End If
            Node4.NodeSurface = ij.GQ
            BasicNodes.Add(Node4)
            CreateSymmetryNodes(Node4, False, False)

        ElseIf PanelType = ij.BT Then
            Dim Node3 As New Pat_Node
            Dim Node4 As New Pat_Node

            Dim GirderLongLen As Decimal = WidthOfGirderTran
            Dim GirderTranWid As Decimal = WidthOfGirderLong
            HasGirder = True

            ' When both girder widths match half the top widths within 0.00002, the inset nodes
            ' land on the centre lines. For example, TopWid 4 with WidthOfGirderTran 2.00001
            ' counts as a match. Those nodes then take the ij.By/ij.BX tags instead of ij.bM.
            If Pat_Math.EqualApprox(WidthOfGirderTran, TopWid / 2, 0.00002D) And Pat_Math.EqualApprox(WidthOfGirderLong, TopLen / 2, 0.00002D) Then
                HasGirder = False
            End If

            ' Negating widths mirrors the nodes into the corner's quadrant. Corner 1 flips x,
            ' corner 3 flips y and corner 4 flips both. Corner 2, or any other value, keeps the
            ' -x/-y quadrant.
            Select Case LegCorner
                Case 1
                    GirderLongLen = -GirderLongLen
                    BaseWid = -BaseWid
                    TopWid = -TopWid
                Case 2

                Case 3
                    GirderTranWid = -GirderTranWid
                    BaseLen = -BaseLen
                    TopLen = -TopLen
                Case 4
                    GirderLongLen = -GirderLongLen
                    GirderTranWid = -GirderTranWid
                    BaseWid = -BaseWid
                    BaseLen = -BaseLen
                    TopWid = -TopWid
                    TopLen = -TopLen
            End Select

            Node1.NID = 1
            Node1.Name = ij.fX
            Node1.x = -BaseWid / 2
            Node1.y = -BaseLen / 2
            Node1.z = BaseHg
            Node1.Symmetry = ij.bM
            Node1.FacePoint = ij.fX
            Node1.NodeSurface = ij.Gq
            BasicNodes.Add(Node1)
            ' These nodes bypass CreateSymmetryNodes and go straight to AllNodes. When
            ' BodySlopeNode is not ij.A, they are also kept in UnModifiedAllNodes.
            AllNodes.Add(Node1)

            If Not BodySlopeNode = ij.A Then UnModifiedAllNodes.Add(Node1)

            Node2.NID = 2
            Node2.Name = ij.fY
            Node2.x = -TopWid / 2
            Node2.y = -TopLen / 2
            Node2.z = TopHg
            Node2.Symmetry = ij.bM
            Node2.FacePoint = ij.fY
            Node2.NodeSurface = ij.Gn
            BasicNodes.Add(Node2)
            AllNodes.Add(Node2)

            If Not BodySlopeNode = ij.A Then UnModifiedAllNodes.Add(Node2)

            Node3.NID = 3
            Node3.Name = ij.Gc
            ' Inset along x from the top corner. For example, TopWid 4 and GirderLongLen 1 give x
            ' = -1. For corner 1, both values are negated, giving x = +1.
            Node3.x = -(TopWid / 2 - GirderLongLen)
            Node3.y = -TopLen / 2
            Node3.z = TopHg
            If HasGirder Then
                Node3.Symmetry = ij.bM
            Else
                Node3.Symmetry = ij.By
            End If

            Node3.FacePoint = ij.GG
            Node3.Direction = ij.co
            Node3.NodeSurface = ij.Gq
            BasicNodes.Add(Node3)
            AllNodes.Add(Node3)

            If Not BodySlopeNode = ij.A Then UnModifiedAllNodes.Add(Node3)

            Node4.NID = 4
            Node4.Name = ij.GG
            Node4.x = -TopWid / 2
            Node4.y = -(TopLen / 2 - GirderTranWid)
            Node4.z = TopHg
            If HasGirder Then
                Node4.Symmetry = ij.bM
            Else
                Node4.Symmetry = ij.BX
            End If
            Node4.FacePoint = ij.Gc
            Node4.Direction = ij.EZ
            Node4.NodeSurface = ij.Gq
            BasicNodes.Add(Node4)
            AllNodes.Add(Node4)

            If Not BodySlopeNode = ij.A Then UnModifiedAllNodes.Add(Node4)

        ElseIf PanelType = ij.BP Then
            Dim Node3 As New Pat_Node
            Dim Node4 As New Pat_Node

            Node1.NID = 1
            Node1.Name = ij.fX
            Node1.x = -BaseWid / 2
            Node1.y = -BaseLen / 2
            Node1.z = BaseHg
            Node1.Symmetry = ij.Bw
            Node1.FacePoint = ij.fX
            Node1.NodeSurface = ij.GR
            BasicNodes.Add(Node1)
            CreateSymmetryNodes(Node1, False, False)

            Node2.NID = 2
            Node2.Name = ij.fY
            Node2.x = -TopWid / 2
            Node2.y = -TopLen / 2
            Node2.z = TopHg
            Node2.Symmetry = ij.Bw
            Node2.FacePoint = ij.fY
            Node2.NodeSurface = ij.Gr
            BasicNodes.Add(Node2)
            CreateSymmetryNodes(Node2, False, False)


            Node3.NID = 3
            Node3.Name = ij.Gc
            Node3.x = -(BaseWid / 2 - WidthOfGirderTran)
            Node3.y = -BaseLen / 2
            Node3.z = BaseHg
            Node3.Symmetry = ij.Bw
            Node3.FacePoint = ij.GG
            Node3.Direction = ij.co
            Node3.NodeSurface = ij.GS
            BasicNodes.Add(Node3)
            CreateSymmetryNodes(Node3, False, False)

            Node4.NID = 4
            Node4.Name = ij.GG
            Node4.x = -BaseWid / 2
            Node4.y = -(BaseLen / 2 - WidthOfGirderLong)
            Node4.z = BaseHg
            Node4.Symmetry = ij.Bw
            Node4.FacePoint = ij.Gc
            Node4.Direction = ij.EZ
            Node4.NodeSurface = ij.GS

            BasicNodes.Add(Node4)
            CreateSymmetryNodes(Node4, False, False)

        ElseIf PanelType = ij.Gd Then
            Dim Node3 As New Pat_Node
            Dim NodeP As New Pat_Node

            Node1.NID = 1
            Node1.Name = ij.fX
            Node1.x = -BaseWid / 2
            Node1.y = -BaseLen / 2
            Node1.z = BaseHg
            Node1.Symmetry = ij.Bw
            Node1.FacePoint = ij.fX
            Node1.NodeSurface = ij.Gs
            Node1.LCAConnection = True
            Node1.FCAConnection = True
            BasicNodes.Add(Node1)
            CreateSymmetryNodes(Node1, True, False)

            Node2.NID = 2
            Node2.Name = ij.fY
            Node2.x = -TopWid / 2
            Node2.y = -TopLen / 2
            Node2.z = TopHg
            Node2.Symmetry = ij.Bw
            Node2.FacePoint = ij.fY
            Node2.NodeSurface = ij.GT
            Node2.LCAConnection = True
            Node2.FCAConnection = True
            BasicNodes.Add(Node2)
            CreateSymmetryNodes(Node2, True, False)

            NodeP.x = TopWid / 2
            NodeP.y = -TopLen / 2
            NodeP.z = TopHg

            Node3.NID = 3
            Node3.Name = ij.Gc
            Node3.x = 0
            ' Same kink rule as the ridge panels: the crossing height of the base-to-opposite-top
            ' diagonal unless KinkHeight is given.
            If KinkHeight = 0 Then
                Node3.z = (((BaseWid / 2) * (TopHg - BaseHg)) / ((TopWid / 2) + (BaseWid / 2))) + BaseHg
            Else
                Node3.z = KinkHeight + BaseHg
            End If
            If KinkWidth = 0 Then
                Node3.y = Pat_Math.Find_Node_Position_In_a_Given_Plane(Node1, Node2, NodeP, Node3.x, Nothing, Node3.z)
            Else
                Node3.y = -KinkWidth / 2
            End If
            Node3.Symmetry = ij.By
            Node3.FacePoint = ij.Gc
            Node3.Direction = ij.co
            Node3.NodeSurface = ij.Gs
            BasicNodes.Add(Node3)
            CreateSymmetryNodes(Node3, False, False)
        ElseIf PanelType = ij.Gt Or InStr(PanelType, ij.Bm) Then
            Dim Node3, Node4, Node5, Node6, Node7, NodeS As New Pat_Node

            Node1.NID = 1
            Node1.Name = ij.fX
            Node1.x = -BaseWid / 2
            Node1.y = -BaseLen / 2
            Node1.z = BaseHg
            Node1.Symmetry = ij.Bw
            Node1.FacePoint = ij.fX

            Node1.NodeSurface = If(PanelType = ij.Gt, ij.Gs, ij.GR)

            Node1.LCAConnection = True
            Node1.FCAConnection = True
            Node1.InsulatorAllConnection = True

            BasicNodes.Add(Node1)
            CreateSymmetryNodes(Node1, True, False)

            Node2.NID = 2
            Node2.Name = ij.fY
            Node2.Symmetry = ij.Bw
            Node2.x = -TopWid / 2
            ' For ij.GU, an unequal peak (anything but ij.A or ij.eW) moves the top corner, using
            ' the same ij.b-separated rule as the ridge panels.
            If PanelType = ij.GU Then
                If UnequalPeak <> ij.A And UnequalPeak <> ij.eW Then
                    Node2.x = If(InStr(UnequalPeak, ij.cP), -Split(UnequalPeak, ij.b)(0), -(TopWid - Split(UnequalPeak, ij.b)(0)))
                End If
                Node2.Symmetry = ij.By
            End If
            Node2.y = -TopLen / 2
            Node2.z = TopHg
            Node2.FacePoint = ij.fY
            Node2.NodeSurface = If(PanelType = ij.Gt, ij.Bg, ij.Gr)
            Node2.LCAConnection = True
            Node2.FCAConnection = True

            BasicNodes.Add(Node2)
            CreateSymmetryNodes(Node2, True, False)

            ' Node5 is a base-edge mid node raised by BMHShift, and Node6 a top-edge mid node
            ' raised further by BMHeight. They are built here because Node3 and Node4 interpolate
            ' along them, but they are added to BasicNodes later.
            If InStr(PanelType, ij.Bm) Then
                Node5.NID = 5
                Node5.Name = ij.Gj
                Node5.x = 0
                Node5.y = -BaseLen / 2
                Node5.z = BaseHg + BMHShift
                Node5.Symmetry = ij.By
                Node5.FacePoint = ij.Gj
                Node5.Direction = ij.co
                Node5.NodeSurface = ij.GR
                Node5.InsulatorAllConnection = True

                Node6.NID = 6
                Node6.Name = ij.Gu
                Node6.x = 0
                Node6.y = -TopLen / 2
                Node6.z = BaseHg + BMHShift + BMHeight
                Node6.Symmetry = ij.By
                Node6.FacePoint = ij.Gu
                Node6.Direction = ij.co
                Node6.NodeSurface = ij.Gr
            End If

            ' NodeS is a helper point at top mid-edge raised by BMHShift. It only serves as the
            ' far end of the line that gives Node3's height.
            NodeS.x = 0
            NodeS.y = -TopLen / 2
            NodeS.z = TopHg + BMHShift

            Node3.NID = 3
            Node3.Name = ij.Gc

            Node3.x = -(TopWid / 2 - BWTLen)
            Node3.y = -TopLen / 2

            ' BWTHgt other than ij.aq is converted to Decimal and added to TopHg. Otherwise the
            ' height comes from the line from Node2 to NodeS at Node3's x and y. For ij.Bm types,
            ' Node3 moves to the base edge and uses the line from Node1 to Node5 instead.
            Node3.z = If(BWTHgt <> ij.aq, TopHg + CDec(BWTHgt), Pat_Math.LinePoint(Node2, NodeS, Node3.x, Node3.y, Nothing, ij.db, ij.A))
            If InStr(PanelType, ij.Bm) Then
                Node3.x = -(BaseWid / 2 - BWTLen)
                Node3.y = -BaseLen / 2
                Node3.z = If(BWTHgt <> ij.aq, BaseHg + CDec(BWTHgt), Pat_Math.LinePoint(Node1, Node5, Node3.x, Node3.y, Nothing, ij.db, ij.A))
            End If
            Node3.Symmetry = ij.Bw
            Node3.FacePoint = ij.Gc
            Node3.Direction = ij.co
            Node3.NodeSurface = If(PanelType = ij.Gt, ij.Gs, ij.GR)
            Node3.InsulatorAllConnection = True
            BasicNodes.Add(Node3)
            CreateSymmetryNodes(Node3, False, False)

            If InStr(PanelType, ij.Bm) Then
                Node4.NID = 4
                Node4.Name = ij.GG
                Node4.x = -P4Length
                Node4.y = -TopLen / 2
                ' A nonzero P4Height is measured from the base. A zero P4Height takes the height
                ' on the line from Node2 to Node6 at x = -P4Length.
                Node4.z = If(P4Height <> 0, P4Height + BaseHg, Pat_Math.LinePoint(Node2, Node6, Node4.x, Node4.y, Nothing, ij.db, ij.A))
                Node4.Symmetry = ij.Bw
                Node4.FacePoint = ij.GG
                Node4.Direction = ij.co
                Node4.NodeSurface = ij.Gr

                BasicNodes.Add(Node4)
                CreateSymmetryNodes(Node4, False, False)

                ' Node5's surface is reassigned through SetNodeSurface before it is added,
                ' replacing ij.GR.
                SetNodeSurface(Node5, False)
                BasicNodes.Add(Node5)
                CreateSymmetryNodes(Node5, False, False)
                BasicNodes.Add(Node6)
                CreateSymmetryNodes(Node6, False, False)
                ' Node7 mirrors Node2 on the +x top corner, using the same unequal-peak offset.
                If PanelType = ij.GU Then
                    Node7.NID = 7
                    Node7.Name = ij.GV
                    Node7.x = TopWid / 2
                    If UnequalPeak <> ij.A And UnequalPeak <> ij.eW Then
                        Node7.x = If(InStr(UnequalPeak, ij.cp), Split(UnequalPeak, ij.b)(0), TopWid - Split(UnequalPeak, ij.b)(0))
                    End If
                    Node7.y = -TopLen / 2
                    Node7.z = TopHg
                    Node7.Symmetry = ij.By
                    Node7.FacePoint = ij.GV
                    Node7.NodeSurface = ij.Gr
                    Node7.RCAConnection = True
                    BasicNodes.Add(Node7)
                    CreateSymmetryNodes(Node7, False, False)
                End If
            End If
        ElseIf PanelType = ij.Bk Then
            Dim Node3 As New Pat_Node


            Node1.NID = 1
            Node1.Name = ij.fX
            Node1.x = -BaseWid / 2
            Node1.y = -BaseLen / 2 * If(IsAuxilary, -1, 1)
            Node1.z = BaseHg
            Node1.Symmetry = If(IsAuxilary, ij.BX, ij.By)
            Node1.FacePoint = ij.fX
            Node1.NodeSurface = ij.Bg
            BasicNodes.Add(Node1)
            CreateSymmetryNodes(Node1, False, False)

            Node2.NID = 2
            Node2.Name = ij.fY
            ' An auxiliary peak sits on x = 0 at y = +TopLen/2; for example, TopLen 4 gives y = -2
            ' * -1 = 2. Otherwise it sits on y = 0 at x = -TopWid/2.
            Node2.x = If(IsAuxilary, 0, -TopWid / 2)
            Node2.y = If(IsAuxilary, -TopLen / 2, 0) * If(IsAuxilary, -1, 1)
            Node2.z = TopHg
            Node2.Symmetry = ij.bM
            Node2.FacePoint = ij.fY
            Node2.NodeSurface = ij.GQ
            BasicNodes.Add(Node2)
            CreateSymmetryNodes(Node2, False, False)

            Node3.NID = 3
            Node3.Name = ij.Gc
            Node3.x = -P4Length

            ' With ij.eW, Node3 is offset by BWTLen across and P4Height is its absolute height.
            ' Otherwise it sits on the base edge, P4Height below BaseHg.
            If UnequalPeak = ij.eW Then
                Node3.y = -BWTLen * If(IsAuxilary, -1, 1)
                Node3.z = P4Height
            Else
                Node3.y = -BaseLen / 2 * If(IsAuxilary, -1, 1)
                Node3.z = BaseHg - P4Height
            End If

            Node3.Symmetry = If(IsAuxilary, ij.BX, ij.By)
            Node3.FacePoint = ij.Gc
            Node3.NodeSurface = ij.GQ
            BasicNodes.Add(Node3)
            CreateSymmetryNodes(Node3, False, False)
            ' Clones of Node1 and Node3, plus Node2, go through CreateSymmetryNodes with the third
            ' flag True. ij.FC aligns the Node1 clone with Node3's cross coordinate; ij.FG aligns
            ' the Node3 clone with Node1's.
            If IsThreePointInclinedPeak Then
                Dim DNode As Pat_Node = Node1.Clone
                If Ip3MidPrefix = ij.FC Then
                    If IsAuxilary Then
                        DNode.Symmetry = ij.BX
                        DNode.x = Node3.x
                    Else
                        DNode.Symmetry = ij.By
                        DNode.y = Node3.y
                    End If
                    DNode.Symmetry = If(IsAuxilary, ij.BX, ij.By)
                End If

                CreateSymmetryNodes(DNode, False, True)
                CreateSymmetryNodes(Node2, False, True)

                Dim ENode As Pat_Node = Node3.Clone
                If Ip3MidPrefix = ij.FG Then
                    If IsAuxilary Then
                        ENode.Symmetry = ij.BX
                        ENode.x = Node1.x
                    Else
                        ENode.Symmetry = ij.By
                        ENode.y = Node1.y
                    End If
                End If

                CreateSymmetryNodes(ENode, False, True)

                ' The start node is the clone that was aligned. The mid node is looked up by the
                ' name built from Ip3MidPrefix and Ip3Axis, only after the symmetry calls above
                ' have run.
                Ip3StartNode = If(Ip3MidPrefix = ij.FC, DNode, ENode)
                Ip3PeakNode = Node2
                Ip3MidNode = FindNode(Ip3MidPrefix & Ip3Axis, Pat_Enums.NodeNameEnum.DefaultName, True)
            End If

        Else
            ' Default layout: base and top corners. ij.BK instead puts the top node at the origin
            ' as a single apex tagged ij.bM, and only ij.BK sets RCA and BCA on it.
            Node1.NID = 1
            Node1.Name = ij.fX
            Node1.x = -BaseWid / 2
            Node1.y = -BaseLen / 2
            Node1.z = BaseHg
            Node1.Symmetry = ij.Bw
            Node1.FacePoint = ij.fX
            Node1.LCAConnection = True
            Node1.FCAConnection = True
            Node1.NodeSurface = If(PanelType = ij.fW Or PanelType = ij.BK, ij.Bg, ij.Gq)
            BasicNodes.Add(Node1)
            CreateSymmetryNodes(Node1, True, False)

            ' When BodySlopeNode is not ij.A, each corner is passed a second time with the third
            ' flag True.
            If Not BodySlopeNode = ij.A Then CreateSymmetryNodes(Node1, True, True)

            Node2.NID = 2
            Node2.Name = ij.fY
            Node2.x = If(PanelType = ij.BK, 0, -TopWid / 2)
            Node2.y = If(PanelType = ij.BK, 0, -TopLen / 2)
            Node2.z = TopHg
            Node2.Symmetry = If(PanelType = ij.BK, ij.bM, ij.Bw)
            Node2.FacePoint = ij.fY
            Node2.LCAConnection = True
            Node2.FCAConnection = True
            Node2.RCAConnection = (PanelType = ij.BK)
            Node2.BCAConnection = (PanelType = ij.BK)
            Node2.NodeSurface = If(PanelType = ij.BK, ij.Bg, If(PanelType = ij.CR, ij.Gn, ij.Gv))
            BasicNodes.Add(Node2)
            CreateSymmetryNodes(Node2, True, False)
            If Not BodySlopeNode = ij.A Then CreateSymmetryNodes(Node2, True, True)

        End If
        ' Reached only after whichever branch ran has returned normally.
        CreateBasNode = True
    End Sub

End Class
