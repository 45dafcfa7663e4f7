' Rebuilds the tower's panel geometry slope by slope, then its extension panels, then redraws. A
' running tower height and a per-slope height give each panel its bottom elevations. Those
' elevations and the slope's web dimensions go into a Pat_Structure that drives CreateGeometry.
' For arm panels, the chosen insulator clearance nodes are saved by name before the rebuild and
' restored afterwards only if they still exist. Errors in a tower panel are logged and shown, and
' the panel is switched off. Errors in an extension panel are only logged.
Option Explicit On
Option Strict On
Imports CommonUI
Imports ClosedXML
Imports AlreTor
Imports Xbim.Common
Imports Fluent
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.IO
Imports System.Windows.Controls.Primitives
Imports HelixToolkit.Wpf.SharpDX.Helper
Imports System.Collections.ObjectModel
Imports MemberTopology
Imports Resources2

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "fields"

#End Region
#Region "Extensions"
    ''' <summary>
    ''' Walks SlopesList in order and rebuilds every panel with a usable height and pattern. It then
    ''' recalculates slope angles, rebuilds extension panels, runs the full RebuildGeometry when
    ''' slopes and tower combinations exist, and refreshes the drawing.
    ''' </summary>
    Private Sub RebuildTowerGeometry()

        ' Skipped while a file is being opened, so loading does not trigger a rebuild for each
        ' property that gets set.
        If IsOpeningFile Then Return

        ' Height at which the current slope starts. It grows by each slope's declared Height once
        ' that slope's panels are done.
        Dim CumHeightInTower As Decimal = 0D
        Dim CumHeightInSlope As Decimal
        ' These four values are declared outside the slope loop, so every ComputeTowerPlaneNormals
        ' call for every slope receives the same variables; they are not reset for each slope.
        Dim SlopeColor As List(Of Windows.Media.Media3D.Vector3D) = Nothing
        Dim SlopePrevNodeID As List(Of Windows.Media.Media3D.Vector3D) = Nothing
        Dim cumHgt As Decimal
        Dim CumLongHgt As Decimal

        Dim slopeCount As Integer = 0
        Dim panelCount As Integer
        ' Maps a clearance ID to its three saved node names (Clearance1P, 2P, 3P). It is refilled
        ' for each arm panel before CreateGeometry regenerates the nodes.
        Dim BWTOPPanelsIDs As New Dictionary(Of Integer, List(Of String))

        For Each Slope As MainViewModel.SlopeGrid In AppGlobals.ViewModel.SlopesList
            slopeCount += 1
            panelCount = 0
            CumHeightInSlope = 0
            Slope.UsedHeight = 0
            ' NormalTowerHeight restarts at the slope's base and then grows panel by panel within
            ' it.
            NormalTowerHeight = CumHeightInTower
            ComputeTowerPlaneNormals(Slope, CumHeightInTower, SlopeColor, SlopePrevNodeID, cumHgt, CumLongHgt)
            For Each Panel As MainViewModel.PanelGrid In Slope.PanelsList
                panelCount += 1

                ' The stub leg list is replaced only when the first panel of the first slope is
                ' reached, so members collected for the previous tower do not carry over.
                If slopeCount = 1 And panelCount = 1 Then
                    AppGlobals.ViewModel.StubLegsList = New List(Of Pat_IFC_Member)
                End If

                With Panel


                    ' Both values are captured before this panel's own height is added, so they
                    ' are the panel's bottom elevation within the slope and within the tower.
                    .CumulativeHeightInSlope = CumHeightInSlope
                    .TotalCumulativeHeight = NormalTowerHeight

                    ' Extension-type panels pass even with zero height. Any other panel with no
                    ' positive height is hidden at the final Else.
                    If (.PanelHeight > 0D OrElse .PanelType = PanelTypeExtension) Then
                        CumHeightInSlope += .PanelHeight
                        NormalTowerHeight += .PanelHeight

                        ' UsedHeight totals the panel heights actually placed, and CalculateSlops
                        ' relies on it after the loop.
                        Slope.UsedHeight += .PanelHeight

                        If .PanelPattern <> normal Then

                            ' 'Create outerDim to handle topwidth and bottomwidth
                            If (Slope.Height > 0 And Not (Slope.BottomWebThickness < 0 And Slope.TopWebThickness < 0) And Not (Slope.BottomWebLength < 0 And Slope.TopWebLength < 0)) Then
                                ' Reached only when the slope height is positive, at least one web
                                ' thickness is not negative and at least one web length is not
                                ' negative. If these checks fail, the panel keeps its current
                                ' Render state and no geometry is built.
                                .OuterDim = New Pat_Structure(Slope.BottomWebThickness,
                                                              Slope.BottomWebLength,
                                                              Slope.TopWebThickness,
                                                              Slope.TopWebLength,
                                                              Slope.Height,
                                                              Convert.ToDouble(.PanelHeight),
                                                              Convert.ToDouble(.CumulativeHeightInSlope),
                                                              Convert.ToDouble(.TotalCumulativeHeight))

                                ' Remove any created geometries
                                .ClearPanelObjects()

                                ' PanelType is a string test here, and the null-conditional keeps
                                ' a panel without a type from entering the arm branch.
                                If .PanelType?.Contains(Arm) Then
                                    ' Both arm heights default together only when both are zero.
                                    ' For example, a PanelHeight of 10 gives P4Height and BMHeight
                                    ' of 8.5 each.
                                    If .P4Height = 0D And .BMHeight = 0D Then
                                        .P4Height = Convert.ToDecimal(.PanelHeight * 0.85)
                                        .BMHeight = Convert.ToDecimal(.PanelHeight * 0.85)
                                    End If

                                    ' The clearance node names are saved now because
                                    ' CreateGeometry below rebuilds AllNodes. The names are then
                                    ' checked against the new nodes and restored.
                                    BWTOPPanelsIDs = New Dictionary(Of Integer, List(Of String))

                                    For Each Cl As Pat_Arm.ClearanceData In .HorzBeamArm.ClearanceList
                                        Dim nds As New List(Of String)({Cl.Clearance1P, Cl.Clearance2P, Cl.Clearance3P})
                                        BWTOPPanelsIDs(Cl.ClrID) = nds
                                    Next


                                End If


                                Try
                                    Dim bodySlopeNode = If(.IsBodySlopeAdded, .BodySlopeNode, normal)
                                    ' The values TriangleDesc and normal both mean "no value" and
                                    ' map to zero. Any other value is converted to Decimal. A
                                    ' failed conversion lands in the Catch below, as it does for
                                    ' the kink and long-height values.
                                    Dim bodySlopeTranWidth = If(.BodySlopeWidTran = TriangleDesc Or .BodySlopeWidTran = normal, CType(0, Decimal), CType(.BodySlopeWidTran, Decimal))
                                    Dim bodySlopeTranHeight = If(.BodySlopeHgtTran = TriangleDesc Or .BodySlopeHgtTran = normal, CType(0, Decimal), CType(.BodySlopeHgtTran, Decimal))
                                    ' get slope long width
                                    Dim bodySlopeLongWidth = Pat_Math.GetSlopeLongWidth(.OuterDim, bodySlopeTranWidth)
                                    ' Long width comes from the new OuterDim together with the
                                    ' transverse width. Long height is read directly with the same
                                    ' TriangleDesc/normal rule.
                                    Dim bodySlopeLongHeight As Decimal = If(.BodySlopeHgtLong = TriangleDesc Or .BodySlopeHgtLong = normal, CType(0D, Decimal), CType(.BodySlopeHgtLong, Decimal))
                                    Dim KinkingHeight As Decimal = If(.KinkHeight = TriangleDesc Or .KinkHeight = normal, CType(0D, Decimal), CType(.KinkHeight, Decimal))
                                    Dim KinkingWidth As Decimal = If(.KinkWidth = TriangleDesc Or .KinkWidth = normal, CType(0D, Decimal), CType(.KinkWidth, Decimal))

                                    ' The ID comes from the 1-based counters, so the second panel
                                    ' of the third slope is formatted with 3 and 2.
                                    .PanelID = String.Format(_PanelID, slopeCount, panelCount)
                                    ' The outer box comes from OuterDim. The three fixed zeros
                                    ' leave those inputs unused for tower panels. A dash
                                    ' UnequalPeak becomes normal, and an unset BWTHeight becomes
                                    ' dash. The last argument is the inverse of the WithRedundants
                                    ' setting.
                                    Call .CreateGeometry(.PanelPattern,
                                                         My.Settings.DefLibPath,
                                                         CType(.OuterDim.BWT, Decimal),
                                                         CType(.OuterDim.BWL, Decimal),
                                                         CType(.OuterDim.TWT, Decimal),
                                                         CType(.OuterDim.TWL, Decimal),
                                                         CType(.OuterDim.BElev, Decimal),
                                                         CType(.OuterDim.TElev, Decimal),
                                                         0D,
                                                         0D,
                                                         0,
                                                         KinkingHeight,
                                                         KinkingWidth,
                                                         .IsLongDirection,
                                                         If(.UnequalPeak = dash, normal, .UnequalPeak),
                                                         CType(.BWTLength, Decimal),
                                                         If(CBool(.BWTHeight <> normal), .BWTHeight, dash),
                                                         .P4Length,
                                                         .P4Height,
                                                         .BMHeight,
                                                         .BMHShift,
                                                         bodySlopeNode,
                                                         bodySlopeTranWidth,
                                                         bodySlopeTranHeight,
                                                         bodySlopeLongWidth,
                                                         bodySlopeLongHeight,
                                                         Nothing,
                                                         Not AppGlobals.ViewModel.WithRedundants)

                                    ' Rendering is enabled only after CreateGeometry has returned
                                    ' without throwing.
                                    .Render = True

                                    If .PanelType?.Contains(Arm) Then

                                        ' BlockHandlers is raised while the combo sources and
                                        ' selections change, and the Finally always lowers it
                                        ' again. An exception in between still reaches the outer
                                        ' Catch.
                                        BlockHandlers = True
                                        Try

                                        ' Each list holds only the visible new nodes whose Remarks
                                        ' match one BWTOP category: span insulator, V insulator or
                                        ' Y insulator.
                                        AppGlobals.ViewModel.CmbHorzInsulatorNodes =
                                        New ObservableCollection(Of Pat_Node)(.AllNodes.Where(
                                                                                                Function(x) _
                                                                                                    x.Visible AndAlso
                                                                                                    x.Remarks = CType(Pat_Enums.BWTOPEnum.BWTOPSpanInsulator, Pat_Enums.ArmClrEnum)))

                                        AppGlobals.ViewModel.CmbHorzVInsulatorNodes =
                                        New ObservableCollection(Of Pat_Node)(.AllNodes.Where(
                                                                                                Function(x) _
                                                                                                    x.Visible AndAlso
                                                                                                    x.Remarks = CType(Pat_Enums.BWTOPEnum.BWTOPVInsulator, Pat_Enums.ArmClrEnum)))

                                        AppGlobals.ViewModel.CmbHorzYInsulatorNodes =
                                        New ObservableCollection(Of Pat_Node)(.AllNodes.Where(
                                                                                                Function(x) _
                                                                                                    x.Visible AndAlso
                                                                                                    x.Remarks = CType(Pat_Enums.BWTOPEnum.BWTOPYInsulator, Pat_Enums.ArmClrEnum)))

                                        ' Each clearance keeps its saved node name only if a node
                                        ' with that name exists in the matching new list.
                                        ' Otherwise it becomes normal, and it also becomes normal
                                        ' when that list is empty.
                                        For Each cls As Pat_Arm.ClearanceData In .HorzBeamArm.ClearanceList

                                            If AppGlobals.ViewModel.CmbHorzInsulatorNodes.Any Then
                                                cls.Clearance1P = If(AppGlobals.ViewModel.CmbHorzInsulatorNodes.Select(Function(x) x.Name).Contains(BWTOPPanelsIDs(cls.ClrID)(0)),
                                                                      BWTOPPanelsIDs(cls.ClrID)(0),
                                                                      normal)

                                                ' Only the clearance whose ID matches CSelectedID
                                                ' pushes its value into the visible combo boxes.
                                                If .HorzBeamArm.CSelectedID = cls.ClrID Then CmbHzC1.SelectedValue = cls.Clearance1P

                                            Else
                                                cls.Clearance1P = normal
                                            End If

                                            If AppGlobals.ViewModel.CmbHorzVInsulatorNodes.Any Then
                                                cls.Clearance2P = If(AppGlobals.ViewModel.CmbHorzVInsulatorNodes.Select(Function(x) x.Name).Contains(BWTOPPanelsIDs(cls.ClrID)(1)),
                                                                      BWTOPPanelsIDs(cls.ClrID)(1),
                                                                      normal)
                                                If .HorzBeamArm.CSelectedID = cls.ClrID Then CmbHzC2.SelectedValue = cls.Clearance2P

                                                ' Clearance3P is checked against the same
                                                ' V-insulator list as Clearance2P, using the third
                                                ' saved name.
                                                cls.Clearance3P = If(AppGlobals.ViewModel.CmbHorzVInsulatorNodes.Select(Function(x) x.Name).Contains(BWTOPPanelsIDs(cls.ClrID)(2)),
                                                                     BWTOPPanelsIDs(cls.ClrID)(2),
                                                                     normal)
                                                If .HorzBeamArm.CSelectedID = cls.ClrID Then CmbHzC3.SelectedValue = cls.Clearance3P
                                            Else
                                                cls.Clearance2P = normal
                                                cls.Clearance3P = normal
                                            End If
                                        Next
                                        Finally
                                            BlockHandlers = False
                                        End Try
                                    End If

                                Catch ex As Exception
                                    ' A GhostBodySlopeNodeException first clears the panel's body
                                    ' slope, and then every failure is logged and shown in a
                                    ' critical message box.
                                    ResetGhostBodySlope(Panel, ex)
                                    Dim msg As String = String.Format(ErrorPanelGen, Slope.ID, Panel.ID, .PanelPattern, ResourceStrings.aV(), ResourceStrings.aV(), ex.Message)
                                    AppGlobals.LoggerFor(ResourceStrings.MH()).Error(ex, msg)
                                    MsgBox(msg, MsgBoxStyle.Critical, Title1)
                                    ' Setting the pattern to normal makes the next rebuild skip
                                    ' this panel at the pattern check, until a new pattern is
                                    ' chosen.
                                    .PanelPattern = normal
                                    .Render = False
                                End Try

                                ' Cross arms and inner panels are updated whenever the dimension
                                ' check passed, even if geometry creation failed in the Try above.
                                BuildCrossArms(Panel, Slope, False, Nothing)
                                UpdateInnerPanels(Panel, Slope, False)
                            End If
                        Else
                            ' A panel whose pattern is normal has height but no geometry, so it is
                            ' only hidden.
                            .Render = False
                        End If
                    Else
                        ' Reached for a non-extension panel with zero or negative height, which is
                        ' never rendered.
                        .Render = False
                    End If
                End With
            Next
            ' The next slope starts at this slope's declared Height, not at its UsedHeight. For
            ' example, a slope of height 12 whose panels total 10 still puts the next slope's base
            ' at 12.
            CumHeightInTower = CDec(CumHeightInTower + Slope.Height)
        Next
        ' Every slope's UsedHeight is set now, so its slope angles are worked out from it.
        AppGlobals.ViewModel.CalculateSlops()

        ' Reset before the extension rebuild so it starts from zero for this pass.
        ExtensionsHeight = 0

        RebuildExtensionPanels()

        ' The full geometry rebuild needs both slopes and tower combinations. The drawing refresh
        ' on the following line runs in every case.
        If AppGlobals.ViewModel.SlopesList.Any And AppGlobals.ViewModel.TowCombsList.Any Then
            RebuildGeometry(False)
        End If
        RefreshDrawing(True, True)
    End Sub

    ''' <summary>
    ''' Acts only on a GhostBodySlopeNodeException with a non-null panel. Clearing IsBodySlopeAdded
    ''' makes the next rebuild pass normal as the body slope node instead of the same node again.
    ''' </summary>
    Private Shared Sub ResetGhostBodySlope(ByVal Panel As MainViewModel.PanelGrid, ByVal e As Exception)
        If (Not Panel Is Nothing AndAlso TypeOf e Is GhostBodySlopeNodeException) Then

            Panel.IsBodySlopeAdded = False
            Panel.BodySlopeNode = normal
            Panel.BodySlopeFaceNode = normal

        End If
    End Sub

    ''' <summary>
    ''' Rebuilds every non-null panel in ExtnPanelsList with unit outer dimensions and fixed
    ''' arguments. The positioning data in these panels comes from elsewhere.
    ''' </summary>
    Private Sub RebuildExtensionPanels()


        For Each Panel As MainViewModel.PanelGrid In AppGlobals.ViewModel.ExtnPanelsList

            If (Not Panel Is Nothing) Then

                With Panel

                    '' Create outerDim to handle topwidth and bottomwidth

                    Try
                        ' The body slope values, including the long width, are computed from
                        ' OuterDim as it stands before it is replaced a few lines below.
                        Dim bodySlopeNode = If(.IsBodySlopeAdded, .BodySlopeNode, normal)
                        Dim bodySlopeTranWidth = If(.BodySlopeWidTran = TriangleDesc Or .BodySlopeWidTran = normal, CType(0, Decimal), CType(.BodySlopeWidTran, Decimal))
                        Dim bodySlopeTranHeight = If(.BodySlopeHgtTran = TriangleDesc Or .BodySlopeHgtTran = normal, CType(0, Decimal), CType(.BodySlopeHgtTran, Decimal))
                        ' get slope long width
                        Dim bodySlopeLongWidth = Pat_Math.GetSlopeLongWidth(.OuterDim, bodySlopeTranWidth)
                        Dim bodySlopeLongHeight As Decimal = If(.BodySlopeHgtLong = TriangleDesc Or .BodySlopeHgtLong = normal, CType(0D, Decimal), CType(.BodySlopeHgtLong, Decimal))
                        ' This value is 0 for extension-type panels and -1 for all others. It goes
                        ' into both sixth and seventh arguments of the eleven-argument
                        ' Pat_Structure.
                        Dim BWTDirectionIsSame As Integer = If(.PanelType = PanelTypeExtension, 0, -1)

                        ' Every size argument is 1.0, so the extension's outer box is a unit box
                        ' rather than one taken from slope dimensions.
                        .OuterDim = New Pat_Structure(
                                                      1.0,
                                                      1.0,
                                                      1.0,
                                                      1.0,
                                                      1.0,
                                                      BWTDirectionIsSame,
                                                      BWTDirectionIsSame,
                                                      1.0,
                                                      1.0,
                                                      1.0,
                                                      True)

                        ' Remove any created geometries
                        .ClearPanelObjects()

                        ' Unlike tower panels, extensions pass 0.4, 0.4 and 2 for the three inputs
                        ' that tower panels leave at zero. They also pass no kink, no long
                        ' direction, no peak, and zero arm and BWT lengths and heights.
                        Call .CreateGeometry(.PanelPattern,
                                             My.Settings.DefLibPath,
                                             CType(.OuterDim.BWT, Decimal),
                                             CType(.OuterDim.BWL, Decimal),
                                             CType(.OuterDim.TWT, Decimal),
                                             CType(.OuterDim.TWL, Decimal),
                                             CType(.OuterDim.BElev, Decimal),
                                             CType(.OuterDim.TElev, Decimal),
                                             0.4D,
                                             0.4D,
                                             2,
                                             0D,
                                             0D,
                                             False,
                                             normal,
                                             0D,
                                             dash,
                                             0D,
                                             0D,
                                             0D,
                                             0D,
                                             bodySlopeNode,
                                             bodySlopeTranWidth,
                                             bodySlopeTranHeight,
                                             bodySlopeLongWidth,
                                             bodySlopeLongHeight,
                                             Nothing,
                                             Not AppGlobals.ViewModel.WithRedundants)

                    Catch ex As Exception
                        ' Failures here are only logged. The message box is not shown, and
                        ' PanelPattern and Render are left unchanged, unlike for tower panels.
                        ResetGhostBodySlope(Panel, ex)
                        Dim msg As String = String.Format(ErrorExtensionGen, Panel.ID, Panel.PanelPattern, ResourceStrings.aV(), ResourceStrings.aV(), ex.Message)
                        AppGlobals.LoggerFor(ResourceStrings.MI()).Error(ex, msg)
                    End Try

                End With


            End If
        Next

    End Sub
#End Region


End Class
End Namespace
