' Applies multi-selection checkbox edits and global backmark switching to tower members, and
' builds report sections about angle profiles, thickness offsets, symmetry lengths and arm
' alignment. ApplyMultiSelectionChanges reads three tri-state checkboxes and writes only their
' determinate states onto the selected members and their symmetry partners, recording each real
' change in a change set. ApplyBackmarkToAllMembers sets the flag on every member, rebuilds
' backmark models and forwards the inputs, then calls SyncGlobalBackmarkToggle, which re-derives
' the global toggle inside a guard flag. The Append*Report methods each read
' AppGlobals.ViewModel.TowerIFCMembers and add blank-line-separated entries to a shared
' StringBuilder, returning early when the builder or the member collection is Nothing.
Imports System.Windows.Markup
Imports System.Windows.Media.Media3D
Imports HelixToolkit.Wpf.SharpDX
Imports HelixToolkit.SharpDX.Core
Imports System.Windows.Input
Imports System.Windows
Imports SharpDX
Imports SharpDX.Direct3D11
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports Fluent
Imports System.Text
Imports AlreTor
Imports MemberTopology
Imports RuleCatalog
Imports Resources2
Namespace BelneRex
Partial Public Class IFCViewerWindow : Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' Reads IsChecked from either a CheckBox or a MenuItem sender, so one handler can serve both
    ''' kinds of control; any other sender, including Nothing, yields Nothing, as does an
    ''' indeterminate box.
    ''' </summary>
    Private Function GetCheckedState(sender As Object) As Boolean?
        Dim box As System.Windows.Controls.CheckBox = TryCast(sender, System.Windows.Controls.CheckBox)
        If box IsNot Nothing Then
            Return box.IsChecked
        End If
        Dim item As System.Windows.Controls.MenuItem = TryCast(sender, System.Windows.Controls.MenuItem)
        If item IsNot Nothing Then
            Return item.IsChecked
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Pushes the tri-state multi-selection checkboxes onto the selection. A box is applied only
    ''' when it has a definite value, so an indeterminate (mixed) box leaves every member as it is.
    ''' A member is written and recorded only when its value actually differs, so the change set
    ''' holds no no-op entries. A Nothing change set or an empty member list makes the call do
    ''' nothing.
    ''' </summary>
    Private Sub ApplyMultiSelectionChanges(changes As RuleCatalog.MemberChangeSet)
        If changes Is Nothing Then Return
        ' Symmetry partners are included through GetMembersWithSymmetry, so mirrored members
        ' receive the same edits as the selected ones.
        Dim members As List(Of Pat_IFC_Member) = GetMembersWithSymmetry(SelectedMembers)
        If Not members.Any() Then Return

        If MultiShowBackmarkCheckBox IsNot Nothing AndAlso MultiShowBackmarkCheckBox.IsChecked.HasValue Then
            Dim showBackmark As Boolean = MultiShowBackmarkCheckBox.IsChecked.Value
            For Each member As Pat_IFC_Member In members
                If member.IsBackmarkEnabled <> showBackmark Then
                    member.IsBackmarkEnabled = showBackmark
                    changes.RecordChange(member, MirilioMemberInputFields.BackmarkEnabled, Nothing)
                End If
            Next
        End If

        If MultiSwapFlangeCheckBox IsNot Nothing AndAlso MultiSwapFlangeCheckBox.IsChecked.HasValue Then
            Dim swapFlange As Boolean = MultiSwapFlangeCheckBox.IsChecked.Value
            For Each member As Pat_IFC_Member In members
                If member.IsFlangeABSwapped <> swapFlange Then
                    member.IsFlangeABSwapped = swapFlange
                    changes.RecordChange(member, MirilioMemberInputFields.FlangeABSwapped, Nothing)
                End If
            Next
        End If

        If MultiHideCheckBox IsNot Nothing AndAlso MultiHideCheckBox.IsChecked.HasValue Then
            Dim hide As Boolean = MultiHideCheckBox.IsChecked.Value
            For Each member As Pat_IFC_Member In members
                If member.IsHiddenInViewer <> hide Then
                    member.IsHiddenInViewer = hide
                    changes.RecordChange(member, MirilioMemberInputFields.HiddenInViewer, Nothing)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets the backmark flag on every non-null tower member and rebuilds each one's backmark
    ''' model. The whole list is then forwarded once with the BackmarkEnabled field, rather than
    ''' once per member.
    ''' </summary>
    Private Sub ApplyBackmarkToAllMembers(enabled As Boolean)
        If AppGlobals.ViewModel?.TowerIFCMembers Is Nothing Then Return
        Dim members As List(Of Pat_IFC_Member) = Pat_IFC_Member.ToMemberList(AppGlobals.ViewModel.TowerIFCMembers)
        For Each member As Pat_IFC_Member In members
            If member IsNot Nothing Then
                member.IsBackmarkEnabled = enabled
                UpdateBackmarkModel(member)
            End If
        Next
        ForwardMemberInputs(members, MirilioMemberInputFields.BackmarkEnabled)
        ' The visible state is refreshed afterwards: the multi-selection panel when it is active,
        ' otherwise _Hold_IsBackmarkEnabled is re-read from the selected member so it matches that
        ' member's new flag.
        If IsMultiSelectionActive Then
            UpdateMultiSelectionPanel()
        ElseIf AppGlobals.ViewModel?.SelectedIFCMember IsNot Nothing Then
            _Hold_IsBackmarkEnabled = AppGlobals.ViewModel.SelectedIFCMember.IsBackmarkEnabled
        End If
        ' The global toggle is re-derived from the member states here, rather than being set
        ' straight to the enabled argument.
        SyncGlobalBackmarkToggle()
    End Sub

    ''' <summary>
    ''' Derives ShowBackmarkLinesForAllMembers from the members. Each assignment is wrapped in
    ''' _IsSyncingGlobalBackmarkToggle, so code that reads that flag can tell a programmatic sync
    ''' from a user toggle. The Finally block clears the flag even if the setter throws.
    ''' </summary>
    Private Sub SyncGlobalBackmarkToggle()
        If AppGlobals.ViewModel Is Nothing Then Return
        ' When there is no member collection, the toggle is forced off.
        If AppGlobals.ViewModel?.TowerIFCMembers Is Nothing Then
            _IsSyncingGlobalBackmarkToggle = True
            Try
                AppGlobals.ViewModel.ShowBackmarkLinesForAllMembers = False
            Finally
                _IsSyncingGlobalBackmarkToggle = False
            End Try
            Return
        End If
        Dim members As List(Of Pat_IFC_Member) = Pat_IFC_Member.ToMemberList(AppGlobals.ViewModel.TowerIFCMembers).Where(Function(m) DelegateCache.SharedInstance.IsNonNull(m)).ToList()
        ' All() is true for an empty sequence, so the Any() check keeps an empty list from
        ' switching the toggle on. For example, three members with one backmark off give False.
        Dim allEnabled As Boolean = members.Any() AndAlso members.All(Function(m) DelegateCache.SharedInstance.IsBackmarkOn(m))
        _IsSyncingGlobalBackmarkToggle = True
        Try
            AppGlobals.ViewModel.ShowBackmarkLinesForAllMembers = allEnabled
        Finally
            _IsSyncingGlobalBackmarkToggle = False
        End Try
    End Sub

    ''' <summary>
    ''' Lists which expected angle dimensions are missing. The pattern is chosen by the highest tier
    ''' that has any positive value: any positive BM31..BM33 selects the three-value check,
    ''' otherwise any positive BM21 or BM22 selects the two-value check, otherwise BM11 is checked
    ''' alone. For example, BM31=40, BM32=0 and BM33=5 yield only the text for BM32. When every
    ''' value in the chosen tier is positive, the joined list is empty and callers skip the group. A
    ''' Nothing profile returns the same text used for a missing BM11.
    ''' </summary>
    Private Function BuildAngleDescription(angles As AnglesDB) As String
        If angles Is Nothing Then Return ResourceStrings.aib()
        Dim missing As New List(Of String)
        If angles.BM31 > 0D OrElse angles.BM32 > 0D OrElse angles.BM33 > 0D Then
            If angles.BM31 <= 0D Then missing.Add(ResourceStrings.aiC())
            If angles.BM32 <= 0D Then missing.Add(ResourceStrings.aic())
            If angles.BM33 <= 0D Then missing.Add(ResourceStrings.aiD())
            Return String.Join(ResourceStrings.MO(), missing)
        ElseIf angles.BM21 > 0D OrElse angles.BM22 > 0D Then
            If angles.BM21 <= 0D Then missing.Add(ResourceStrings.aid())
            If angles.BM22 <= 0D Then missing.Add(ResourceStrings.aiE())
            Return String.Join(ResourceStrings.MO(), missing)
        Else
            If angles.BM11 <= 0D Then missing.Add(ResourceStrings.aib())
            Return String.Join(ResourceStrings.MO(), missing)
        End If
    End Function

    ''' <summary>
    ''' Adds a pair only when the value has visible text, and stores the value trimmed; a Nothing
    ''' key is replaced by ResourceStrings.c().
    ''' </summary>
    Private Shared Sub AddNonEmptyEntry(entries As List(Of KeyValuePair(Of String, String)), key As String, value As String)
        If entries IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(value) Then
            entries.Add(New KeyValuePair(Of String, String)(If(key, ResourceStrings.c()), value.Trim()))
        End If
    End Sub

    ''' <summary>
    ''' Groups members by the AngleDescription key and orders the groups by GroupKeyName. For each
    ''' group, the first member's TgProfile stands for the whole group, and groups whose description
    ''' reports nothing missing are skipped.
    ''' </summary>
    Private Sub AppendAngleGroupReport(ByRef report As StringBuilder)
        If report Is Nothing Then Return
        If AppGlobals.ViewModel?.TowerIFCMembers Is Nothing Then Return
        Dim angleGroups As List(Of IGrouping(Of String, Pat_IFC_Member)) = Pat_IFC_Member.ToMemberList(AppGlobals.ViewModel.TowerIFCMembers) _
            .Where(Function(m) DelegateCache.SharedInstance.HasTgProfile(m)) _
            .GroupBy(Function(m) DelegateCache.SharedInstance.AngleDescription(m)) _
            .OrderBy(Function(g) DelegateCache.SharedInstance.GroupKeyName(g)) _
            .ToList()
        For Each angleGroup As IGrouping(Of String, Pat_IFC_Member) In angleGroups
            Dim angles As AnglesDB = angleGroup.Select(Function(m) DelegateCache.SharedInstance.TgProfile(m)).FirstOrDefault()
            If angles Is Nothing Then Continue For
            Dim missing As String = BuildAngleDescription(angles)
            If String.IsNullOrWhiteSpace(missing) Then Continue For
            ' The label combines the angle type and size; if the formatted result is whitespace, a
            ' fallback label is used instead.
            Dim angleLabel As String = String.Format(ResourceStrings.QY(), angles.AngleType, angles.AngleSize).Trim()
            If String.IsNullOrWhiteSpace(angleLabel) Then
                angleLabel = ResourceStrings.aie()
            End If
            ' Names are taken first from members passing IsNotSymmetrySide, via NameForOrder. If
            ' that leaves none, every member in the group is tried through NameForFilter instead,
            ' with duplicates removed in both passes.
            Dim names As List(Of String) = angleGroup _
                .Where(Function(m) DelegateCache.SharedInstance.IsNotSymmetrySide(m)) _
                .Select(Function(m) DelegateCache.SharedInstance.NameForOrder(m)) _
                .Where(Function(s) DelegateCache.SharedInstance.HasText(s)) _
                .Distinct() _
                .ToList()
            If Not names.Any() Then
                names = angleGroup _
                    .Select(Function(m) DelegateCache.SharedInstance.NameForFilter(m)) _
                    .Where(Function(s) DelegateCache.SharedInstance.HasTextValue(s)) _
                    .Distinct() _
                    .ToList()
            End If
            ' At most five names are printed. For example, seven names list the first five and
            ' append the aif suffix, while zero names print the aiF placeholder.
            Dim nameList As String = String.Join(ResourceStrings.MO(), names.Take(5))
            If String.IsNullOrWhiteSpace(nameList) Then
                nameList = ResourceStrings.aiF()
            End If
            If names.Count > 5 Then
                nameList &= ResourceStrings.aif()
            End If
            report.AppendLine()
            report.AppendLine(String.Format(ResourceStrings.aiG(), missing, angleLabel, nameList))
        Next
    End Sub

    ''' <summary>
    ''' Flags members whose start-to-end thickness offset difference exceeds an allowance that grows
    ''' with member length. A non-positive rule length or offset produces a single aig line in place
    ''' of any per-member check.
    ''' </summary>
    Private Sub AppendThicknessOffsetReport(ByRef report As StringBuilder)
        If report Is Nothing Then Return
        If AppGlobals.ViewModel?.TowerIFCMembers Is Nothing Then Return
        Dim ruleLength As Decimal = AppGlobals.ViewModel.ThicknessOffsetDifferenceRuleLength
        Dim ruleOffset As Decimal = AppGlobals.ViewModel.ThicknessOffsetDifferenceRuleOffset
        If ruleLength <= 0D OrElse ruleOffset <= 0D Then
            report.AppendLine()
            report.AppendLine(ResourceStrings.aig())
            Return
        End If
        Dim members As List(Of Pat_IFC_Member) = Pat_IFC_Member.ToMemberList(AppGlobals.ViewModel.TowerIFCMembers)
        For Each member As Pat_IFC_Member In members
            If member Is Nothing Then Continue For
            Dim memberLength As Decimal = member.GetLengthMillimeters()
            If memberLength <= 0D Then Continue For
            Dim difference As Decimal = Math.Abs(member.AppliedStartThicknessOffset - member.AppliedEndThicknessOffset)
            ' The allowance scales linearly with length. For example, ruleLength 1000 and
            ' ruleOffset 1 give a member of length 2500 an allowance of 2.5, so start and end
            ' offsets of 3 and 0 (difference 3) are reported. Non-positive lengths were skipped
            ' earlier, so the allowance here is always positive.
            Dim allowed As Decimal = memberLength / ruleLength * ruleOffset
            If difference > allowed Then
                ' The name falls back to MemberNum when it is blank. Values are rounded to three
                ' places only in the printed text; the comparison above uses the unrounded values.
                Dim memberName As String = If(String.IsNullOrWhiteSpace(member.Name), member.MemberNum, member.Name)
                Dim panelText As String = If(String.IsNullOrWhiteSpace(member.PanelID), ResourceStrings.c(), String.Format(ResourceStrings.aiH(), member.PanelID))
                report.AppendLine()
                report.AppendLine(String.Format(ResourceStrings.aih(), memberName, panelText, Math.Round(difference, 3), Math.Round(allowed, 3), Math.Round(memberLength, 3), ruleLength, ruleOffset))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reports symmetry families whose measured lengths disagree, and runs only when
    ''' CheckSymmetryMemberLengthDifference is on. Unless the non-redundant option is set, only
    ''' members passing IsDesignated are passed to OffsetSolver.FindSymmetryFamilies. Families are
    ''' ordered by the first member's base name and then its direction, which gives a stable report
    ''' order.
    ''' </summary>
    Private Sub AppendSymmetryLengthReport(ByRef report As StringBuilder)
        Dim lengthMatcher As LengthMatcher = Nothing
        If report Is Nothing Then Return
        If AppGlobals.ViewModel?.TowerIFCMembers Is Nothing OrElse Not AppGlobals.ViewModel.CheckSymmetryMemberLengthDifference Then Return
        Dim members As List(Of Pat_IFC_Member) = Pat_IFC_Member.ToMemberList(AppGlobals.ViewModel.TowerIFCMembers)
        If Not AppGlobals.ViewModel.CheckNonRedundantSymmetryMemberLengthDifference Then
            members = members.Where(Function(m) DelegateCache.SharedInstance.IsDesignated(m)).ToList()
        End If
        Dim symmetryGroups As List(Of List(Of Pat_IFC_Member)) = OffsetSolver.FindSymmetryFamilies(members) _
            .OrderBy(Function(l) DelegateCache.SharedInstance.FirstMemberBaseName(l)) _
            .ThenBy(Function(l) DelegateCache.SharedInstance.FirstMemberDirection(l)) _
            .ToList()
        For Each symmetryGroup As List(Of Pat_IFC_Member) In symmetryGroups
            ' A new LengthMatcher is built for each family, with the previous matcher passed to
            ' its constructor.
            lengthMatcher = New LengthMatcher(lengthMatcher)
            Dim measured As List(Of NamedLength(Of Pat_IFC_Member, Decimal)) = symmetryGroup _
                .Select(Function(m) DelegateCache.SharedInstance.MeasureEndpoint(m)) _
                .Where(Function(x) DelegateCache.SharedInstance.HasPositiveLength(x)) _
                .ToList()
            ' A family needs at least two positive lengths before it can be compared. The first
            ' measured length becomes the target, and the family is reported unless every entry
            ' passes HasApproxLength against it.
            If measured.Count > 1 Then
                lengthMatcher.TargetLength = measured.First().Length
                If Not measured.All(AddressOf lengthMatcher.HasApproxLength) Then
                    Dim firstMember As Pat_IFC_Member = measured.First().Member
                    Dim familyKey As String = OffsetSolver.NormalizeFamilyKey(firstMember.Name)
                    Dim classText As String = If(String.IsNullOrWhiteSpace(firstMember.MClass), ResourceStrings.c(), String.Format(ResourceStrings.lm(), firstMember.MClass))
                    ' Lengths are listed in member-number order. Correction warnings from all
                    ' family members are de-duplicated case-insensitively and joined with line
                    ' feeds into an optional section.
                    Dim lengths As String = String.Join(ResourceStrings.MO(), measured _
                        .OrderBy(Function(x) DelegateCache.SharedInstance.MemberNumber(x)) _
                        .Select(Function(x) DelegateCache.SharedInstance.DescribeLength(x)))
                    Dim warnings As List(Of String) = symmetryGroup _
                        .Select(Function(m) DelegateCache.SharedInstance.CorrectionWarningText(m)) _
                        .Where(Function(s) DelegateCache.SharedInstance.IsNotDefaultText(s)) _
                        .Distinct(StringComparer.OrdinalIgnoreCase) _
                        .ToList()
                    Dim warningText As String = If(warnings.Any(), String.Format(ResourceStrings.aiI(), String.Join(ResourceStrings.LF(), warnings)), ResourceStrings.c())
                    report.AppendLine()
                    ' MemDirection is read through a cast to Pat_Member, and a Nothing direction
                    ' prints the aiJ fallback.
                    report.AppendLine(String.Format(ResourceStrings.aii(), familyKey, If(DirectCast(firstMember, Pat_Member).MemDirection, ResourceStrings.aiJ()), classText, lengths, warningText))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Lists each member's ArmTopBackmarkAlignmentWarning, and runs only in IFC connections mode. A
    ''' Nothing warning is replaced by ResourceStrings.c() before trimming, so the comparison with
    ''' that same value decides which members are skipped. The name falls back from Name to
    ''' MemberNum and then to the aij placeholder.
    ''' </summary>
    Private Sub AppendArmAlignmentWarnings(ByRef report As StringBuilder)
        If report Is Nothing Then Return
        If AppGlobals.ViewModel?.TowerIFCMembers Is Nothing OrElse Not AppGlobals.ViewModel.IFC_ConnectionsMode Then Return
        For Each member As Pat_IFC_Member In Pat_IFC_Member.ToMemberList(AppGlobals.ViewModel.TowerIFCMembers)
            If member Is Nothing Then Continue For
            Dim warning As String = If(member.ArmTopBackmarkAlignmentWarning, ResourceStrings.c()).Trim()
            If warning <> ResourceStrings.c() Then
                Dim memberName As String
                If Not String.IsNullOrWhiteSpace(member.Name) Then
                    memberName = member.Name
                Else
                    memberName = If(member.MemberNum, ResourceStrings.aij())
                End If
                Dim panelText As String = If(String.IsNullOrWhiteSpace(member.PanelID), ResourceStrings.c(), String.Format(ResourceStrings.aiH(), member.PanelID))
                report.AppendLine()
                report.AppendLine(String.Format(ResourceStrings.aiK(), memberName, panelText, warning))
            End If
        Next
    End Sub

    ''' <summary>
    ''' True only for a non-null member whose MClass contains the bM resource text, using an
    ''' ordinal, case-insensitive comparison.
    ''' </summary>
    Private Shared Function HasMClassText(member As Pat_IFC_Member) As Boolean
        Return member IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(member.MClass) AndAlso member.MClass.IndexOf(ResourceStrings.bM(), StringComparison.OrdinalIgnoreCase) >= 0
    End Function
End Class
End Namespace
