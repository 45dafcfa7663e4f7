' Groups small one-argument predicates, selectors and formatters in DelegateCache, together with
' one output-event handler and one message box routine, all reachable through the shared Instance.
' Each connection check on Pat_Node rejects ghost nodes first and then reads a single connection
' flag. The clearance-tower variants choose between the mid and all insulator flags according to
' the ClearanceTowerType currently held by the global view model, so the same node can give
' different answers as that setting changes. Member, panel and tow-combination helpers read or
' coalesce properties, compare them with resource strings, or forward to MainWindow helpers such
' as HasLegCombPanel, FormatCoordinate and GetOrderValue. The only stored state in this part is
' Instance and the lazily filled AnyTowPanelPredicate.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows
Imports AlreTor

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Nested type: DelegateCache"

    Partial Friend NotInheritable Class DelegateCache

#Region "Fields"

        ''' <summary>
        ''' Shared object whose instance methods are turned into delegates; HasAnyTowPanel binds
        ''' Instance.HasTowPanel, so every cached predicate runs against this one object.
        ''' </summary>
        Public Shared ReadOnly Instance As New DelegateCache
        ''' <summary>
        ''' Filled on the first HasAnyTowPanel call that finds a panel list and reused afterwards;
        ''' because it is public and writable, any predicate assigned here earlier is used in place
        ''' of HasTowPanel.
        ''' </summary>
        Public Shared AnyTowPanelPredicate As Func(Of MainViewModel.TowCombPanelsGrid, Boolean)

#End Region

        ''' <summary>
        ''' Short-circuits on ghost nodes, so for them the global view model is not read at all. For
        ''' a real node, when ClearanceTowerType equals resource bS() only InsulatorMidConnection
        ''' counts; for any other type InsulatorAllConnection decides. Example: a non-ghost node
        ''' with mid True and all False returns True under bS() and False otherwise.
        ''' </summary>
        Friend Function IsClearanceTowerConnected(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso If(MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.bS(), node.InsulatorMidConnection, node.InsulatorAllConnection)
        End Function

        ''' <summary>
        ''' A ghost node is never counted, even when its InsulatorMidConnection flag is set.
        ''' </summary>
        Friend Function IsMidInsulatorConnected(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        ''' <summary>
        ''' Same test as IsMidInsulatorConnected; it is kept as a separate delegate target.
        ''' </summary>
        Friend Function IsMidInsulatorConnected2(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        ''' <summary>
        ''' True only for non-ghost nodes that carry the LCA connection flag.
        ''' </summary>
        Friend Function IsLcaConnected(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.LCAConnection
        End Function

        ''' <summary>
        ''' Identical to IsClearanceTowerConnected, including the per-call read of the current
        ''' ClearanceTowerType.
        ''' </summary>
        Friend Function IsClearanceTowerConnected2(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso If(MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.bS(), node.InsulatorMidConnection, node.InsulatorAllConnection)
        End Function

        Friend Function IsMidInsulatorConnected3(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsMidInsulatorConnected4(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        ''' <summary>
        ''' True only for non-ghost nodes whose IPConnection flag is set.
        ''' </summary>
        Friend Function IsIPConnected(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.IPConnection
        End Function

        ''' <summary>
        ''' True only for non-ghost nodes whose RCAConnection flag is set.
        ''' </summary>
        Friend Function IsRcaConnected(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.RCAConnection
        End Function

        ''' <summary>
        ''' Same rule as IsClearanceTowerConnected: bS() selects the mid flag, any other type
        ''' selects the all flag.
        ''' </summary>
        Friend Function IsClearanceTowerConnected3(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso If(MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.bS(), node.InsulatorMidConnection, node.InsulatorAllConnection)
        End Function

        Friend Function IsMidInsulatorConnected5(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsMidInsulatorConnected6(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsIPConnected2(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.IPConnection
        End Function

        ''' <summary>
        ''' True only for non-ghost nodes whose BCAConnection flag is set.
        ''' </summary>
        Friend Function IsBcaConnected(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.BCAConnection
        End Function

        Friend Function IsClearanceTowerConnected4(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso If(MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.bS(), node.InsulatorMidConnection, node.InsulatorAllConnection)
        End Function

        Friend Function IsMidInsulatorConnected7(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsMidInsulatorConnected8(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsIPConnected3(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.IPConnection
        End Function

        ''' <summary>
        ''' True only for non-ghost nodes whose FCAConnection flag is set.
        ''' </summary>
        Friend Function IsFcaConnected(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.FCAConnection
        End Function

        Friend Function IsClearanceTowerConnected5(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso If(MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.bS(), node.InsulatorMidConnection, node.InsulatorAllConnection)
        End Function

        Friend Function IsMidInsulatorConnected9(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsMidInsulatorConnected10(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsIPConnected4(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.IPConnection
        End Function

        ''' <summary>
        ''' True only for non-ghost nodes whose BodySlopeConnection flag is set.
        ''' </summary>
        Friend Function IsBodySlopeConnected(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.BodySlopeConnection
        End Function

        ''' <summary>
        ''' Same test as IsBodySlopeConnected.
        ''' </summary>
        Friend Function IsBodySlopeConnected2(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.BodySlopeConnection
        End Function

        Friend Function IsLcaConnected2(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.LCAConnection
        End Function

        ''' <summary>
        ''' Reads the global view model on every call, so a change of ClearanceTowerType between two
        ''' queries changes which flag is checked.
        ''' </summary>
        Friend Function IsClearanceTowerConnected6(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso If(MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.bS(), node.InsulatorMidConnection, node.InsulatorAllConnection)
        End Function

        Friend Function IsMidInsulatorConnected11(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsMidInsulatorConnected12(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsRcaConnected2(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.RCAConnection
        End Function

        Friend Function IsClearanceTowerConnected7(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso If(MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.bS(), node.InsulatorMidConnection, node.InsulatorAllConnection)
        End Function

        Friend Function IsMidInsulatorConnected13(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsMidInsulatorConnected14(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsBcaConnected2(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.BCAConnection
        End Function

        ''' <summary>
        ''' Same clearance-tower rule; a ghost node returns False whatever its flags hold.
        ''' </summary>
        Friend Function IsClearanceTowerConnected8(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso If(MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.bS(), node.InsulatorMidConnection, node.InsulatorAllConnection)
        End Function

        Friend Function IsMidInsulatorConnected15(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsMidInsulatorConnected16(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsFcaConnected2(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.FCAConnection
        End Function

        Friend Function IsClearanceTowerConnected9(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso If(MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.bS(), node.InsulatorMidConnection, node.InsulatorAllConnection)
        End Function

        Friend Function IsMidInsulatorConnected17(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsMidInsulatorConnected18(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsClearanceTowerConnected10(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso If(MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.bS(), node.InsulatorMidConnection, node.InsulatorAllConnection)
        End Function

        Friend Function IsMidInsulatorConnected19(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsMidInsulatorConnected20(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        ''' <summary>
        ''' Same clearance-tower rule as the numbered variants above.
        ''' </summary>
        Friend Function IsClearanceTowerConnected11(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso If(MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.bS(), node.InsulatorMidConnection, node.InsulatorAllConnection)
        End Function

        Friend Function IsMidInsulatorConnected21(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsMidInsulatorConnected22(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsClearanceTowerConnected12(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso If(MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.bS(), node.InsulatorMidConnection, node.InsulatorAllConnection)
        End Function

        Friend Function IsMidInsulatorConnected23(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsMidInsulatorConnected24(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsClearanceTowerConnected13(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso If(MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.bS(), node.InsulatorMidConnection, node.InsulatorAllConnection)
        End Function

        Friend Function IsMidInsulatorConnected25(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsMidInsulatorConnected26(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsClearanceTowerConnected14(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso If(MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.bS(), node.InsulatorMidConnection, node.InsulatorAllConnection)
        End Function

        Friend Function IsMidInsulatorConnected27(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsMidInsulatorConnected28(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        ''' <summary>
        ''' Same test as IsIPConnected.
        ''' </summary>
        Friend Function IsIPConnected5(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.IPConnection
        End Function

        Friend Function IsIPConnected6(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.IPConnection
        End Function

        Friend Function IsIPConnected7(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.IPConnection
        End Function

        Friend Function IsIPConnected8(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.IPConnection
        End Function

        ''' <summary>
        ''' Same test as IsLcaConnected.
        ''' </summary>
        Friend Function IsLcaConnected3(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.LCAConnection
        End Function

        Friend Function IsRcaConnected3(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.RCAConnection
        End Function

        Friend Function IsBcaConnected3(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.BCAConnection
        End Function

        Friend Function IsFcaConnected3(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.FCAConnection
        End Function

        Friend Function IsBodySlopeConnected3(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.BodySlopeConnection
        End Function

        Friend Function IsBodySlopeConnected4(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.BodySlopeConnection
        End Function

        ''' <summary>
        ''' Has the handler shape of a process data-received event. Data is Nothing once the
        ''' redirected stream closes, so that final event is skipped and only real lines reach
        ''' ConsoleOutputManager.
        ''' </summary>
        Friend Sub AppendOutputLine(sender As Object, e As DataReceivedEventArgs)
            If e.Data IsNot Nothing Then
                ConsoleOutputManager.AppendLine(e.Data)
            End If
        End Sub

        ''' <summary>
        ''' Shows a modal box with OK and the asterisk (information) icon; text and caption both
        ''' come from resource strings, and the call returns only after the user closes it.
        ''' </summary>
        Friend Sub ShowInfoMessage()
            MessageBox.Show(Resources2.ResourceStrings.amt(), Resources2.ResourceStrings.Bl(), MessageBoxButton.OK, MessageBoxImage.Asterisk)
        End Sub

        ''' <summary>
        ''' Inverts MergeContinuos, so members merged as continuous are filtered out.
        ''' </summary>
        Friend Function IsNotMergeContinuous(member As Pat_IFC_Member) As Boolean
            Return Not member.MergeContinuos
        End Function

        ''' <summary>
        ''' Needs a non-null member: MergeContinuos is read in every case because the plain And
        ''' evaluates both sides. A member whose Name is Nothing or equal to resource c() fails, and
        ''' so does any member merged as continuous.
        ''' </summary>
        Friend Function HasNamedUnmergedMember(member As Pat_IFC_Member) As Boolean
            Return (member.Name IsNot Nothing AndAlso member.Name <> Resources2.ResourceStrings.c()) And Not member.MergeContinuos
        End Function

        ''' <summary>
        ''' Same test as HasNamedUnmergedMember.
        ''' </summary>
        Friend Function HasNamedUnmergedMember2(member As Pat_IFC_Member) As Boolean
            Return (member.Name IsNot Nothing AndAlso member.Name <> Resources2.ResourceStrings.c()) And Not member.MergeContinuos
        End Function

        ''' <summary>
        ''' Projects a member onto its PanelID string unchanged, so Nothing passes through.
        ''' </summary>
        Friend Function GetPanelId(member As Pat_IFC_Member) As String
            Return member.PanelID
        End Function

        ''' <summary>
        ''' Same test as HasNamedUnmergedMember.
        ''' </summary>
        Friend Function HasNamedUnmergedMember3(member As Pat_IFC_Member) As Boolean
            Return (member.Name IsNot Nothing AndAlso member.Name <> Resources2.ResourceStrings.c()) And Not member.MergeContinuos
        End Function

        Friend Function IsMemberValid(member As Pat_IFC_Member) As Boolean
            ' The result comes entirely from Pat_IFC_Member.IsValid.
            Return member.IsValid
        End Function

        ''' <summary>
        ''' Same clearance-tower rule; the flag choice follows the current ClearanceTowerType.
        ''' </summary>
        Friend Function IsClearanceTowerConnected15(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso If(MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.bS(), node.InsulatorMidConnection, node.InsulatorAllConnection)
        End Function

        Friend Function IsMidInsulatorConnected29(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsMidInsulatorConnected30(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        ''' <summary>
        ''' Returns Name as is, with no coalescing, unlike GetMemberNameOrEmpty further down.
        ''' </summary>
        Friend Function GetNodeName(node As Pat_Node) As String
            Return node.Name
        End Function

        Friend Function GetNodeName2(node As Pat_Node) As String
            Return node.Name
        End Function

        Friend Function GetNodeName3(node As Pat_Node) As String
            Return node.Name
        End Function

        ''' <summary>
        ''' True when OuterDim is set; the contents of OuterDim are not examined.
        ''' </summary>
        Friend Function HasOuterDim(panel As MainViewModel.PanelGrid) As Boolean
            Return panel.OuterDim IsNot Nothing
        End Function

        ''' <summary>
        ''' Returns True as soon as any condition holds: a missing panel, a pattern equal to
        ''' resource c(), a height of zero or below, or a PanelType that does not contain resource
        ''' bE(). InStr is 1-based and returns 0 when the text is absent or PanelType is Nothing.
        ''' Example: height 0 marks the panel invalid whatever its pattern or type. The cast
        ''' requires the panel to be a PanelsInfo at run time.
        ''' </summary>
        Friend Function IsPanelGridInvalid(panel As MainViewModel.PanelGrid) As Boolean
            Return panel Is Nothing OrElse panel.PanelPattern = Resources2.ResourceStrings.c() OrElse panel.PanelHeight <= 0D OrElse InStr(DirectCast(panel, PanelsInfo).PanelType, Resources2.ResourceStrings.bE()) = 0
        End Function

        ''' <summary>
        ''' Both TowPanel and TowSlope must hold a character other than white space; "  " counts as
        ''' missing.
        ''' </summary>
        Friend Function HasTowPanelAndSlope(panel As MainViewModel.TowCombPanelsGrid) As Boolean
            Return Not String.IsNullOrWhiteSpace(panel.TowPanel) AndAlso Not String.IsNullOrWhiteSpace(panel.TowSlope)
        End Function

        ''' <summary>
        ''' Same test as HasTowPanelAndSlope.
        ''' </summary>
        Friend Function HasTowPanelAndSlope2(panel As MainViewModel.TowCombPanelsGrid) As Boolean
            Return Not String.IsNullOrWhiteSpace(panel.TowPanel) AndAlso Not String.IsNullOrWhiteSpace(panel.TowSlope)
        End Function

        ''' <summary>
        ''' Placeholders 0, 1 and 2 of resource format xs() receive TowPanelID, TowSlope and
        ''' TowPanel in that order. The current culture applies, and a placeholder index above 2
        ''' throws FormatException.
        ''' </summary>
        Friend Function FormatTowPanelLabel(panel As MainViewModel.TowCombPanelsGrid) As String
            Return String.Format(Resources2.ResourceStrings.xs(), panel.TowPanelID, panel.TowSlope, panel.TowPanel)
        End Function

        ''' <summary>
        ''' Same test as IsIPConnected.
        ''' </summary>
        Friend Function IsIPConnected9(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.IPConnection
        End Function

        Friend Function IsClearanceTowerConnected16(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso If(MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.bS(), node.InsulatorMidConnection, node.InsulatorAllConnection)
        End Function

        Friend Function IsMidInsulatorConnected31(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsMidInsulatorConnected32(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        ''' <summary>
        ''' Same projection as GetNodeName; Nothing names are returned unchanged.
        ''' </summary>
        Friend Function GetNodeName4(node As Pat_Node) As String
            Return node.Name
        End Function

        Friend Function GetNodeName5(node As Pat_Node) As String
            Return node.Name
        End Function

        Friend Function GetNodeName6(node As Pat_Node) As String
            Return node.Name
        End Function

        Friend Function IsIPConnected10(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.IPConnection
        End Function

        Friend Function IsClearanceTowerConnected17(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso If(MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.bS(), node.InsulatorMidConnection, node.InsulatorAllConnection)
        End Function

        Friend Function IsMidInsulatorConnected33(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsMidInsulatorConnected34(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function GetNodeName7(node As Pat_Node) As String
            Return node.Name
        End Function

        Friend Function GetNodeName8(node As Pat_Node) As String
            Return node.Name
        End Function

        Friend Function GetNodeName9(node As Pat_Node) As String
            Return node.Name
        End Function

        Friend Function IsIPConnected11(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.IPConnection
        End Function

        ''' <summary>
        ''' Same clearance-tower rule as IsClearanceTowerConnected.
        ''' </summary>
        Friend Function IsClearanceTowerConnected18(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso If(MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.bS(), node.InsulatorMidConnection, node.InsulatorAllConnection)
        End Function

        Friend Function IsMidInsulatorConnected35(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsMidInsulatorConnected36(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function GetNodeName10(node As Pat_Node) As String
            Return node.Name
        End Function

        Friend Function GetNodeName11(node As Pat_Node) As String
            Return node.Name
        End Function

        Friend Function GetNodeName12(node As Pat_Node) As String
            Return node.Name
        End Function

        Friend Function IsIPConnected12(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.IPConnection
        End Function

        Friend Function IsClearanceTowerConnected19(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso If(MemberTopology.AppGlobals.ViewModel.ClearanceTowerType = Resources2.ResourceStrings.bS(), node.InsulatorMidConnection, node.InsulatorAllConnection)
        End Function

        Friend Function IsMidInsulatorConnected37(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function IsMidInsulatorConnected38(node As Pat_Node) As Boolean
            Return Not node.IsGhost AndAlso node.InsulatorMidConnection
        End Function

        Friend Function GetNodeName13(node As Pat_Node) As String
            Return node.Name
        End Function

        Friend Function GetNodeName14(node As Pat_Node) As String
            Return node.Name
        End Function

        Friend Function GetNodeName15(node As Pat_Node) As String
            Return node.Name
        End Function

        ''' <summary>
        ''' Returns False when the panel list is Nothing and also when it is empty, because Any over
        ''' no items is False. Otherwise it returns True at the first panel that passes the cached
        ''' predicate.
        ''' </summary>
        Friend Function HasAnyTowPanel(towComb As MainViewModel.TowCombGrid) As Boolean
            If towComb.TowCPanelsList IsNot Nothing Then
                Dim panels As ObservableCollection(Of MainViewModel.TowCombPanelsGrid) = towComb.TowCPanelsList
                Dim predicate As Func(Of MainViewModel.TowCombPanelsGrid, Boolean)
                ' Reusing the stored delegate avoids building a new one on each call; the first
                ' call stores it for later calls.
                If AnyTowPanelPredicate IsNot Nothing Then
                    predicate = AnyTowPanelPredicate
                Else
                    ' Bound to Instance and not to the current object, so the cached delegate
                    ' stays tied to the shared instance.
                    predicate = New Func(Of MainViewModel.TowCombPanelsGrid, Boolean)(AddressOf Instance.HasTowPanel)
                    AnyTowPanelPredicate = predicate
                End If
                Return panels.Any(predicate)
            End If
            Return False
        End Function

        ''' <summary>
        ''' Checks only TowPanel; TowSlope is ignored, unlike HasTowPanelAndSlope.
        ''' </summary>
        Friend Function HasTowPanel(panel As MainViewModel.TowCombPanelsGrid) As Boolean
            Return Not String.IsNullOrWhiteSpace(panel.TowPanel)
        End Function

        ''' <summary>
        ''' Delegates entirely to MainWindow.HasLegCombPanel; IsTowCombIncomplete returns the exact
        ''' opposite for the same input.
        ''' </summary>
        Friend Function IsTowCombComplete(towComb As MainViewModel.TowCombGrid) As Boolean
            Return MainWindow.HasLegCombPanel(towComb)
        End Function

        ''' <summary>
        ''' Returns TCName unchanged, which may be Nothing.
        ''' </summary>
        Friend Function GetTowCombName(towComb As MainViewModel.TowCombGrid) As String
            Return towComb.TCName
        End Function

        ''' <summary>
        ''' Logical negation of IsTowCombComplete, which makes it usable as a separate filter
        ''' delegate.
        ''' </summary>
        Friend Function IsTowCombIncomplete(towComb As MainViewModel.TowCombGrid) As Boolean
            Return Not MainWindow.HasLegCombPanel(towComb)
        End Function

        ''' <summary>
        ''' Same projection as GetTowCombName.
        ''' </summary>
        Friend Function GetTowCombDisplayName(towComb As MainViewModel.TowCombGrid) As String
            Return towComb.TCName
        End Function

        ''' <summary>
        ''' Lets a Double be formatted as a coordinate through a delegate; the output format is set
        ''' entirely by MainWindow.FormatCoordinate.
        ''' </summary>
        Friend Function FormatDouble(value As Double) As String
            Return MainWindow.FormatCoordinate(value)
        End Function

        ''' <summary>
        ''' Strictly longer than 75 characters: a 75-character string gives False and a 76-character
        ''' one gives True. The text must not be Nothing, because Length is read directly.
        ''' </summary>
        Friend Function IsLongText(text As String) As Boolean
            Return text.Length > 75
        End Function

        ''' <summary>
        ''' A null member gives False before any cast. For others, Surface must contain resource
        ''' bJ() and MClass must differ from both resource Lp() and resource LQ(). The cast requires
        ''' the member to be a Pat_Member at run time.
        ''' </summary>
        Friend Function IsSpecialSurfaceMember(member As Pat_IFC_Member) As Boolean
            Return member IsNot Nothing AndAlso InStr(DirectCast(member, Pat_Member).Surface, Resources2.ResourceStrings.bJ()) > 0 AndAlso member.MClass <> Resources2.ResourceStrings.Lp() AndAlso member.MClass <> Resources2.ResourceStrings.LQ()
        End Function

        ''' <summary>
        ''' Decided entirely by MainWindow.HasSidesWithBeam for the given connection.
        ''' </summary>
        Private Function IsArsValid(connection As BraceConnection) As Boolean
            Return MainWindow.HasSidesWithBeam(connection)
        End Function

        ''' <summary>
        ''' Projects a brace connection onto its integer PointId.
        ''' </summary>
        Private Function GetArsPointId(connection As BraceConnection) As Integer
            Return connection.PointId
        End Function

        ''' <summary>
        ''' InStr returns a 1-based position, so any result above zero means resource amU() occurs
        ''' in Surface. The member must be non-null and a Pat_Member.
        ''' </summary>
        Friend Function HasSurfaceMarker(member As Pat_IFC_Member) As Boolean
            Return InStr(DirectCast(member, Pat_Member).Surface, Resources2.ResourceStrings.amU()) > 0
        End Function

        ''' <summary>
        ''' If() coalesces: resource c() replaces MemberNum only when MemberNum is Nothing, so an
        ''' existing value, even a blank one, is kept.
        ''' </summary>
        Friend Function GetMemberNumOrEmpty(member As Pat_IFC_Member) As String
            Return If(member.MemberNum, Resources2.ResourceStrings.c())
        End Function

        Friend Function GetMemberNumOrEmpty2(member As Pat_IFC_Member) As String
            Return If(member.MemberNum, Resources2.ResourceStrings.c())
        End Function

        ''' <summary>
        ''' Returns the Decimal computed by MainWindow.GetOrderValue for the member; no rounding is
        ''' applied here.
        ''' </summary>
        Friend Function GetMemberValue(member As Pat_IFC_Member) As Decimal
            Return MainWindow.GetOrderValue(member)
        End Function

        ''' <summary>
        ''' Resource c() stands in only when Name is Nothing.
        ''' </summary>
        Friend Function GetMemberNameOrEmpty(member As Pat_IFC_Member) As String
            Return If(member.Name, Resources2.ResourceStrings.c())
        End Function

        Friend Function GetMemberNumOrEmpty3(member As Pat_IFC_Member) As String
            Return If(member.MemberNum, Resources2.ResourceStrings.c())
        End Function

        ''' <summary>
        ''' Same as GetMemberValue.
        ''' </summary>
        Friend Function GetMemberValue2(member As Pat_IFC_Member) As Decimal
            Return MainWindow.GetOrderValue(member)
        End Function

        Friend Function GetMemberNameOrEmpty2(member As Pat_IFC_Member) As String
            Return If(member.Name, Resources2.ResourceStrings.c())
        End Function

        Friend Function GetMemberNumOrEmpty4(member As Pat_IFC_Member) As String
            Return If(member.MemberNum, Resources2.ResourceStrings.c())
        End Function

        ''' <summary>
        ''' A plain null check; the member's contents are not inspected.
        ''' </summary>
        Friend Function IsMemberPresent2(member As Pat_IFC_Member) As Boolean
            Return member IsNot Nothing
        End Function

        Friend Function IsMemberPresent22(member As Pat_IFC_Member) As Boolean
            Return member IsNot Nothing
        End Function

        Friend Function HasSylezaId(segment As IFCMemberSegment) As Boolean
            ' A SylezaID of zero or below counts the same as a missing segment.
            Return segment IsNot Nothing AndAlso segment.SylezaID > 0
        End Function

        ''' <summary>
        ''' Invariant culture keeps the text the same under any user locale. Example: key -42 always
        ''' becomes "-42", whatever minus sign the current culture uses.
        ''' </summary>
        Friend Function GetKeyText(entry As KeyValuePair(Of Integer, Pat_IFC_Member)) As String
            Return entry.Key.ToString(CultureInfo.InvariantCulture)
        End Function

        Friend Function GetKeyText2(entry As KeyValuePair(Of Integer, Pat_IFC_Member)) As String
            Return entry.Key.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Returns the member's DesignGroupData; a Value of Nothing in the pair throws on access.
        ''' </summary>
        Friend Function GetDesignGroup(entry As KeyValuePair(Of Integer, Pat_IFC_Member)) As DesignGroup
            Return entry.Value.DesignGroupData
        End Function

        ''' <summary>
        ''' Same projection as GetDesignGroup.
        ''' </summary>
        Friend Function GetDesignGroup2(entry As KeyValuePair(Of Integer, Pat_IFC_Member)) As DesignGroup
            Return entry.Value.DesignGroupData
        End Function

    End Class

#End Region

End Class
End Namespace
