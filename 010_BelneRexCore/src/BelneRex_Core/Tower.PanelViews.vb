' Writes the drawing text for one tower view into a LineWriter, using format strings taken from
' StringTable. WritePanelInternalMembers first places the view in a grid cell, then takes one of
' two paths. Views whose name contains the GetText246 text are drawn from the five panels'
' BasicNodes, with WritePanelLabels markings. Other views look up a record whose SNum matches
' ViewName in the main panel, an IP panel, an arm or an IP arm. Members of the selected source are
' offset, projected with the record's angles and written as segments with group labels, plus
' mirrored copies driven by Symm and MultFactor. The method ends with a title or with view arrows;
' the view index found by the lookup and the arm end points from the marking code are shared by
' later steps, so the order of the blocks matters.
Imports ClosedXML.Excel
Imports AlreTor
Imports DecimalPoints
Imports Resources

Namespace BelneRex_Core
Partial Public Class Tower

#Region "Draw Tower"

    ''' <summary>
    ''' Writes one view into its grid cell. p is the panel being drawn and supplies the main view
    ''' records; q, r, s and t supply the left, right, back and front arms with their IP panels and
    ''' IP arms. Every path reads PanelPattern or PanelType of all five panels, so none may be
    ''' Nothing. ViewName selects the view, either by containing the GetText246 text or by matching
    ''' a view's SNum. SecondaryViewName then picks IP records (GetText286), arm records (GetText0)
    ''' or IP arm records (GetCachedString783). Most blocks run only for panels whose PanelPattern
    ''' differs from GetText169.
    ''' </summary>
    Private Sub WritePanelInternalMembers(ByVal p As Panel, ByVal q As Panel, ByVal r As Panel, ByVal s As Panel, ByVal t As Panel, ByVal ViewName As String, ByVal ViewNum As Integer, ByVal pAutoCadOp As LineWriter, Optional ByVal SecondaryViewName As String = "", Optional ByVal GridNum As Integer = 0, Optional ByVal OriginXOffset As Decimal = 0, Optional ByVal DrawMultipleViews As Boolean = False)
        ' Origin of this view's grid cell. Most written coordinates are this pair plus a
        ' coordinate relative to the view, so moving a whole view only needs these two values to
        ' change.
        Dim GridXOffset, GridYOffset As Decimal
        Dim arrow_orig_X, arrow_orig_Y, arrow_orig_Z As Decimal
        Dim arrow_end_X, arrow_end_Y, arrow_end_Z As Decimal
        ' These four groups hold either arm ends and steps read from BasicNodes (GetText246
        ' branch) or view-record points (lookup branch). The code near the end reads whichever set
        ' was filled, and unset ones stay 0.
        Dim left_orig_X, left_orig_Y, left_orig_Z, left_end_X, left_end_Y, left_end_Z As Decimal
        Dim right_orig_X, right_orig_Y, right_orig_Z, right_end_X, right_end_Y, right_end_Z As Decimal
        Dim back_orig_X, back_orig_Y, back_orig_Z, back_end_X, back_end_Y, back_end_Z As Decimal
        Dim front_orig_X, front_orig_Y, front_orig_Z, front_end_X, front_end_Y, front_end_Z As Decimal
        ' Projected 2D coordinates of the current member, relative to the cell origin; recomputed
        ' for every member and for every mirrored copy.
        Dim draw_orig_X, draw_orig_Y, draw_end_X, draw_end_Y As Decimal
        Dim left_step_X, left_step_Y, right_step_X, right_step_Y As Decimal
        Dim back_step_X, back_step_Y, front_step_X, front_step_Y As Decimal
        ' Member node coordinates scaled by 1000, rounded to 6 decimals and, outside GetText246
        ' views, made relative to the view's Point1.
        Dim node_orig_X, node_orig_Y, node_orig_Z, node_end_X, node_end_Y, node_end_Z As Decimal
        ' s1 to s4 start equal to GetText0 and change only in the GetText246 branch, set from each
        ' arm's IsInverted flag. The left, right, back and front arm member blocks test them: when
        ' one differs from GetText0, members are chosen by their Surface text containing it
        ' instead of by MemberViewCheck.
        Dim s1 As String = StringTable.GetText0()
        Dim s2 As String = StringTable.GetText0()
        Dim s3 As String = StringTable.GetText0()
        Dim s4 As String = StringTable.GetText0()

        ' Angles of the selected view, in the radians that Math.Sin and Math.Cos take. Each lookup
        ' branch sets only the angles its member block uses. The GetText246 branch sets none, so
        ' the projections there reduce to draw X = x and draw Y = y, because sin 0 = 0 and cos 0 =
        ' 1.
        Dim viewArrow As Decimal = 0D
        Dim ViewXAng As Decimal = 0D
        Dim ViewYAng As Decimal = 0D
        Dim ViewZAng As Decimal = 0D

        ' Index of the selected view record. A lookup loop leaves it at the first view whose SNum
        ' text equals ViewName, and later blocks read Views(i) of their own panel with this same
        ' index. In the GetText246 branch no lookup runs, so it stays 0.
        Dim i As Integer = 0
        Dim bln1 As Boolean
        ' MemberCount counts members written in a block so that the section header is written only
        ' after the first one. MemberCounter becomes 1 once a stepped-arm thickness marking is
        ' written, so each arm block writes at most one.
        Dim MemberCount As Integer
        Dim MemberCounter As Integer

        ' A GridNum of 0 means the caller gave no separate cell, so the view number doubles as the
        ' cell number.
        If GridNum = 0 Then GridNum = ViewNum

        ' Column placement: the part in the inner parentheses is (GridNum - 1) mod ViewColumns,
        ' the zero-based column. Example: ViewColumns = 3 and GridNum = 5 give 4 - 3 * (4 \ 3) =
        ' 1, so the factor is 3 + 1.5 = 4.5. With MaxHalfBaseWidthX = 2000 and MaxHalfBaseWidthY =
        ' 1500 the cell X is 1500 + 9000 = 10500. Each further column adds 1.5 *
        ' MaxHalfBaseWidthX.
        GridXOffset = MaxHalfBaseWidthY + MaxHalfBaseWidthX * (3 + ((GridNum - 1) - ViewColumns * ((GridNum - 1) \ ViewColumns)) * 1.5)
        ' OriginXOffset shifts the whole grid sideways after the column is chosen; the default 0
        ' leaves the layout unchanged.
        GridXOffset = GridXOffset + OriginXOffset
        ' Row placement: (GridNum - 1) \ ViewColumns is the zero-based row, and each row moves the
        ' cell down by half of _scaleFactor. Example: with ViewColumns = 3, GridNum 1 to 3 give
        ' 0.9 * _scaleFactor, and GridNum 5 gives (0.9 - 0.5) * _scaleFactor = 0.4 * _scaleFactor.
        GridYOffset = _scaleFactor * (0.9 - ((GridNum - 1) \ ViewColumns) * 0.5)

        ' When several views share one drawing and this is a GetText246 view, AddArmOrigin
        ' receives the left and right arms with this cell's origin before anything is written.
        ' Only arms whose panel pattern differs from GetText169 are passed.
        If DrawMultipleViews AndAlso InStr(ViewName, StringTable.GetText246()) > 0 Then
            If Not q Is Nothing AndAlso q.PanelPattern <> StringTable.GetText169() Then
                AddArmOrigin(q.LeftArm, GridXOffset, GridYOffset)
            End If
            If Not r Is Nothing AndAlso r.PanelPattern <> StringTable.GetText169() Then
                AddArmOrigin(r.RightArm, GridXOffset, GridYOffset)
            End If
        End If

        ' Branch for views whose name contains GetText246. Coordinates come from the panels'
        ' BasicNodes scaled by 1000 and rounded to 6 decimals, and no view record is looked up.
        ' WritePanelLabels writes markings placed 600 (or 1300) away from the relevant node, with
        ' 500 or -500 and 1 or -1 passed on.
        If InStr(ViewName, StringTable.GetText246()) <> 0 Then

            ' The arrow origin is the reference corner for every marking in this branch. It is
            ' BasicNodes(0) when PanelType equals GetText246 or the view is GetCachedString777,
            ' and BasicNodes(1) otherwise. Example: a node x of -2.5 becomes -2500.
            If p.PanelType = StringTable.GetText246() Or ViewName = StringTable.GetCachedString777() Then
                arrow_orig_X = Math.Round(p.BasicNodes(0).x * 1000, 6)
                arrow_orig_Y = Math.Round(p.BasicNodes(0).y * 1000, 6)
                arrow_orig_Z = Math.Round(p.BasicNodes(0).z * 1000, 6)
            Else
                arrow_orig_X = Math.Round(p.BasicNodes(1).x * 1000, 6)
                arrow_orig_Y = Math.Round(p.BasicNodes(1).y * 1000, 6)
                arrow_orig_Z = Math.Round(p.BasicNodes(1).z * 1000, 6)
            End If

            ' When t's pattern is GetText169, one marking spans the panel along X, 600 below the
            ' arrow origin. Its far end is GridXOffset - arrow_orig_X, the mirror of the origin.
            ' The exception is PanelType GetText260 in view GetCachedString777: there the double
            ' negation puts the far end at GridXOffset + BasicNodes(2).x * 1000. Example:
            ' arrow_orig_X = -4000 spans GridXOffset - 4000 to GridXOffset + 4000.
            If t.PanelPattern = StringTable.GetText169() Then
                WritePanelLabels(pAutoCadOp, GridXOffset + arrow_orig_X, (GridYOffset + arrow_orig_Y) - 600 _
                , GridXOffset - If(p.PanelType = StringTable.GetText260() And ViewName = StringTable.GetCachedString777(), -Math.Round(p.BasicNodes(2).x * 1000, 6), arrow_orig_X) _
                , (GridYOffset + arrow_orig_Y) - 600, 500, GridYOffset + arrow_orig_Y, GridYOffset + arrow_orig_Y, 1, False, True, StringTable.CachedText493())
            End If

            ' The same rule along Y when q's pattern is GetText169. The marking runs 600 left of
            ' the arrow origin, from its Y to the mirrored Y. For PanelType GetText260 in view
            ' GetCachedString777 it runs to GridYOffset + BasicNodes(3).y * 1000 instead.
            If q.PanelPattern = StringTable.GetText169() Then
                WritePanelLabels(pAutoCadOp, (GridXOffset + arrow_orig_X) - 600, GridYOffset + arrow_orig_Y _
                                , (GridXOffset + arrow_orig_X) - 600, GridYOffset - If(p.PanelType = StringTable.GetText260() And ViewName = StringTable.GetCachedString777(), -Math.Round(p.BasicNodes(3).y * 1000, 6), arrow_orig_Y) _
                                , 500, GridXOffset + arrow_orig_X, GridXOffset + arrow_orig_X, 1, True, False, StringTable.CachedText493())
            End If
            ' Left arm markings. The left_end_* and left_step_* values set here are reused later:
            ' the right arm copies them when it mirrors the left arm, and the GetText246 tail
            ' places its view marker at left_end_X and left_end_Z.
            If q.PanelPattern <> StringTable.GetText169() Then

                ' s1 records which of two surface texts applies to an inverted or upright left
                ' arm; the left arm member block uses it to pick members by Surface.
                s1 = If(q.LeftArm.IsInverted, StringTable.GetCachedString781(), StringTable.GetCachedString782())

                ' BasicNodes(2) serves as the arm's outer end. Its Z is kept for the view marker
                ' written at the end of the GetText246 path.
                left_end_X = Math.Round(q.LeftArm.BasicNodes(2).x * 1000, 6)
                left_end_Y = Math.Round(q.LeftArm.BasicNodes(2).y * 1000, 6)
                left_end_Z = Math.Round(q.LeftArm.BasicNodes(2).z * 1000, 6)

                ' Stepped arms (PanelType containing CachedText571) have a step node between root
                ' and end: BasicNodes(4) when inverted, BasicNodes(3) otherwise. The arm is then
                ' marked in two pieces along X, end to step and step to arrow origin, both 600
                ' below the arrow origin. The rolled case writes a single piece instead.
                If InStr(q.LeftArm.PanelType, StringTable.CachedText571()) <> 0 Then
                    If q.LeftArm.IsInverted Then
                        left_step_X = Math.Round(q.LeftArm.BasicNodes(4).x * 1000, 6)
                        left_step_Y = Math.Round(q.LeftArm.BasicNodes(4).y * 1000, 6)
                    Else
                        left_step_X = Math.Round(q.LeftArm.BasicNodes(3).x * 1000, 6)
                        left_step_Y = Math.Round(q.LeftArm.BasicNodes(3).y * 1000, 6)
                    End If

                    'Left Arm is a Stepped Arm so draw it accordinagly

                    WritePanelLabels(pAutoCadOp, GridXOffset + left_end_X, (GridYOffset + arrow_orig_Y) - 600, GridXOffset + left_step_X, (GridYOffset + arrow_orig_Y) - 600 _
                        , 500, GridYOffset + left_end_Y, GridYOffset + left_step_Y, 1, False, True, StringTable.CachedText493())

                    ' Second stepped piece, from the step to the arrow origin at the same height,
                    ' so the two pieces together cover end to origin.
                    WritePanelLabels(pAutoCadOp, GridXOffset + left_step_X, (GridYOffset + arrow_orig_Y) - 600, GridXOffset + arrow_orig_X, (GridYOffset + arrow_orig_Y) - 600 _
                         , 500, GridYOffset + left_step_Y, GridYOffset + arrow_orig_Y, 1, False, True, StringTable.CachedText493())

                    'Draw the Marking for Left Arm Outer Slope of Stepped Arm
                    If Not q.LeftArm.IsInverted And q.LeftArm.OArmSlope.SlopeBotWidth <> q.LeftArm.EndWidth _
                        OrElse q.LeftArm.IsInverted And q.LeftArm.OArmSlope.SlopeTopWidth <> q.LeftArm.EndWidth Then
                        ' The outer slope marking is written only when the slope width on the
                        ' arm's outer side differs from EndWidth: SlopeBotWidth for an upright
                        ' arm, SlopeTopWidth for an inverted one. VB evaluates Not before And and
                        ' And before OrElse, so each side of the OrElse pairs one inversion state
                        ' with its width test. The marking is vertical, 1300 left of the arm end,
                        ' spanning step Y to -step Y.
                        WritePanelLabels(pAutoCadOp, (GridXOffset + left_end_X) - 1300, GridYOffset + left_step_Y _
                        , (GridXOffset + left_end_X) - 1300, GridYOffset - left_step_Y, 500, GridXOffset + left_step_X, GridXOffset + left_step_X _
                        , 1, True, False, StringTable.CachedText493())
                    End If

                Else
                    'Left Arm is of Rolled Type so Draw it accordingly 
                    WritePanelLabels(pAutoCadOp, GridXOffset + left_end_X, (GridYOffset + arrow_orig_Y) - 600, GridXOffset + arrow_orig_X _
                        , (GridYOffset + arrow_orig_Y) - 600, 500, GridYOffset + left_end_Y, GridYOffset + arrow_orig_Y, 1, False, True, StringTable.CachedText493())

                End If

                ' Second left marking, on the mirrored side 600 above -arrow_orig_Y. It runs from
                ' the arm end to the cell's centre line X = GridXOffset, passing -500 and False
                ' where the upper markings pass 500 and True.
                WritePanelLabels(pAutoCadOp, GridXOffset + left_end_X, (GridYOffset - arrow_orig_Y) + 600, GridXOffset, _
                                                (GridYOffset - arrow_orig_Y) + 600, -500, GridYOffset - left_end_Y, GridYOffset - arrow_orig_Y, 1, False, False, StringTable.CachedText493())

                'Draw the Marking for the Left LandSide of the Arm 
                If InStr(q.LeftArm.PanelType, StringTable.CachedText618()) <> 0 Then
                    ' Arms whose PanelType contains CachedText618 get a vertical marking 600 left
                    ' of the arm end, from the end Y to its mirror -end Y.
                    WritePanelLabels(pAutoCadOp, (GridXOffset + left_end_X) - 600, GridYOffset + left_end_Y _
                        , (GridXOffset + left_end_X) - 600, GridYOffset - left_end_Y _
                        , 500, GridXOffset + left_end_X, GridXOffset + left_end_X, 1, True, False, StringTable.CachedText493())
                End If

            End If

            ' Right arm markings, built like the left ones but mirrored in X: they start from
            ' -arrow_orig_X, and their side offsets are +600 and +1300.
            If r.PanelPattern <> StringTable.GetText169() Then
                s2 = If(r.RightArm.IsInverted, StringTable.GetCachedString781(), StringTable.GetCachedString782())
                ' When r has a left cross arm flagged SameArm, the right arm is the left arm
                ' mirrored, so its end and step are the negated left values. This depends on the
                ' left arm block above having run. If q's pattern is GetText169 the left values
                ' are still 0, and right_end_Z is never set in this path.
                If r.WithLeftCrossArm AndAlso r.LeftArm.SameArm Then
                    right_end_X = -left_end_X
                    right_end_Y = -left_end_Y

                    right_step_X = -left_step_X
                    right_step_Y = -left_step_Y
                Else
                    ' Otherwise the right arm's own nodes are read the same way as the left arm's:
                    ' end from BasicNodes(2), step from BasicNodes(4) or BasicNodes(3) by
                    ' inversion.
                    right_end_X = Math.Round(r.RightArm.BasicNodes(2).x * 1000, 6)
                    right_end_Y = Math.Round(r.RightArm.BasicNodes(2).y * 1000, 6)
                    right_end_Z = Math.Round(r.RightArm.BasicNodes(2).z * 1000, 6)

                    If InStr(r.RightArm.PanelType, StringTable.CachedText571()) <> 0 Then
                        If r.RightArm.IsInverted Then
                            right_step_X = Math.Round(r.RightArm.BasicNodes(4).x * 1000, 6)
                            right_step_Y = Math.Round(r.RightArm.BasicNodes(4).y * 1000, 6)
                        Else
                            right_step_X = Math.Round(r.RightArm.BasicNodes(3).x * 1000, 6)
                            right_step_Y = Math.Round(r.RightArm.BasicNodes(3).y * 1000, 6)
                        End If
                    End If
                End If

                ' The stepped test reads r.RightArm.PanelType even when the coordinates were
                ' mirrored from the left arm. A mirrored right arm is therefore still drawn as
                ' stepped or rolled according to its own PanelType.
                If InStr(r.RightArm.PanelType, StringTable.CachedText571()) <> 0 Then

                    ' Draw the Right Arm if Stepped

                    WritePanelLabels(pAutoCadOp, GridXOffset - arrow_orig_X, (GridYOffset + arrow_orig_Y) - 600, GridXOffset + right_step_X, (GridYOffset + arrow_orig_Y) - 600 _
                    , 500, GridYOffset + arrow_orig_Y, GridYOffset + right_step_Y, 1, False, True, StringTable.CachedText493())

                    ' Second stepped piece, from the step to the arm end, at the same height 600
                    ' below the arrow origin as the first.
                    WritePanelLabels(pAutoCadOp, GridXOffset + right_step_X, (GridYOffset + arrow_orig_Y) - 600, GridXOffset + right_end_X, (GridYOffset + arrow_orig_Y) - 600 _
                        , 500, GridYOffset + right_step_Y, GridYOffset + right_end_Y, 1, False, True, StringTable.CachedText493())
                    ' Draw the Marking for Right Arm Outer Slope of the Stepped Rt Arm
                    If Not r.RightArm.IsInverted And r.RightArm.OArmSlope.SlopeBotWidth <> r.RightArm.EndWidth _
                        OrElse r.RightArm.IsInverted And r.RightArm.OArmSlope.SlopeTopWidth <> r.RightArm.EndWidth Then
                        ' Mirrored outer slope marking: 1300 right of the arm end, passing -500
                        ' where the left arm passes 500. The width test matches the left arm's.
                        WritePanelLabels(pAutoCadOp, (GridXOffset + right_end_X) + 1300, GridYOffset + right_step_Y _
                                                        , (GridXOffset + right_end_X) + 1300, GridYOffset - right_step_Y, -500, GridXOffset + right_step_X, GridXOffset + right_step_X _
                                                        , 1, True, False, StringTable.CachedText493())
                    End If
                Else
                    ' Draw the Right Arm of the Rolled Type

                    WritePanelLabels(pAutoCadOp, GridXOffset - arrow_orig_X, (GridYOffset + arrow_orig_Y) - 600, GridXOffset + right_end_X _
                        , (GridYOffset + arrow_orig_Y) - 600, 500, GridYOffset + arrow_orig_Y, GridYOffset + right_end_Y _
                        , 1, False, True, StringTable.CachedText493())

                End If

                ' Lower right marking from the cell centre line to the arm end, 600 above
                ' -arrow_orig_Y, matching the left arm's lower marking from the other side.
                WritePanelLabels(pAutoCadOp, GridXOffset, (GridYOffset - arrow_orig_Y) + 600, GridXOffset + right_end_X, (GridYOffset - arrow_orig_Y) + 600 _
                , -500, GridYOffset - arrow_orig_Y, GridYOffset - right_end_Y _
                , 1, False, False, StringTable.CachedText493())

                ' CachedText618 tip marking for the right arm, 600 right of its end, passing -500.
                If InStr(r.RightArm.PanelType, StringTable.CachedText618()) <> 0 Then
                    WritePanelLabels(pAutoCadOp, (GridXOffset + right_end_X) + 600, GridYOffset + right_end_Y _
                         , (GridXOffset + right_end_X) + 600, GridYOffset - right_end_Y _
                         , -500, GridXOffset + right_end_X, GridXOffset + right_end_X _
                         , 1, True, False, StringTable.CachedText493())
                End If
            End If

            ' Back arm markings are turned a quarter turn from the left and right ones. The arm
            ' runs along Y, so its pieces are vertical, 600 left of the arrow origin, while its
            ' slope and tip markings are horizontal.
            If s.PanelPattern <> StringTable.GetText169() Then
                s3 = If(s.BackArm.IsInverted, StringTable.GetCachedString781(), StringTable.GetCachedString782())

                ' back_end_* and back_step_* are reused when the front arm mirrors the back arm.
                ' The title position at the end of the GetText246 path reads the back arm's
                ' BasicNodes(2).y again on its own.
                back_end_X = Math.Round(s.BackArm.BasicNodes(2).x * 1000, 6)
                back_end_Y = Math.Round(s.BackArm.BasicNodes(2).y * 1000, 6)
                back_end_Z = Math.Round(s.BackArm.BasicNodes(2).z * 1000, 6)

                ' Stepped back arm: two vertical pieces, from -arrow_orig_Y to the step Y and from
                ' the step Y to the end Y, 600 left of the arrow origin.
                If InStr(s.BackArm.PanelType, StringTable.CachedText571()) <> 0 Then
                    If s.BackArm.IsInverted Then
                        back_step_X = Math.Round(s.BackArm.BasicNodes(4).x * 1000, 6)
                        back_step_Y = Math.Round(s.BackArm.BasicNodes(4).y * 1000, 6)
                    Else
                        back_step_X = Math.Round(s.BackArm.BasicNodes(3).x * 1000, 6)
                        back_step_Y = Math.Round(s.BackArm.BasicNodes(3).y * 1000, 6)
                    End If

                    ' The back arm is of Stepped Type so draw it accordingly

                    WritePanelLabels(pAutoCadOp, (GridXOffset + arrow_orig_X) - 600, GridYOffset - arrow_orig_Y, (GridXOffset + arrow_orig_X) - 600 _
                         , GridYOffset + back_step_Y, 500, GridXOffset + arrow_orig_X, GridXOffset + back_step_X, 1, True, False, StringTable.CachedText493())

                    ' Second back piece, from the step Y to the end Y, on the same vertical line
                    ' as the first.
                    WritePanelLabels(pAutoCadOp, (GridXOffset + arrow_orig_X) - 600, GridYOffset + back_step_Y, (GridXOffset + arrow_orig_X) - 600 _
                   , GridYOffset + back_end_Y, 500, GridXOffset + back_step_X, GridXOffset + back_end_X, 1, True, False, StringTable.CachedText493())

                    ' Draw the Marking for Back Arm Outer Slope of Stepped Back Arm
                    If Not s.BackArm.IsInverted And s.BackArm.OArmSlope.SlopeBotWidth <> s.BackArm.EndWidth _
                       OrElse s.BackArm.IsInverted And s.BackArm.OArmSlope.SlopeTopWidth <> s.BackArm.EndWidth Then
                        ' Outer slope marking for the back arm: horizontal, 1300 above the arm
                        ' end, from step X to -step X. It uses the same width test as the other
                        ' arms.
                        WritePanelLabels(pAutoCadOp, GridXOffset + back_step_X, (GridYOffset + back_end_Y) + 1300, GridXOffset - back_step_X, (GridYOffset + back_end_Y) + 1300 _
                           , -500, GridYOffset + back_end_Y, GridYOffset + back_end_Y, 1, False, False, StringTable.CachedText493())
                    End If
                Else
                    'The BackArm Is Rolled Type So Draw It Accordingly

                    WritePanelLabels(pAutoCadOp, (GridXOffset + arrow_orig_X) - 600, GridYOffset - arrow_orig_Y, (GridXOffset + arrow_orig_X) - 600 _
                     , GridYOffset + back_end_Y, 500, GridXOffset + arrow_orig_X, GridXOffset + back_end_X, 1, True, False, StringTable.CachedText493())

                End If

                ' Mirrored back marking 600 right of -arrow_orig_X, from the cell centre line Y =
                ' GridYOffset to the end Y; -1 is passed where the upper markings pass 1.
                WritePanelLabels(pAutoCadOp, (GridXOffset + -arrow_orig_X) + 600, GridYOffset _
                   , (GridXOffset + -arrow_orig_X) + 600, GridYOffset + back_end_Y, -500, GridXOffset + -arrow_orig_X, GridXOffset + -back_end_X, -1, True, False, StringTable.CachedText493())

                ' Back arm tip marking for CachedText618: horizontal, 600 above the end, from end
                ' X to -end X.
                If InStr(s.BackArm.PanelType, StringTable.CachedText618()) <> 0 Then
                    WritePanelLabels(pAutoCadOp, GridXOffset + back_end_X, (GridYOffset + back_end_Y) + 600 _
                                    , GridXOffset - back_end_X, (GridYOffset + back_end_Y) + 600 _
                                    , -500, GridYOffset + back_end_Y, GridYOffset + back_end_Y, -1, False, False, StringTable.CachedText493())
                End If
            End If

            ' Front arm markings mirror the back arm's in Y. Their pieces run from the end Y
            ' toward arrow_orig_Y, and the slope and tip markings sit 1300 and 600 below the end
            ' rather than above it.
            If t.PanelPattern <> StringTable.GetText169() Then

                s4 = If(t.FrontArm.IsInverted, StringTable.GetCachedString781(), StringTable.GetCachedString782())

                ' Mirrored copy of the back arm when t has a back cross arm flagged SameArm. It
                ' relies on the back arm block above having filled back_end_* and back_step_*.
                If t.WithBackCrossArm AndAlso t.BackArm.SameArm Then
                    front_end_X = -back_end_X
                    front_end_Y = -back_end_Y

                    front_step_X = -back_step_X
                    front_step_Y = -back_step_Y
                Else

                    front_end_X = Math.Round(t.FrontArm.BasicNodes(2).x * 1000, 6)
                    front_end_Y = Math.Round(t.FrontArm.BasicNodes(2).y * 1000, 6)
                    front_end_Z = Math.Round(t.FrontArm.BasicNodes(2).z * 1000, 6)

                    If InStr(t.FrontArm.PanelType, StringTable.CachedText571()) <> 0 Then
                        If t.FrontArm.IsInverted Then
                            front_step_X = Math.Round(t.FrontArm.BasicNodes(4).x * 1000, 6)
                            front_step_Y = Math.Round(t.FrontArm.BasicNodes(4).y * 1000, 6)
                        Else
                            front_step_X = Math.Round(t.FrontArm.BasicNodes(3).x * 1000, 6)
                            front_step_Y = Math.Round(t.FrontArm.BasicNodes(3).y * 1000, 6)
                        End If
                    End If
                End If

                ' The stepped test reads the front arm's own PanelType, even for a mirrored arm.
                If InStr(t.FrontArm.PanelType, StringTable.CachedText571()) <> 0 Then

                    'Draw the FrontArm of the STEPPED Type

                    WritePanelLabels(pAutoCadOp, (GridXOffset + arrow_orig_X) - 600, GridYOffset + front_end_Y, (GridXOffset + arrow_orig_X) - 600 _
                    , GridYOffset + front_step_Y, 500, GridXOffset + front_end_X, GridXOffset + front_step_X _
                    , 1, True, False, StringTable.CachedText493())

                    WritePanelLabels(pAutoCadOp, (GridXOffset + arrow_orig_X) - 600, GridYOffset + front_step_Y, (GridXOffset + arrow_orig_X) - 600 _
                        , GridYOffset + arrow_orig_Y, 500, GridXOffset + front_step_X, GridXOffset + arrow_orig_X, 1, True, False, StringTable.CachedText493())

                    'Draw the Marking for Front Arm Outer Slope of Stepped Front Arm

                    If Not t.FrontArm.IsInverted And t.FrontArm.OArmSlope.SlopeBotWidth <> t.FrontArm.EndWidth _
                       OrElse t.FrontArm.IsInverted And t.FrontArm.OArmSlope.SlopeTopWidth <> t.FrontArm.EndWidth Then

                        ' Front outer slope marking: horizontal, 1300 below the arm end, from step
                        ' X to -step X. It passes 500 and True where the back arm passes -500 and
                        ' False.
                        WritePanelLabels(pAutoCadOp, GridXOffset + front_step_X, (GridYOffset + front_end_Y) - 1300, GridXOffset - front_step_X, (GridYOffset + front_end_Y) - 1300 _
                            , 500, GridYOffset + front_end_Y, GridYOffset + front_end_Y, 1, False, True, StringTable.CachedText493())
                    End If
                Else
                    'Draw the FrontArm Of the ROLLED Type

                    WritePanelLabels(pAutoCadOp, (GridXOffset + arrow_orig_X) - 600, GridYOffset + front_end_Y, (GridXOffset + arrow_orig_X) - 600 _
                                , GridYOffset + arrow_orig_Y, 500, GridXOffset + front_end_X, GridXOffset + arrow_orig_X, 1, True, False, StringTable.CachedText493())
                End If

                ' Mirrored front marking 600 right of -arrow_orig_X, from the end Y to the centre
                ' line Y = GridYOffset.
                WritePanelLabels(pAutoCadOp, (GridXOffset + -arrow_orig_X) + 600, GridYOffset + front_end_Y _
                    , (GridXOffset + -arrow_orig_X) + 600, GridYOffset, -500, GridXOffset + -front_end_X, GridXOffset + -arrow_orig_X, -1, True, False, StringTable.CachedText493())

                If InStr(t.FrontArm.PanelType, StringTable.CachedText618()) <> 0 Then
                    ' Front tip marking for CachedText618, horizontal and 600 below the arm end.
                    WritePanelLabels(pAutoCadOp, GridXOffset + front_end_X, (GridYOffset + front_end_Y) - 600 _
                                        , GridXOffset - front_end_X, (GridYOffset + front_end_Y) - 600 _
                                        , 500, GridYOffset + front_end_Y, GridYOffset + front_end_Y, 1, False, True, StringTable.CachedText493())
                End If
            End If
        ElseIf p.PanelPattern <> StringTable.GetText169() Then
            'Multple Arm Section Draw Here Instead
            For i = 0 To p.Views.Count - 1
                ' Linear search comparing CStr(SNum) with ViewName. Exit For leaves i at the first
                ' match, so duplicated SNum values resolve to the earliest view.
                If CStr(p.Views(i).SNum) = ViewName Then Exit For
            Next

            ' AngleStartPoint and AngleEndPoint are copied as stored, without the 1000 scale used
            ' for member nodes. They define the line along which the view arrow is placed at the
            ' end.
            arrow_orig_X = p.Views(i).AngleStartPoint.x
            arrow_orig_Y = p.Views(i).AngleStartPoint.y
            arrow_orig_Z = p.Views(i).AngleStartPoint.z

            arrow_end_X = p.Views(i).AngleEndPoint.x
            arrow_end_Y = p.Views(i).AngleEndPoint.y
            arrow_end_Z = p.Views(i).AngleEndPoint.z

            ' Main panel views supply XAng and ZAng for the member projection; ViewYAng stays 0.
            ViewXAng = p.Views(i).XAng
            ViewZAng = p.Views(i).ZAng
            viewArrow = p.Views(i).ViewArrowAng

        ElseIf q.PanelPattern <> StringTable.GetText169() And SecondaryViewName = StringTable.GetText286() Then
            'Case Left IP
            For i = 0 To q.LeftIP.Views.Count - 1
                ' Left IP lookup: the same search over q.LeftIP.Views. It keeps the full 3D start
                ' and end points and the X and Z angles.
                If CStr(q.LeftIP.Views(i).SNum) = ViewName Then Exit For
            Next

            left_orig_X = q.LeftIP.Views(i).AngleStartPoint.x
            left_orig_Y = q.LeftIP.Views(i).AngleStartPoint.y
            left_orig_Z = q.LeftIP.Views(i).AngleStartPoint.z

            left_end_X = q.LeftIP.Views(i).AngleEndPoint.x
            left_end_Y = q.LeftIP.Views(i).AngleEndPoint.y
            left_end_Z = q.LeftIP.Views(i).AngleEndPoint.z

            ViewXAng = q.LeftIP.Views(i).XAng
            ViewZAng = q.LeftIP.Views(i).ZAng
            viewArrow = q.LeftIP.Views(i).ViewArrowAng

        ElseIf r.PanelPattern <> StringTable.GetText169() And SecondaryViewName = StringTable.GetText286() Then
            'case Right IP
            For i = 0 To r.RightIP.Views.Count - 1
                If CStr(r.RightIP.Views(i).SNum) = ViewName Then Exit For
            Next

            ' Right-side records have their X negated, which puts the right IP's view line on the
            ' mirrored side of the centre line; Y and Z keep their sign.
            right_orig_X = -1 * r.RightIP.Views(i).AngleStartPoint.x
            right_orig_Y = r.RightIP.Views(i).AngleStartPoint.y
            right_orig_Z = r.RightIP.Views(i).AngleStartPoint.z

            right_end_X = -1 * r.RightIP.Views(i).AngleEndPoint.x
            right_end_Y = r.RightIP.Views(i).AngleEndPoint.y
            right_end_Z = r.RightIP.Views(i).AngleEndPoint.z

            ViewXAng = r.RightIP.Views(i).XAng
            ViewZAng = r.RightIP.Views(i).ZAng
            viewArrow = r.RightIP.Views(i).ViewArrowAng

        ElseIf q.PanelPattern <> StringTable.GetText169() And SecondaryViewName = StringTable.GetText0() Then
            'case Lt Arm
            For i = 0 To q.LeftArm.Views.Count - 1
                ' Left arm views only need X, Z and the Y angle, because the arm blocks rotate
                ' about Y and take node Y directly as drawing Y.
                If CStr(q.LeftArm.Views(i).SNum) = ViewName Then Exit For
            Next

            left_orig_X = q.LeftArm.Views(i).AngleStartPoint.x
            left_orig_Z = q.LeftArm.Views(i).AngleStartPoint.z

            left_end_X = q.LeftArm.Views(i).AngleEndPoint.x
            left_end_Z = q.LeftArm.Views(i).AngleEndPoint.z

            ViewYAng = q.LeftArm.Views(i).YAng
            viewArrow = q.LeftArm.Views(i).ViewArrowAng

        ElseIf r.PanelPattern <> StringTable.GetText169() And SecondaryViewName = StringTable.GetText0() Then
            'Case Rt Arm
            For i = 0 To r.RightArm.Views.Count - 1
                If CStr(r.RightArm.Views(i).SNum) = ViewName Then Exit For
            Next

            ' Right arm: X is negated as for the right IP, and only YAng is read.
            right_orig_X = -1 * r.RightArm.Views(i).AngleStartPoint.x
            right_orig_Z = r.RightArm.Views(i).AngleStartPoint.z

            right_end_X = -1 * r.RightArm.Views(i).AngleEndPoint.x
            right_end_Z = r.RightArm.Views(i).AngleEndPoint.z

            ViewYAng = r.RightArm.Views(i).YAng
            viewArrow = r.RightArm.Views(i).ViewArrowAng

        ElseIf s.PanelPattern <> StringTable.GetText169() And SecondaryViewName = StringTable.GetText0() Then
            'Case  Back Arm
            For i = 0 To s.BackArm.Views.Count - 1
                If CStr(s.BackArm.Views(i).SNum) = ViewName Then Exit For
            Next

            ' Back arm: the view line comes from Y and Z, with Y negated, and the X angle,
            ' matching the back arm block's rotation about X.
            back_orig_Y = -1 * s.BackArm.Views(i).AngleStartPoint.y
            back_orig_Z = s.BackArm.Views(i).AngleStartPoint.z

            back_end_Y = -1 * s.BackArm.Views(i).AngleEndPoint.y
            back_end_Z = s.BackArm.Views(i).AngleEndPoint.z

            ViewXAng = s.BackArm.Views(i).XAng
            viewArrow = s.BackArm.Views(i).ViewArrowAng

        ElseIf t.PanelPattern <> StringTable.GetText169() And SecondaryViewName = StringTable.GetText0() Then
            'case FrontArm
            For i = 0 To t.FrontArm.Views.Count - 1
                If CStr(t.FrontArm.Views(i).SNum) = ViewName Then Exit For
            Next

            ' Front arm: Y keeps its sign (the factor 1 changes nothing), unlike the negated back
            ' arm.
            front_orig_Y = 1 * t.FrontArm.Views(i).AngleStartPoint.y
            front_orig_Z = t.FrontArm.Views(i).AngleStartPoint.z

            front_end_Y = 1 * t.FrontArm.Views(i).AngleEndPoint.y
            front_end_Z = t.FrontArm.Views(i).AngleEndPoint.z

            ViewXAng = t.FrontArm.Views(i).XAng
            viewArrow = t.FrontArm.Views(i).ViewArrowAng
        ElseIf q.PanelPattern <> StringTable.GetText169() And SecondaryViewName = StringTable.GetCachedString783() Then
            'case Lt IParm
            For i = 0 To q.LeftIP_Arm.Views.Count - 1
                If CStr(q.LeftIP_Arm.Views(i).SNum) = ViewName Then Exit For
            Next

            ' Left IP arm: full points and the X and Z angles, as for the left IP.
            left_orig_X = q.LeftIP_Arm.Views(i).AngleStartPoint.x
            left_orig_Y = q.LeftIP_Arm.Views(i).AngleStartPoint.y
            left_orig_Z = q.LeftIP_Arm.Views(i).AngleStartPoint.z

            left_end_X = q.LeftIP_Arm.Views(i).AngleEndPoint.x
            left_end_Y = q.LeftIP_Arm.Views(i).AngleEndPoint.y
            left_end_Z = q.LeftIP_Arm.Views(i).AngleEndPoint.z

            ViewXAng = q.LeftIP_Arm.Views(i).XAng
            ViewZAng = q.LeftIP_Arm.Views(i).ZAng
            viewArrow = q.LeftIP_Arm.Views(i).ViewArrowAng

        ElseIf r.PanelPattern <> StringTable.GetText169() And SecondaryViewName = StringTable.GetCachedString783() Then
            'case Rt IParm
            For i = 0 To r.RightIP_Arm.Views.Count - 1
                If CStr(r.RightIP_Arm.Views(i).SNum) = ViewName Then Exit For
            Next

            ' The right IP arm lookup reads XAng, ZAng and ViewArrowAng, as the right IP and left
            ' IP arm lookups do.
            right_orig_X = -1 * r.RightIP_Arm.Views(i).AngleStartPoint.x
            right_orig_Y = r.RightIP_Arm.Views(i).AngleStartPoint.y
            right_orig_Z = r.RightIP_Arm.Views(i).AngleStartPoint.z

            ' X is negated as in the other right-side lookups.
            right_end_X = -1 * r.RightIP_Arm.Views(i).AngleEndPoint.x
            right_end_Y = r.RightIP_Arm.Views(i).AngleEndPoint.y
            right_end_Z = r.RightIP_Arm.Views(i).AngleEndPoint.z

            ViewXAng = r.RightIP_Arm.Views(i).XAng
            ViewZAng = r.RightIP_Arm.Views(i).ZAng
            viewArrow = r.RightIP_Arm.Views(i).ViewArrowAng

        ElseIf s.PanelPattern <> StringTable.GetText169() And SecondaryViewName = StringTable.GetCachedString783() Then
            'Case  Back IParm
            For i = 0 To s.BackIP_Arm.Views.Count - 1
                If CStr(s.BackIP_Arm.Views(i).SNum) = ViewName Then Exit For
            Next

            ' Back IP arm: Y is negated, and the Z and Y angles are read instead of Z and X. The
            ' back IP arm member block accordingly projects with ViewYAng where the other IP
            ' blocks use ViewXAng.
            back_orig_X = s.BackIP_Arm.Views(i).AngleStartPoint.x
            back_orig_Y = -1 * s.BackIP_Arm.Views(i).AngleStartPoint.y
            back_orig_Z = s.BackIP_Arm.Views(i).AngleStartPoint.z

            back_end_X = s.BackIP_Arm.Views(i).AngleEndPoint.x
            back_end_Y = -1 * s.BackIP_Arm.Views(i).AngleEndPoint.y
            back_end_Z = s.BackIP_Arm.Views(i).AngleEndPoint.z

            ViewZAng = s.BackIP_Arm.Views(i).ZAng
            ViewYAng = s.BackIP_Arm.Views(i).YAng
            viewArrow = s.BackIP_Arm.Views(i).ViewArrowAng

        ElseIf t.PanelPattern <> StringTable.GetText169() And SecondaryViewName = StringTable.GetCachedString783() Then
            'case FrontIParm
            For i = 0 To t.FrontIP_Arm.Views.Count - 1
                If CStr(t.FrontIP_Arm.Views(i).SNum) = ViewName Then Exit For
            Next

            ' Front IP arm: same as the back IP arm, except that Y keeps its sign.
            front_orig_X = t.FrontIP_Arm.Views(i).AngleStartPoint.x
            front_orig_Y = 1 * t.FrontIP_Arm.Views(i).AngleStartPoint.y
            front_orig_Z = t.FrontIP_Arm.Views(i).AngleStartPoint.z

            front_end_X = t.FrontIP_Arm.Views(i).AngleEndPoint.x
            front_end_Y = 1 * t.FrontIP_Arm.Views(i).AngleEndPoint.y
            front_end_Z = t.FrontIP_Arm.Views(i).AngleEndPoint.z

            ViewZAng = t.FrontIP_Arm.Views(i).ZAng
            ViewYAng = t.FrontIP_Arm.Views(i).YAng
            viewArrow = t.FrontIP_Arm.Views(i).ViewArrowAng
        End If

        ' Group names already labelled in this call, kept apart by member direction. The main
        ' panel member loop checks them before writing a label.
        Dim s11 As New List(Of String)
        Dim s21 As New List(Of String)

        ' Main panel members are written whenever p's pattern differs from GetText169, in
        ' GetText246 views and looked-up views alike.
        If p.PanelPattern <> StringTable.GetText169() Then
            MemberCount = 0
            Dim MemberCollection As List(Of Pat_Member)

            ' InStr returns a position, so this Or chain mixes Boolean and Integer and acts
            ' bitwise. The result is nonzero, hence true, when ViewName contains GetText246 or
            ' PanelType contains GetText165, GetText338 or GetText168. Those cases use the full
            ' Members list. Other panels use QuadSubMembers when BodySlopeNode differs from
            ' GetText0, and QuadMembers otherwise.
            If InStr(ViewName, StringTable.GetText246()) > 0 _
                Or InStr(p.PanelType, StringTable.GetText165()) Or InStr(p.PanelType, StringTable.GetText338()) Or InStr(p.PanelType, StringTable.GetText168()) Then
                MemberCollection = p.Members
            Else
                MemberCollection = If(p.BodySlopeNode <> StringTable.GetText0(), p.QuadSubMembers, p.QuadMembers)
            End If

            ' For a PanelType containing GetText338 in the view named GetCachedString899 (never a
            ' GetText246 view), DSymmMembers replaces whichever list was chosen. InStr And a
            ' Boolean is nonzero only when both hold. AndAlso keeps p.Views(i) from being read in
            ' GetText246 views.
            If InStr(ViewName, StringTable.GetText246()) = 0 AndAlso _
                (InStr(p.PanelType, StringTable.GetText338()) And p.Views(i).Name = StringTable.GetCachedString899()) Then
                MemberCollection = p.DSymmMembers
            End If

            For j As Integer = 0 To MemberCollection.Count - 1
                ' A member is written if its Surface contains ViewName or, outside GetText246
                ' views, if MemberViewCheck reports its two nodes as lying in view i. AndAlso
                ' binds tighter than OrElse, and its short circuit again skips p.Views(i) in
                ' GetText246 views.
                If InStr(MemberCollection(j).Surface, ViewName) <> 0 OrElse InStr(ViewName, StringTable.GetText246()) = 0 AndAlso p.Views(i).MemberViewCheck(MemberCollection(j).StartNode, MemberCollection(j).EndNode) Then
                    MemberCount = MemberCount + 1

                    ' Special case for surface GetCachedString902 members whose MClass contains
                    ' GetText361, in the views named GetCachedString900 or GetCachedString901.
                    ' Such a member is drawn from the view's Point1 to Point2, or to Point3 when
                    ' MemDirection equals CachedText383, not from its own nodes. Its start is 0
                    ' because coordinates are relative to Point1.
                    If InStr(ViewName, StringTable.GetText246()) = 0 AndAlso ((p.Views(i).Name = StringTable.GetCachedString900() _
                       Or p.Views(i).Name = StringTable.GetCachedString901()) And MemberCollection(j).Surface = StringTable.GetCachedString902() _
                       And InStr(MemberCollection(j).MClass, StringTable.GetText361())) Then
                        node_orig_X = 0
                        node_orig_Y = 0
                        node_orig_Z = 0
                        If MemberCollection(j).MemDirection <> StringTable.CachedText383() Then
                            ' Each coordinate is scaled and rounded before subtracting. Example:
                            ' Point1.x = 1.2 and Point2.x = 3.7 give 3700 - 1200 = 2500.
                            node_end_X = Math.Round(p.Views(i).Point2.x * 1000, 6) - Math.Round(p.Views(i).Point1.x * 1000, 6)
                            node_end_Y = Math.Round(p.Views(i).Point2.y * 1000, 6) - Math.Round(p.Views(i).Point1.y * 1000, 6)
                            node_end_Z = Math.Round(p.Views(i).Point2.z * 1000, 6) - Math.Round(p.Views(i).Point1.z * 1000, 6)
                        Else
                            node_end_X = Math.Round(p.Views(i).Point3.x * 1000, 6) - Math.Round(p.Views(i).Point1.x * 1000, 6)
                            node_end_Y = Math.Round(p.Views(i).Point3.y * 1000, 6) - Math.Round(p.Views(i).Point1.y * 1000, 6)
                            node_end_Z = Math.Round(p.Views(i).Point3.z * 1000, 6) - Math.Round(p.Views(i).Point1.z * 1000, 6)
                        End If
                    Else
                        ' Ordinary members: node coordinates are scaled by 1000, rounded, then
                        ' made relative to the view's Point1 so the view is drawn about its own
                        ' origin. GetText246 views subtract nothing and keep tower coordinates.
                        node_orig_X = Math.Round(MemberCollection(j).StartNode.x * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(p.Views(i).Point1.x * 1000, 6), 0D)
                        node_orig_Y = Math.Round(MemberCollection(j).StartNode.y * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(p.Views(i).Point1.y * 1000, 6), 0D)
                        node_orig_Z = Math.Round(MemberCollection(j).StartNode.z * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(p.Views(i).Point1.z * 1000, 6), 0D)

                        node_end_X = Math.Round(MemberCollection(j).EndNode.x * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(p.Views(i).Point1.x * 1000, 6), 0D)
                        node_end_Y = Math.Round(MemberCollection(j).EndNode.y * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(p.Views(i).Point1.y * 1000, 6), 0D)
                        node_end_Z = Math.Round(MemberCollection(j).EndNode.z * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(p.Views(i).Point1.z * 1000, 6), 0D)
                    End If

                    ' Projection: rotate by ViewZAng in the XY plane, then tilt by ViewXAng,
                    ' mixing in Z. Example: node (1000, 0, 500) with ViewZAng = 0 and ViewXAng =
                    ' π/2 gives draw X = 1000 and draw Y = 500 * 1 + 0 * 0 = 500. With both angles
                    ' 0 it gives (1000, 0), the plain XY view.
                    draw_orig_X = node_orig_X * Math.Cos(ViewZAng) - node_orig_Y * Math.Sin(ViewZAng)
                    draw_orig_Y = node_orig_Z * Math.Sin(ViewXAng) + (node_orig_X * Math.Sin(ViewZAng) + node_orig_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)
                    draw_end_X = node_end_X * Math.Cos(ViewZAng) - node_end_Y * Math.Sin(ViewZAng)
                    draw_end_Y = node_end_Z * Math.Sin(ViewXAng) + (node_end_X * Math.Sin(ViewZAng) + node_end_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)

                    ' For PanelType GetText319, LegCorner mirrors the projected segment: 1 negates
                    ' X, 3 negates Y, 4 negates both, and any other value leaves it as is. The
                    ' arrow angle is negated for corners 1 and 4 further down to match the X flip.
                    If p.PanelType = StringTable.GetText319() Then
                        If p.LegCorner = 1 Then
                            draw_orig_X = -draw_orig_X
                            draw_end_X = -draw_end_X
                        ElseIf p.LegCorner = 3 Then
                            draw_orig_Y = -draw_orig_Y
                            draw_end_Y = -draw_end_Y
                        ElseIf p.LegCorner = 4 Then
                            draw_orig_X = -draw_orig_X
                            draw_orig_Y = -draw_orig_Y
                            draw_end_X = -draw_end_X
                            draw_end_Y = -draw_end_Y
                        End If
                    End If

                    ' Before each member, a line is written from the GetCachedString758 format.
                    ' Its argument is GetCachedString752 joined to the member's MClass with every
                    ' GetCachedString753 removed, and GetCachedString756 is appended after
                    ' formatting.
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString758(), StringTable.GetCachedString752() & MemberCollection(j).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0())) & StringTable.GetCachedString756())
                    ' Outside GetText246 views the projected segment is written here. Inside them,
                    ' the MultFactor branches further down write the member together with its
                    ' mirrored copies.
                    If Not ViewName.Contains(StringTable.GetText246()) Then
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + draw_orig_Y, GridXOffset + draw_end_X, GridYOffset + draw_end_Y))
                        ' Label test: Or is evaluated after both And terms. A label is written
                        ' when MemDirection differs from CachedText383 and GroupName is not in
                        ' s11, or when MemDirection differs from CachedText381 and GroupName is
                        ' not in s21. The name then goes into s11 if MemDirection differs from
                        ' CachedText383, or otherwise into s21 if it differs from CachedText381.
                        If MemberCollection(j).MemDirection <> StringTable.CachedText383() And Not s11.Contains(MemberCollection(j).GroupName) _
                            Or MemberCollection(j).MemDirection <> StringTable.CachedText381() And Not s21.Contains(MemberCollection(j).GroupName) Then
                            ' The label sits at the segment midpoint, turned by the angle from
                            ' Pat_Math.GetSlopeAngleDegrees(dy, dx). Example: projected ends (0,
                            ' 0) and (2000, 1000) put it at GridXOffset + 1000, GridYOffset + 500,
                            ' with dy = 1000 and dx = 2000.
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + draw_orig_X + GridXOffset + draw_end_X) / 2, (GridYOffset + draw_orig_Y + GridYOffset + draw_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(draw_end_Y - draw_orig_Y, draw_end_X - draw_orig_X), MemberCollection(j).GroupName))
                            If MemberCollection(j).MemDirection <> StringTable.CachedText383() Then
                                s11.Add(MemberCollection(j).GroupName)
                            ElseIf MemberCollection(j).MemDirection <> StringTable.CachedText381() Then
                                s21.Add(MemberCollection(j).GroupName)
                            End If
                        End If

                        ' Extra copies for PanelType containing GetText165, GetText338 or
                        ' GetText168, using the same bitwise Or test as above. On a long-direction
                        ' panel, a symmetric member (Symm = GetText164) is redrawn with node Y
                        ' negated before projection, mirroring it across the X axis. Otherwise, a
                        ' member with MultFactor 2 is redrawn with node X negated. Neither copy
                        ' gets its own label.
                        If InStr(p.PanelType, StringTable.GetText165()) Or InStr(p.PanelType, StringTable.GetText338()) Or InStr(p.PanelType, StringTable.GetText168()) Then
                            If p.IsLongDirection And MemberCollection(j).Symm = StringTable.GetText164() Then
                                ' The "- -" subtracts a negated Y, so this is the projection
                                ' formula with y replaced by -y.
                                draw_orig_X = node_orig_X * Math.Cos(ViewZAng) - -node_orig_Y * Math.Sin(ViewZAng)
                                draw_orig_Y = node_orig_Z * Math.Sin(ViewXAng) + (node_orig_X * Math.Sin(ViewZAng) + -node_orig_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)
                                draw_end_X = node_end_X * Math.Cos(ViewZAng) - -node_end_Y * Math.Sin(ViewZAng)
                                draw_end_Y = node_end_Z * Math.Sin(ViewXAng) + (node_end_X * Math.Sin(ViewZAng) + -node_end_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)

                                'Draw Symmetical Member If its Longitude Member in Plan View
                                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + draw_orig_Y, GridXOffset + draw_end_X, GridYOffset + draw_end_Y))
                            ElseIf Not p.IsLongDirection And MemberCollection(j).MultFactor = 2 Then
                                'Draw Symmetrical Member if its Transverse Diagional in Plan View
                                draw_orig_X = -node_orig_X * Math.Cos(ViewZAng) - node_orig_Y * Math.Sin(ViewZAng)
                                draw_orig_Y = node_orig_Z * Math.Sin(ViewXAng) + (-node_orig_X * Math.Sin(ViewZAng) + node_orig_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)
                                draw_end_X = -node_end_X * Math.Cos(ViewZAng) - node_end_Y * Math.Sin(ViewZAng)
                                draw_end_Y = node_end_Z * Math.Sin(ViewXAng) + (-node_end_X * Math.Sin(ViewZAng) + node_end_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)

                                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + draw_orig_Y, GridXOffset + draw_end_X, GridYOffset + draw_end_Y))
                            End If

                        End If
                        ' After the first written member, the section header is written:
                        ' GetCachedString769, then GetCachedString903, centred on GridXOffset and
                        ' 200 below the lower end of that member. Example: projected Y values 300
                        ' and -1200 put it at GridYOffset - 1400.
                        If MemberCount = 1 Then
                            ' For Section 
                            pAutoCadOp.WriteLine(StringTable.GetCachedString769())
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString903(), GridXOffset, (GridYOffset + Math.Min(draw_orig_Y, draw_end_Y)) - 200, ViewNum, ViewNum))
                        End If
                    ElseIf MemberCollection(j).MultFactor = 3 Then

                        'For Section in Dwg
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + node_orig_Y, GridXOffset + node_end_X, GridYOffset + node_end_Y))

                        ' In GetText246 views no view angles are set, so draw_orig_X equals
                        ' node_orig_X unless the GetText319 corner flip negated it. These branches
                        ' therefore mix draw and node values. The label rule is the same as in the
                        ' non-GetText246 branch. MultFactor 3 draws the member and one copy with
                        ' both coordinates negated, a half turn about the cell origin.
                        If MemberCollection(j).MemDirection <> StringTable.CachedText383() And Not s11.Contains(MemberCollection(j).GroupName) _
                            Or MemberCollection(j).MemDirection <> StringTable.CachedText381() And Not s21.Contains(MemberCollection(j).GroupName) Then
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + draw_orig_X + GridXOffset + node_end_X) / 2, (GridYOffset + node_orig_Y + GridYOffset + node_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(node_end_Y - node_orig_Y, node_end_X - draw_orig_X), MemberCollection(j).GroupName))
                            If MemberCollection(j).MemDirection <> StringTable.CachedText383() Then
                                s11.Add(MemberCollection(j).GroupName)
                            ElseIf MemberCollection(j).MemDirection <> StringTable.CachedText381() Then
                                s21.Add(MemberCollection(j).GroupName)
                            End If
                        End If

                        'For Actual Dwg the Section is merely for representation only

                        If Not (ViewName = StringTable.GetCachedString777() And p.PanelType = StringTable.GetText260()) Then
                            ' Copy through the cell origin, with both X and Y times -1. It is
                            ' skipped for PanelType GetText260 in view GetCachedString777, which
                            ' gets only the member itself.
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X * -1, GridYOffset + node_orig_Y * -1, GridXOffset + node_end_X * -1, GridYOffset + node_end_Y * -1))
                        End If

                    ElseIf MemberCollection(j).MultFactor = 2 Then
                        ' MultFactor 2 draws the member plus a copy with X negated. A symmetric
                        ' member (Symm = GetText164) adds copies with Y negated and with both
                        ' negated, four segments in all. Only the first segment can receive a
                        ' label.
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + node_orig_Y, GridXOffset + node_end_X, GridYOffset + node_end_Y))
                        If MemberCollection(j).MemDirection <> StringTable.CachedText383() And Not s11.Contains(MemberCollection(j).GroupName) _
                            Or MemberCollection(j).MemDirection <> StringTable.CachedText381() And Not s21.Contains(MemberCollection(j).GroupName) Then
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + draw_orig_X + GridXOffset + node_end_X) / 2, (GridYOffset + node_orig_Y + GridYOffset + node_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(node_end_Y - node_orig_Y, node_end_X - draw_orig_X), MemberCollection(j).GroupName))
                            If MemberCollection(j).MemDirection <> StringTable.CachedText383() Then
                                s11.Add(MemberCollection(j).GroupName)
                            ElseIf MemberCollection(j).MemDirection <> StringTable.CachedText381() Then
                                s21.Add(MemberCollection(j).GroupName)
                            End If
                        End If

                        'For Actual Dwg the Section is merely for representation only

                        If Not (ViewName = StringTable.GetCachedString777() And p.PanelType = StringTable.GetText260()) Then
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X * -1, GridYOffset + node_orig_Y, GridXOffset + node_end_X * -1, GridYOffset + node_end_Y))
                            If MemberCollection(j).Symm = StringTable.GetText164() Then
                                'if its Symmetrical Face Member Draw It Accrodingly 
                                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + node_orig_Y * -1, GridXOffset + node_end_X, GridYOffset + node_end_Y * -1))
                                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X * -1, GridYOffset + node_orig_Y * -1, GridXOffset + node_end_X * -1, GridYOffset + node_end_Y * -1))
                            End If
                        End If
                    ElseIf MemberCollection(j).MultFactor = 1 Then
                        ' MultFactor 1 draws the member and, for a symmetric member, one copy with
                        ' Y negated. Members with any other MultFactor write only their MClass
                        ' line in GetText246 views.
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + node_orig_Y, GridXOffset + node_end_X, GridYOffset + node_end_Y))

                        If MemberCollection(j).MemDirection <> StringTable.CachedText383() And Not s11.Contains(MemberCollection(j).GroupName) _
                            Or MemberCollection(j).MemDirection <> StringTable.CachedText381() And Not s21.Contains(MemberCollection(j).GroupName) Then
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + draw_orig_X + GridXOffset + node_end_X) / 2, (GridYOffset + node_orig_Y + GridYOffset + node_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(node_end_Y - node_orig_Y, node_end_X - draw_orig_X), MemberCollection(j).GroupName))

                            If MemberCollection(j).MemDirection <> StringTable.CachedText383() Then
                                s11.Add(MemberCollection(j).GroupName)
                            ElseIf MemberCollection(j).MemDirection <> StringTable.CachedText381() Then
                                s21.Add(MemberCollection(j).GroupName)
                            End If
                        End If

                        ' The GetText260 and GetCachedString777 exception also applies to this
                        ' copy.
                        If MemberCollection(j).Symm = StringTable.GetText164() AndAlso Not (ViewName = StringTable.GetCachedString777() And p.PanelType = StringTable.GetText260()) Then
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + node_orig_Y * -1, GridXOffset + node_end_X, GridYOffset + node_end_Y * -1))
                        End If

                    End If
                End If
            Next
        End If

        ' Left IP members, written when SecondaryViewName is GetText286. Members are selected only
        ' by MemberViewCheck on q.LeftIP.Views(i), with i taken from the lookup, and coordinates
        ' are relative to that view's Point1. Each included member gets its own label; s11 and s21
        ' are not consulted here.
        If q.PanelPattern <> StringTable.GetText169() And SecondaryViewName = StringTable.GetText286() Then
            'Case q IpView (Lt IPView)
            MemberCount = 0
            Dim t1 As Pat_Panel = q.LeftIP
            For j As Integer = 0 To t1.Members.Count - 1
                If t1.Views(i).MemberViewCheck(t1.Members(j).StartNode, t1.Members(j).EndNode) Then
                    MemberCount = MemberCount + 1
                    node_orig_X = Math.Round(t1.Members(j).StartNode.x * 1000, 6) - Math.Round(t1.Views(i).Point1.x * 1000, 6)
                    node_orig_Y = Math.Round(t1.Members(j).StartNode.y * 1000, 6) - Math.Round(t1.Views(i).Point1.y * 1000, 6)
                    node_orig_Z = Math.Round(t1.Members(j).StartNode.z * 1000, 6) - Math.Round(t1.Views(i).Point1.z * 1000, 6)

                    node_end_X = Math.Round(t1.Members(j).EndNode.x * 1000, 6) - Math.Round(t1.Views(i).Point1.x * 1000, 6)
                    node_end_Y = Math.Round(t1.Members(j).EndNode.y * 1000, 6) - Math.Round(t1.Views(i).Point1.y * 1000, 6)
                    node_end_Z = Math.Round(t1.Members(j).EndNode.z * 1000, 6) - Math.Round(t1.Views(i).Point1.z * 1000, 6)

                    ' Same Z-then-X projection as the main panel members, using the angles from
                    ' the left IP lookup.
                    draw_orig_X = node_orig_X * Math.Cos(ViewZAng) - node_orig_Y * Math.Sin(ViewZAng)
                    draw_orig_Y = node_orig_Z * Math.Sin(ViewXAng) + (node_orig_X * Math.Sin(ViewZAng) + node_orig_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)

                    draw_end_X = node_end_X * Math.Cos(ViewZAng) - node_end_Y * Math.Sin(ViewZAng)
                    draw_end_Y = node_end_Z * Math.Sin(ViewXAng) + (node_end_X * Math.Sin(ViewZAng) + node_end_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)

                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString758(), StringTable.GetCachedString752() & t1.Members(j).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0())) & StringTable.GetCachedString756())
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + draw_orig_Y, GridXOffset + draw_end_X, GridYOffset + draw_end_Y))
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + draw_orig_X + GridXOffset + draw_end_X) / 2, (GridYOffset + draw_orig_Y + GridYOffset + draw_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(draw_end_Y - draw_orig_Y, draw_end_X - draw_orig_X), t1.Members(j).GroupName))
                    ' A symmetric member gets one extra, unlabelled segment with node Y negated
                    ' before projection, its mirror across the X axis.
                    If t1.Members(j).Symm = StringTable.GetText164() Then
                        draw_orig_X = node_orig_X * Math.Cos(ViewZAng) - -node_orig_Y * Math.Sin(ViewZAng)
                        draw_orig_Y = node_orig_Z * Math.Sin(ViewXAng) + (node_orig_X * Math.Sin(ViewZAng) + -node_orig_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)

                        draw_end_X = node_end_X * Math.Cos(ViewZAng) - -node_end_Y * Math.Sin(ViewZAng)
                        draw_end_Y = node_end_Z * Math.Sin(ViewXAng) + (node_end_X * Math.Sin(ViewZAng) + -node_end_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + draw_orig_Y, GridXOffset + draw_end_X, GridYOffset + draw_end_Y))
                    End If
                    ' The header follows the first included member, 200 below its lower projected
                    ' end.
                    If MemberCount = 1 Then
                        ' For Section 
                        pAutoCadOp.WriteLine(StringTable.GetCachedString769())
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString903(), GridXOffset, (GridYOffset + Math.Min(draw_orig_Y, draw_end_Y)) - 200, ViewNum, ViewNum))
                    End If
                End If
            Next
        End If

        ' Right IP members follow the same steps as the left IP block, reading r.RightIP. The view
        ' line's X was negated in the lookup, but member nodes here keep their sign.
        If r.PanelPattern <> StringTable.GetText169() And SecondaryViewName = StringTable.GetText286() Then
            'case r IpView (Rt IPView)
            MemberCount = 0
            Dim t1 As Pat_Panel = r.RightIP
            For j As Integer = 0 To t1.Members.Count - 1
                If t1.Views(i).MemberViewCheck(t1.Members(j).StartNode, t1.Members(j).EndNode) Then
                    MemberCount = MemberCount + 1
                    node_orig_X = Math.Round(t1.Members(j).StartNode.x * 1000, 6) - Math.Round(t1.Views(i).Point1.x * 1000, 6)
                    node_orig_Y = Math.Round(t1.Members(j).StartNode.y * 1000, 6) - Math.Round(t1.Views(i).Point1.y * 1000, 6)
                    node_orig_Z = Math.Round(t1.Members(j).StartNode.z * 1000, 6) - Math.Round(t1.Views(i).Point1.z * 1000, 6)

                    node_end_X = Math.Round(t1.Members(j).EndNode.x * 1000, 6) - Math.Round(t1.Views(i).Point1.x * 1000, 6)
                    node_end_Y = Math.Round(t1.Members(j).EndNode.y * 1000, 6) - Math.Round(t1.Views(i).Point1.y * 1000, 6)
                    node_end_Z = Math.Round(t1.Members(j).EndNode.z * 1000, 6) - Math.Round(t1.Views(i).Point1.z * 1000, 6)

                    draw_orig_X = node_orig_X * Math.Cos(ViewZAng) - node_orig_Y * Math.Sin(ViewZAng)
                    draw_orig_Y = node_orig_Z * Math.Sin(ViewXAng) + (node_orig_X * Math.Sin(ViewZAng) + node_orig_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)

                    draw_end_X = node_end_X * Math.Cos(ViewZAng) - node_end_Y * Math.Sin(ViewZAng)
                    draw_end_Y = node_end_Z * Math.Sin(ViewXAng) + (node_end_X * Math.Sin(ViewZAng) + node_end_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)

                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString758(), StringTable.GetCachedString752() & t1.Members(j).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0())) & StringTable.GetCachedString756())
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + draw_orig_Y, GridXOffset + draw_end_X, GridYOffset + draw_end_Y))
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + draw_orig_X + GridXOffset + draw_end_X) / 2, (GridYOffset + draw_orig_Y + GridYOffset + draw_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(draw_end_Y - draw_orig_Y, draw_end_X - draw_orig_X), t1.Members(j).GroupName))

                    If t1.Members(j).Symm = StringTable.GetText164() Then
                        draw_orig_X = node_orig_X * Math.Cos(ViewZAng) - -node_orig_Y * Math.Sin(ViewZAng)
                        draw_orig_Y = node_orig_Z * Math.Sin(ViewXAng) + (node_orig_X * Math.Sin(ViewZAng) + -node_orig_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)

                        draw_end_X = node_end_X * Math.Cos(ViewZAng) - -node_end_Y * Math.Sin(ViewZAng)
                        draw_end_Y = node_end_Z * Math.Sin(ViewXAng) + (node_end_X * Math.Sin(ViewZAng) + -node_end_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)

                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + draw_orig_Y, GridXOffset + draw_end_X, GridYOffset + draw_end_Y))
                    End If
                    If MemberCount = 1 Then
                        ' For Section 
                        pAutoCadOp.WriteLine(StringTable.GetCachedString769())
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString903(), GridXOffset, (GridYOffset + Math.Min(draw_orig_Y, draw_end_Y)) - 200, ViewNum, ViewNum))
                    End If
                End If
            Next
        End If

        ' Left arm members, written when SecondaryViewName is GetText0. Node Y becomes drawing Y
        ' directly, while X and Z are rotated about the Y axis into drawing X. In GetText246 views
        ' coordinates stay absolute; otherwise X and Z are made relative to Point1.
        If q.PanelPattern <> StringTable.GetText169() And SecondaryViewName = StringTable.GetText0() Then
            'Case Left Arm (Lt Arm )
            MemberCount = 0
            MemberCounter = 0
            Dim t1 As Pat_Arm = q.LeftArm
            For j As Integer = 0 To t1.Members.Count - 1
                bln1 = False
                ' Member choice: if s1 differs from GetText0 (it can only change in the GetText246
                ' branch), a member is taken when its Surface contains s1. Otherwise
                ' MemberViewCheck on the looked-up view decides.
                If s1 <> StringTable.GetText0() Then
                    If InStr(t1.Members(j).Surface, s1) <> 0 Then bln1 = True
                Else
                    bln1 = t1.Views(i).MemberViewCheck(t1.Members(j).StartNode, t1.Members(j).EndNode)
                End If
                If bln1 Then
                    MemberCount = MemberCount + 1
                    node_orig_X = Math.Round(t1.Members(j).StartNode.x * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(t1.Views(i).Point1.x * 1000, 6), 0D)
                    ' Y is not made relative to Point1, so the arm keeps its Y about the cell
                    ' centre line, and the symmetric copy is drawn by negating that Y.
                    node_orig_Y = Math.Round(t1.Members(j).StartNode.y * 1000, 6)
                    node_orig_Z = Math.Round(t1.Members(j).StartNode.z * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(t1.Views(i).Point1.z * 1000, 6), 0D)

                    node_end_X = Math.Round(t1.Members(j).EndNode.x * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(t1.Views(i).Point1.x * 1000, 6), 0D)
                    node_end_Y = Math.Round(t1.Members(j).EndNode.y * 1000, 6)
                    node_end_Z = Math.Round(t1.Members(j).EndNode.z * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(t1.Views(i).Point1.z * 1000, 6), 0D)

                    ' Rotation about the Y axis: draw X = z sin(YAng) + x cos(YAng). Example: YAng
                    ' = 0 gives draw X = x; x = 0, z = 1000 and YAng = π/6 give 500.
                    draw_orig_X = node_orig_Z * Math.Sin(ViewYAng) + node_orig_X * Math.Cos(ViewYAng)
                    draw_end_X = node_end_Z * Math.Sin(ViewYAng) + node_end_X * Math.Cos(ViewYAng)

                    ' Thickness marking for a stepped arm, written only in the view named
                    ' GetText284 and at most once per call (MemberCounter). It goes on the member
                    ' whose start or end node equals the view's Point1 within 0.00002 in node
                    ' units (0.02 after the 1000 scale). It spans that node's Y to its mirror -Y,
                    ' 600 left of the node.
                    If InStr(t1.PanelType, StringTable.CachedText571()) And ViewName = StringTable.GetText284() And MemberCounter = 0 Then
                        ' The start node is tested first; the marking is drawn at whichever end
                        ' matches, using that end's projected X.
                        If t1.Views(i).Point1.IsEqual(t1.Members(j).StartNode, 0.00002D) Then
                            MemberCounter = 1
                            ' Draw the Marking for Stepped Arm Bottom Thickness
                            WritePanelLabels(pAutoCadOp, (GridXOffset + draw_orig_X) - 600, GridYOffset + node_orig_Y _
                               , (GridXOffset + draw_orig_X) - 600, GridYOffset - node_orig_Y _
                               , 500, GridXOffset + draw_orig_X, GridXOffset + draw_orig_X _
                               , 1, True, False, StringTable.CachedText493())
                        ElseIf t1.Views(i).Point1.IsEqual(t1.Members(j).EndNode, 0.00002D) Then
                            MemberCounter = 1
                            'to Draw the Thickness Marking for stepped Left Arm Top 
                            WritePanelLabels(pAutoCadOp, (GridXOffset + draw_end_X) - 600, GridYOffset + node_end_Y _
                               , (GridXOffset + draw_end_X) - 600, GridYOffset - node_end_Y _
                               , 500, GridXOffset + draw_end_X, GridXOffset + draw_end_X _
                               , 1, True, False, StringTable.CachedText493())
                        End If
                    End If

                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString758(), StringTable.GetCachedString752() & t1.Members(j).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0())) & StringTable.GetCachedString756())
                    ' Outside GetText246 views: segment, label, a labelled Y-mirrored copy for
                    ' symmetric members, and the header after the first member, 200 below that
                    ' member's start Y. The label slope takes differences of offset values, so the
                    ' grid offsets cancel and it equals the member's own dy and dx.
                    If InStr(ViewName, StringTable.GetText246()) = 0 Then
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + node_orig_Y, GridXOffset + draw_end_X, GridYOffset + node_end_Y))
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + draw_orig_X + GridXOffset + draw_end_X) / 2, (GridYOffset + node_orig_Y + GridYOffset + node_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees((GridYOffset + node_end_Y) - (GridYOffset + node_orig_Y), (GridXOffset + draw_end_X) - (GridXOffset + draw_orig_X)), t1.Members(j).GroupName))
                        If t1.Members(j).Symm = StringTable.GetText164() Then
                            'If Symmetrical arm then Draw it accordingly
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + node_orig_Y * -1, GridXOffset + draw_end_X, GridYOffset + node_end_Y * -1))
                            ' The mirrored label's slope uses -end Y minus -start Y, the negated
                            ' dy, so the text follows the mirrored segment.
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + draw_orig_X + GridXOffset + draw_end_X) / 2, (GridYOffset + -node_orig_Y + GridYOffset + -node_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(-node_end_Y - -node_orig_Y, draw_end_X - draw_orig_X), t1.Members(j).GroupName))
                        End If
                        If MemberCount = 1 Then
                            pAutoCadOp.WriteLine(StringTable.GetCachedString769())
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString903(), GridXOffset, (GridYOffset + node_orig_Y) - 200, ViewNum, ViewNum))
                        End If
                    Else
                        'For Arm In IP Plane View
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + node_orig_Y, GridXOffset + draw_end_X, GridYOffset + node_end_Y))
                        ' GetText246 views write the same segment, label and mirrored copy, but no
                        ' header.
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + draw_orig_X + GridXOffset + draw_end_X) / 2, (GridYOffset + node_orig_Y + GridYOffset + node_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees((GridYOffset + node_end_Y) - (GridYOffset + node_orig_Y), (GridXOffset + draw_end_X) - (GridXOffset + draw_orig_X)), t1.Members(j).GroupName))
                        If t1.Members(j).Symm = StringTable.GetText164() Then
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + node_orig_Y * -1, GridXOffset + draw_end_X, GridYOffset + node_end_Y * -1))
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + draw_orig_X + GridXOffset + draw_end_X) / 2, (GridYOffset + -node_orig_Y + GridYOffset + -node_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(-node_end_Y - -node_orig_Y, draw_end_X - draw_orig_X), t1.Members(j).GroupName))
                        End If
                    End If

                End If

            Next
        End If

        ' Right arm members: the same as the left arm block, using r.RightArm and s2. The
        ' thickness markings sit 600 to the right of the node and pass -500.
        If r.PanelPattern <> StringTable.GetText169() And SecondaryViewName = StringTable.GetText0() Then
            'Case Right Arm (Rt Arm)
            MemberCount = 0
            MemberCounter = 0
            Dim t1 As Pat_Arm = r.RightArm
            For j As Integer = 0 To t1.Members.Count - 1
                bln1 = False
                If s2 <> StringTable.GetText0() Then
                    ' This test uses > 0 where the left block uses <> 0. InStr returns 0 when the
                    ' text is not found and a positive position otherwise, so both forms mean
                    ' found.
                    If InStr(t1.Members(j).Surface, s2) > 0 Then bln1 = True
                Else
                    bln1 = t1.Views(i).MemberViewCheck(t1.Members(j).StartNode, t1.Members(j).EndNode)
                End If

                If bln1 Then
                    MemberCount = MemberCount + 1
                    node_orig_X = Math.Round(t1.Members(j).StartNode.x * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(t1.Views(i).Point1.x * 1000, 6), 0D)
                    node_orig_Y = Math.Round(t1.Members(j).StartNode.y * 1000, 6)
                    node_orig_Z = Math.Round(t1.Members(j).StartNode.z * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(t1.Views(i).Point1.z * 1000, 6), 0D)

                    node_end_X = Math.Round(t1.Members(j).EndNode.x * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(t1.Views(i).Point1.x * 1000, 6), 0D)
                    node_end_Y = Math.Round(t1.Members(j).EndNode.y * 1000, 6)
                    node_end_Z = Math.Round(t1.Members(j).EndNode.z * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(t1.Views(i).Point1.z * 1000, 6), 0D)

                    draw_orig_X = node_orig_Z * Math.Sin(ViewYAng) + node_orig_X * Math.Cos(ViewYAng)
                    draw_end_X = node_end_Z * Math.Sin(ViewYAng) + node_end_X * Math.Cos(ViewYAng)

                    If InStr(t1.PanelType, StringTable.CachedText571()) And ViewName = StringTable.GetText284() And MemberCounter = 0 Then
                        If t1.Views(i).Point1.IsEqual(t1.Members(j).StartNode, 0.00002D) Then
                            MemberCounter = 1
                            ' Draw the Marking for Stepped Arm Bottom Thickness
                            WritePanelLabels(pAutoCadOp, (GridXOffset + draw_orig_X) + 600, GridYOffset + node_orig_Y _
                               , (GridXOffset + draw_orig_X) + 600, GridYOffset - node_orig_Y _
                                , -500, GridXOffset + draw_orig_X, GridXOffset + draw_orig_X _
                               , 1, True, False, StringTable.CachedText493())
                        ElseIf t1.Views(i).Point1.IsEqual(t1.Members(j).EndNode, 0.00002D) Then
                            MemberCounter = 1
                            'to Draw the Thickness Marking for stepped Right Arm Top 
                            WritePanelLabels(pAutoCadOp, (GridXOffset + draw_end_X) + 600, GridYOffset + node_end_Y _
                               , (GridXOffset + draw_end_X) + 600, GridYOffset - node_end_Y _
                               , -500, GridXOffset + draw_end_X, GridXOffset + draw_end_X _
                               , 1, True, False, StringTable.CachedText493())
                        End If
                    End If

                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString758(), StringTable.GetCachedString752() & t1.Members(j).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0())) & StringTable.GetCachedString756())
                    ' In GetText246 views, the ElseIf below writes only members with MultFactor 1.
                    ' The left arm block writes every included member in that case.
                    If InStr(ViewName, StringTable.GetText246()) = 0 Then
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + node_orig_Y, GridXOffset + draw_end_X, GridYOffset + node_end_Y))
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + draw_orig_X + GridXOffset + draw_end_X) / 2, (GridYOffset + node_orig_Y + GridYOffset + node_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees((GridYOffset + node_end_Y) - (GridYOffset + node_orig_Y), (GridXOffset + draw_end_X) - (GridXOffset + draw_orig_X)), t1.Members(j).GroupName))
                        If t1.Members(j).Symm = StringTable.GetText164() Then
                            'If Symmetrical arm then Draw it accordingly
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + node_orig_Y * -1, GridXOffset + draw_end_X, GridYOffset + node_end_Y * -1))
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + draw_orig_X + GridXOffset + draw_end_X) / 2, (GridYOffset + -node_orig_Y + GridYOffset + -node_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(-node_end_Y - -node_orig_Y, draw_end_X - draw_orig_X), t1.Members(j).GroupName))
                        End If
                        If MemberCount = 1 Then
                            pAutoCadOp.WriteLine(StringTable.GetCachedString769())
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString903(), GridXOffset, (GridYOffset + node_orig_Y) - 200, ViewNum, ViewNum))
                        End If
                    ElseIf t1.Members(j).MultFactor = 1 Then
                        'Draw The Right Arm For Stepped Type Differently than Non Stepped Type
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + node_orig_Y, GridXOffset + draw_end_X, GridYOffset + node_end_Y))
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + draw_orig_X + GridXOffset + draw_end_X) / 2, (GridYOffset + node_orig_Y + GridYOffset + node_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees((GridYOffset + node_end_Y) - (GridYOffset + node_orig_Y), (GridXOffset + draw_end_X) - (GridXOffset + draw_orig_X)), t1.Members(j).GroupName))
                        If t1.Members(j).Symm = StringTable.GetText164() Then
                            'If Symmetrical arm then Draw it accordingly
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + node_orig_Y * -1, GridXOffset + draw_end_X, GridYOffset + node_end_Y * -1))
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + draw_orig_X + GridXOffset + draw_end_X) / 2, (GridYOffset + -node_orig_Y + GridYOffset + -node_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(-node_end_Y - -node_orig_Y, draw_end_X - draw_orig_X), t1.Members(j).GroupName))
                        End If
                    End If

                End If
            Next
        End If

        ' Back arm members: the arm runs along Y, so node X becomes drawing X directly, while Y
        ' and Z are rotated about the X axis into drawing Y. Outside GetText246 views, Y and Z are
        ' relative to Point1. MemberCount is not incremented per member here; it only flags that
        ' the header has been written.
        If s.PanelPattern <> StringTable.GetText169() And SecondaryViewName = StringTable.GetText0() Then
            'Case Back Arm
            MemberCount = 0
            MemberCounter = 0
            Dim t1 As Pat_Arm = s.BackArm
            For j As Integer = 0 To t1.Members.Count - 1
                bln1 = False
                If s3 <> StringTable.GetText0() Then
                    If InStr(t1.Members(j).Surface, s3) <> 0 Then bln1 = True
                Else
                    bln1 = t1.Views(i).MemberViewCheck(t1.Members(j).StartNode, t1.Members(j).EndNode)
                End If
                If bln1 Then
                    node_orig_X = Math.Round(t1.Members(j).StartNode.x * 1000, 6)
                    node_orig_Y = Math.Round(t1.Members(j).StartNode.y * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(t1.Views(i).Point1.y * 1000, 6), 0D)
                    node_orig_Z = Math.Round(t1.Members(j).StartNode.z * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(t1.Views(i).Point1.z * 1000, 6), 0D)

                    node_end_X = Math.Round(t1.Members(j).EndNode.x * 1000, 6)
                    node_end_Y = Math.Round(t1.Members(j).EndNode.y * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(t1.Views(i).Point1.y * 1000, 6), 0D)
                    node_end_Z = Math.Round(t1.Members(j).EndNode.z * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(t1.Views(i).Point1.z * 1000, 6), 0D)

                    ' draw Y = y cos(XAng) - z sin(XAng). Example: y = 2000, z = 0 and XAng = 0
                    ' give 2000; y = 0, z = 1000 and XAng = -π/2 give 1000.
                    draw_orig_Y = node_orig_Y * Math.Cos(ViewXAng) - node_orig_Z * Math.Sin(ViewXAng)
                    draw_end_Y = node_end_Y * Math.Cos(ViewXAng) - node_end_Z * Math.Sin(ViewXAng)

                    ' Stepped thickness marking in the GetText284 view: horizontal, 600 above the
                    ' matching node, spanning X to -X, passing -500 and -1.
                    If InStr(t1.PanelType, StringTable.CachedText571()) And ViewName = StringTable.GetText284() And MemberCounter = 0 Then
                        If t1.Views(i).Point1.IsEqual(t1.Members(j).StartNode, 0.00002D) Then
                            MemberCounter = 1
                            ' Draw the Marking for Stepped Arm Bottom Thickness
                            WritePanelLabels(pAutoCadOp, GridXOffset + node_orig_X, (GridYOffset + draw_orig_Y) + 600 _
                                , GridXOffset - node_orig_X, (GridYOffset + draw_orig_Y) + 600 _
                                , -500, GridYOffset + draw_orig_Y, GridYOffset + draw_orig_Y _
                                , -1, False, False, StringTable.CachedText493())
                        ElseIf t1.Views(i).Point1.IsEqual(t1.Members(j).EndNode, 0.00002D) Then
                            MemberCounter = 1
                            'to Draw the Thickness Marking for stepped Back Arm Top 
                            WritePanelLabels(pAutoCadOp, GridXOffset + node_end_X, (GridYOffset + draw_end_Y) + 600 _
                                , GridXOffset - node_end_X, (GridYOffset + draw_end_Y) + 600 _
                                , -500, GridYOffset + draw_end_Y, GridYOffset + draw_end_Y _
                                , -1, False, False, StringTable.CachedText493())
                        End If
                    End If

                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString758(), StringTable.GetCachedString752() & t1.Members(j).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0())) & StringTable.GetCachedString756())
                    If InStr(ViewName, StringTable.GetText246()) = 0 Then
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + node_orig_X, GridYOffset + draw_orig_Y, GridXOffset + node_end_X, GridYOffset + draw_end_Y))
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + node_orig_X + GridXOffset + node_end_X) / 2, (GridYOffset + draw_orig_Y + GridYOffset + draw_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees((GridYOffset + draw_end_Y) - (GridYOffset + draw_orig_Y), (GridXOffset + node_end_X) - (GridXOffset + node_orig_X)), t1.Members(j).GroupName))
                        ' A MultFactor 2 member gets a copy with X negated and its own label; the
                        ' copy's slope uses the negated dx.
                        If t1.Members(j).MultFactor = 2 Then
                            'In Case of Void Member of the Back Arm Which Is Symmetrical type
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + -node_orig_X, GridYOffset + draw_orig_Y, GridXOffset + -node_end_X, GridYOffset + draw_end_Y))
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + -node_orig_X + GridXOffset + -node_end_X) / 2, (GridYOffset + draw_orig_Y + GridYOffset + draw_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(draw_end_Y - draw_orig_Y, -node_end_X - -node_orig_X), t1.Members(j).GroupName))
                        End If
                        ' The header is written once per call, at the first member written outside
                        ' GetText246 views, 200 below its lower projected end.
                        If MemberCount = 0 Then
                            MemberCount = 1
                            pAutoCadOp.WriteLine(StringTable.GetCachedString769())
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString903(), GridXOffset, (GridYOffset + Math.Min(draw_orig_Y, draw_end_Y)) - 200, ViewNum, ViewNum))
                        End If
                    Else
                        ' GetText246 views write the segment, the label and the MultFactor 2 copy,
                        ' but no header.
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + node_orig_X, GridYOffset + draw_orig_Y, GridXOffset + node_end_X, GridYOffset + draw_end_Y))
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + node_orig_X + GridXOffset + node_end_X) / 2, (GridYOffset + draw_orig_Y + GridYOffset + draw_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(draw_end_Y - draw_orig_Y, node_end_X - node_orig_X), t1.Members(j).GroupName))
                        If t1.Members(j).MultFactor = 2 Then
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + -node_orig_X, GridYOffset + draw_orig_Y, GridXOffset + -node_end_X, GridYOffset + draw_end_Y))
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + -node_orig_X + GridXOffset + -node_end_X) / 2, (GridYOffset + draw_orig_Y + GridYOffset + draw_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(draw_end_Y - draw_orig_Y, -node_end_X - -node_orig_X), t1.Members(j).GroupName))
                        End If
                    End If
                End If
            Next
        End If

        ' Front arm members: the same projection as the back arm, using s4. The thickness markings
        ' sit 600 below the node and pass 500 and 1.
        If t.PanelPattern <> StringTable.GetText169() And SecondaryViewName = StringTable.GetText0() Then
            'Case Front Arm 
            MemberCount = 0
            MemberCounter = 0
            Dim t1 As Pat_Arm = t.FrontArm

            For j As Integer = 0 To t1.Members.Count - 1
                bln1 = False
                If s4 <> StringTable.GetText0() Then
                    If InStr(t1.Members(j).Surface, s4) > 0 Then bln1 = True
                Else
                    bln1 = t1.Views(i).MemberViewCheck(t1.Members(j).StartNode, t1.Members(j).EndNode)
                End If
                If bln1 Then
                    node_orig_X = Math.Round(t1.Members(j).StartNode.x * 1000, 6)
                    node_orig_Y = Math.Round(t1.Members(j).StartNode.y * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(t1.Views(i).Point1.y * 1000, 6), 0D)
                    node_orig_Z = Math.Round(t1.Members(j).StartNode.z * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(t1.Views(i).Point1.z * 1000, 6), 0D)

                    node_end_X = Math.Round(t1.Members(j).EndNode.x * 1000, 6)
                    node_end_Y = Math.Round(t1.Members(j).EndNode.y * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(t1.Views(i).Point1.y * 1000, 6), 0D)
                    node_end_Z = Math.Round(t1.Members(j).EndNode.z * 1000, 6) - If(InStr(ViewName, StringTable.GetText246()) = 0, Math.Round(t1.Views(i).Point1.z * 1000, 6), 0D)

                    draw_orig_Y = node_orig_Y * Math.Cos(ViewXAng) - node_orig_Z * Math.Sin(ViewXAng)
                    draw_end_Y = node_end_Y * Math.Cos(ViewXAng) - node_end_Z * Math.Sin(ViewXAng)

                    If InStr(t1.PanelType, StringTable.CachedText571()) And ViewName = StringTable.GetText284() And MemberCounter = 0 Then
                        If t1.Views(i).Point1.IsEqual(t1.Members(j).StartNode, 0.00002D) Then
                            MemberCounter = 1
                            ' Draw the Marking for Stepped Arm Bottom Thickness
                            WritePanelLabels(pAutoCadOp, GridXOffset + node_orig_X, (GridYOffset + draw_orig_Y) - 600 _
                                , GridXOffset - node_orig_X, (GridYOffset + draw_orig_Y) - 600 _
                                , 500, GridYOffset + draw_orig_Y, GridYOffset + draw_orig_Y _
                                , 1, False, False, StringTable.CachedText493())
                        ElseIf t1.Views(i).Point1.IsEqual(t1.Members(j).EndNode, 0.00002D) Then
                            MemberCounter = 1
                            'to Draw the Thickness Marking for stepped Front Arm Top 
                            WritePanelLabels(pAutoCadOp, GridXOffset + node_end_X, (GridYOffset + draw_end_Y) - 600 _
                                , GridXOffset - node_end_X, (GridYOffset + draw_end_Y) - 600 _
                                , 500, GridYOffset + draw_end_Y, GridYOffset + draw_end_Y _
                                , 1, False, False, StringTable.CachedText493())
                        End If
                    End If

                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString758(), StringTable.GetCachedString752() & t1.Members(j).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0())) & StringTable.GetCachedString756())
                    If InStr(ViewName, StringTable.GetText246()) = 0 Then
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + node_orig_X, GridYOffset + draw_orig_Y, GridXOffset + node_end_X, GridYOffset + draw_end_Y))
                        ' The midpoint is written as GridXOffset plus half the sum, which equals
                        ' the average of the two offset ends used in the other blocks.
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), GridXOffset + (node_orig_X + node_end_X) / 2, GridYOffset + (draw_orig_Y + draw_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(draw_end_Y - draw_orig_Y, node_end_X - node_orig_X), t1.Members(j).GroupName))
                        If t1.Members(j).MultFactor = 2 Then
                            'In Case of Void Member of the Front Arm Which Is Symmetrical type
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + -node_orig_X, GridYOffset + draw_orig_Y, GridXOffset + -node_end_X, GridYOffset + draw_end_Y))
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), GridXOffset + (-node_orig_X + -node_end_X) / 2, GridYOffset + (draw_orig_Y + draw_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(draw_end_Y - draw_orig_Y, -node_end_X - -node_orig_X), t1.Members(j).GroupName))
                        End If
                        If MemberCount = 0 Then
                            MemberCount = 1
                            pAutoCadOp.WriteLine(StringTable.GetCachedString769())
                            ' If a thickness marking was already written (MemberCounter = 1), the
                            ' header moves a further 800 down. Marking and header are checked in
                            ' the same member iteration, so the extra offset applies only when the
                            ' marked member comes no later than the first written member. Example:
                            ' a lowest projected Y of -3000 gives GridYOffset - 3200, or
                            ' GridYOffset - 4000 after a marking.
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString903(), GridXOffset, (GridYOffset + Math.Min(draw_orig_Y, draw_end_Y)) - 200 - If(MemberCounter = 1, 800, 0), ViewNum, ViewNum))
                        End If
                    Else
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + node_orig_X, GridYOffset + draw_orig_Y, GridXOffset + node_end_X, GridYOffset + draw_end_Y))
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), GridXOffset + (node_orig_X + node_end_X) / 2, GridYOffset + (draw_orig_Y + draw_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(draw_end_Y - draw_orig_Y, node_end_X - node_orig_X), t1.Members(j).GroupName))
                        If t1.Members(j).MultFactor = 2 Then
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + -node_orig_X, GridYOffset + draw_orig_Y, GridXOffset + -node_end_X, GridYOffset + draw_end_Y))
                            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), GridXOffset + (-node_orig_X + -node_end_X) / 2, GridYOffset + (draw_orig_Y + draw_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(draw_end_Y - draw_orig_Y, -node_end_X - -node_orig_X), t1.Members(j).GroupName))
                        End If
                    End If
                End If
            Next
        End If

        ' Left IP arm members (SecondaryViewName GetCachedString783): the same selection,
        ' projection, labelling, Symm copy and header as the left IP block, reading q.LeftIP_Arm.
        If q.PanelPattern <> StringTable.GetText169() And SecondaryViewName = StringTable.GetCachedString783() Then
            'Case Left IParm (Lt IPArm)
            MemberCount = 0
            Dim t1 As Pat_Panel = q.LeftIP_Arm
            For j As Integer = 0 To t1.Members.Count - 1
                If t1.Views(i).MemberViewCheck(t1.Members(j).StartNode, t1.Members(j).EndNode) Then
                    MemberCount = MemberCount + 1

                    node_orig_X = Math.Round(t1.Members(j).StartNode.x * 1000, 6) - Math.Round(t1.Views(i).Point1.x * 1000, 6)
                    node_orig_Y = Math.Round(t1.Members(j).StartNode.y * 1000, 6) - Math.Round(t1.Views(i).Point1.y * 1000, 6)
                    node_orig_Z = Math.Round(t1.Members(j).StartNode.z * 1000, 6) - Math.Round(t1.Views(i).Point1.z * 1000, 6)

                    node_end_X = Math.Round(t1.Members(j).EndNode.x * 1000, 6) - Math.Round(t1.Views(i).Point1.x * 1000, 6)
                    node_end_Y = Math.Round(t1.Members(j).EndNode.y * 1000, 6) - Math.Round(t1.Views(i).Point1.y * 1000, 6)
                    node_end_Z = Math.Round(t1.Members(j).EndNode.z * 1000, 6) - Math.Round(t1.Views(i).Point1.z * 1000, 6)

                    draw_orig_X = node_orig_X * Math.Cos(ViewZAng) - node_orig_Y * Math.Sin(ViewZAng)
                    draw_orig_Y = node_orig_Z * Math.Sin(ViewXAng) + (node_orig_X * Math.Sin(ViewZAng) + node_orig_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)

                    draw_end_X = node_end_X * Math.Cos(ViewZAng) - node_end_Y * Math.Sin(ViewZAng)
                    draw_end_Y = node_end_Z * Math.Sin(ViewXAng) + (node_end_X * Math.Sin(ViewZAng) + node_end_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)

                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString758(), StringTable.GetCachedString752() & t1.Members(j).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0())) & StringTable.GetCachedString756())
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + draw_orig_Y, GridXOffset + draw_end_X, GridYOffset + draw_end_Y))
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + draw_orig_X + GridXOffset + draw_end_X) / 2, (GridYOffset + draw_orig_Y + GridYOffset + draw_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(draw_end_Y - draw_orig_Y, draw_end_X - draw_orig_X), t1.Members(j).GroupName))
                    If t1.Members(j).Symm = StringTable.GetText164() Then
                        draw_orig_X = node_orig_X * Math.Cos(ViewZAng) - -node_orig_Y * Math.Sin(ViewZAng)
                        draw_orig_Y = node_orig_Z * Math.Sin(ViewXAng) + (node_orig_X * Math.Sin(ViewZAng) + -node_orig_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)

                        draw_end_X = node_end_X * Math.Cos(ViewZAng) - -node_end_Y * Math.Sin(ViewZAng)
                        draw_end_Y = node_end_Z * Math.Sin(ViewXAng) + (node_end_X * Math.Sin(ViewZAng) + -node_end_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)

                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + draw_orig_Y, GridXOffset + draw_end_X, GridYOffset + draw_end_Y))
                    End If
                    If MemberCount = 1 Then
                        pAutoCadOp.WriteLine(StringTable.GetCachedString769())
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString903(), GridXOffset, (GridYOffset + Math.Min(draw_orig_Y, draw_end_Y)) - 200, ViewNum, ViewNum))
                    End If
                End If
            Next
        End If

        ' Right IP arm members: like the left IP arm, except that the segment line is built by
        ' concatenation rather than String.Format.
        If r.PanelPattern <> StringTable.GetText169() And SecondaryViewName = StringTable.GetCachedString783() Then
            'Case  Rt IParm (Rt IpARM)
            MemberCount = 0
            Dim t1 As Pat_Panel = r.RightIP_Arm
            For j As Integer = 0 To t1.Members.Count - 1
                If t1.Views(i).MemberViewCheck(t1.Members(j).StartNode, t1.Members(j).EndNode) Then
                    MemberCount = MemberCount + 1
                    node_orig_X = Math.Round(t1.Members(j).StartNode.x * 1000, 6) - Math.Round(t1.Views(i).Point1.x * 1000, 6)
                    node_orig_Y = Math.Round(t1.Members(j).StartNode.y * 1000, 6) - Math.Round(t1.Views(i).Point1.y * 1000, 6)
                    node_orig_Z = Math.Round(t1.Members(j).StartNode.z * 1000, 6) - Math.Round(t1.Views(i).Point1.z * 1000, 6)

                    node_end_X = Math.Round(t1.Members(j).EndNode.x * 1000, 6) - Math.Round(t1.Views(i).Point1.x * 1000, 6)
                    node_end_Y = Math.Round(t1.Members(j).EndNode.y * 1000, 6) - Math.Round(t1.Views(i).Point1.y * 1000, 6)
                    node_end_Z = Math.Round(t1.Members(j).EndNode.z * 1000, 6) - Math.Round(t1.Views(i).Point1.z * 1000, 6)

                    draw_orig_X = node_orig_X * Math.Cos(ViewZAng) - node_orig_Y * Math.Sin(ViewZAng)
                    draw_orig_Y = node_orig_Z * Math.Sin(ViewXAng) + (node_orig_X * Math.Sin(ViewZAng) + node_orig_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)

                    draw_end_X = node_end_X * Math.Cos(ViewZAng) - node_end_Y * Math.Sin(ViewZAng)
                    draw_end_Y = node_end_Z * Math.Sin(ViewXAng) + (node_end_X * Math.Sin(ViewZAng) + node_end_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)

                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString758(), StringTable.GetCachedString752() & t1.Members(j).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0())) & StringTable.GetCachedString756())

                    ' + binds tighter than &, so each GridXOffset or GridYOffset sum is computed
                    ' before being turned into text. The Decimal sums use their default string
                    ' conversion, with GetCachedString754 inside each point, GetCachedString753
                    ' after it and GetCachedString904 at the start.
                    pAutoCadOp.WriteLine(StringTable.GetCachedString904() & GridXOffset + draw_orig_X & StringTable.GetCachedString754() & GridYOffset + draw_orig_Y & StringTable.GetCachedString753() & GridXOffset + draw_end_X & StringTable.GetCachedString754() & GridYOffset + draw_end_Y & StringTable.GetCachedString753())

                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + draw_orig_X + GridXOffset + draw_end_X) / 2, (GridYOffset + draw_orig_Y + GridYOffset + draw_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(draw_end_Y - draw_orig_Y, draw_end_X - draw_orig_X), t1.Members(j).GroupName))
                    If t1.Members(j).Symm = StringTable.GetText164() Then
                        draw_orig_X = node_orig_X * Math.Cos(ViewZAng) - -node_orig_Y * Math.Sin(ViewZAng)
                        draw_orig_Y = node_orig_Z * Math.Sin(ViewXAng) + (node_orig_X * Math.Sin(ViewZAng) + -node_orig_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)

                        draw_end_X = node_end_X * Math.Cos(ViewZAng) - -node_end_Y * Math.Sin(ViewZAng)
                        draw_end_Y = node_end_Z * Math.Sin(ViewXAng) + (node_end_X * Math.Sin(ViewZAng) + -node_end_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewXAng)

                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + draw_orig_Y, GridXOffset + draw_end_X, GridYOffset + draw_end_Y))
                    End If
                    If MemberCount = 1 Then
                        pAutoCadOp.WriteLine(StringTable.GetCachedString769())
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString903(), GridXOffset, (GridYOffset + Math.Min(draw_orig_Y, draw_end_Y)) - 200, ViewNum, ViewNum))
                    End If
                End If
            Next
        End If

        ' Back IP arm members: a Z-then-Y projection using ViewYAng where the other IP blocks use
        ' ViewXAng, since the lookup read YAng for this arm. MultFactor 2 members get an
        ' unlabelled copy with node X negated before projection.
        If s.PanelPattern <> StringTable.GetText169() And SecondaryViewName = StringTable.GetCachedString783() Then
            'Case  Back IParm (Back IPArm)
            MemberCount = 0
            Dim t1 As Pat_Panel = s.BackIP_Arm
            For j As Integer = 0 To t1.Members.Count - 1
                If t1.Views(i).MemberViewCheck(t1.Members(j).StartNode, t1.Members(j).EndNode) Then
                    MemberCount = MemberCount + 1
                    node_orig_X = Math.Round(t1.Members(j).StartNode.x * 1000, 6) - Math.Round(t1.Views(i).Point1.x * 1000, 6)
                    node_orig_Y = Math.Round(t1.Members(j).StartNode.y * 1000, 6) - Math.Round(t1.Views(i).Point1.y * 1000, 6)
                    node_orig_Z = Math.Round(t1.Members(j).StartNode.z * 1000, 6) - Math.Round(t1.Views(i).Point1.z * 1000, 6)

                    node_end_X = Math.Round(t1.Members(j).EndNode.x * 1000, 6) - Math.Round(t1.Views(i).Point1.x * 1000, 6)
                    node_end_Y = Math.Round(t1.Members(j).EndNode.y * 1000, 6) - Math.Round(t1.Views(i).Point1.y * 1000, 6)
                    node_end_Z = Math.Round(t1.Members(j).EndNode.z * 1000, 6) - Math.Round(t1.Views(i).Point1.z * 1000, 6)

                    draw_orig_X = node_orig_X * Math.Cos(ViewZAng) - node_orig_Y * Math.Sin(ViewZAng)
                    ' draw Y = z sin(YAng) + (x sin(ZAng) + y cos(ZAng)) cos(YAng). With both
                    ' angles 0 it reduces to y.
                    draw_orig_Y = node_orig_Z * Math.Sin(ViewYAng) + (node_orig_X * Math.Sin(ViewZAng) + node_orig_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewYAng)

                    draw_end_X = node_end_X * Math.Cos(ViewZAng) - node_end_Y * Math.Sin(ViewZAng)
                    draw_end_Y = node_end_Z * Math.Sin(ViewYAng) + (node_end_X * Math.Sin(ViewZAng) + node_end_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewYAng)

                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString758(), StringTable.GetCachedString752() & t1.Members(j).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0())) & StringTable.GetCachedString756())
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + draw_orig_Y, GridXOffset + draw_end_X, GridYOffset + draw_end_Y))
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + draw_orig_X + GridXOffset + draw_end_X) / 2, (GridYOffset + draw_orig_Y + GridYOffset + draw_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(draw_end_Y - draw_orig_Y, draw_end_X - draw_orig_X), t1.Members(j).GroupName))

                    If t1.Members(j).MultFactor = 2 Then
                        draw_orig_X = -node_orig_X * Math.Cos(ViewZAng) - node_orig_Y * Math.Sin(ViewZAng)
                        draw_orig_Y = node_orig_Z * Math.Sin(ViewYAng) + (-node_orig_X * Math.Sin(ViewZAng) + node_orig_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewYAng)

                        draw_end_X = -node_end_X * Math.Cos(ViewZAng) - node_end_Y * Math.Sin(ViewZAng)
                        draw_end_Y = node_end_Z * Math.Sin(ViewYAng) + (-node_end_X * Math.Sin(ViewZAng) + node_end_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewYAng)

                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + draw_orig_Y, GridXOffset + draw_end_X, GridYOffset + draw_end_Y))
                    End If
                    If MemberCount = 1 Then
                        pAutoCadOp.WriteLine(StringTable.GetCachedString769())
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString903(), GridXOffset, (GridYOffset + Math.Min(draw_orig_Y, draw_end_Y)) - 200, ViewNum, ViewNum))
                    End If
                End If
            Next
        End If

        ' Front IP arm members: the same as the back IP arm, with the right IP arm's concatenated
        ' segment line. MemberCount only flags the header here.
        If t.PanelPattern <> StringTable.GetText169() And SecondaryViewName = StringTable.GetCachedString783() Then
            'Case  Front IParm (Front IParm)
            MemberCount = 0
            Dim t1 As Pat_Panel = t.FrontIP_Arm
            For j As Integer = 0 To t1.Members.Count - 1
                If t1.Views(i).MemberViewCheck(t1.Members(j).StartNode, t1.Members(j).EndNode) Then
                    node_orig_X = Math.Round(t1.Members(j).StartNode.x * 1000, 6) - Math.Round(t1.Views(i).Point1.x * 1000, 6)
                    node_orig_Y = Math.Round(t1.Members(j).StartNode.y * 1000, 6) - Math.Round(t1.Views(i).Point1.y * 1000, 6)
                    node_orig_Z = Math.Round(t1.Members(j).StartNode.z * 1000, 6) - Math.Round(t1.Views(i).Point1.z * 1000, 6)

                    node_end_X = Math.Round(t1.Members(j).EndNode.x * 1000, 6) - Math.Round(t1.Views(i).Point1.x * 1000, 6)
                    node_end_Y = Math.Round(t1.Members(j).EndNode.y * 1000, 6) - Math.Round(t1.Views(i).Point1.y * 1000, 6)
                    node_end_Z = Math.Round(t1.Members(j).EndNode.z * 1000, 6) - Math.Round(t1.Views(i).Point1.z * 1000, 6)

                    draw_orig_X = node_orig_X * Math.Cos(ViewZAng) - node_orig_Y * Math.Sin(ViewZAng)
                    draw_orig_Y = node_orig_Z * Math.Sin(ViewYAng) + (node_orig_X * Math.Sin(ViewZAng) + node_orig_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewYAng)

                    draw_end_X = node_end_X * Math.Cos(ViewZAng) - node_end_Y * Math.Sin(ViewZAng)
                    draw_end_Y = node_end_Z * Math.Sin(ViewYAng) + (node_end_X * Math.Sin(ViewZAng) + node_end_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewYAng)

                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString758(), StringTable.GetCachedString752() & t1.Members(j).MClass.Replace(StringTable.GetCachedString753(), StringTable.GetText0())) & StringTable.GetCachedString756())

                    pAutoCadOp.WriteLine(StringTable.GetCachedString904() & GridXOffset + draw_orig_X & StringTable.GetCachedString754() & GridYOffset + draw_orig_Y & StringTable.GetCachedString753() & GridXOffset + draw_end_X & StringTable.GetCachedString754() & GridYOffset + draw_end_Y & StringTable.GetCachedString753())

                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString776(), (GridXOffset + draw_orig_X + GridXOffset + draw_end_X) / 2, (GridYOffset + draw_orig_Y + GridYOffset + draw_end_Y) / 2, Pat_Math.GetSlopeAngleDegrees(draw_end_Y - draw_orig_Y, draw_end_X - draw_orig_X), t1.Members(j).GroupName))
                    If t1.Members(j).MultFactor = 2 Then
                        draw_orig_X = -node_orig_X * Math.Cos(ViewZAng) - node_orig_Y * Math.Sin(ViewZAng)
                        draw_orig_Y = node_orig_Z * Math.Sin(ViewYAng) + (-node_orig_X * Math.Sin(ViewZAng) + node_orig_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewYAng)

                        draw_end_X = -node_end_X * Math.Cos(ViewZAng) - node_end_Y * Math.Sin(ViewZAng)
                        draw_end_Y = node_end_Z * Math.Sin(ViewYAng) + (-node_end_X * Math.Sin(ViewZAng) + node_end_Y * Math.Cos(ViewZAng)) * Math.Cos(ViewYAng)

                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString768(), GridXOffset + draw_orig_X, GridYOffset + draw_orig_Y, GridXOffset + draw_end_X, GridYOffset + draw_end_Y))
                    End If
                    ' The header is written once, at the first member written, 200 below its lower
                    ' projected end.
                    If MemberCount = 0 Then
                        MemberCount = 1
                        pAutoCadOp.WriteLine(StringTable.GetCachedString769())
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString903(), GridXOffset, (GridYOffset + Math.Min(draw_orig_Y, draw_end_Y)) - 200, ViewNum, ViewNum))
                    End If
                End If
            Next
        End If

        ' GetText246 views end here: view markers, a closing line, a title, then Return. The arrow
        ' code below therefore runs only for looked-up views.
        If ViewName.Contains(StringTable.GetText246()) Then
            ' The markers are left out when DrawMultipleViews is set. Their coordinates come from
            ' left_end_*, right_end_* and arrow_orig_* as set by the markings above, with no grid
            ' offset added.
            If Not DrawMultipleViews Then
                ' The left marker sits at the left arm end when q has an arm, and at the arrow
                ' origin otherwise. Each group writes a GetCachedString906 entry with points at X
                ' - 700 and X - 200 and at Z - 410 and Z, a GetCachedString907 entry of size 225
                ' at (X - 700, Z - 635), and the ViewNum text of size 200 at that same point.
                If q.PanelPattern <> StringTable.GetText169() Then
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString905(), StringTable.GetCachedString756()))
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString906(), left_end_X - 700, left_end_Z - 410, left_end_X - 700, left_end_Z, left_end_X - 200, left_end_Z, StringTable.GetCachedString756()))
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString907(), left_end_X - 700, left_end_Z - 635, 225D))
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString908(), StringTable.GetCachedString756()))
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString909(), left_end_X - 700, left_end_Z - 635, 200D, ViewNum))
                Else
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString905(), StringTable.GetCachedString756()))
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString906(), arrow_orig_X - 700, arrow_orig_Z - 410, arrow_orig_X - 700, arrow_orig_Z, arrow_orig_X - 200, arrow_orig_Z, StringTable.GetCachedString756()))
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString907(), arrow_orig_X - 700, arrow_orig_Z - 635, 225D))
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString908(), StringTable.GetCachedString756()))
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString909(), arrow_orig_X - 700, arrow_orig_Z - 635, 200D, ViewNum))
                End If
                If r.PanelPattern <> StringTable.GetText169() Then
                    ' The right marker mirrors the left one. For a SameArm left cross arm it
                    ' negates the left position: left_end_X = -5000 gives -(-5700) = 5700.
                    ' Otherwise it uses right_end_X + 700 and + 200.
                    If r.WithLeftCrossArm AndAlso r.LeftArm.SameArm Then
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString905(), StringTable.GetCachedString756()))
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString906(), -(left_end_X - 700), left_end_Z - 410, -(left_end_X - 700), left_end_Z, -(left_end_X - 200), left_end_Z, StringTable.GetCachedString756()))
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString907(), -(left_end_X - 700), left_end_Z - 635, 225D))
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString908(), StringTable.GetCachedString756()))
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString909(), -(left_end_X - 700), left_end_Z - 635, 200D, ViewNum))
                    Else
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString905(), StringTable.GetCachedString756()))
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString906(), right_end_X + 700, right_end_Z - 410, right_end_X + 700, right_end_Z, right_end_X + 200, right_end_Z, StringTable.GetCachedString756()))
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString907(), right_end_X + 700, right_end_Z - 635, 225D))
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString908(), StringTable.GetCachedString756()))
                        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString909(), right_end_X + 700, right_end_Z - 635, 200D, ViewNum))
                    End If
                Else
                    ' Without a right arm, the marker mirrors the arrow origin. For PanelType
                    ' GetText260 in view GetCachedString777 the origin is first replaced by
                    ' -BasicNodes(2).x * 1000, so the negation puts the marker 700 beyond that
                    ' node's X.
                    If p.PanelType = StringTable.GetText260() And ViewName = StringTable.GetCachedString777() Then
                        arrow_orig_X = -Math.Round(p.BasicNodes(2).x * 1000, 6)
                    End If
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString905(), StringTable.GetCachedString756()))
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString906(), -(arrow_orig_X - 700), arrow_orig_Z - 410, -(arrow_orig_X - 700), arrow_orig_Z, -(arrow_orig_X - 200), arrow_orig_Z, StringTable.GetCachedString756()))
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString907(), -(arrow_orig_X - 700), arrow_orig_Z - 635, 225D))
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString908(), StringTable.GetCachedString756()))
                    pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString909(), -(arrow_orig_X - 700), arrow_orig_Z - 635, 200D, ViewNum))
                End If
            End If
            ' Title position: below the back arm when s has a back arm flagged SameArm, otherwise
            ' below the front arm, otherwise below the arrow origin. The first case that applies
            ' writes the title and returns.
            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString910(), StringTable.GetCachedString756()))
            If s.PanelPattern <> StringTable.GetText169() AndAlso s.BackArm.SameArm Then
                ' Y is GridYOffset minus the back end Y * 1000, less 1000, less another 800 for a
                ' stepped arm. Example: an end y of 3 gives GridYOffset - 4000, or GridYOffset -
                ' 4800 when stepped.
                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString911(), GridXOffset, ((GridYOffset + -s.BackArm.BasicNodes(2).y * 1000) - 1000) - If(InStr(s.BackArm.PanelType, StringTable.CachedText571()) <> 0, 800, 0), ViewNum, ViewNum))
                Return
            End If
            If t.PanelPattern <> StringTable.GetText169() Then
                ' The front arm title uses the front end Y with its sign, 1000 below that point,
                ' and 800 more when the arm is stepped.
                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString911(), GridXOffset, ((GridYOffset + t.FrontArm.BasicNodes(2).y * 1000) - 1000) - If(InStr(t.FrontArm.PanelType, StringTable.CachedText571()) <> 0, 800, 0), ViewNum, ViewNum))
                Return
            End If
            If p.PanelType = StringTable.GetText260() And ViewName = StringTable.GetCachedString777() Then
                ' X is the midpoint of BasicNodes(0) and BasicNodes(2). Example: x values of -2
                ' and -6 give GridXOffset - 4000.
                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString911(), GridXOffset + Math.Round((p.BasicNodes(0).x + p.BasicNodes(2).x) / 2 * 1000, 6), (GridYOffset + arrow_orig_Y) - 1000, ViewNum, ViewNum))
                Return
            End If
            ' Default title, centred on the cell and 1000 below the arrow origin.
            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString911(), GridXOffset, (GridYOffset + arrow_orig_Y) - 1000, ViewNum, ViewNum))
            Return
        End If

        ' View-arrow placement for looked-up views. The code picks the line the arrow lies along
        ' (line_*, in X and Z), the side it points to (ArrowDirection) and whether the view is
        ' default. Only the branch for the first non-GetText169 panel among p, q, r, s and t runs.
        Dim ArrowDirection As Integer
        Dim IsDefaultView As Boolean = False
        Dim TextPoint, ArrowHeadPoint, ArrowStartPoint, ArrowEndPoint As System.Windows.Point
        Dim line_orig_X, line_orig_Z, line_end_X, line_end_Z, ArmOffset As Decimal

        ' Main panel: the line runs from the view's AngleStartPoint to its AngleEndPoint unless a
        ' case below replaces it.
        If p.PanelPattern <> StringTable.GetText169() Then
            line_orig_X = arrow_orig_X
            line_orig_Z = arrow_orig_Z
            line_end_X = arrow_end_X
            line_end_Z = arrow_end_Z
            ' For PanelType GetText260 in the view named GetCachedString912, the line runs from
            ' BasicNodes(2) to the top at X = 0, and the arrow angle is recomputed as atan(dz /
            ' |x|). Example: x = -3000, z = 0 and TopHeightZ * 1000 = 9000 give atan(3), about
            ' 71.6 degrees. line_orig_X must be nonzero here, because Decimal division by zero
            ' throws.
            If p.PanelType = StringTable.GetText260() AndAlso p.Views(i).Name = StringTable.GetCachedString912() Then
                line_orig_X = Math.Round(p.BasicNodes(2).x * 1000, 6)
                line_orig_Z = Math.Round(p.BasicNodes(2).z * 1000, 6)
                line_end_X = 0
                line_end_Z = Math.Round(p.TopHeightZ * 1000, 6)
                viewArrow = Math.Atan((line_end_Z - line_orig_Z) / Math.Abs(line_orig_X))
            ElseIf p.PanelType.Contains(StringTable.GetText165()) And Not p.IsLongDirection Then
                ' Transverse GetText165 panels take the line from the arrow points' Y, negated and
                ' shifted by MaxHalfBaseWidthX + MaxHalfBaseWidthY, the same shift the back and
                ' front arms use as ArmOffset. The angle is recomputed as above.
                line_orig_X = -arrow_orig_Y + MaxHalfBaseWidthX + MaxHalfBaseWidthY
                line_orig_Z = arrow_orig_Z
                line_end_X = -arrow_end_Y + MaxHalfBaseWidthX + MaxHalfBaseWidthY
                line_end_Z = arrow_end_Z
                viewArrow = Math.Atan((line_end_Z - line_orig_Z) / Math.Abs(line_orig_X))
            ElseIf p.PanelType = StringTable.GetText319() AndAlso (p.LegCorner = 1 Or p.LegCorner = 4) Then
                ' Corners 1 and 4 are the ones whose X was negated in the member loop, so the
                ' arrow angle is negated to match.
                viewArrow = -viewArrow
            End If
            ' ReverseDirection puts the arrow on the other side of the line: the -1 or 1
            ' multiplies the perpendicular distances below.
            If p.Views(i).IsDefault Then IsDefaultView = True
            ArrowDirection = If(p.Views(i).ReverseDirection, -1, 1)
        ElseIf q.PanelPattern <> StringTable.GetText169() Then
            ' Left-side sources: each case uses the left_* points from the lookup, and only the
            ' record that supplies IsDefault and ReverseDirection differs.
            If SecondaryViewName = StringTable.GetText286() Then
                line_orig_X = left_orig_X
                line_orig_Z = left_orig_Z
                line_end_X = left_end_X
                line_end_Z = left_end_Z
                If q.LeftIP.Views(i).IsDefault Then IsDefaultView = True
                ArrowDirection = If(q.LeftIP.Views(i).ReverseDirection, -1, 1)
            ElseIf SecondaryViewName = StringTable.GetCachedString783() Then
                line_orig_X = left_orig_X
                line_orig_Z = left_orig_Z
                line_end_X = left_end_X
                line_end_Z = left_end_Z
                If q.LeftIP_Arm.Views(i).IsDefault Then IsDefaultView = True
                ArrowDirection = If(q.LeftIP_Arm.Views(i).ReverseDirection, -1, 1)
            Else
                line_orig_X = left_orig_X
                line_orig_Z = left_orig_Z
                line_end_X = left_end_X
                line_end_Z = left_end_Z
                ' The inverted state sets the flag first, then IsReversed inverts the direction it
                ' gives, without changing the stored flag. Example: a non-inverted, reversed left
                ' arm gives True Xor True, so ArrowDirection is 1. Left and back arms are forced
                ' True when not inverted; right and front arms are forced True when inverted.
                If Not q.LeftArm.IsInverted Then q.LeftArm.Views(i).ReverseDirection = True
                If q.LeftArm.Views(i).IsDefault Then IsDefaultView = True
                ArrowDirection = If(q.LeftArm.Views(i).ReverseDirection Xor q.LeftArm.IsReversed, -1, 1)
            End If
        ElseIf r.PanelPattern <> StringTable.GetText169() Then
            ' Right-side sources use the right_* points, whose X was negated in the lookup.
            If SecondaryViewName = StringTable.GetText286() Then
                line_orig_X = right_orig_X
                line_orig_Z = right_orig_Z
                line_end_X = right_end_X
                line_end_Z = right_end_Z
                If r.RightIP.Views(i).IsDefault Then IsDefaultView = True
                ArrowDirection = If(r.RightIP.Views(i).ReverseDirection, -1, 1)
            ElseIf SecondaryViewName = StringTable.GetCachedString783() Then
                line_orig_X = right_orig_X
                line_orig_Z = right_orig_Z
                line_end_X = right_end_X
                line_end_Z = right_end_Z
                If r.RightIP_Arm.Views(i).IsDefault Then IsDefaultView = True
                ' For the right IP arm, IsIPReversed inverts the direction given by the stored
                ' flag. The left, back and front IP arms use their flag as stored.
                ArrowDirection = If(r.RightIP_Arm.Views(i).ReverseDirection Xor r.RightIP_Arm.IsIPReversed, -1, 1)
            Else
                line_orig_X = right_orig_X
                line_orig_Z = right_orig_Z
                line_end_X = right_end_X
                line_end_Z = right_end_Z
                If r.RightArm.IsInverted Then r.RightArm.Views(i).ReverseDirection = True
                If r.RightArm.Views(i).IsDefault Then IsDefaultView = True
                ArrowDirection = If(r.RightArm.Views(i).ReverseDirection Xor r.RightArm.IsReversed, -1, 1)
            End If
        ElseIf s.PanelPattern <> StringTable.GetText169() Then
            ' Back and front arms run along Y, so their Y values serve as the line's horizontal
            ' coordinate, shifted by ArmOffset. Example: MaxHalfBaseWidthX = 2000,
            ' MaxHalfBaseWidthY = 1500 and a back Y of -3000 give a line X of 500. ArmOffset stays
            ' 0 in the p, q and r branches.
            ArmOffset = MaxHalfBaseWidthX + MaxHalfBaseWidthY
            If SecondaryViewName = StringTable.GetCachedString783() Then
                line_orig_X = back_orig_Y + ArmOffset
                line_orig_Z = back_orig_Z
                line_end_X = back_end_Y + ArmOffset
                line_end_Z = back_end_Z
                If s.BackIP_Arm.Views(i).IsDefault Then IsDefaultView = True
                ArrowDirection = If(s.BackIP_Arm.Views(i).ReverseDirection, -1, 1)
            Else
                line_orig_X = back_orig_Y + ArmOffset
                line_orig_Z = back_orig_Z
                line_end_X = back_end_Y + ArmOffset
                line_end_Z = back_end_Z
                If Not s.BackArm.IsInverted Then s.BackArm.Views(i).ReverseDirection = True
                If s.BackArm.Views(i).IsDefault Then IsDefaultView = True
                ArrowDirection = If(s.BackArm.Views(i).ReverseDirection Xor s.BackArm.IsReversed, -1, 1)
            End If
        ElseIf t.PanelPattern <> StringTable.GetText169() Then
            ' The same layout for the front arm, whose Y keeps its sign from the lookup.
            ArmOffset = MaxHalfBaseWidthX + MaxHalfBaseWidthY
            If SecondaryViewName = StringTable.GetCachedString783() Then
                line_orig_X = front_orig_Y + ArmOffset
                line_orig_Z = front_orig_Z
                line_end_X = front_end_Y + ArmOffset
                line_end_Z = front_end_Z
                If t.FrontIP_Arm.Views(i).IsDefault Then IsDefaultView = True
                ArrowDirection = If(t.FrontIP_Arm.Views(i).ReverseDirection, -1, 1)
            Else
                line_orig_X = front_orig_Y + ArmOffset
                line_orig_Z = front_orig_Z
                line_end_X = front_end_Y + ArmOffset
                line_end_Z = front_end_Z
                If t.FrontArm.IsInverted Then t.FrontArm.Views(i).ReverseDirection = True
                If t.FrontArm.Views(i).IsDefault Then IsDefaultView = True
                ArrowDirection = If(t.FrontArm.Views(i).ReverseDirection Xor t.FrontArm.IsReversed, -1, 1)
            End If
        End If

        ' This GetCachedString905 line is written before either arrow form.
        pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString905(), StringTable.GetCachedString756()))
        ' A default view gets one arrow, placed on the perpendicular through the line's midpoint
        ' on the side given by ArrowDirection. Text goes at 425, the arrow runs from 650 to 1150,
        ' and the head point is at 1800. Example: with ArrowDirection -1 the same four distances
        ' are measured on the opposite side.
        If IsDefaultView Then
            TextPoint = Pat_Math.Get_Perpendicular_Point_From_MidPoint_Of_Line(line_orig_X, line_orig_Z, line_end_X, line_end_Z, ArrowDirection * 425D)
            ArrowStartPoint = Pat_Math.Get_Perpendicular_Point_From_MidPoint_Of_Line(line_orig_X, line_orig_Z, line_end_X, line_end_Z, ArrowDirection * 650D)
            ArrowEndPoint = Pat_Math.Get_Perpendicular_Point_From_MidPoint_Of_Line(line_orig_X, line_orig_Z, line_end_X, line_end_Z, ArrowDirection * 1150D)
            ArrowHeadPoint = Pat_Math.Get_Perpendicular_Point_From_MidPoint_Of_Line(line_orig_X, line_orig_Z, line_end_X, line_end_Z, ArrowDirection * 1800D)
            ' Corners 3 and 4 shift the text and the arrow left by MaxHalfBaseWidthX + 55000 +
            ' 5000; with MaxHalfBaseWidthX = 2000 that is 62000. Other corner values use 0.
            Dim LegOffset As Decimal = If(p.LegCorner = 3 Or p.LegCorner = 4, MaxHalfBaseWidthX + 55000 + 5000, 0D)
            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString907(), TextPoint.X - LegOffset, TextPoint.Y, 225D))
            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString913(), ArrowStartPoint.X - LegOffset, ArrowStartPoint.Y, ArrowEndPoint.X - LegOffset, ArrowEndPoint.Y, StringTable.GetCachedString756()))
            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString908(), StringTable.GetCachedString756()))
            ' The view number text is rotated by viewArrow, converted to degrees.
            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString914(), TextPoint.X - LegOffset, TextPoint.Y, 200D, Pat_Math.ToDeg(viewArrow), ViewNum))
            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString915(), StringTable.GetCachedString756()))
            ' For LegCorner 1 to 4, the head point gets two pairs of entries, one at the head and
            ' one at a second X, and each branch returns. Other corner values write no head
            ' entries. Corner 2 mirrors the head about the cell: X' = -X + MaxHalfBaseWidthX +
            ' MaxHalfBaseWidthY, so X = 1000 with widths 2000 and 1500 gives 2500.
            If p.LegCorner = 2 Then
                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString907(), ArrowHeadPoint.X, ArrowHeadPoint.Y, 450D))
                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString916(), ArrowHeadPoint.X, ArrowHeadPoint.Y, 400D))
                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString907(), -ArrowHeadPoint.X + MaxHalfBaseWidthX + MaxHalfBaseWidthY, ArrowHeadPoint.Y, 450D))
                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString916(), -ArrowHeadPoint.X + MaxHalfBaseWidthX + MaxHalfBaseWidthY, ArrowHeadPoint.Y, 400D))
                Return
            End If
            ' Corner 1 places the second pair at -X - (55000 - MaxHalfBaseWidthY) and uses
            ' GetCachedString917.
            If p.LegCorner = 1 Then
                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString907(), ArrowHeadPoint.X, ArrowHeadPoint.Y, 450D))
                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString917(), ArrowHeadPoint.X, ArrowHeadPoint.Y, 400D))
                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString907(), -ArrowHeadPoint.X - (55000 - MaxHalfBaseWidthY), ArrowHeadPoint.Y, 450D))
                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString917(), -ArrowHeadPoint.X - (55000 - MaxHalfBaseWidthY), ArrowHeadPoint.Y, 400D))
                Return
            End If
            ' Corner 3 shifts the first pair right by the two half widths and the second pair left
            ' by MaxHalfBaseWidthX + 60000, using GetCachedString918.
            If p.LegCorner = 3 Then
                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString907(), ArrowHeadPoint.X + MaxHalfBaseWidthX + MaxHalfBaseWidthY, ArrowHeadPoint.Y, 450D))
                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString918(), ArrowHeadPoint.X + MaxHalfBaseWidthX + MaxHalfBaseWidthY, ArrowHeadPoint.Y, 400D))
                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString907(), ArrowHeadPoint.X - (MaxHalfBaseWidthX + 55000 + 5000), ArrowHeadPoint.Y, 450D))
                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString918(), ArrowHeadPoint.X - (MaxHalfBaseWidthX + 55000 + 5000), ArrowHeadPoint.Y, 400D))
                Return
            End If
            ' Corner 4 shifts both pairs left, one by MaxHalfBaseWidthX + 60000 and the other by
            ' 55000 - MaxHalfBaseWidthY, using GetCachedString919.
            If p.LegCorner = 4 Then
                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString907(), ArrowHeadPoint.X - (55000 + MaxHalfBaseWidthX + 5000), ArrowHeadPoint.Y, 450D))
                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString919(), ArrowHeadPoint.X - (55000 + MaxHalfBaseWidthX + 5000), ArrowHeadPoint.Y, 400D))
                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString907(), ArrowHeadPoint.X - (55000 - MaxHalfBaseWidthY), ArrowHeadPoint.Y, 450D))
                pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString919(), ArrowHeadPoint.X - (55000 - MaxHalfBaseWidthY), ArrowHeadPoint.Y, 400D))
                Return
            End If
        Else
            ' A non-default view marks both ends of the line. The endpoints are swapped so that
            ' line_orig has the smaller horizontal value, testing the right, left, front and back
            ' sources in that order; the first test that holds does the swap. The front and back
            ' cases keep their ArmOffset shift.
            If r.PanelPattern <> StringTable.GetText169() And right_orig_X >= right_end_X Then
                line_orig_X = right_end_X
                line_orig_Z = right_end_Z
                line_end_X = right_orig_X
                line_end_Z = right_orig_Z
            ElseIf q.PanelPattern <> StringTable.GetText169() And left_orig_X > left_end_X Then
                line_orig_X = left_end_X
                line_orig_Z = left_end_Z
                line_end_X = left_orig_X
                line_end_Z = left_orig_Z
            ElseIf t.PanelPattern <> StringTable.GetText169() And front_orig_Y >= front_end_Y Then
                line_orig_X = front_end_Y + ArmOffset
                line_orig_Z = front_end_Z
                line_end_X = front_orig_Y + ArmOffset
                line_end_Z = front_orig_Z
            ElseIf s.PanelPattern <> StringTable.GetText169() And back_orig_Y > back_end_Y Then
                line_orig_X = back_end_Y + ArmOffset
                line_orig_Z = back_end_Z
                line_end_X = back_orig_Y + ArmOffset
                line_end_Z = back_orig_Z
            End If
            ' Each end gets a marker group like the GetText246 one. Its offsets (-700, -410),
            ' (-700, 0), (-200, 0) and (-700, -635) pass through RotateXCoord and RotateYCoord
            ' with viewArrow before the end point is added.
            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString906(), RotateXCoord(-700, -410, viewArrow) + line_orig_X, RotateYCoord(-700, -410, viewArrow) + line_orig_Z, RotateXCoord(-700, 0, viewArrow) + line_orig_X, RotateYCoord(-700, 0, viewArrow) + line_orig_Z, RotateXCoord(-200, 0, viewArrow) + line_orig_X, RotateYCoord(-200, 0, viewArrow) + line_orig_Z, StringTable.GetCachedString756()))
            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString907(), RotateXCoord(-700, -635, viewArrow) + line_orig_X, RotateYCoord(-700, -635, viewArrow) + line_orig_Z, 225D))
            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString908(), StringTable.GetCachedString756()))
            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString914(), RotateXCoord(-700, -635, viewArrow) + line_orig_X, RotateYCoord(-700, -635, viewArrow) + line_orig_Z, 200D, Pat_Math.ToDeg(viewArrow), ViewNum))
            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString905(), StringTable.GetCachedString756()))
            ' The far end uses the same offsets with X negated (700 and 200), so the two groups
            ' face each other along the line. The view number text at both ends is turned by
            ' viewArrow in degrees.
            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString906(), RotateXCoord(700, -410, viewArrow) + line_end_X, RotateYCoord(700, -410, viewArrow) + line_end_Z, RotateXCoord(700, 0, viewArrow) + line_end_X, RotateYCoord(700, 0, viewArrow) + line_end_Z, RotateXCoord(200, 0, viewArrow) + line_end_X, RotateYCoord(200, 0, viewArrow) + line_end_Z, StringTable.GetCachedString756()))
            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString907(), RotateXCoord(700, -635, viewArrow) + line_end_X, RotateYCoord(700, -635, viewArrow) + line_end_Z, 225D))
            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString908(), StringTable.GetCachedString756()))
            pAutoCadOp.WriteLine(String.Format(StringTable.GetCachedString914(), RotateXCoord(700, -635, viewArrow) + line_end_X, RotateYCoord(700, -635, viewArrow) + line_end_Z, 200D, Pat_Math.ToDeg(viewArrow), ViewNum))
        End If

    End Sub

#End Region

End Class
End Namespace
