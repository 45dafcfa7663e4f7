Imports My.Resources.Resource

Imports System.Math
Imports System.Net.Mime.MediaTypeNames

Imports Tekla.Structures.Model
Imports Tekla.Structures.Geometry3d
Imports Tekla.Structures.Model.Operations
Imports Tekla.Structures
Imports TSG = Tekla.Structures.Geometry3d

Imports AlreTor.PatDialogGeometry
Imports AlreTor
Imports AlreTor.Pat_Enums
Imports BelneRex
Imports MemberTopology

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow
    ''' <summary>
    ''' Rebuilds the left and right inner panel grids that sit on top of TP. A failure on one side
    ''' is reported and logged, and the method still goes on to the other side and the redraw.
    ''' </summary>
    Private Sub UpdateInnerPanels(ByVal TP As MainViewModel.PanelGrid, ByVal BP As MainViewModel.SlopeGrid,
                                  Optional ByVal RefreshDrawingNow As Boolean = True)
        Dim CorrespondingHInMainG As Decimal
        With TP
            If .WithLeftIP Then
                If .LeftIPHeight > 0 Then
                    .LeftIPGrid.ClearPanelObjects()
                    .LeftIPGrid.BaseWidthX = .TopWidthX

                    ' UnequalPeak holds "<offset> Left" or "<offset> Right". InStr is non-zero on
                    ' a match, and "Left" is tested first. For this panel, "300 Left" gives 600,
                    ' and "300 Right" with TopWidthX 1000 gives 2 * (1000 - 300) = 1400.
                    If InStr(TP.UnequalPeak, "Left") Then
                        .LeftIPGrid.BaseWidthX = 2 * Split(TP.UnequalPeak, " ")(0)
                    ElseIf InStr(TP.UnequalPeak, "Right") Then
                        .LeftIPGrid.BaseWidthX = 2 * (.TopWidthX - Split(TP.UnequalPeak, " ")(0))
                    End If

                    .LeftIPGrid.BaseWidthY = .TopWidthY
                    .LeftIPGrid.BaseHeightZ = .TopHeightZ
                    If .LeftIPWidth <> "Max" Then
                        ' LeftIPWidth is a half width, so it is doubled here.
                        .LeftIPGrid.TopWidthX = 2 * .LeftIPWidth
                    ' With a "Max" width and an unequal peak, the top width extends TP's taper
                    ' upward over the IP height. It reduces to IPBase - (TPBase - IPBase) *
                    ' IPHeight / PanelHeight, e.g. 1000 - (2000 - 1000) * 2000 / 4000 = 500.
                    ElseIf .UnequalPeak <> "None" Then
                        'BECAUSE UNEQUALPEAK IS MUTUALLY EXCLUSIVE WITH SLOPED STRUCTURES, THIS CONDITION CAN NOT BE TRUE IF SLOPED STRUCTURES ARE USED
                        'COMPUTE THE HEIGHT CORRESPONDING TO THE CURRENT
                        CorrespondingHInMainG = CDec(.LeftIPHeight + .PanelHeight)
                        'THEREFORE BELOW LOGIC ALSO COVERS THE CASE WHEN LEFTIPHEIGHT IS 0 ; BECAUSE IF LEFT IP IS NOT PRESENT , THEN LIPH=0.0, BUT LIP DIMS WRT BOTTOM PANEL WILL BE GIVEN AS ZERO TOO
                        .LeftIPGrid.TopWidthX = .LeftIPGrid.BaseWidthX + (((.BaseWidthX - .LeftIPGrid.BaseWidthX) * (.PanelHeight - CorrespondingHInMainG)) / .PanelHeight)
                    Else
                        'LOGIC FOR HANDLING SLOPING STRUCTURES
                        CorrespondingHInMainG = CDec(.LeftIPHeight + .CumulativeHeightInSlope + .PanelHeight)
                        ' Linear interpolation of BP's web width at height CorrespondingHInMainG,
                        ' e.g. top 500, bottom 3000, height 10000, H 8000 gives 500 + 2500 * 2000
                        ' / 10000 = 1000.
                        .LeftIPGrid.TopWidthX = BP.TopWebThickness + ((BP.BottomWebThickness - BP.TopWebThickness) * (BP.Height - CorrespondingHInMainG) / BP.Height)
                    End If

                    'ALL PANELS SHOULD HAVE A ZERO WIDTHY AT TOP
                    .LeftIPGrid.TopWidthY = 0
                    .LeftIPGrid.TopHeightZ = .LeftIPGrid.BaseHeightZ + .LeftIPHeight

                    'IF P7P4 IS NOT ACTIVE OR WITH MORE THAN 2 NODES, P4H & P7H become same due to form design automation.
                    Dim Zbbp4 As Decimal = If(.P4Height <> 0 Or (.P4Height = 0 And .BasicNodes.Count < 4), .PanelHeight - .P4Height, .PanelHeight - (.BasicNodes(3).z - .BaseHeightZ))

                    ' When P4Height is zero and BasicNodes has enough nodes, the P4 level comes
                    ' from node 3's z, measured from the panel base.
                    Try
                        ' The suffix keeps the left and right panel IDs apart within the same TP.
                        .LeftIPGrid.PanelID = .PanelID & RsMT
                        .LeftIPGrid.OuterDim = .OuterDim
                        .LeftIPGrid.CreateGeometry(.LeftIPName, My.Settings.DefLibPath, _
                                                   .LeftIPGrid.BaseWidthX, .LeftIPGrid.BaseWidthY, .LeftIPGrid.TopWidthX, .LeftIPGrid.TopWidthY, .LeftIPGrid.BaseHeightZ, .LeftIPGrid.TopHeightZ, _
                                                 0, 0, 0, 0, 0, False, RsMO, 0, 0, .P4Length, Zbbp4, 0, 0, RsMO, 0, 0, 0, 0, Nothing, Not AppGlobals.ViewModel.WithRedundants, False)
                        .LeftIPGrid.Render = True
                        Call RefreshInnerPanel(TP, PanelPositionEnum.LIP)
                    Catch ex As Exception
                        Dim msg As String = String.Format(RsMU, BP.ID, .ID, .LeftIPName, RsAE, RsAE, ex.Message)
                        AppGlobals.LoggerFor(RsMt).Error(ex, msg)
                        MsgBox(msg, vbCritical, RsMB)
                        ' Resetting the name and turning Render off keeps the failed panel out of
                        ' the redraw.
                        .LeftIPName = RsMO
                        .LeftIPGrid.Render = False
                    End Try

                Else
                    ' A non-positive height hides the panel without clearing its objects.
                    .LeftIPGrid.Render = False
                End If
            End If
            If .WithRightIP Then
                If .RightIPHeight > 0 Then
                    .RightIPGrid.ClearPanelObjects()
                    .RightIPGrid.BaseWidthX = .TopWidthX
                    If InStr(TP.UnequalPeak, "Right") Then
                        .RightIPGrid.BaseWidthX = 2 * Split(TP.UnequalPeak, " ")(0)
                    ElseIf InStr(TP.UnequalPeak, "Left") Then
                        .RightIPGrid.BaseWidthX = 2 * (.TopWidthX - Split(TP.UnequalPeak, " ")(0))
                    End If

                    .RightIPGrid.BaseWidthY = .TopWidthY
                    .RightIPGrid.BaseHeightZ = .TopHeightZ
                    If .RightIPWidth <> "Max" Then
                        .RightIPGrid.TopWidthX = 2 * .RightIPWidth
                    ElseIf .UnequalPeak <> "None" Then
                        'BECAUSE UNEQUALPEAK IS MUTUALLY EXCLUSIVE WITH SLOPED STRUCTURES, THIS CONDITION CAN NOT BE TRUE IF SLOPED STRUCTURES ARE USED
                        'COMPUTE THE HEIGHT CORRESPONDING TO THE CURRENT
                        CorrespondingHInMainG = CDec(.RightIPHeight + .PanelHeight)
                        'THEREFORE BELOW LOGIC ALSO COVERS THE CASE WHEN RIGHTIPHEIGHT IS 0 ; BECAUSE IF RIGHT IP IS NOT PRESENT , THEN RIPH=0.0, BUT RIP DIMS WRT BOTTOM PANEL WILL BE GIVEN AS ZERO TOO
                        .RightIPGrid.TopWidthX = .RightIPGrid.BaseWidthX + (((.BaseWidthX - .RightIPGrid.BaseWidthX) * (.PanelHeight - CorrespondingHInMainG)) / .PanelHeight)
                    Else
                        'LOGIC FOR HANDLING SLOPING STRUCTURES
                        CorrespondingHInMainG = CDec(.RightIPHeight + .CumulativeHeightInSlope + .PanelHeight)
                        .RightIPGrid.TopWidthX = BP.TopWebThickness + ((BP.BottomWebThickness - BP.TopWebThickness) * (BP.Height - CorrespondingHInMainG) / BP.Height)
                    End If

                    'ALL PANELS SHOULD HAVE A ZERO WIDTHY AT TOP
                    .RightIPGrid.TopWidthY = 0
                    .RightIPGrid.TopHeightZ = .RightIPGrid.BaseHeightZ + .RightIPHeight

                    Dim Zbbp4 As Decimal = If(.P4Height <> 0 Or (.P4Height = 0 And .BasicNodes.Count < 4), .PanelHeight - .P4Height, .PanelHeight - (.BasicNodes(3).z - .BaseHeightZ))

                    Try
                        .RightIPGrid.PanelID = .PanelID & RsMV
                        .RightIPGrid.OuterDim = .OuterDim
                        .RightIPGrid.CreateGeometry(.RightIPName, My.Settings.DefLibPath, .RightIPGrid.BaseWidthX, .RightIPGrid.BaseWidthY, .RightIPGrid.TopWidthX, .RightIPGrid.TopWidthY, .RightIPGrid.BaseHeightZ, .RightIPGrid.TopHeightZ, _
                                                 0, 0, 0, 0, 0, False, RsMO, 0, 0, .P4Length, Zbbp4, 0, 0, RsMO, 0, 0, 0, 0, Nothing, Not AppGlobals.ViewModel.WithRedundants, False)
                        .RightIPGrid.Render = True
                        Call RefreshInnerPanel(TP, PanelPositionEnum.RIP)
                    Catch ex As Exception
                        Dim msg As String = String.Format(RsMU, BP.ID, .ID, .RightIPName, RsAE, RsAE, ex.Message)
                        AppGlobals.LoggerFor(RsMt).Error(ex, msg)
                        MsgBox(msg, vbCritical, RsMB)
                        .RightIPName = RsMO
                        .RightIPGrid.Render = False
                    End Try

                    'FOR FLIPPING X
                    For i As Integer = 0 To .RightIPGrid.AllNodes.Count - 1
                        .RightIPGrid.AllNodes(i).x *= -1
                    Next

                Else
                    .RightIPGrid.Render = False
                End If
            End If
        End With
        ' The redraw runs once, after both sides. Pass False when updating several panels, then
        ' redraw once at the end.
        If RefreshDrawingNow Then RefreshDrawing(True, True)
    End Sub
End Class
End Namespace
