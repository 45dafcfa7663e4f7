' Turns the tower members in AppGlobals.ViewModel into Tekla parts and connections, then sets the
' depth of the active Tekla view and commits the model. RunModelUpdate prepares the members and
' lets each one build its part. It then walks, in list order, the members that received a part and
' reports progress for each. While walking it keeps local trackers of the previous panel's brace
' parts, a growing list of leg parts, and per-member flags. These let leg, brace-to-brace,
' leg-to-brace and arm-to-ladder tip connections each be built from the right parts, so results
' depend on the list order because a connection can only reach parts walked before it. After the
' walk it derives the view depth from the Z range it saw, commits, and can open the GA drawing
' dialog.
Imports BoltExport
Imports MemberTopology
Imports Ookii.Dialogs.Wpf
Imports AlreTor
Imports Tekla.Structures.Model

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow


    ''' <summary>
    ''' Does the whole update inside one outer Try. Any exception not caught by a per-connection
    ''' handler stops the walk, skips CommitChanges, and is logged and shown in a message box. In
    ''' that case this method sets no e.Result. The only use of e is to receive the result text.
    ''' </summary>
    Private Sub RunModelUpdate(sender As Object, e As System.ComponentModel.DoWorkEventArgs)

        ' Runs before the Try, so an exception here is not logged or shown by the handler at the
        ' end of this method.
        SetMemberProperties()


        Try
            'create Tekla model 
            Dim TeklaBeamObj As Object = Nothing
            ' Trackers for the panel being walked: the H1, H2 and H3 braces go into the numbered
            ' slots and any other brace into TeklaBeamObj. Each new brace of the same kind
            ' overwrites its slot, so the last one in a panel is what the next panel connects to.
            Dim TeklaSecBeam1Obj As Object = Nothing
            Dim TeklaSecBeam2Obj As Object = Nothing
            Dim TeklaSecBeam3Obj As Object = Nothing

            ' Previous-panel slots, filled at each panel change: StartX from H1, StartY from H2,
            ' EndX from H3 and EndY from the other braces. They hold Nothing until one panel's
            ' trackers have been filled and a brace with a different PanelID arrives, so braces of
            ' the first panel get no brace-to-brace connection.
            Dim rotatedTGAA_StartX As Object = Nothing
            Dim rotatedTGAA_StartY As Object = Nothing
            Dim rotatedTGAA_EndX As Object = Nothing
            Dim rotatedTGAA_EndY As Object = Nothing

            ' Profiles of the braces now in the trackers; they are cleared together with the beam
            ' trackers at each panel change.
            Dim PanelClass1Prof0 As AnglesDB = Nothing
            Dim PanelClass2Prof90 As AnglesDB = Nothing
            Dim PanelClass3Prof270 As AnglesDB = Nothing
            Dim rotatedTGAA_Prof As AnglesDB = Nothing

            ' Only braces update this, so legs and other members walked between braces never cause
            ' a panel change.
            Dim CurrentPanelID As String = TV.Null_Pat_String
            ' Lowest and highest Z seen, both starting at 0, so the range always includes 0. For
            ' example, members spanning Z 500 to 42000 leave these at 0 and 42000.
            Dim overallBPHZStart2 As Decimal = 0D
            Dim overallBPHZEnd2 As Decimal = 0D

            ' Holds every leg part in walk order and is never cleared, so once four legs are seen,
            ' positions 0 to 3 hold those four for the rest of the run.
            Dim TipConnectionBeamConnectionIDs As New List(Of Part)

            If AppGlobals.ViewModel.RemoveTeklaObjects Then ExportPolyBeamAxes()

            UpdateTeklaModelProgress.ReportProgress(0, My.Resources.UI_Msg_CreatingTeklaModel, TV.Null_Pat_String)
            ' Each member's Tekla part is made first; CreateBeamObject below fills it in and inserts it.
            For Each member In AppGlobals.ViewModel.TowerIFCMembers
                member.CreatingBeamObject()
            Next
            ' Counts only members that got a part in the pass above. The loop uses the same
            ' filter, so Counter ends at CountTotal, and the loop body never runs when CountTotal
            ' is 0, which keeps the progress division from seeing zero.
            Dim CountTotal As Integer = AppGlobals.ViewModel.TowerIFCMembers.Where(Function(member) member.TeklaBeamObj IsNot Nothing).Count
            Dim Counter As Integer = 0
            For Each curMember In AppGlobals.ViewModel.TowerIFCMembers.Where(Function(member) member.TeklaBeamObj IsNot Nothing)


                Counter += 1
                ' Percent done, rounded by CInt: member 3 of 8 gives 300 / 8 = 37.5, reported as
                ' 38.
                UpdateTeklaModelProgress.ReportProgress(CInt(Counter * 100 / CountTotal), My.Resources.UI_Msg_CreatingTeklaModel, String.Format(My.Resources.UI_Msg_CreatingTeklaModel2, Counter, CountTotal))



                ' StartZ and EndZ are both checked because either end may be the lower one. The
                ' values are converted to Decimal because the view-depth arithmetic below works in
                ' Decimal.
                If overallBPHZStart2 > curMember.StartZ Then overallBPHZStart2 = CDec(curMember.StartZ)
                If overallBPHZStart2 > curMember.EndZ Then overallBPHZStart2 = CDec(curMember.EndZ)

                If overallBPHZEnd2 < curMember.StartZ Then overallBPHZEnd2 = CDec(curMember.StartZ)
                If overallBPHZEnd2 < curMember.EndZ Then overallBPHZEnd2 = CDec(curMember.EndZ)


                'When a new panel starts, the beams of the previous panel become the connection targets
                If curMember.MClass.Contains(My.Settings.TVS_MClass_Brace) And CurrentPanelID <> curMember.PanelID Then


                    ' The current trackers move into the previous-panel slots and are cleared, so
                    ' braces of the new panel link back to the last H1, H2, H3 and other brace of
                    ' the panel just left. If that panel had no brace of a kind, its slot becomes
                    ' Nothing and matching braces of the new panel get no link.
                    rotatedTGAA_EndY = TeklaBeamObj
                    TeklaBeamObj = Nothing
                    rotatedTGAA_StartY = TeklaSecBeam2Obj
                    TeklaSecBeam2Obj = Nothing
                    rotatedTGAA_EndX = TeklaSecBeam3Obj
                    TeklaSecBeam3Obj = Nothing
                    rotatedTGAA_StartX = TeklaSecBeam1Obj
                    TeklaSecBeam1Obj = Nothing


                    ' The profile trackers are reset for the new panel as well.
                    If rotatedTGAA_Prof IsNot Nothing Then
                        rotatedTGAA_Prof.Clone()
                        rotatedTGAA_Prof = Nothing
                    End If
                    If PanelClass2Prof90 IsNot Nothing Then
                        PanelClass2Prof90.Clone()
                        PanelClass2Prof90 = Nothing
                    End If
                    If PanelClass3Prof270 IsNot Nothing Then
                        PanelClass3Prof270.Clone()
                        PanelClass3Prof270 = Nothing
                    End If
                    If PanelClass1Prof0 IsNot Nothing Then
                        PanelClass1Prof0.Clone()
                        PanelClass1Prof0 = Nothing
                    End If

                    ' Set only after the shift, so later braces with the same PanelID leave the
                    ' trackers in place.
                    CurrentPanelID = curMember.PanelID
                End If

                'Add Prepared beam catalog profile to beam
                curMember.CreateBeamObject(AppGlobals.ViewModel.TeklaProfileList)


                ' With IFC_ConnectionsMode off, parts are still created and committed but no
                ' connections are made. Per member the branches are exclusive: legs first, then
                ' braces by MClass substring, then Structure-surface members that are neither boom
                ' arm nor ladder, then boom arms not yet used in a tip connection.
                If AppGlobals.ViewModel.IFC_ConnectionsMode = True Then

                    'Create connection for panel 1 and the legs.
                    If curMember.MClass = My.Settings.TVS_MClass_Leg Then
                        ' Every leg is collected, whether or not it triggers a connection.
                        TipConnectionBeamConnectionIDs.Add(curMember.TeklaBeamObj)

                        ' InStr returns a 1-based position or 0, so this is true when MemberNum
                        ' contains the H1 code.
                        If InStr(curMember.MemberNum, My.Settings.TVS_MNum_Horizontals_H1) Then
                            ' Joins the first four collected legs, the first as primary and the
                            ' next three as secondaries. With fewer than four legs collected, the
                            ' list indexing throws outside the inner Try, and the outer handler
                            ' ends the run.
                            Dim tdPPJ As New Connection With {.Name = My.Resources.TS_CName_1, .Number = -100000}
                            tdPPJ.AutoDirectionType = CType(1, Tekla.Structures.AutoDirectionTypeEnum)
                            tdPPJ.PositionType = CType(0, Tekla.Structures.PositionTypeEnum)
                            With tdPPJ
                                .SetPrimaryObject(TipConnectionBeamConnectionIDs(0))
                                .SetSecondaryObjects(New ArrayList From {TipConnectionBeamConnectionIDs(1), TipConnectionBeamConnectionIDs(2), TipConnectionBeamConnectionIDs(3)})

                                ' Leg connections pass design data only in the first slot.
                                ApplyConnectionAttributes(tdPPJ, curMember.DesignGroupData, Nothing, Nothing)

                                ' An insert failure is logged with member number and panel, and
                                ' the walk continues with the next member.
                                Try
                                    .Insert()
                                    curMember.ConnectionIdentifiers.AddRange(DrawingExporter.GetChildIdentifiers(tdPPJ))
                                Catch ex As Exception
                                    AppGlobals.LoggerFor(My.Resources.UI_Logger_ErrorLog).Error(ex, curMember.MemberNum & My.Resources.CommonMessage_Seperator_Dash & curMember.PanelID & My.Resources.CommonMessage_Seperator_Dash & ex.Message)
                                End Try
                            End With

                        End If
                    Else

                        'Create connection for brace to the brace of the previous panel.
                        If InStr(curMember.MClass, My.Settings.TVS_MClass_Brace) Then
                            ' The H1, H2 and H3 codes are tested in that order and the first match
                            ' wins; a brace matching none is handled as a parallel brace.
                            If InStr(curMember.MemberNum, My.Settings.TVS_MNum_Horizontals_H1) Then

                                ' Stored before connecting, so this brace becomes the target for
                                ' H1 braces of the next panel.
                                TeklaSecBeam1Obj = curMember.TeklaBeamObj
                                PanelClass1Prof0 = curMember.DesignGroupData.TGProfile

                                ' Example: with H1a in panel P1 and H1b in P2, entering P2 moves
                                ' H1a into rotatedTGAA_StartX, and H1b connects to it; a second H1
                                ' in P2 also connects to H1a.
                                If rotatedTGAA_StartX IsNot Nothing Then
                                    ' Connects only when neither part's runtime type name equals
                                    ' the Tekla_Beam resource text. And evaluates both sides, and
                                    ' both are non-Nothing here.
                                    If TeklaSecBeam1Obj.GetType.Name <> My.Resources.Tekla_Beam And (rotatedTGAA_StartX.GetType.Name <> My.Resources.Tekla_Beam) Then

                                        ' The previous panel's brace is primary and this brace
                                        ' secondary, with design data in the second slot. Insert
                                        ' is not inside a local Try, so an exception here reaches
                                        ' the outer handler and stops the run.
                                        Dim tdPPJ1 As New Tekla.Structures.Model.Connection With {.Name = My.Resources.TS_CName_2, .Number = 175}
                                        With tdPPJ1
                                            .SetPrimaryObject(rotatedTGAA_StartX) '(slave)
                                            .SetSecondaryObject(TeklaSecBeam1Obj)
                                            ApplyConnectionAttributes(tdPPJ1, Nothing, curMember.DesignGroupData, Nothing)
                                            .Insert()
                                            curMember.ConnectionIdentifiers.AddRange(DrawingExporter.GetChildIdentifiers(tdPPJ1))
                                        End With

                                    End If
                                End If

                            ElseIf InStr(curMember.MemberNum, My.Settings.TVS_MNum_Horizontals_H2) Then

                                ' Same pattern as H1, using the H2 tracker and StartY; H3 below
                                ' uses EndX, and other braces use EndY.
                                TeklaSecBeam2Obj = curMember.TeklaBeamObj
                                PanelClass2Prof90 = curMember.DesignGroupData.TGProfile


                                If rotatedTGAA_StartY IsNot Nothing Then
                                    If TeklaSecBeam2Obj.GetType.Name <> My.Resources.Tekla_Beam And (rotatedTGAA_StartY.GetType.Name <> My.Resources.Tekla_Beam) Then

                                        Dim tdPPJ2 As New Connection With {.Name = My.Resources.TS_CName_2, .Number = 175}
                                        With tdPPJ2
                                            .SetPrimaryObject(rotatedTGAA_StartY) '(slave)
                                            .SetSecondaryObject(TeklaSecBeam2Obj)
                                            ApplyConnectionAttributes(tdPPJ2, Nothing, curMember.DesignGroupData, Nothing)
                                            .Insert()
                                            curMember.ConnectionIdentifiers.AddRange(DrawingExporter.GetChildIdentifiers(tdPPJ2))
                                        End With

                                    End If
                                End If

                            ElseIf InStr(curMember.MemberNum, My.Settings.TVS_MNum_Horizontals_H3) Then

                                TeklaSecBeam3Obj = curMember.TeklaBeamObj
                                PanelClass3Prof270 = curMember.DesignGroupData.TGProfile


                                If rotatedTGAA_EndX IsNot Nothing Then
                                    If TeklaSecBeam3Obj.GetType.Name <> My.Resources.Tekla_Beam And (rotatedTGAA_EndX.GetType.Name <> My.Resources.Tekla_Beam) Then

                                        Dim tdPPJ3 As New Connection With {.Name = My.Resources.TS_CName_2, .Number = 175}
                                        With tdPPJ3
                                            .SetPrimaryObject(rotatedTGAA_EndX) '(slave)
                                            .SetSecondaryObject(TeklaSecBeam3Obj)
                                            ApplyConnectionAttributes(tdPPJ3, Nothing, curMember.DesignGroupData, Nothing)
                                            .Insert()
                                            curMember.ConnectionIdentifiers.AddRange(DrawingExporter.GetChildIdentifiers(tdPPJ3))
                                        End With

                                    End If
                                End If

                            Else    'Create connection for parallel brace-brace

                                TeklaBeamObj = curMember.TeklaBeamObj
                                rotatedTGAA_Prof = curMember.DesignGroupData.TGProfile

                                If rotatedTGAA_EndY IsNot Nothing Then
                                    If TeklaBeamObj.GetType.Name <> My.Resources.Tekla_Beam And
                                                (rotatedTGAA_EndY.GetType.Name <> My.Resources.Tekla_Beam) Then

                                        Dim tdPPJ As New Tekla.Structures.Model.Connection With {.Name = My.Resources.TS_CName_2, .Number = 175}
                                        With tdPPJ
                                            .SetPrimaryObject(rotatedTGAA_EndY) '(slave)
                                            .SetSecondaryObject(TeklaBeamObj)
                                            ApplyConnectionAttributes(tdPPJ, Nothing, curMember.DesignGroupData, Nothing)
                                            .Insert()
                                            curMember.ConnectionIdentifiers.AddRange(DrawingExporter.GetChildIdentifiers(tdPPJ))
                                        End With

                                    End If
                                End If

                            End If

                        ElseIf (InStr(CType(curMember, Pat_Member).Surface, My.Settings.TVS_MClass_Structure) And Not curMember.MClass = My.Settings.TVS_MClass_Boom_Arm) And Not curMember.MClass = My.Settings.TVS_MClass_Ladder Then


                            'Create Leg-Brace connection
                            Dim _2BraceConnection As String = My.Settings.TS_StartNode_Code
                            ' Leg-to-brace connections are tried at the start node and then at the
                            ' end node. The start-node data is read here and replaced at the top
                            ' of the end pass.
                            Dim PrimBeamID_Start As Pat_IFC_Member = FindTowerMember(curMember.PrimStartConnBeamID)
                            Dim SecBeamID_Start As List(Of IFCMemConnect) = curMember.SecStartConnBeamIDs

                            ' Runs at most twice: after the start pass the code switches to the
                            ' end node and continues, and after the end pass it exits.
                            Do
                                If _2BraceConnection = My.Settings.TS_EndNode_Code Then

                                    PrimBeamID_Start = FindTowerMember(curMember.PrimEndConnBeamID)
                                    SecBeamID_Start = curMember.SecEndConnBeamIDs
                                End If
                                ' A node whose primary member is not found gets no connection.
                                If PrimBeamID_Start IsNot Nothing Then

                                    'Start_Node= One of Prim or Sec beams are already used (to prevent double configuration)
                                    If (_2BraceConnection = My.Settings.TS_StartNode_Code And curMember.Already_Start_Used_In_2BraceConnection = False) OrElse (_2BraceConnection = My.Settings.TS_EndNode_Code And curMember.Already_End_Used_In_2BraceConnection = False) Then

                                        'Create Connection
                                        Dim tdPPJ As New Tekla.Structures.Model.Connection With {.Name = My.Resources.TS_CName_3, .Number = -100000}
                                        tdPPJ.AutoDirectionType = CType(1, Tekla.Structures.AutoDirectionTypeEnum)
                                        tdPPJ.PositionType = CType(0, Tekla.Structures.PositionTypeEnum)

                                        With tdPPJ
                                            ' The part comes from the first member with the
                                            ' primary's MemberNum and PanelID, which may be a
                                            ' different instance from the one FindTowerMember
                                            ' returned.
                                            Dim legmember = AppGlobals.ViewModel.TowerIFCMembers.FirstOrDefault(Function(o) o.MemberNum = PrimBeamID_Start.MemberNum And o.PanelID = PrimBeamID_Start.PanelID)


                                            .SetPrimaryObject(legmember.TeklaBeamObj)
                                            'Check if Primary has a secondary Beam 
                                            If SecBeamID_Start.Any Then
                                                ' Only the first secondary ID is used, matched
                                                ' within the primary's panel. The connection then
                                                ' takes this brace and that member as secondaries,
                                                ' with design data in all three slots.
                                                Dim SecondaryBeamMember = AppGlobals.ViewModel.TowerIFCMembers.FirstOrDefault(Function(o) o.MemberNum = SecBeamID_Start.FirstOrDefault.MemberNum And o.PanelID = PrimBeamID_Start.PanelID)
                                                .SetSecondaryObjects(New ArrayList From {curMember.TeklaBeamObj, SecondaryBeamMember.TeklaBeamObj})
                                                ApplyConnectionAttributes(tdPPJ, legmember.DesignGroupData, curMember.DesignGroupData, SecondaryBeamMember.DesignGroupData)
                                            Else
                                                .SetSecondaryObject(curMember.TeklaBeamObj)
                                                ApplyConnectionAttributes(tdPPJ, legmember.DesignGroupData, curMember.DesignGroupData, Nothing)
                                                ' Only the single-secondary case marks the node as
                                                ' used on curMember. The flag is set before Insert,
                                                ' so a failed insert still leaves it set.
                                                If _2BraceConnection = My.Settings.TS_StartNode_Code Then
                                                    curMember.Already_Start_Used_In_2BraceConnection = True
                                                Else
                                                    curMember.Already_End_Used_In_2BraceConnection = True
                                                End If
                                            End If
                                            Try
                                                .Insert()
                                                curMember.ConnectionIdentifiers.AddRange(DrawingExporter.GetChildIdentifiers(tdPPJ))
                                            Catch ex As Exception
                                                AppGlobals.LoggerFor(My.Resources.UI_Logger_ErrorLog).Error(ex, curMember.MemberNum & My.Resources.CommonMessage_Seperator_Dash & curMember.PanelID & My.Resources.CommonMessage_Seperator_Dash & ex.Message)
                                            End Try

                                        End With

                                    End If

                                End If

                                If _2BraceConnection = My.Settings.TS_StartNode_Code Then
                                    _2BraceConnection = My.Settings.TS_EndNode_Code
                                    Continue Do
                                End If

                                Exit Do
                            Loop

                        ElseIf curMember.MClass = My.Settings.TVS_MClass_Boom_Arm And curMember.Already_Used_In_TipConnection = False Then
                            'INFO create TWOARM tip connection
                            Dim _1ArmTipBeam As String = My.Settings.TS_StartNode_Code
                            ' Tip connections are tried at both nodes, like the leg-brace loop,
                            ' but only where the node's primary member is a ladder.
                            Dim PrimBeamID_Start As Pat_IFC_Member = FindTowerMember(curMember.PrimStartConnBeamID)

                            Do

                                If _1ArmTipBeam = My.Settings.TS_EndNode_Code Then
                                    PrimBeamID_Start = FindTowerMember(curMember.PrimEndConnBeamID)
                                End If

                                If PrimBeamID_Start IsNot Nothing Then
                                    If PrimBeamID_Start.MClass = My.Settings.TVS_MClass_Ladder Then 'create TWOARM ladder tip connection 
                                        Dim tdPPJ As New Tekla.Structures.Model.Connection With {.Name = My.Resources.TS_CName_4, .Number = -100000}
                                        tdPPJ.AutoDirectionType = CType(1, Tekla.Structures.AutoDirectionTypeEnum)
                                        tdPPJ.PositionType = CType(0, Tekla.Structures.PositionTypeEnum)
                                        With tdPPJ
                                            Dim ladMember = AppGlobals.ViewModel.TowerIFCMembers.FirstOrDefault(Function(o) o.MemberNum = PrimBeamID_Start.MemberNum And o.PanelID = PrimBeamID_Start.PanelID)

                                            ' Gathers the parts that get reshaped for the arm bend
                                            ' further down: the ladder and this arm, plus two more
                                            ' for a parallel H3 arm.
                                            Dim ladAndArmmembers As New List(Of Pat_IFC_Member) From {ladMember, curMember}

                                            .SetPrimaryObject(ladMember.TeklaBeamObj)
                                            ' And binds tighter than Or: a main arm counts as
                                            ' parallel when its EndNode y is 0, and an auxiliary
                                            ' arm when its EndNode x is 0.
                                            If curMember.IsAuxilaryArm = False And CType(curMember, Pat_Member).EndNode.y = 0 Or curMember.IsAuxilaryArm And CType(curMember, Pat_Member).EndNode.x = 0 Then 'check if Arn is parallel to ladder 

                                                ' A parallel arm connects only if it is an H3
                                                ' member; otherwise the GoTo skips this node with no
                                                ' connection and no reshaping.
                                                If InStr(curMember.MemberNum, My.Settings.TVS_MNum_Horizontals_H3) Then 'Vertical Legs of section of ladder  
                                                    ' The vertical leg is the ladder's first start-node
                                                    ' secondary, in the ladder's panel. The other arm is
                                                    ' a different member object that shares curMember's
                                                    ' MemberNum and PanelID.
                                                    Dim VerticalLegMember = AppGlobals.ViewModel.TowerIFCMembers.FirstOrDefault(Function(o) o.MemberNum = PrimBeamID_Start.SecStartConnBeamIDs.FirstOrDefault.MemberNum And o.PanelID = PrimBeamID_Start.PanelID)
                                                    Dim ArmMember = AppGlobals.ViewModel.TowerIFCMembers.FirstOrDefault(Function(o) o IsNot curMember And o.MemberNum = curMember.MemberNum And o.PanelID = curMember.PanelID)

                                                    ladAndArmmembers.Add(VerticalLegMember)
                                                    ladAndArmmembers.Add(ArmMember)
                                                    ' This marks the first other member with curMember's
                                                    ' MemberNum and PanelID, so that member will not
                                                    ' start its own tip connection later.
                                                    ArmMember.Already_Used_In_TipConnection = True


                                                    .SetSecondaryObjects(New ArrayList From {curMember.TeklaBeamObj, VerticalLegMember.TeklaBeamObj, ArmMember.TeklaBeamObj})
                                                Else
                                                    GoTo NextArmTipNode
                                                End If
                                            Else
                                                ' A non-parallel arm becomes the single secondary.
                                                .SetSecondaryObject(curMember.TeklaBeamObj)
                                            End If

                                            ApplyConnectionAttributes(tdPPJ, ladMember.DesignGroupData, curMember.DesignGroupData, Nothing)

                                            ' Already_Used_In_TipConnection is set only after a
                                            ' successful insert. It gates only entry to this
                                            ' branch, so the end-node pass still runs, and an arm
                                            ' meeting ladders at both ends gets two connections.
                                            Try
                                                .Insert()
                                                curMember.ConnectionIdentifiers.AddRange(DrawingExporter.GetChildIdentifiers(tdPPJ))
                                                curMember.Already_Used_In_TipConnection = True
                                            Catch ex As Exception
                                                AppGlobals.LoggerFor(My.Resources.UI_Logger_ErrorLog).Error(ex, curMember.MemberNum & My.Resources.CommonMessage_Seperator_Dash & curMember.PanelID & My.Resources.CommonMessage_Seperator_Dash & ex.Message)
                                            End Try

                                            ' Starts at 0, so unless the ladder part reports a
                                            ' positive bend value, the reshaping below is skipped.
                                            Dim armBendLength As Double
                                            ladMember.TeklaBeamObj.GetUserProperty(My.Settings.TS_Boom_Arm_Bend, armBendLength)

                                            ' Reshaping runs only when the tip-length setting
                                            ' equals the automatic-calculation text and the bend
                                            ' length is positive.
                                            If AppGlobals.ViewModel.ArmTipBendLength = My.Resources.UI_Str_Arm_Tip_Length_Automatically_Calculate And armBendLength > 0 Then
                                                'Set ArmTips for all - Arm with sections 
                                                For Each ladOrArmMember In ladAndArmmembers
                                                    ' Each member recomputes its bend points from the
                                                    ' bend length and plate width. Its part's contour is
                                                    ' then rebuilt from the member's segment points and
                                                    ' modified. The CType expects a PolyBeam, and any
                                                    ' other part type throws here, outside the inner
                                                    ' Try.
                                                    ladOrArmMember.SetBendConnectingPoints(CDec(armBendLength), AppGlobals.ViewModel.ArmTipPlateWidth)
                                                    Dim polyBeamObjOrArm = CType(ladOrArmMember.TeklaBeamObj, Tekla.Structures.Model.PolyBeam)
                                                    ' A fresh Contour replaces the old points rather
                                                    ' than adding to them.
                                                    polyBeamObjOrArm.Contour = New Tekla.Structures.Model.Contour
                                                    For Each segment In ladOrArmMember.GetIFCSegmentPoints
                                                        polyBeamObjOrArm.Contour.AddContourPoint(New Tekla.Structures.Model.ContourPoint(New Tekla.Structures.Geometry3d.Point(Convert.ToDouble(segment.x), Convert.ToDouble(segment.y), Convert.ToDouble(segment.z)), Nothing))
                                                    Next
                                                    polyBeamObjOrArm.Modify()
                                                Next
                                                ' The connection is modified after its parts have
                                                ' changed shape.
                                                .Modify()

                                                'Set ArmTips for cloned new arms with no view len
                                                For Each newOutPutArm In AppGlobals.ViewModel.TowerIFCMembers.Where(Function(o) curMember.IsSameMember(o))
                                                    ' Members that IsSameMember pairs with curMember get
                                                    ' their offsets, two-point segments from start and
                                                    ' end coordinates, and flange orientation
                                                    ' recalculated.
                                                    newOutPutArm.SetThicknessOffsets(AppGlobals.ViewModel.TowerIFCMembers, True)
                                                    newOutPutArm.SetIFCSegments(New List(Of Point3) From {New Point3(newOutPutArm.StartX, newOutPutArm.StartY, newOutPutArm.StartZ, TV.Null_Pat_String), New Point3(newOutPutArm.EndX, newOutPutArm.EndY, newOutPutArm.EndZ, TV.Null_Pat_String)}, Nothing)
                                                    newOutPutArm.SetFlangeRotationAndOrientation()

                                                    'Create Tekla beam - Clone
                                                    Dim polyBeamObjWithoutBend As New Tekla.Structures.Model.Beam() With {
                                                      .StartPoint = New Tekla.Structures.Geometry3d.Point(Convert.ToDouble(newOutPutArm.StartX), Convert.ToDouble(newOutPutArm.StartY), Convert.ToDouble(newOutPutArm.StartZ)),
                                                      .EndPoint = New Tekla.Structures.Geometry3d.Point(Convert.ToDouble(newOutPutArm.EndX), Convert.ToDouble(newOutPutArm.EndY), Convert.ToDouble(newOutPutArm.EndZ))}

                                                    ' Their TeklaBeamObj becomes a straight Beam between
                                                    ' start and end points; this method builds it but
                                                    ' does not insert it.
                                                    newOutPutArm.TeklaBeamObj = polyBeamObjWithoutBend

                                                Next
                                            End If

                                        End With
                                    End If
                                End If
' Reached after each pass or through the GoTo; it switches from the start node to the end node
' once, then leaves the loop.
NextArmTipNode:
                                If _1ArmTipBeam = My.Settings.TS_StartNode_Code Then
                                    _1ArmTipBeam = My.Settings.TS_EndNode_Code
                                Else
                                    Exit Do
                                End If
                            Loop

                        End If

                    End If
                End If


            Next

            ' The rebuild message appears at 100 percent before the view change and the commit.
            UpdateTeklaModelProgress.ReportProgress(100, My.Resources.UI_Msg_RebuildingTeklaModel, TV.Null_Pat_String)


            'Actions after creating model
            Dim TeklaActiveView As Tekla.Structures.Model.UI.View = Tekla.Structures.Model.UI.ViewHandler.GetActiveView()
            ' The view depth is the Z range plus 1000 each way. With Z from -1500 to 42000, depth
            ' up is 43000 and depth down is 2500; when no Z is below 0, depth down is 1000.
            TeklaActiveView.ViewDepthUp = Convert.ToDouble(Decimal.Add(overallBPHZEnd2, 1000D))
            TeklaActiveView.ViewDepthDown = Convert.ToDouble(Decimal.Add(System.Math.Abs(overallBPHZStart2), 1000D))
            TeklaActiveView.Modify()



            ' If CommitChanges returns False, the result says the model was not updated and the
            ' view is not redrawn.
            If TeklaModel.CommitChanges = True Then
                ' Concatenating the Boolean appends its text, which is True when at least one
                ' member got a part.
                e.Result = My.Resources.UI_Msg_UpdateModelResult & (CountTotal > 0)
                If AppGlobals.ViewModel.RefreshTeklaView Then
                    Tekla.Structures.Model.UI.ViewHandler.RedrawView(TeklaActiveView)
                End If
            Else
                e.Result = My.Resources.UI_Msg_not_update_Model
            End If
            ' The GA drawing dialog opens whether or not the commit succeeded.
            If AppGlobals.ViewModel.AutoCreateGADrawings Then
                CreateGADrawingProgress.ShowDialog(Me)
            End If
        Catch ex As Exception
            ' Catches any exception not handled inside the loop; if it came before CommitChanges,
            ' the commit is never called.
            AppGlobals.LoggerFor(My.Resources.UI_Logger_ErrorLog).Error(ex, ex.Message)
            MsgBox(ex.Message, MsgBoxStyle.Critical, My.Resources.UI_MsgTitle_Fatal_Error)
        End Try
    End Sub

End Class
End Namespace
