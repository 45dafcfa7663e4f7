' Rebuilds the cross-arm panels (left, right, back and front) of one panel grid from two named
' body nodes. It then refreshes the view-model node lists and combo selections that depend on each
' arm, builds the arm members and updates the matching CAIP panels. Every arm runs the same
' sequence: check inputs, clear and regenerate the arm grid through CreateGeometry, repopulate
' lists with BlockHandlers raised, re-validate the saved insulator-point and clearance names, call
' BuildArmMembers, then UpdateCaipPanels. When the first body node sits above the second, three
' arm heights are negated around geometry creation and negated back before members are built, and
' NegateArmHeights undoes that flip if a step throws in between. The right and front arms are
' mirrored in x and y once their members exist, and one optional redraw closes the call.
Imports System.Collections.ObjectModel
Imports System.Windows.Media.Media3D
Imports MemberTopology
Imports Ookii.Dialogs.Wpf
Imports AlreTor
Imports AlreTor.Pat_Section
Imports AlreTor.Pat_Enums

Namespace BelneRex
Partial Public Class MainWindow
	Inherits Fluent.RibbonWindow

	''' <summary>
	''' Processes the arms in the order left, right, back, front. With pstn set to NoPos every
	''' enabled arm passes its first check; with LCA, RCA, BCA or FCA only that arm does. g is used
	''' only for its ID in error messages and is handed on to UpdateCaipPanels. Each processed arm
	''' ends with its grid's Render True after a full rebuild, or False when inputs are incomplete,
	''' a body node is missing or the rebuild throws.
	''' </summary>
	Private Sub BuildCrossArms(ByVal c As MainViewModel.PanelGrid, ByVal g As MainViewModel.SlopeGrid, ByVal Optional refreshdrawing As Boolean = True, Optional pstn As PanelPositionEnum = 0)

		' The left arm is considered only when it is enabled, has a panel type, and pstn is NoPos
		' or LCA.
		If c.WithLeftCrossArm AndAlso c.LeftArm.PanelType IsNot Nothing And (pstn = PanelPositionEnum.NoPos Or pstn = PanelPositionEnum.LCA) Then
			' All inputs must be complete before anything is cleared. That means a pattern other
			' than C_NONE, a positive projection, a positive EndWidth when the type name contains
			' C_VARWIDTH, and positive bottom and top slope lengths when it contains C_OPENARM.
			' Both body node names must also be set. Failing any of these only hides the grid; its
			' existing panel objects are left as they are.
			If (c.LeftArm.PanelPattern <> C_NONE AndAlso c.LeftArm.Projection > 0 And (InStr(c.LeftArm.PanelType, C_VARWIDTH) = 0 Or (InStr(c.LeftArm.PanelType, C_VARWIDTH) > 0 And c.LeftArm.EndWidth > 0))) _
				  And (InStr(c.LeftArm.PanelType, C_OPENARM) = 0 Or (InStr(c.LeftArm.PanelType, C_OPENARM) And c.LeftArm.OArmSlope.SlopeBotLength > 0 And c.LeftArm.OArmSlope.SlopeTopLength > 0)) And c.LeftCABody1P <> C_NONE And c.LeftCABody2P <> C_NONE Then
				' Body node names are resolved against c.AllNodes by first name match. t is the
				' first body node and b the second, and a name with no match yields Nothing.
				Dim t As Pat_Node = (From n In c.AllNodes Where n.Name = c.LeftCABody1P Select n).FirstOrDefault
				Dim b As Pat_Node = (From n In c.AllNodes Where n.Name = c.LeftCABody2P Select n).FirstOrDefault
				If t IsNot Nothing And b IsNot Nothing Then
					'create left cross arm
					c.LeftCrossArmGrid.ClearPanelObjects()
					' Slope height and widths are recopied from the panel grid on every rebuild,
					' with a value equal to ZERO stored as 0.0. SlopeHeight is written before the
					' flip below, so it is negated together with the other two.
					c.LeftArm.OArmSlope.SlopeHeight = If(c.LSlopeOHeight = ZERO, 0.0, c.LSlopeOHeight)
					c.LeftArm.OArmSlope.SlopeBotWidth = If(c.LSlopeWidth = ZERO, 0.0, c.LSlopeWidth)
					c.LeftArm.OArmSlope.SlopeTopWidth = If(c.LSlopeOWidth = ZERO, 0.0, c.LSlopeOWidth)
					' Records whether the three heights are currently negated, so the Catch undoes
					' the flip exactly once.
					Dim lFlipped As Boolean = False
					Try
						' When the first body node is higher than the second, TipHeight,
						' SlopeHeightShift and SlopeHeight change sign while the geometry and
						' lists are built. They are changed back before BuildArmMembers, so
						' members and later callers see the original signs.
						If t.z > b.z Then
							c.LeftArm.TipHeight *= -1
							c.LeftArm.OArmSlope.SlopeHeightShift *= -1
							c.LeftArm.OArmSlope.SlopeHeight *= -1
							lFlipped = True
						End If
						' Auto end width interpolates linearly between TopWidthY and BaseWidthY
						' over H = TopHeightZ - BaseHeightZ. It uses the fraction (H - TipHeight)
						' / H, or TipHeight / H when the arm is inverted. Example: widths 2 and 6,
						' heights 10 and 0, TipHeight 4 gives 2 + 4 × 0.6 = 4.4, and inverted
						' gives 2 + 4 × 0.4 = 3.6, rounded to five decimals. TipHeight is already
						' negated here if the flip applied, and H must not be zero.
						If c.LeftArm.IsEndWidthAuto Then
							c.LeftArm.EndWidth = Math.Round(c.TopWidthY + (c.BaseWidthY - c.TopWidthY) * (c.TopHeightZ - c.BaseHeightZ - If(c.LeftArm.IsInverted, c.TopHeightZ - c.BaseHeightZ - c.LeftArm.TipHeight, c.LeftArm.TipHeight)) / (c.TopHeightZ - c.BaseHeightZ), 5)
						End If
						' The current insulator-point names are saved so they can be written back
						' and reselected after their combo's node list has been replaced.
						Dim cl1 As String = c.LeftCAIP1
						Dim cl2 As String = c.LeftCAIP2
						' Snapshot of each clearance's three node names keyed by ClrID, taken
						' before the grid is regenerated. If two clearances share an ID, the later
						' one's names win, and both are then checked against that single entry.
						Dim dctClr As New Dictionary(Of Integer, List(Of String))
						For Each clrD In c.LeftArm.ClearanceList
							dctClr(clrD.ClrID) = New List(Of String)({clrD.Clearance1P, clrD.Clearance2P, clrD.Clearance3P})
						Next
						' The arm grid's ID is the parent PanelID with the left-arm prefix
						' appended, and the grid takes the parent's OuterDim.
						c.LeftCrossArmGrid.PanelID = c.PanelID + PANEL_LCA_PREFIX
						c.LeftCrossArmGrid.OuterDim = c.OuterDim
						' Geometry comes from the library pattern. Widths are Abs(2·x) and
						' Abs(2·y) of each body node, so a node at x = -1.5 gives a width of 3,
						' and the two node z values give the levels. The remaining options are
						' passed as zeros, False or C_NONE. The second-last argument is the
						' inverse of WithRedundants, and the last is False for the left and right
						' arms and True for back and front.
						c.LeftCrossArmGrid.CreateGeometry(c.LeftArm.PanelPattern, My.Settings.DefLibPath, Math.Abs(2 * t.x), Math.Abs(2 * t.y), Math.Abs(2 * b.x), Math.Abs(2 * b.y), t.z, b.z, 0, 0, 0,
										   0, 0, False, 0, 0, 0, 0, 0, 0, 0, C_NONE, 0, 0, 0, 0, c.LeftArm, Not AppGlobals.ViewModel.WithRedundants, False)

						' Render is switched on before the lists are refreshed; the Catch switches
						' it off again if anything later throws.
						c.LeftCrossArmGrid.Render = True

						' BlockHandlers stays raised while the LCA combo sources and selections
						' are replaced. It is lowered right after the clearance loop, and also in
						' the Catch, so a failure here does not leave it set.
						BlockHandlers = True
						' Insulator-point candidates are nodes of the new arm grid lying above
						' twice the gusset length and at positive x.
						AppGlobals.ViewModel.CmbLCAIPNodes = New ObservableCollection(Of Pat_Node)(c.LeftCrossArmGrid.AllNodes.Where(Function(x) x.z > 2 * c.GussetLength And x.x > 0))

						' The saved names are written back to c and selected in CmbLCAIPP1/2. A
						' name that is not among the new candidates is still written back
						' unchanged.
						c.LeftCAIP1 = cl1
						c.LeftCAIP2 = cl2

						CmbLCAIPP1.SelectedValue = cl1
						CmbLCAIPP2.SelectedValue = cl2

						' The three insulator lists share the height and x filter and leave out
						' nodes whose PanelPosition is LCA. They differ only by insulation type:
						' conductor 1 or 2, FG, and YArm. The clearance loop below reads only the
						' first two lists.
						AppGlobals.ViewModel.CmbLCAInsulatorNodes = New ObservableCollection(Of Pat_Node)(c.LeftCrossArmGrid.AllNodes.Where(Function(n) n.z > 2 * c.GussetLength And n.x > 0 And (n.InsulTypeConductor1 <> N_NONE Or n.InsulTypeConductor2 <> N_NONE) And n.PanelPosition <> PanelPositionEnum.LCA))
						AppGlobals.ViewModel.CmbLCAVInsulatorNodes = New ObservableCollection(Of Pat_Node)(c.LeftCrossArmGrid.AllNodes.Where(Function(n) n.z > 2 * c.GussetLength And n.x > 0 And n.InsulTypeFG <> N_NONE And n.PanelPosition <> PanelPositionEnum.LCA))
						AppGlobals.ViewModel.CmbLCAYInsulatorNodes = New ObservableCollection(Of Pat_Node)(c.LeftCrossArmGrid.AllNodes.Where(Function(n) n.z > 2 * c.GussetLength And n.x > 0 And n.InsulTypeYArm <> N_NONE And n.PanelPosition <> PanelPositionEnum.LCA))

						' Each clearance keeps a saved node name only if that name is still in the
						' matching new list; otherwise the slot becomes C_NONE. Example: a saved
						' point-1 name missing from the conductor list becomes C_NONE. Only the
						' clearance whose ClrID equals CSelectedID pushes its values into the
						' CmbLCAC combos.
						For Each clrD In c.LeftArm.ClearanceList
							If AppGlobals.ViewModel.CmbLCAInsulatorNodes.Any Then
								clrD.Clearance1P = If(AppGlobals.ViewModel.CmbLCAInsulatorNodes.Select(Function(s) s.Name).Contains(dctClr(clrD.ClrID)(0)), dctClr(clrD.ClrID)(0), C_NONE)
								If c.LeftArm.CSelectedID = clrD.ClrID Then CmbLCAC1.SelectedValue = clrD.Clearance1P
							Else
								' With no conductor-insulator nodes at all, point 1 is cleared
								' without touching CmbLCAC1.
								clrD.Clearance1P = C_NONE
							End If

							' Points 2 and 3 are both checked against the FG list, so an empty FG
							' list clears both of them.
							If AppGlobals.ViewModel.CmbLCAVInsulatorNodes.Any Then
								clrD.Clearance2P = If(AppGlobals.ViewModel.CmbLCAVInsulatorNodes.Select(Function(s) s.Name).Contains(dctClr(clrD.ClrID)(1)), dctClr(clrD.ClrID)(1), C_NONE)
								If c.LeftArm.CSelectedID = clrD.ClrID Then CmbLCAC2.SelectedValue = clrD.Clearance2P
								clrD.Clearance3P = If(AppGlobals.ViewModel.CmbLCAVInsulatorNodes.Select(Function(s) s.Name).Contains(dctClr(clrD.ClrID)(2)), dctClr(clrD.ClrID)(2), C_NONE)
								If c.LeftArm.CSelectedID = clrD.ClrID Then CmbLCAC3.SelectedValue = clrD.Clearance3P
							Else
								clrD.Clearance2P = C_NONE
								clrD.Clearance3P = C_NONE
							End If
						Next
						BlockHandlers = False

						' Heights are negated back before members are built. Clearing lFlipped
						' stops the Catch from negating them a second time if BuildArmMembers or
						' UpdateCaipPanels throws.
						If t.z > b.z Then
							c.LeftArm.TipHeight *= -1
							c.LeftArm.OArmSlope.SlopeHeightShift *= -1
							c.LeftArm.OArmSlope.SlopeHeight *= -1
							lFlipped = False
						End If

						' Members are built on the restored heights, and only then are the LCAIP
						' panels updated for this arm.
						Call BuildArmMembers(c, PanelPositionEnum.LCA)

						Call UpdateCaipPanels(c, g, False, PanelPositionEnum.LCAIP)

					Catch ex As Exception
						' Handlers and heights are restored first, so the arm is back in a
						' consistent state before the message box blocks.
						BlockHandlers = False
						If lFlipped Then NegateArmHeights(c.LeftArm)
						' An OPEN_CROSS_ARM failure is silent only when both body names are equal.
						' Any other failure is logged and shown, and it clears the arm's pattern
						' and the LCAName selection. After that, later calls stop at the
						' completeness check until a pattern is chosen again.
						If ex.Message <> OPEN_CROSS_ARM OrElse c.LeftCABody1P <> c.LeftCABody2P Then
							Dim s = String.Format(pMsg_Combiform_Reinforcement_Panel_Error, g.ID, c.ID, c.LeftArm.PanelPattern, pBCA, pBCA, ex.Message)
							AppGlobals.LoggerFor(LNG_LBL_SPECBOX_DATABASE_ERROR).Error(ex, s)
							MsgBox(s, MsgBoxStyle.Critical, C_WARNING)
							c.LeftArm.PanelPattern = C_NONE
							LCAName.SelectedItem = Nothing
						End If
						' The grid is hidden after any failure, whether silent or reported.
						c.LeftCrossArmGrid.Render = False
					End Try

				Else
					'clear panel and remove panel objects
					If t Is Nothing Then c.LeftCABody1P = C_NONE
					' A body name that no longer resolves is reset to C_NONE, so the next call
					' stops at the completeness check. The name that did resolve is kept.
					If b Is Nothing Then c.LeftCABody2P = C_NONE
					c.LeftCrossArmGrid.Render = False

				End If
			Else
				' Incomplete inputs only hide the grid.
				c.LeftCrossArmGrid.Render = False
			End If
		End If

		' The right arm follows the left-arm procedure with its own fields, combos and the RCA and
		' RCAIP positions. The difference is that it is mirrored in x after its members are built.
		If c.WithRightCrossArm AndAlso c.RightArm.PanelType IsNot Nothing And (pstn = PanelPositionEnum.NoPos Or pstn = PanelPositionEnum.RCA) Then
			If (c.RightArm.PanelPattern <> C_NONE AndAlso c.RightArm.Projection > 0 And (InStr(c.RightArm.PanelType, C_VARWIDTH) = 0 Or (InStr(c.RightArm.PanelType, C_VARWIDTH) > 0 And c.RightArm.EndWidth > 0))) _
				  And (InStr(c.RightArm.PanelType, C_OPENARM) = 0 Or (InStr(c.RightArm.PanelType, C_OPENARM) And c.RightArm.OArmSlope.SlopeBotLength > 0 And c.RightArm.OArmSlope.SlopeTopLength > 0)) And c.RightCABody1P <> C_NONE And c.RightCABody2P <> C_NONE Then
				Dim t As Pat_Node = (From n In c.AllNodes Where n.Name = c.RightCABody1P Select n).FirstOrDefault
				Dim b As Pat_Node = (From n In c.AllNodes Where n.Name = c.RightCABody2P Select n).FirstOrDefault

				If t IsNot Nothing And b IsNot Nothing Then
					'create Right cross arm
					c.RightCrossArmGrid.ClearPanelObjects()
					c.RightArm.OArmSlope.SlopeHeight = If(c.RSlopeOHeight = ZERO, 0.0, c.RSlopeOHeight)
					c.RightArm.OArmSlope.SlopeBotWidth = If(c.RSlopeWidth = ZERO, 0.0, c.RSlopeWidth)
					c.RightArm.OArmSlope.SlopeTopWidth = If(c.RSlopeOWidth = ZERO, 0.0, c.RSlopeOWidth)
					Dim rFlipped As Boolean = False
					Try
						If t.z > b.z Then
							c.RightArm.TipHeight *= -1
							c.RightArm.OArmSlope.SlopeHeightShift *= -1
							c.RightArm.OArmSlope.SlopeHeight *= -1
							rFlipped = True
						End If
						If c.RightArm.IsEndWidthAuto Then
							c.RightArm.EndWidth = Math.Round(c.TopWidthY + (c.BaseWidthY - c.TopWidthY) * (c.TopHeightZ - c.BaseHeightZ - If(c.RightArm.IsInverted, c.TopHeightZ - c.BaseHeightZ - c.RightArm.TipHeight, c.RightArm.TipHeight)) / (c.TopHeightZ - c.BaseHeightZ), 5)
						End If
						Dim cr1 As String = c.RightCAIP1
						Dim cr2 As String = c.RightCAIP2
						Dim dctClr As New Dictionary(Of Integer, List(Of String))
						For Each clrD In c.RightArm.ClearanceList
							dctClr(clrD.ClrID) = New List(Of String)({clrD.Clearance1P, clrD.Clearance2P, clrD.Clearance3P})
						Next
						' The right-arm prefix is appended to the parent PanelID, as for the left
						' arm.
						c.RightCrossArmGrid.PanelID = c.PanelID + PANEL_RCA_PREFIX
						c.RightCrossArmGrid.OuterDim = c.OuterDim
						c.RightCrossArmGrid.CreateGeometry(c.RightArm.PanelPattern, My.Settings.DefLibPath, Math.Abs(2 * t.x), Math.Abs(2 * t.y), Math.Abs(2 * b.x), Math.Abs(2 * b.y), t.z, b.z, 0, 0, 0,
										   0, 0, False, 0, 0, 0, 0, 0, 0, 0, C_NONE, 0, 0, 0, 0, c.RightArm, Not AppGlobals.ViewModel.WithRedundants, False)

						c.RightCrossArmGrid.Render = True

						BlockHandlers = True
						' The x > 0 candidate filter runs on the grid before the x mirroring
						' further down, so it sees the same side as the left arm.
						AppGlobals.ViewModel.CmbRCAIPNodes = New ObservableCollection(Of Pat_Node)(c.RightCrossArmGrid.AllNodes.Where(Function(x) x.z > 2 * c.GussetLength And x.x > 0))

						c.RightCAIP1 = cr1
						c.RightCAIP2 = cr2

						CmbRCAIPP1.SelectedValue = cr1
						CmbRCAIPP2.SelectedValue = cr2

						AppGlobals.ViewModel.CmbRCAInsulatorNodes = New ObservableCollection(Of Pat_Node)(c.RightCrossArmGrid.AllNodes.Where(Function(n) n.z > 2 * c.GussetLength And n.x > 0 And (n.InsulTypeConductor1 <> N_NONE Or n.InsulTypeConductor2 <> N_NONE) And n.PanelPosition <> PanelPositionEnum.RCA))
						AppGlobals.ViewModel.CmbRCAVInsulatorNodes = New ObservableCollection(Of Pat_Node)(c.RightCrossArmGrid.AllNodes.Where(Function(n) n.z > 2 * c.GussetLength And n.x > 0 And n.InsulTypeFG <> N_NONE And n.PanelPosition <> PanelPositionEnum.RCA))
						AppGlobals.ViewModel.CmbRCAYInsulatorNodes = New ObservableCollection(Of Pat_Node)(c.RightCrossArmGrid.AllNodes.Where(Function(n) n.z > 2 * c.GussetLength And n.x > 0 And n.InsulTypeYArm <> N_NONE And n.PanelPosition <> PanelPositionEnum.RCA))


						For Each clrD In c.RightArm.ClearanceList
							If AppGlobals.ViewModel.CmbRCAInsulatorNodes.Any Then
								clrD.Clearance1P = If(AppGlobals.ViewModel.CmbRCAInsulatorNodes.Select(Function(s) s.Name).Contains(dctClr(clrD.ClrID)(0)), dctClr(clrD.ClrID)(0), C_NONE)
								If c.RightArm.CSelectedID = clrD.ClrID Then CmbRCAC1.SelectedValue = clrD.Clearance1P
							Else
								clrD.Clearance1P = C_NONE
							End If

							If AppGlobals.ViewModel.CmbRCAVInsulatorNodes.Any Then
								clrD.Clearance2P = If(AppGlobals.ViewModel.CmbRCAVInsulatorNodes.Select(Function(s) s.Name).Contains(dctClr(clrD.ClrID)(1)), dctClr(clrD.ClrID)(1), C_NONE)
								If c.RightArm.CSelectedID = clrD.ClrID Then CmbRCAC2.SelectedValue = clrD.Clearance2P
								clrD.Clearance3P = If(AppGlobals.ViewModel.CmbRCAVInsulatorNodes.Select(Function(s) s.Name).Contains(dctClr(clrD.ClrID)(2)), dctClr(clrD.ClrID)(2), C_NONE)
								If c.RightArm.CSelectedID = clrD.ClrID Then CmbRCAC3.SelectedValue = clrD.Clearance3P
							Else
								clrD.Clearance2P = C_NONE
								clrD.Clearance3P = C_NONE
							End If
						Next
						BlockHandlers = False

						If t.z > b.z Then
							c.RightArm.TipHeight *= -1
							c.RightArm.OArmSlope.SlopeHeightShift *= -1
							c.RightArm.OArmSlope.SlopeHeight *= -1
							rFlipped = False
						End If

						Call BuildArmMembers(c, PanelPositionEnum.RCA)

						' Mirroring changes the sign of every node's x and of each IFC member's
						' start and end x; for example, x = 1.2 becomes -1.2. It runs after
						' BuildArmMembers and before UpdateCaipPanels, so the RCAIP update sees
						' the mirrored grid.
						For i = 0 To c.RightCrossArmGrid.AllNodes.Count - 1
							c.RightCrossArmGrid.AllNodes(i).x = c.RightCrossArmGrid.AllNodes(i).x * -1
						Next

						For i = 0 To c.RightCrossArmGrid.IFC_Members.Count - 1
							With c.RightCrossArmGrid.IFC_Members(i)
								.StartX = .StartX * -1
								.EndX = .EndX * -1
							End With
						Next

						Call UpdateCaipPanels(c, g, False, PanelPositionEnum.RCAIP)

					Catch ex As Exception
						BlockHandlers = False
						' Same recovery as the left arm. When reported, the right-arm message is
						' shown and RCAName is cleared.
						If rFlipped Then NegateArmHeights(c.RightArm)
						If ex.Message <> OPEN_CROSS_ARM OrElse c.RightCABody1P <> c.RightCABody2P Then
							Dim s = String.Format(pMsg_RightCrossArm_Panel_Error, g.ID, c.ID, c.RightArm.PanelPattern, pBCA, pBCA, ex.Message)
							AppGlobals.LoggerFor(LNG_LBL_SPECBOX_DATABASE_ERROR).Error(ex, s)
							MsgBox(s, MsgBoxStyle.Critical, C_WARNING)
							c.RightArm.PanelPattern = C_NONE
							RCAName.SelectedItem = Nothing
						End If

						c.RightCrossArmGrid.Render = False
					End Try

				Else
					'clear panel and remove panel objects
					If t Is Nothing Then c.RightCABody1P = C_NONE
					If b Is Nothing Then c.RightCABody2P = C_NONE
					c.RightCrossArmGrid.Render = False

				End If
			Else
				' Incomplete inputs only hide the right grid.
				c.RightCrossArmGrid.Render = False
			End If
		End If

		' The back arm follows the left-arm procedure with the BCA and BCAIP positions and no
		' mirroring.
		If c.WithBackCrossArm AndAlso c.BackArm.PanelType IsNot Nothing And (pstn = PanelPositionEnum.NoPos Or pstn = PanelPositionEnum.BCA) Then
			If (c.BackArm.PanelPattern <> C_NONE AndAlso c.BackArm.Projection > 0 And (InStr(c.BackArm.PanelType, C_VARWIDTH) = 0 Or (InStr(c.BackArm.PanelType, C_VARWIDTH) > 0 And c.BackArm.EndWidth > 0))) _
				  And (InStr(c.BackArm.PanelType, C_OPENARM) = 0 Or (InStr(c.BackArm.PanelType, C_OPENARM) And c.BackArm.OArmSlope.SlopeBotLength > 0 And c.BackArm.OArmSlope.SlopeTopLength > 0)) And c.BackCABody1P <> C_NONE And c.BackCABody2P <> C_NONE Then
				Dim t As Pat_Node = (From n In c.AllNodes Where n.Name = c.BackCABody1P Select n).FirstOrDefault
				Dim b As Pat_Node = (From n In c.AllNodes Where n.Name = c.BackCABody2P Select n).FirstOrDefault

				If t IsNot Nothing And b IsNot Nothing Then
					'create Back cross arm
					c.BackCrossArmGrid.ClearPanelObjects()
					c.BackArm.OArmSlope.SlopeHeight = If(c.BSlopeOHeight = ZERO, 0.0, c.BSlopeOHeight)
					c.BackArm.OArmSlope.SlopeBotWidth = If(c.BSlopeWidth = ZERO, 0.0, c.BSlopeWidth)
					c.BackArm.OArmSlope.SlopeTopWidth = If(c.BSlopeOWidth = ZERO, 0.0, c.BSlopeOWidth)
					Dim bFlipped As Boolean = False
					Try
						If t.z > b.z Then
							c.BackArm.TipHeight *= -1
							c.BackArm.OArmSlope.SlopeHeightShift *= -1
							c.BackArm.OArmSlope.SlopeHeight *= -1
							bFlipped = True
						End If
						If c.BackArm.IsEndWidthAuto Then
							c.BackArm.EndWidth = Math.Round(c.TopWidthY + (c.BaseWidthY - c.TopWidthY) * (c.TopHeightZ - c.BaseHeightZ - If(c.BackArm.IsInverted, c.TopHeightZ - c.BaseHeightZ - c.BackArm.TipHeight, c.BackArm.TipHeight)) / (c.TopHeightZ - c.BaseHeightZ), 5)
						End If
						' The back arm is marked auxiliary before its geometry is created. Unlike
						' left and right, its CreateGeometry call passes True as the last
						' argument.
						c.BackArm.IsAuxilary = True
						Dim cr1 As String = c.BackCAIP1
						Dim cr2 As String = c.BackCAIP2
						Dim dctClr As New Dictionary(Of Integer, List(Of String))
						For Each clrD In c.BackArm.ClearanceList
							dctClr(clrD.ClrID) = New List(Of String)({clrD.Clearance1P, clrD.Clearance2P, clrD.Clearance3P})
						Next
						c.BackCrossArmGrid.PanelID = c.PanelID + PANEL_BCA_PREFIX
						c.BackCrossArmGrid.OuterDim = c.OuterDim
						c.BackCrossArmGrid.CreateGeometry(c.BackArm.PanelPattern, My.Settings.DefLibPath, Math.Abs(2 * t.x), Math.Abs(2 * t.y), Math.Abs(2 * b.x), Math.Abs(2 * b.y), t.z, b.z, 0, 0, 0,
										   0, 0, False, 0, 0, 0, 0, 0, 0, 0, C_NONE, 0, 0, 0, 0, c.BackArm, Not AppGlobals.ViewModel.WithRedundants, True)

						c.BackCrossArmGrid.Render = True

						BlockHandlers = True
						' Candidates are filtered exactly as for the left arm, and the saved names
						' are restored straight after.
						AppGlobals.ViewModel.CmbBCAIPNodes = New ObservableCollection(Of Pat_Node)(c.BackCrossArmGrid.AllNodes.Where(Function(x) x.z > 2 * c.GussetLength And x.x > 0))
						c.BackCAIP1 = cr1
						c.BackCAIP2 = cr2

						CmbBCAIPP1.SelectedValue = cr1
						CmbBCAIPP2.SelectedValue = cr2

						AppGlobals.ViewModel.CmbBCAInsulatorNodes = New ObservableCollection(Of Pat_Node)(c.BackCrossArmGrid.AllNodes.Where(Function(n) n.z > 2 * c.GussetLength And n.x > 0 And (n.InsulTypeConductor1 <> N_NONE Or n.InsulTypeConductor2 <> N_NONE) And n.PanelPosition <> PanelPositionEnum.BCA))
						AppGlobals.ViewModel.CmbBCAVInsulatorNodes = New ObservableCollection(Of Pat_Node)(c.BackCrossArmGrid.AllNodes.Where(Function(n) n.z > 2 * c.GussetLength And n.x > 0 And n.InsulTypeFG <> N_NONE And n.PanelPosition <> PanelPositionEnum.BCA))
						AppGlobals.ViewModel.CmbBCAYInsulatorNodes = New ObservableCollection(Of Pat_Node)(c.BackCrossArmGrid.AllNodes.Where(Function(n) n.z > 2 * c.GussetLength And n.x > 0 And n.InsulTypeYArm <> N_NONE And n.PanelPosition <> PanelPositionEnum.BCA))


						For Each clrD In c.BackArm.ClearanceList
							If AppGlobals.ViewModel.CmbBCAInsulatorNodes.Any Then
								clrD.Clearance1P = If(AppGlobals.ViewModel.CmbBCAInsulatorNodes.Select(Function(s) s.Name).Contains(dctClr(clrD.ClrID)(0)), dctClr(clrD.ClrID)(0), C_NONE)
								If c.BackArm.CSelectedID = clrD.ClrID Then CmbBCAC1.SelectedValue = clrD.Clearance1P
							Else
								clrD.Clearance1P = C_NONE
							End If

							If AppGlobals.ViewModel.CmbBCAVInsulatorNodes.Any Then
								clrD.Clearance2P = If(AppGlobals.ViewModel.CmbBCAVInsulatorNodes.Select(Function(s) s.Name).Contains(dctClr(clrD.ClrID)(1)), dctClr(clrD.ClrID)(1), C_NONE)
								If c.BackArm.CSelectedID = clrD.ClrID Then CmbBCAC2.SelectedValue = clrD.Clearance2P
								clrD.Clearance3P = If(AppGlobals.ViewModel.CmbBCAVInsulatorNodes.Select(Function(s) s.Name).Contains(dctClr(clrD.ClrID)(2)), dctClr(clrD.ClrID)(2), C_NONE)
								If c.BackArm.CSelectedID = clrD.ClrID Then CmbBCAC3.SelectedValue = clrD.Clearance3P
							Else
								clrD.Clearance2P = C_NONE
								clrD.Clearance3P = C_NONE
							End If
						Next
						BlockHandlers = False

						If t.z > b.z Then
							c.BackArm.TipHeight *= -1
							c.BackArm.OArmSlope.SlopeHeightShift *= -1
							c.BackArm.OArmSlope.SlopeHeight *= -1
							bFlipped = False
						End If

						Call BuildArmMembers(c, PanelPositionEnum.BCA)

						' With no mirroring, the BCAIP update sees the grid as CreateGeometry and
						' BuildArmMembers left it.
						Call UpdateCaipPanels(c, g, False, PanelPositionEnum.BCAIP)

					Catch ex As Exception
						BlockHandlers = False
						If bFlipped Then NegateArmHeights(c.BackArm)
						' Same silent OPEN_CROSS_ARM case as the other arms. Otherwise the
						' back-arm message is shown and BCAName is cleared.
						If ex.Message <> OPEN_CROSS_ARM OrElse c.BackCABody1P <> c.BackCABody2P Then
							Dim s = String.Format(pMsg_BackCrossArm_Panel_Error, g.ID, c.ID, c.BackArm.PanelPattern, pBCA, pBCA, ex.Message)
							AppGlobals.LoggerFor(LNG_LBL_SPECBOX_DATABASE_ERROR).Error(ex, s)
							MsgBox(s, MsgBoxStyle.Critical, C_WARNING)
							c.BackArm.PanelPattern = C_NONE
							BCAName.SelectedItem = Nothing
						End If

						c.BackCrossArmGrid.Render = False
					End Try

				Else
					'clear panel and remove panel objects
					If t Is Nothing Then c.BackCABody1P = C_NONE
					If b Is Nothing Then c.BackCABody2P = C_NONE
					c.BackCrossArmGrid.Render = False

				End If
			Else
				c.BackCrossArmGrid.Render = False
			End If
		End If

		' The front arm follows the back-arm procedure, including the auxiliary flag, with the FCA
		' and FCAIP positions. It is mirrored in y after its members are built.
		If c.WithFrontCrossArm AndAlso c.FrontArm.PanelType IsNot Nothing And (pstn = PanelPositionEnum.NoPos Or pstn = PanelPositionEnum.FCA) Then
			If (c.FrontArm.PanelPattern <> C_NONE AndAlso c.FrontArm.Projection > 0 And (InStr(c.FrontArm.PanelType, C_VARWIDTH) = 0 Or (InStr(c.FrontArm.PanelType, C_VARWIDTH) > 0 And c.FrontArm.EndWidth > 0))) _
				  And (InStr(c.FrontArm.PanelType, C_OPENARM) = 0 Or (InStr(c.FrontArm.PanelType, C_OPENARM) And c.FrontArm.OArmSlope.SlopeBotLength > 0 And c.FrontArm.OArmSlope.SlopeTopLength > 0)) And c.FrontCABody1P <> C_NONE And c.FrontCABody2P <> C_NONE Then
				Dim t As Pat_Node = (From n In c.AllNodes Where n.Name = c.FrontCABody1P Select n).FirstOrDefault
				Dim b As Pat_Node = (From n In c.AllNodes Where n.Name = c.FrontCABody2P Select n).FirstOrDefault

				If t IsNot Nothing And b IsNot Nothing Then
					'create Front cross arm
					c.FrontCrossArmGrid.ClearPanelObjects()
					c.FrontArm.OArmSlope.SlopeHeight = If(c.FSlopeOHeight = ZERO, 0.0, c.FSlopeOHeight)
					c.FrontArm.OArmSlope.SlopeBotWidth = If(c.FSlopeWidth = ZERO, 0.0, c.FSlopeWidth)
					c.FrontArm.OArmSlope.SlopeTopWidth = If(c.FSlopeOWidth = ZERO, 0.0, c.FSlopeOWidth)
					Dim fFlipped As Boolean = False
					Try
						If t.z > b.z Then
							c.FrontArm.TipHeight *= -1
							c.FrontArm.OArmSlope.SlopeHeightShift *= -1
							c.FrontArm.OArmSlope.SlopeHeight *= -1
							fFlipped = True
						End If
						If c.FrontArm.IsEndWidthAuto Then
							c.FrontArm.EndWidth = Math.Round(c.TopWidthY + (c.BaseWidthY - c.TopWidthY) * (c.TopHeightZ - c.BaseHeightZ - If(c.FrontArm.IsInverted, c.TopHeightZ - c.BaseHeightZ - c.FrontArm.TipHeight, c.FrontArm.TipHeight)) / (c.TopHeightZ - c.BaseHeightZ), 5)
						End If
						' Marked auxiliary, as for the back arm.
						c.FrontArm.IsAuxilary = True
						Dim cr1 As String = c.FrontCAIP1
						Dim cr2 As String = c.FrontCAIP2
						Dim dctClr As New Dictionary(Of Integer, List(Of String))
						For Each clrD In c.FrontArm.ClearanceList
							dctClr(clrD.ClrID) = New List(Of String)({clrD.Clearance1P, clrD.Clearance2P, clrD.Clearance3P})
						Next
						c.FrontCrossArmGrid.PanelID = c.PanelID + PANEL_FCA_PREFIX
						c.FrontCrossArmGrid.OuterDim = c.OuterDim
						c.FrontCrossArmGrid.CreateGeometry(c.FrontArm.PanelPattern, My.Settings.DefLibPath, Math.Abs(2 * t.x), Math.Abs(2 * t.y), Math.Abs(2 * b.x), Math.Abs(2 * b.y), t.z, b.z, 0, 0, 0,
										   0, 0, False, 0, 0, 0, 0, 0, 0, 0, C_NONE, 0, 0, 0, 0, c.FrontArm, Not AppGlobals.ViewModel.WithRedundants, True)

						c.FrontCrossArmGrid.Render = True

						BlockHandlers = True
						AppGlobals.ViewModel.CmbFCAIPNodes = New ObservableCollection(Of Pat_Node)(c.FrontCrossArmGrid.AllNodes.Where(Function(x) x.z > 2 * c.GussetLength And x.x > 0))
						c.FrontCAIP1 = cr1
						c.FrontCAIP2 = cr2

						CmbFCAIPP1.SelectedValue = cr1
						CmbFCAIPP2.SelectedValue = cr2

						AppGlobals.ViewModel.CmbFCAInsulatorNodes = New ObservableCollection(Of Pat_Node)(c.FrontCrossArmGrid.AllNodes.Where(Function(n) n.z > 2 * c.GussetLength And n.x > 0 And (n.InsulTypeConductor1 <> N_NONE Or n.InsulTypeConductor2 <> N_NONE) And n.PanelPosition <> PanelPositionEnum.FCA))
						AppGlobals.ViewModel.CmbFCAVInsulatorNodes = New ObservableCollection(Of Pat_Node)(c.FrontCrossArmGrid.AllNodes.Where(Function(n) n.z > 2 * c.GussetLength And n.x > 0 And n.InsulTypeFG <> N_NONE And n.PanelPosition <> PanelPositionEnum.FCA))
						AppGlobals.ViewModel.CmbFCAYInsulatorNodes = New ObservableCollection(Of Pat_Node)(c.FrontCrossArmGrid.AllNodes.Where(Function(n) n.z > 2 * c.GussetLength And n.x > 0 And n.InsulTypeYArm <> N_NONE And n.PanelPosition <> PanelPositionEnum.FCA))


						For Each clrD In c.FrontArm.ClearanceList
							If AppGlobals.ViewModel.CmbFCAInsulatorNodes.Any Then
								clrD.Clearance1P = If(AppGlobals.ViewModel.CmbFCAInsulatorNodes.Select(Function(s) s.Name).Contains(dctClr(clrD.ClrID)(0)), dctClr(clrD.ClrID)(0), C_NONE)
								If c.FrontArm.CSelectedID = clrD.ClrID Then CmbFCAC1.SelectedValue = clrD.Clearance1P
							Else
								clrD.Clearance1P = C_NONE
							End If

							If AppGlobals.ViewModel.CmbFCAVInsulatorNodes.Any Then
								clrD.Clearance2P = If(AppGlobals.ViewModel.CmbFCAVInsulatorNodes.Select(Function(s) s.Name).Contains(dctClr(clrD.ClrID)(1)), dctClr(clrD.ClrID)(1), C_NONE)
								If c.FrontArm.CSelectedID = clrD.ClrID Then CmbFCAC2.SelectedValue = clrD.Clearance2P
								clrD.Clearance3P = If(AppGlobals.ViewModel.CmbFCAVInsulatorNodes.Select(Function(s) s.Name).Contains(dctClr(clrD.ClrID)(2)), dctClr(clrD.ClrID)(2), C_NONE)
								If c.FrontArm.CSelectedID = clrD.ClrID Then CmbFCAC3.SelectedValue = clrD.Clearance3P
							Else
								clrD.Clearance2P = C_NONE
								clrD.Clearance3P = C_NONE
							End If
						Next
						BlockHandlers = False

						If t.z > b.z Then
							c.FrontArm.TipHeight *= -1
							c.FrontArm.OArmSlope.SlopeHeightShift *= -1
							c.FrontArm.OArmSlope.SlopeHeight *= -1
							fFlipped = False
						End If

						Call BuildArmMembers(c, PanelPositionEnum.FCA)

						' Mirroring changes the sign of every node's y and of each IFC member's
						' start and end y; for example, y = 0.8 becomes -0.8. UpdateCaipPanels
						' then sees the mirrored grid.
						For i = 0 To c.FrontCrossArmGrid.AllNodes.Count - 1
							c.FrontCrossArmGrid.AllNodes(i).y = c.FrontCrossArmGrid.AllNodes(i).y * -1
						Next

						For i = 0 To c.FrontCrossArmGrid.IFC_Members.Count - 1
							With c.FrontCrossArmGrid.IFC_Members(i)
								.StartY = .StartY * -1
								.EndY = .EndY * -1
							End With
						Next

						Call UpdateCaipPanels(c, g, False, PanelPositionEnum.FCAIP)

					Catch ex As Exception
						BlockHandlers = False
						If fFlipped Then NegateArmHeights(c.FrontArm)
						' Same silent OPEN_CROSS_ARM case. Otherwise the front-arm message is
						' shown and FCAName is cleared.
						If ex.Message <> OPEN_CROSS_ARM OrElse c.FrontCABody1P <> c.FrontCABody2P Then
							Dim s = String.Format(pMsg_FrontCrossArm_Panel_Error, g.ID, c.ID, c.FrontArm.PanelPattern, pBCA, pBCA, ex.Message)
							AppGlobals.LoggerFor(LNG_LBL_SPECBOX_DATABASE_ERROR).Error(ex, s)
							MsgBox(s, MsgBoxStyle.Critical, C_WARNING)
							c.FrontArm.PanelPattern = C_NONE
							FCAName.SelectedItem = Nothing
						End If

						c.FrontCrossArmGrid.Render = False
					End Try

				Else
					'clear panel and remove panel objects
					If t Is Nothing Then c.FrontCABody1P = C_NONE
					If b Is Nothing Then c.FrontCABody2P = C_NONE
					c.FrontCrossArmGrid.Render = False

				End If
			Else
				c.FrontCrossArmGrid.Render = False
			End If
		End If

		' One redraw covers every arm rebuilt in this call. Callers that rebuild several grids can
		' pass False and redraw once themselves.
		If refreshdrawing Then Me.RefreshDrawing(True, True)

	End Sub

	''' <summary>
	''' Negates the three heights that BuildCrossArms flips while the first body node is higher than
	''' the second; an arm whose rebuild throws between the two flips is put back with it.
	''' </summary>
	Private Shared Sub NegateArmHeights(ByVal arm As Pat_Arm)
		arm.TipHeight *= -1
		arm.OArmSlope.SlopeHeightShift *= -1
		arm.OArmSlope.SlopeHeight *= -1
	End Sub
End Class
End Namespace
