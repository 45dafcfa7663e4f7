' Builds a validation report for every rendered panel found in slope grids and tower-combination
' grids. Validate makes two passes over BuildPanelItems. The first pass groups panels by pattern
' name and runs the panel validator once per group, filing errors and warnings under the combined
' header. The second pass skips pattern grouping: it flags repeated patterns and runs the
' member-surface check once per panel object and arm-invert pair. An exception from the validator
' becomes an error entry for that item, and the loop moves on to the next item.
Imports AlreTor

Namespace MemberTopology
Friend NotInheritable Class ValidationBuilder
    Private Sub New()
    End Sub

    Friend Shared Function Validate(ByVal towPanelList As IEnumerable(Of BelneRex.MainViewModel.SlopeGrid), ByVal towCombList As IEnumerable(Of BelneRex.MainViewModel.TowCombGrid)) As ValidationReport
        Dim results As New ValidationReport()
        For Each item In BuildPanelItems(towPanelList, towCombList)
            Try
                Dim validation = PatGenPanelValidator.Validate(item.Panel, item.ArmInvert, False)
                ' An item's messages are joined into one value under its header, so a successful
                ' run adds at most one error entry and one warning entry per item.
                If validation.HasErrors Then results.ErrorCategories.Add(New KeyValuePair(Of String, String)(item.Header, String.Join(Resources2.ResourceStrings.aV(), validation.ErrorMessages)))
                If validation.HasWarnings Then results.WarningCategories.Add(New KeyValuePair(Of String, String)(item.Header, String.Join(Resources2.ResourceStrings.aV(), validation.WarningMessages)))
            Catch ex As Exception
                results.ErrorCategories.Add(New KeyValuePair(Of String, String)(item.Header, String.Format(Resources2.ResourceStrings.aCr(), ex.Message)))
            End Try
        Next

        ' Pattern names are trimmed and compared case-insensitively, which matches the grouping
        ' rule in AddPanel.
        Dim seenPatterns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Items are rebuilt here without pattern grouping, so panels that share a pattern get
        ' separate items and separate surface checks.
        For Each item In BuildPanelItems(towPanelList, towCombList, False)
            Dim patternName = (If(item.Panel.PanelPattern, Resources2.ResourceStrings.c())).Trim()
            ' HashSet.Add returns False for a name it has already seen, so only the second and
            ' later items with a pattern are flagged. For example, "X", "x" and "X " give False,
            ' True, True. Names equal to the resource fallback are never flagged.
            item.IsRepeatedPattern = patternName <> Resources2.ResourceStrings.c() AndAlso Not seenPatterns.Add(patternName)
            ' Header is read after the flag is set, so the repeat marker becomes part of this
            ' entry's key.
            Dim issueHeader As String = item.Header
            Try
                Dim memberSurfaceWarnings = PatGenPanelValidator.ValidateMemberSurfaces(item.Panel, item.ArmInvert)
                If memberSurfaceWarnings.Count > 0 Then results.WarningCategories.Add(New KeyValuePair(Of String, String)(issueHeader, String.Join(Resources2.ResourceStrings.aV(), memberSurfaceWarnings)))
            Catch ex As Exception
                results.ErrorCategories.Add(New KeyValuePair(Of String, String)(issueHeader, String.Format(Resources2.ResourceStrings.aCS(), ex.Message)))
            End Try
        Next

        Return results
    End Function

    ''' <summary>
    ''' Walks slope grids first and tower combinations second, each in list order, so the first
    ''' occurrence decides an item's base header and arm-invert flag. With deduplicate on, panels
    ''' sharing a non-blank pattern name merge into one item. With it off, an occurrence merges only
    ''' with an earlier one that has the same panel and the same arm-invert flag.
    ''' </summary>
    Friend Shared Function BuildPanelItems(ByVal towPanelList As IEnumerable(Of BelneRex.MainViewModel.SlopeGrid), ByVal towCombList As IEnumerable(Of BelneRex.MainViewModel.TowCombGrid), Optional ByVal deduplicate As Boolean = True) As List(Of PanelValidationItem)
        Dim results As New List(Of PanelValidationItem)()
        ' A Nothing map turns off pattern grouping in AddPanel.
        Dim patternMap = If(deduplicate, New Dictionary(Of String, PanelValidationItem)(StringComparer.OrdinalIgnoreCase), Nothing)
        Dim instanceMap As New Dictionary(Of Tuple(Of AlreTor.Pat_Panel, Boolean), PanelValidationItem)()

        If towPanelList IsNot Nothing Then
            For Each sg As BelneRex.MainViewModel.SlopeGrid In towPanelList
                If sg?.PanelsList Is Nothing Then Continue For
                For Each panel As BelneRex.MainViewModel.PanelGrid In sg.PanelsList
                    If panel Is Nothing Then Continue For
                    ' Attached grids (inner panels, cross arms and their inner panels) wrap this
                    ' base header in their own templates, so their headers name the host panel.
                    Dim baseHeader As String = String.Format(Resources2.ResourceStrings.aCs(), sg.ID, panel.ID)
                    AddPanel(results, patternMap, instanceMap, panel, baseHeader, False)
                    If panel.WithLeftIP Then AddPanel(results, patternMap, instanceMap, panel.LeftIPGrid, String.Format(Resources2.ResourceStrings.aCT(), baseHeader), False)
                    If panel.WithRightIP Then AddPanel(results, patternMap, instanceMap, panel.RightIPGrid, String.Format(Resources2.ResourceStrings.aCt(), baseHeader), False)
                    ' Only cross-arm grids pass their arm's inversion flag, and a missing arm
                    ' counts as not inverted. All other grids pass False.
                    If panel.WithLeftCrossArm Then AddPanel(results, patternMap, instanceMap, panel.LeftCrossArmGrid, String.Format(Resources2.ResourceStrings.aCU(), baseHeader), If(panel.LeftArm IsNot Nothing, panel.LeftArm.IsInverted, False))
                    If panel.WithLeftCAIP Then AddPanel(results, patternMap, instanceMap, panel.LeftCAIPGrid, String.Format(Resources2.ResourceStrings.aCu(), baseHeader), False)
                    If panel.WithRightCrossArm Then AddPanel(results, patternMap, instanceMap, panel.RightCrossArmGrid, String.Format(Resources2.ResourceStrings.aCV(), baseHeader), If(panel.RightArm IsNot Nothing, panel.RightArm.IsInverted, False))
                    If panel.WithRightCAIP Then AddPanel(results, patternMap, instanceMap, panel.RightCAIPGrid, String.Format(Resources2.ResourceStrings.aCv(), baseHeader), False)
                    If panel.WithBackCrossArm Then AddPanel(results, patternMap, instanceMap, panel.BackCrossArmGrid, String.Format(Resources2.ResourceStrings.aCW(), baseHeader), If(panel.BackArm IsNot Nothing, panel.BackArm.IsInverted, False))
                    If panel.WithBackCAIP Then AddPanel(results, patternMap, instanceMap, panel.BackCAIPGrid, String.Format(Resources2.ResourceStrings.aCw(), baseHeader), False)
                    If panel.WithFrontCrossArm Then AddPanel(results, patternMap, instanceMap, panel.FrontCrossArmGrid, String.Format(Resources2.ResourceStrings.aCX(), baseHeader), If(panel.FrontArm IsNot Nothing, panel.FrontArm.IsInverted, False))
                    If panel.WithFrontCAIP Then AddPanel(results, patternMap, instanceMap, panel.FrontCAIPGrid, String.Format(Resources2.ResourceStrings.aCx(), baseHeader), False)
                Next
            Next
        End If
        If towCombList IsNot Nothing Then
            For Each tc As BelneRex.MainViewModel.TowCombGrid In towCombList
                If tc?.TowCPanelsList Is Nothing Then Continue For
                For Each tcp As BelneRex.MainViewModel.TowCombPanelsGrid In tc.TowCPanelsList
                    If tcp Is Nothing Then Continue For
                    Dim combHeader As String = String.Format(Resources2.ResourceStrings.aCY(), tc.TCName, tcp.TowPanelID)
                    If Not String.IsNullOrWhiteSpace(tcp.TowPanel) Then combHeader &= String.Format(Resources2.ResourceStrings.lm(), tcp.TowPanel)
                    ' The leg branch runs when the type matches the resource string or when a leg
                    ' list exists. If the type matches but the list is Nothing, this entry adds
                    ' nothing.
                    If String.Equals(tcp.TowPanelType, Resources2.ResourceStrings.bE(), StringComparison.OrdinalIgnoreCase) OrElse tcp.LegPanelsList IsNot Nothing Then
                        If tcp.LegPanelsList IsNot Nothing Then
                            For p As Integer = 0 To tcp.LegPanelsList.Count - 1
                                Dim panel As BelneRex.MainViewModel.PanelGrid = tcp.LegPanelsList(p)
                                ' Legs are numbered from 1 in the header, so index 0 is shown as
                                ' leg 1.
                                Dim baseHeader As String = String.Format(Resources2.ResourceStrings.aCy(), tc.TCName, tcp.TowPanelID, p + 1)
                                If panel IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(panel.ExtnPanelCode) Then baseHeader &= String.Format(Resources2.ResourceStrings.lm(), panel.ExtnPanelCode)
                                AddPanel(results, patternMap, instanceMap, panel, baseHeader, False)
                            Next
                        End If
                    Else
                        AddPanel(results, patternMap, instanceMap, tcp.PanelObj, combHeader, False)
                    End If
                Next
            Next
        End If

        Return results
    End Function

    Private Shared Sub AddPanel(ByVal results As List(Of PanelValidationItem), ByVal patternMap As Dictionary(Of String, PanelValidationItem), ByVal instanceMap As Dictionary(Of Tuple(Of AlreTor.Pat_Panel, Boolean), PanelValidationItem), ByVal panel As Pat_Panel, ByVal header As String, ByVal armInvert As Boolean)
        ' Null panels and panels with Render set to False are skipped, so neither validation pass
        ' ever sees them.
        If panel Is Nothing OrElse Not panel.Render Then Return
        Dim item As PanelValidationItem = Nothing
        Dim patternName = (If(panel.PanelPattern, Resources2.ResourceStrings.c())).Trim()
        ' While grouping, an occurrence whose trimmed pattern was already seen joins the existing
        ' item's headers. This happens even when it is a different panel object or has a different
        ' arm-invert flag.
        If patternMap IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(patternName) AndAlso patternMap.TryGetValue(patternName, item) Then item.AddHeaderPart(header) : Return
        ' While grouping, the key ignores armInvert, so the same panel reached with different
        ' flags merges into one item. Without grouping, the flag is part of the key and keeps
        ' those occurrences apart.
        Dim key = Tuple.Create(panel, If(patternMap Is Nothing, armInvert, False))
        If instanceMap.TryGetValue(key, item) Then item.AddHeaderPart(header) : Return
        item = New PanelValidationItem(header, panel, armInvert)
        results.Add(item)
        ' The new item is registered in both maps, so a later occurrence finds it either by panel
        ' or by pattern.
        instanceMap.Add(key, item)
        If patternMap IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(patternName) Then patternMap.Add(patternName, item)
    End Sub
End Class
End Namespace
