' Classifies a proposed view against this panel's own geometry and its already saved views, and
' returns a label string for the first match found, or NotDuplicated. DuplicateViewCheck first
' scans Members to record which surface kinds the panel has. It then works section by section,
' building candidate three-point views from named nodes (FindNode), BasicNodes or panel dimensions
' into one disposable Pat_View. Each candidate is tested by comparing the proposed view's Point1
' X, Y, Z and B values with the candidate's through Pat_Math.CheckValuesAreSame. Sections run in a
' fixed order and the first hit returns, so an earlier candidate wins over a later one built from
' the same nodes. The other entries in Views are compared only when no geometric candidate
' matches.
Imports System.Runtime.CompilerServices
Imports Tekla.Structures.Model
Imports Tekla.Structures.Catalogs
Imports Tekla.Structures.Geometry3d
Imports AlreTor.Pat_Enums

Partial Public Class Pat_Panel
   Inherits PanelsInfo

#Region "Save View"

   ''' <summary>
   ''' Arm_Invert is read only in the final NCF/ARMT section; a Nothing value behaves as False
   ''' there, both in the If test and in GetValueOrDefault.
   ''' </summary>
   Public Function DuplicateViewCheck(SView As Pat_View, Optional Arm_Invert As Boolean? = False) As String
      ' Each flag stays False unless some member carries the matching surface, and each flag gates
      ' one candidate section below.
      Dim eOrange_Face As Boolean
      Dim eCombface As Boolean
      Dim eEnd_Holee As Boolean
      Dim eTopBase As Boolean
      Dim eTopBase_boxed As Boolean
      Dim ebottom_base As Boolean
      Dim eArm_Base As Boolean
      Dim eComb_hole1 As Boolean
      Dim eBlocked_hole1 As Boolean
      Dim eArm_Connection1 As Boolean
      ' The proposed view's Point1 values are captured once, and every comparison below tests
      ' these four against the candidate's same four properties.
      Dim sX As Decimal = SView.Point1X
      Dim sY As Decimal = SView.Point1Y
      Dim sZ As Decimal = SView.Point1Z
      Dim sB As Decimal = SView.Point1B

      ' A flag becomes True when at least one member has that surface and is never reset, so
      ' member order does not change the result.
      For Each item As Pat_Member In Members
         If item.Surface = BBF Then
            eOrange_Face = True
         End If
         If item.Surface = BSFACE Then
            eCombface = True
         End If
         If item.Surface = HF Then
            eEnd_Holee = True
         End If
         If item.Surface = BC Then
            eTopBase = True
            ' For PCH-prefixed types, a BC member is split by the height of BasicNodes(2): both
            ' ends at or below it mark the boxed top base, and both ends at or above it mark the
            ' bottom base. A member lying exactly at that height sets both flags; one spanning it
            ' sets neither. The Count > 2 test keeps index 2 in range.
            If PanelType.StartsWith(PCH) And BasicNodes.Count > 2 Then
               If item.StartNode.z <= BasicNodes(2).z And item.EndNode.z <= BasicNodes(2).z Then
                  eTopBase_boxed = True
               End If
            End If
            If PanelType.StartsWith(PCH) And BasicNodes.Count > 2 Then
               If item.StartNode.z >= BasicNodes(2).z And item.EndNode.z >= BasicNodes(2).z Then
                  ebottom_base = True
               End If
            End If

         End If

         If item.Surface = ARMBF Then
            eArm_Base = True
         End If
         If item.Surface = ARMF Then
            eComb_hole1 = True
         End If
         If item.Surface = ARMB Then
            eBlocked_hole1 = True
         End If
         If item.Surface = ARR Then
            eArm_Connection1 = True
         End If
      Next item

      ' One scratch view is reused for every candidate; each With block overwrites all three
      ' points before its comparison, and Using disposes the view on every Return path as well.
      Using sn As New Pat_View
         'Blocked Face
         If PanelType <> BBF Then
            If PanelType.Contains(BFS) Then
               With sn
                  .Point1 = FindNode(fG, NodeNameEnum.DefaultName, False)
                  .Point2 = FindNode(fJ, NodeNameEnum.DefaultName, False)
                  ' For BFS types, long-direction panels take fN as the third point when the type
                  ' is BFID and fPN otherwise; short-direction panels take fH. For example,
                  ' IsLongDirection False gives fG, fJ, fH.
                  .Point3 = FindNode(If(IsLongDirection, If(PanelType = BFID, fN, fPN), fH), NodeNameEnum.DefaultName, False)
               End With
               If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                  Return DuplicatedView
               Else
                  With sn
                     ' The kinked alternative fH, fI, fN/fPN is tried only when KinkWidth differs
                     ' from Nothing (its default) and the panel runs in the long direction. The
                     ' complex-face alternative below covers the short direction with fK, fL
                     ' instead.
                     If KinkWidth <> Nothing Then
                        If IsLongDirection = True Then
                           .Point1 = FindNode(fH, NodeNameEnum.DefaultName, False)
                           .Point2 = FindNode(fI, NodeNameEnum.DefaultName, False)
                           .Point3 = FindNode(If(PanelType = BFID, fN, fPN), NodeNameEnum.DefaultName, False)
                           If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                              Return DuplicatedView
                           End If
                        End If
                     End If
                  End With
               End If
               With sn
                  .Point1 = FindNode(fG, NodeNameEnum.DefaultName, False)
                  .Point2 = FindNode(fJ, NodeNameEnum.DefaultName, False)
                  .Point3 = FindNode(fK, NodeNameEnum.DefaultName, False)
                  ' This choice mirrors the one above: long-direction panels take fK and
                  ' short-direction panels take fN/fPN, so the two BFS candidates differ in their
                  ' third node.
                  .Point3 = FindNode(If(IsLongDirection, fK, If(PanelType = BFID, fN, fPN)), NodeNameEnum.DefaultName, False)
               End With
               If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                  Return DuplicatedComplexFace
               Else
                  With sn
                     If KinkWidth <> Nothing Then
                        If IsLongDirection = False Then
                           .Point1 = FindNode(fK, NodeNameEnum.DefaultName, False)
                           .Point2 = FindNode(fL, NodeNameEnum.DefaultName, False)
                           .Point3 = FindNode(If(PanelType = BFID, fN, fPN), NodeNameEnum.DefaultName, False)
                           If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                              Return DuplicatedComplexFace
                           End If
                        End If
                     End If
                  End With
               End If
            Else
               With sn
                  .Point1 = FindNode(fG, NodeNameEnum.DefaultName, False)
                  .Point2 = FindNode(fJ, NodeNameEnum.DefaultName, False)
                  ' Non-BFS panels take fN as the third point when the type contains NCF or equals
                  ' ARM or HSE, and fH otherwise.
                  .Point3 = FindNode(If(PanelType.Contains(NCF) Or PanelType = Pat_Common.ARM Or PanelType = HSE, fN, fH), NodeNameEnum.DefaultName, False)
               End With
               If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                  Return DuplicatedView
               End If
               With sn
                  .Point1 = FindNode(fG, NodeNameEnum.DefaultName, False)
                  .Point2 = FindNode(fJ, NodeNameEnum.DefaultName, False)
                  ' HSE panels use fPN in place of fK for the complex-face candidate.
                  .Point3 = FindNode(If(PanelType = HSE, fPN, fK), NodeNameEnum.DefaultName, False)
               End With
               If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                  Return DuplicatedComplexFace
               End If
            End If
         End If

         'Orange Face - Comb Side of Web
         If eOrange_Face Then
            With sn
               ' Node names are built by prefixing: a BBF panel looks up CinC & FVE, CinC & PCH
               ' and CinC & FVT, while any other type uses the FinC prefix with the same suffixes.
               Dim tmp As String = If(PanelType = BBF, CinC, FinC)
               .Point1 = FindNode(tmp & FVE, NodeNameEnum.DefaultName, False)
               .Point2 = FindNode(tmp & PCH, NodeNameEnum.DefaultName, False)
               .Point3 = FindNode(tmp & FVT, NodeNameEnum.DefaultName, False)
            End With
            If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
               Return ComplexFace
            End If
         End If

         'combside
         If eCombface Then
            ' BCS panels have a single comb-side candidate; every other type tries four in turn,
            ' and all of them report BaseSide.
            If PanelType = BCS Then
               With sn
                  .Point1 = FindNode(fG, NodeNameEnum.DefaultName, False)
                  .Point2 = FindNode(fN, NodeNameEnum.DefaultName, False)
                  .Point3 = FindNode(fPN, NodeNameEnum.DefaultName, False)
               End With
               If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                  Return BaseSide
               End If
            Else
               With sn
                  .Point1 = FindNode(fG, NodeNameEnum.DefaultName, False)
                  .Point2 = FindNode(fN, NodeNameEnum.DefaultName, False)
                  .Point3 = FindNode(fK, NodeNameEnum.DefaultName, False)
               End With
               If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                  Return BaseSide
               End If
               With sn
                  .Point1 = FindNode(fN, NodeNameEnum.DefaultName, False)
                  .Point2 = FindNode(fD, NodeNameEnum.DefaultName, False)
                  .Point3 = FindNode(b7, NodeNameEnum.DefaultName, False)
               End With
               If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                  Return BaseSide
               End If
               With sn
                  .Point1 = FindNode(b3, NodeNameEnum.DefaultName, False)
                  .Point2 = FindNode(fD, NodeNameEnum.DefaultName, False)
                  .Point3 = FindNode(bA, NodeNameEnum.DefaultName, False)
               End With
               If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                  Return BaseSide
               End If
               With sn
                  .Point1 = FindNode(fH, NodeNameEnum.DefaultName, False)
                  .Point2 = FindNode(b3, NodeNameEnum.DefaultName, False)
                  .Point3 = FindNode(bP, NodeNameEnum.DefaultName, False)
               End With
               If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                  Return BaseSide
               End If
            End If
         End If

         'End face - End Hole
         If eEnd_Holee Then
            ' End-hole candidates follow the same pattern: BCS uses only fJ, fI, fL, while other
            ' types try four candidates, all reporting EndFace.
            If PanelType = BCS Then
               With sn
                  .Point1 = FindNode(fJ, NodeNameEnum.DefaultName, False)
                  .Point2 = FindNode(fI, NodeNameEnum.DefaultName, False)
                  .Point3 = FindNode(fL, NodeNameEnum.DefaultName, False)
               End With
               If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                  Return EndFace
               End If
            Else
               With sn
                  .Point1 = FindNode(fJ, NodeNameEnum.DefaultName, False)
                  .Point2 = FindNode(fPN, NodeNameEnum.DefaultName, False)
                  .Point3 = FindNode(fL, NodeNameEnum.DefaultName, False)
               End With
               If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                  Return EndFace
               End If
               With sn
                  .Point1 = FindNode(fPN, NodeNameEnum.DefaultName, False)
                  .Point2 = FindNode(fp, NodeNameEnum.DefaultName, False)
                  .Point3 = FindNode(fQ, NodeNameEnum.DefaultName, False)
               End With
               If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                  Return EndFace
               End If
               With sn
                  .Point1 = FindNode(gv, NodeNameEnum.DefaultName, False)
                  .Point2 = FindNode(fp, NodeNameEnum.DefaultName, False)
                  .Point3 = FindNode(ga, NodeNameEnum.DefaultName, False)
               End With
               If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                  Return EndFace
               End If
               With sn
                  ' WCTB panels replace fI with fR and gy with gO in the last end-face candidate;
                  ' gv stays as Point2 in both cases.
                  .Point1 = If(PanelType = WCTB, FindNode(fR, NodeNameEnum.DefaultName, False), FindNode(fI, NodeNameEnum.DefaultName, False))
                  .Point2 = FindNode(gv, NodeNameEnum.DefaultName, False)
                  .Point3 = If(PanelType = WCTB, FindNode(gO, NodeNameEnum.DefaultName, False), FindNode(gy, NodeNameEnum.DefaultName, False))
               End With
               If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                  Return EndFace
               End If
            End If
         End If

         'Top Base
         If eTopBase Then
            ' PCH-prefixed types pick their candidate from the boxed and bottom flags, and all
            ' other types pick it by exact type.
            If PanelType.StartsWith(PCH) Then
               ' Both flags can be True only when BasicNodes holds more than two entries (see the
               ' scan), so indexes 0 and 1 are in range here.
               If eTopBase_boxed Then
                  With sn
                     .Point1 = BasicNodes(0)
                     ' Point2 and Point3 come from Pat_Math.ComputeCrossPoint over nodes fG, fI,
                     ' fJ, fH and over fG, fL, fJ, fK respectively. The bottom-base candidate
                     ' below reuses both and differs only in Point1.
                     .Point2 = Pat_Math.ComputeCrossPoint(FindNode(fG, NodeNameEnum.DefaultName, False), FindNode(fI, NodeNameEnum.DefaultName, False), FindNode(fJ, NodeNameEnum.DefaultName, False), FindNode(fH, NodeNameEnum.DefaultName, False))
                     .Point3 = Pat_Math.ComputeCrossPoint(FindNode(fG, NodeNameEnum.DefaultName, False), FindNode(fL, NodeNameEnum.DefaultName, False), FindNode(fJ, NodeNameEnum.DefaultName, False), FindNode(fK, NodeNameEnum.DefaultName, False))
                  End With
                  If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                     Return ConstPointTop
                  End If
               End If

               ' This test runs even after a boxed mismatch. When a member at the BasicNodes(2)
               ' height sets both flags, the boxed candidate is tried first, so ConstPointTop wins
               ' over ConstPointTrap.
               If ebottom_base Then
                  With sn
                     .Point1 = BasicNodes(1)
                     .Point2 = Pat_Math.ComputeCrossPoint(FindNode(fG, NodeNameEnum.DefaultName, False), FindNode(fI, NodeNameEnum.DefaultName, False), FindNode(fJ, NodeNameEnum.DefaultName, False), FindNode(fH, NodeNameEnum.DefaultName, False))
                     .Point3 = Pat_Math.ComputeCrossPoint(FindNode(fG, NodeNameEnum.DefaultName, False), FindNode(fL, NodeNameEnum.DefaultName, False), FindNode(fJ, NodeNameEnum.DefaultName, False), FindNode(fK, NodeNameEnum.DefaultName, False))
                  End With
                  If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                     Return ConstPointTrap
                  End If
               End If
            Else
               If PanelType = BCS Then
                  With sn
                     ' Point1 takes the x/y midpoint of BasicNodes(2) and BasicNodes(3) at
                     ' BaseHeightZ; for example, (100, 0) and (0, 100) give (50, 50, BaseHeightZ).
                     ' Point2 and Point3 sit at TopHeightZ on the negative y and x axes at half
                     ' the top widths, so TopWidthY 400 gives (0, -200, TopHeightZ). No count
                     ' check guards this branch, so BasicNodes needs at least four entries.
                     .Point1 = New Pat_Node((BasicNodes(2).x + BasicNodes(3).x) / 2, (BasicNodes(2).y + BasicNodes(3).y) / 2, BaseHeightZ, 1)
                     .Point2 = New Pat_Node(0, -TopWidthY / 2, TopHeightZ, 1)
                     .Point3 = New Pat_Node(-TopWidthX / 2, 0, TopHeightZ, 1)
                  End With
                  If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                     Return ConstPointTop
                  End If
               ElseIf PanelType = CCTB Or PanelType = HSE Then
                  With sn
                     .Point1 = BasicNodes(0)
                     .Point2 = New Pat_Node(0, -TopWidthY / 2, TopHeightZ, 1)
                     .Point3 = New Pat_Node(-TopWidthX / 2, 0, TopHeightZ, 1)
                  End With
                  If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                     Return ConstPointTop
                  End If
               ElseIf PanelType = fW Then
                  ' fW panels use BasicNodes(1) together with the base dimensions at BaseHeightZ
                  ' instead of the top ones.
                  With sn
                     .Point1 = BasicNodes(1)
                     .Point2 = New Pat_Node(0, -BaseWidthY / 2, BaseHeightZ, 1)
                     .Point3 = New Pat_Node(-BaseWidthX / 2, 0, BaseHeightZ, 1)
                  End With
                  If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                     Return ConstPointTop
                  End If
               Else
                  ' Remaining types use only the first CRN member. Its lower end by z becomes
                  ' Point1 and its upper end Point2; with equal z, EndNode becomes Point1 because
                  ' the test is strict. Point3 is the node named by Point2's FacePoint, and Exit
                  ' For stops after this member whether or not it matched.
                  For Each item As Pat_Member In Members
                     If item.Surface = CRN Then
                        With sn
                           If item.StartNode.z < item.EndNode.z Then
                              .Point1 = item.StartNode
                              .Point2 = item.EndNode
                           Else
                              .Point1 = item.EndNode
                              .Point2 = item.StartNode
                           End If
                           .Point3 = FindNode(.Point2.FacePoint, NodeNameEnum.DefaultName, False)
                           If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                              Return ConstPointTop
                           End If
                        End With
                        Exit For
                     End If
                  Next
               End If
            End If
         End If

         ' InStr returns 0 when ARMC is absent, so arm-base candidates need both an ARMBF member
         ' and ARMC in the type. This fG, fN, fK candidate precedes the same-node Arm_CombSide
         ' candidate below, so a panel meeting both conditions reports ArmBase.
         If eArm_Base AndAlso InStr(PanelType, ARMC) <> 0 Then
            With sn
               .Point1 = FindNode(fG, NodeNameEnum.DefaultName, False)
               .Point2 = FindNode(fN, NodeNameEnum.DefaultName, False)
               .Point3 = FindNode(fK, NodeNameEnum.DefaultName, False)
            End With
            If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
               Return ArmBase
            End If
            ' DCB panels get a second arm-base candidate, fJ, fN, b7.
            If PanelType = DCB Then
               With sn
                  .Point1 = FindNode(fJ, NodeNameEnum.DefaultName, False)
                  .Point2 = FindNode(fN, NodeNameEnum.DefaultName, False)
                  .Point3 = FindNode(b7, NodeNameEnum.DefaultName, False)
               End With
               If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                  Return ArmBase
               End If
            End If
         End If

         'Arm-Cut back
         If eComb_hole1 Then
            ' connectJunc chooses the PCH suffix over FVT for the third node name; it is True for
            ' BFS-containing short-direction panels and for any auxiliary panel. For example, a
            ' short-direction BFS panel that is neither BFID nor ARM is tested as fJ, fPN, dZ &
            ' PCH.
            Dim connectJunc As Boolean = (PanelType.Contains(BFS) And Not IsLongDirection) Or IsAuxilary
            With sn
               .Point1 = FindNode(fJ, NodeNameEnum.DefaultName, False)
               ' BFID and ARM panels use fN with the dH prefix, and other types use fPN with the
               ' dZ prefix.
               If PanelType = BFID Or PanelType = Pat_Common.ARM Then
                  .Point2 = FindNode(fN, NodeNameEnum.DefaultName, False)
                  .Point3 = FindNode(dH & If(connectJunc, PCH, FVT), NodeNameEnum.DefaultName, False)
               Else
                  .Point2 = FindNode(fPN, NodeNameEnum.DefaultName, False)
                  .Point3 = FindNode(dZ & If(connectJunc, PCH, FVT), NodeNameEnum.DefaultName, False)
               End If
            End With
            If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
               Return ArmSide
            Else
               With sn
                  ' DCF panels add one more arm-side candidate, fN, fPN, with the same dZ-based
                  ' third node.
                  If PanelType = DCF Then
                     .Point1 = FindNode(fN, NodeNameEnum.DefaultName, False)
                     .Point2 = FindNode(fPN, NodeNameEnum.DefaultName, False)
                     .Point3 = FindNode(dZ & If(connectJunc, PCH, FVT), NodeNameEnum.DefaultName, False)
                     If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                        Return ArmSide
                     End If
                  End If
               End With
            End If
         End If

         'Arm-Comb side
         If eBlocked_hole1 Then
            ' This candidate is reached only when the arm-base section above did not already
            ' return for the same three nodes.
            With sn
               .Point1 = FindNode(fG, NodeNameEnum.DefaultName, False)
               .Point2 = FindNode(fN, NodeNameEnum.DefaultName, False)
               .Point3 = FindNode(fK, NodeNameEnum.DefaultName, False)
            End With
            If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
               Return Arm_CombSide
            End If
         End If

         ' An ARR member adds the fJ, fN, fL candidate, reported as the cut side.
         If eArm_Connection1 Then
            With sn
               .Point1 = FindNode(fJ, NodeNameEnum.DefaultName, False)
               .Point2 = FindNode(fN, NodeNameEnum.DefaultName, False)
               .Point3 = FindNode(fL, NodeNameEnum.DefaultName, False)
            End With
            If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
               Return Arm_CutSide
            End If
         End If

         ' Types containing both NCF and ARMT get two candidates chosen by Arm_Invert. Inverted
         ' panels try fPN, fG, fK as the comb side and then fN, fPN, fQ; otherwise fD, fJ, fL is
         ' tried as the cut side and then fN, fD, fS.
         If InStr(PanelType, NCF) <> 0 AndAlso InStr(PanelType, ARMT) <> 0 Then
            Dim armNode1, armNode2, armNode3 As String
            If Arm_Invert Then
               armNode1 = fN
               armNode2 = fPN
               armNode3 = fQ
               With sn
                  .Point1 = FindNode(fPN, NodeNameEnum.DefaultName, False)
                  .Point2 = FindNode(fG, NodeNameEnum.DefaultName, False)
                  .Point3 = FindNode(fK, NodeNameEnum.DefaultName, False)
               End With
               If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                  Return Arm_CombSide
               End If
            Else
               armNode1 = fN
               armNode2 = fD
               armNode3 = fS
               With sn
                  .Point1 = FindNode(fD, NodeNameEnum.DefaultName, False)
                  .Point2 = FindNode(fJ, NodeNameEnum.DefaultName, False)
                  .Point3 = FindNode(fL, NodeNameEnum.DefaultName, False)
               End With
               If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
                  Return Arm_CutSide
               End If
            End If
            ' The shared second candidate is built from the node names chosen in whichever branch
            ' ran above.
            With sn
               .Point1 = FindNode(armNode1, NodeNameEnum.DefaultName, False)
               .Point2 = FindNode(armNode2, NodeNameEnum.DefaultName, False)
               .Point3 = FindNode(armNode3, NodeNameEnum.DefaultName, False)
            End With
            If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, sn.Point1X, sn.Point1Y, sn.Point1Z, sn.Point1B) Then
               ' The second candidate keeps the label of its branch: comb side when inverted, cut
               ' side otherwise.
               Return If(Arm_Invert.GetValueOrDefault(), Arm_CombSide, Arm_CutSide)
            End If
         End If
      End Using

      ' The view being checked is excluded by SNum, so it never matches itself. The first matching
      ' view in Views order is reported, with its SNum placed between DuplicatedViewNum and
      ' SaveEdit.
      For Each Item As Pat_View In Me.Views.Where(Function(v) v.SNum <> SView.SNum)
         With Item
            If .SNum <> SView.SNum Then
               If Pat_Math.CheckValuesAreSame(sX, sY, sZ, sB, .Point1X, .Point1Y, .Point1Z, .Point1B) Then
                  Return DuplicatedViewNum & Item.SNum & SaveEdit
               End If
            End If
         End With
      Next

      ' Reached only when neither a geometric candidate nor another saved view matched the
      ' proposed view's Point1 values.
      Return NotDuplicated
   End Function

#End Region

End Class
