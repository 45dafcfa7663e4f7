' Keeps the window's 3D scene of IFC members in step with the view model. Each member adds a
' flange mesh, a wireframe, bolt-hole fill and wire models, and a backmark line model to five
' model groups, all tagged with the member's name. View-model property changes are handled on the
' UI thread and lead to a full rebuild, a visual refresh or a backmark toggle. A full rebuild
' clears every group and then adds models for each visible member. A partial update removes one
' member's models by tag and adds them back if the member is still visible. The progress variants
' take a snapshot of all five groups first, restore it if a step throws and then rethrow; every
' rebuild path ends with RefreshAll.
Option Infer On

Imports HelixToolkit.Wpf.SharpDX
Imports MemberTopology

Namespace BelneRex
Partial Public Class IFCViewerWindow
    Inherits Fluent.RibbonWindow

#Region "IFCMembers"

    ''' <summary>
    ''' Line width for backmark models, drawn thicker than the 0.5 wireframe edges so backmarks
    ''' stand out.
    ''' </summary>
    Private Const BackmarkLineThickness As Double = 0.8


    Private Sub OnViewModelPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Changes that arrive before the window has loaded are dropped, because the model groups
        ' may not exist yet.
        If e Is Nothing OrElse Not IsLoaded Then Exit Sub
        If e.PropertyName = IFCProjectPropertyNames.IsShown Then
            'NOTE: This could carry a performance hit if IsShown is being toggled frequently through the UI... consider adding a small throttle
            If Dispatcher.CheckAccess Then
                ' Scene objects must be changed on the dispatcher thread, so each branch runs
                ' directly when already on it and otherwise marshals the call with a synchronous
                ' Invoke.
                RefreshAllMemberVisuals()
            Else
                Dispatcher.Invoke(Sub() RefreshAllMemberVisuals())
            End If
        ElseIf e.PropertyName = IFCProjectPropertyNames.BackmarkLayer Then
            If Dispatcher.CheckAccess Then
                RebuildAllModels()
            Else
                Dispatcher.Invoke(Sub() RebuildAllModels())
            End If
        ElseIf e.PropertyName = NameOf(MainViewModel.ShowBackmarkLinesForAllMembers) Then
            ' While this flag is set, changes to the global backmark property are ignored, so a
            ' value written during a toggle sync does not apply backmarks to every member a second
            ' time.
            If _IsSyncingGlobalBackmarkToggle Then Exit Sub
            Dim showBackmarksForAllMembers As Boolean = (AppGlobals.ViewModel IsNot Nothing AndAlso AppGlobals.ViewModel.ShowBackmarkLinesForAllMembers)
            If Dispatcher.CheckAccess Then
                ApplyBackmarkToAllMembers(showBackmarksForAllMembers)
            Else
                Dispatcher.Invoke(Sub() ApplyBackmarkToAllMembers(showBackmarksForAllMembers))
            End If
        End If
    End Sub

    Private Sub RebuildAllModels()
        ' All five groups must exist, because GetVisibleMembers clears each of them and
        ' AddMemberModels adds to each of them.
        If IFCFlangesGroup Is Nothing OrElse WireFrameGroup Is Nothing OrElse IFCBoltHoleFillGroup Is Nothing OrElse IFCBoltHoleWireGroup Is Nothing OrElse BackmarkGroup Is Nothing Then Exit Sub
        Try

            ' GetVisibleMembers also clears every group, so the adds below start from an empty
            ' scene and produce no duplicate models.
            Dim iModelsToShow As List(Of AlreTor.Pat_IFC_Member) = GetVisibleMembers()

            'Update flange, wireframe, and bolt hole models
            For Each iIFCMember In iModelsToShow
                AddMemberModels(iIFCMember)
            Next
            RefreshAll()

        Catch ex As Exception
            ' Errors are shown to the user and not rethrown, and the groups keep whatever was
            ' added before the failure.
            MsgBox($"An exception occurred while refreshing the IFC member model state:{vbCrLf}{ex.Message}", MsgBoxStyle.Exclamation, "Unable to refresh IFC member model state")
            Exit Sub
        End Try

    End Sub

    Private Sub BuildAllWithProgress(progressHandler As Action(Of Integer, String, String))
        Dim iModelsToRefresh As List(Of AlreTor.Pat_IFC_Member) = Nothing
        ' Progress for this stage moves only from 96 to 99, and the callback may be Nothing.
        progressHandler?.Invoke(96, "Regenerating models", "Regenerating models for shown members")
        Dim previousState As ModelSnapshot = Nothing

        Try
            Dispatcher.Invoke(Sub()
                                  ' The snapshot must be taken before GetVisibleMembers clears the
                                  ' groups; otherwise the rollback would restore an empty scene.
                                  previousState = CaptureModelSnapshot()
                                  iModelsToRefresh = GetVisibleMembers()
                              End Sub)
            For i As Integer = 0 To iModelsToRefresh.Count - 1
                Dim iMember As AlreTor.Pat_IFC_Member = iModelsToRefresh(i)
                ' Spreads the last three percent across the members and caps it at 99. For
                ' example, with 4 members, i = 0..3 gives floor(0.75, 1.5, 2.25, 3.0) = 0, 1, 2,
                ' 3, so progress goes 96, 97, 98, 99. Math.Max guards the division.
                Dim progressValue As Integer = Math.Min(99, 96 + CInt(Math.Floor((i + 1) * 3D / Math.Max(1, iModelsToRefresh.Count))))
                progressHandler?.Invoke(progressValue, "Regenerating models", String.Format("Regenerating model {0} of {1}: {2}", i + 1, iModelsToRefresh.Count, iMember.Name))
                ' Each member is added in its own Background-priority Invoke, so pending
                ' higher-priority dispatcher work such as input and rendering can run between
                ' members.
                Dispatcher.Invoke(Sub()
                                      AddMemberModels(iMember)
                                  End Sub, System.Windows.Threading.DispatcherPriority.Background)
            Next

            Dispatcher.Invoke(Sub()
                                  RefreshAll()
                              End Sub, System.Windows.Threading.DispatcherPriority.Background)

        Catch ex As Exception
            ' previousState is still Nothing if the first Invoke failed before the capture
            ' finished; in that case nothing is restored and the exception still propagates.
            If previousState IsNot Nothing Then Dispatcher.Invoke(Sub() ApplyModelSnapshot(previousState))

            Throw
        End Try

    End Sub

    Private Sub UpdateMembersWithProgress(ByVal IFCMembers As IEnumerable(Of AlreTor.Pat_IFC_Member), ByVal BackmarkGroups As IEnumerable(Of AlreTor.Pat_IFC_Member), progressHandler As Action(Of Integer, String, String))
        ' Names are matched without regard to case, so a member listed in both inputs, or with
        ' different casing, is regenerated only once.
        Dim iMembersToRegenerateModelsFor As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        'Add all member names to be regenerated
        For Each iMember In If(IFCMembers, Enumerable.Empty(Of AlreTor.Pat_IFC_Member))
            If iMember Is Nothing OrElse String.IsNullOrWhiteSpace(iMember.Name) Then Continue For
            iMembersToRegenerateModelsFor.Add(iMember.Name)
        Next

        For Each iMember In If(BackmarkGroups, Enumerable.Empty(Of AlreTor.Pat_IFC_Member))
            If iMember Is Nothing OrElse String.IsNullOrWhiteSpace(iMember.Name) Then Continue For
            iMembersToRegenerateModelsFor.Add(iMember.Name)
        Next

        If Not iMembersToRegenerateModelsFor.Any Then Exit Sub
        ' Only members returned by GetShownMembers are touched here, and visibility is not
        ' filtered at this point; RemoveMemberModels decides per member whether its models come
        ' back.
        Dim iModelsToRegenerate As List(Of AlreTor.Pat_IFC_Member) = AlreTor.Pat_IFC_Member.GetShownMembers(AppGlobals.ViewModel.TowerIFCMembers).Where(Function(xItem) iMembersToRegenerateModelsFor.Contains(xItem.Name)).ToList
        If iModelsToRegenerate.Any Then
            progressHandler?.Invoke(96, "Removing existing models", $"Removing existing info for {iModelsToRegenerate.Count} modules")
            Dim previousState As ModelSnapshot = Nothing

            Try
                Dispatcher.Invoke(Sub()
                                      ' Unlike BuildAllWithProgress, nothing is cleared here, so
                                      ' the snapshot holds the full current scene for rollback.
                                      previousState = CaptureModelSnapshot()
                                  End Sub)
                For i As Integer = 0 To iModelsToRegenerate.Count - 1
                    Dim iMember As AlreTor.Pat_IFC_Member = iModelsToRegenerate(i)
                    ' Uses the same 96-to-99 progress spread as BuildAllWithProgress.
                    Dim progressValue As Integer = Math.Min(99, 96 + CInt(Math.Floor((i + 1) * 3D / Math.Max(1, iModelsToRegenerate.Count))))
                    progressHandler?.Invoke(progressValue, "Removing existing models", String.Format("Regenerating model {0} of {1}: {2}", i + 1, iModelsToRegenerate.Count, iMember.Name))
                    Dispatcher.Invoke(Sub()
                                          RemoveMemberModels(iMember)
                                      End Sub, System.Windows.Threading.DispatcherPriority.Background)
                Next

                Dispatcher.Invoke(Sub()
                                      RefreshAll()
                                  End Sub, System.Windows.Threading.DispatcherPriority.Background)

            Catch ex As Exception
                If previousState IsNot Nothing Then Dispatcher.Invoke(Sub() ApplyModelSnapshot(previousState))

                Throw
            End Try
        End If

    End Sub


    Private Sub RemoveMemberModels(memberToRefresh As AlreTor.Pat_IFC_Member)
        ' Despite the name, this refreshes the member: its old models are removed and are added
        ' back below when it is visible.
        If memberToRefresh Is Nothing OrElse String.IsNullOrWhiteSpace(memberToRefresh.Name) OrElse IFCFlangesGroup Is Nothing OrElse WireFrameGroup Is Nothing OrElse IFCBoltHoleFillGroup Is Nothing OrElse IFCBoltHoleWireGroup Is Nothing OrElse BackmarkGroup Is Nothing Then Exit Sub

        'Remove existing IFCMember meshes
        For Each iMeshm In IFCFlangesGroup.Children.OfType(Of MeshGeometryModel3D).Where(Function(xItem) String.Equals(xItem.Tag.ToString, memberToRefresh.Name, StringComparison.OrdinalIgnoreCase)).ToList
            IFCFlangesGroup.Children.Remove(iMeshm)
        Next
        For Each iWFModel In WireFrameGroup.Children.OfType(Of LineGeometryModel3D).Where(Function(xItem) String.Equals(xItem.Tag.ToString, memberToRefresh.Name, StringComparison.OrdinalIgnoreCase)).ToList
            WireFrameGroup.Children.Remove(iWFModel)
        Next
        For Each iBMModel In BackmarkGroup.Children.OfType(Of LineGeometryModel3D).Where(Function(xItem) String.Equals(xItem.Tag.ToString, memberToRefresh.Name, StringComparison.OrdinalIgnoreCase)).ToList
            BackmarkGroup.Children.Remove(iBMModel)
        Next

        RemoveBoltHoleModels(memberToRefresh.Name)

        ' A hidden member keeps no models, while a visible one gets new geometry built from its
        ' current state.
        If IsMemberVisible(memberToRefresh) Then AddMemberModels(memberToRefresh)
    End Sub

    Private Function CaptureModelSnapshot() As ModelSnapshot
        ' ToList copies each child collection into a new list, so a later Clear on a group does
        ' not empty the snapshot; the model objects themselves are shared, not cloned.
        Return New ModelSnapshot With {
            .BackmarkModels = BackmarkGroup.Children.ToList,
            .BoltFillModels = IFCBoltHoleFillGroup.Children.ToList,
            .BoltWireModels = IFCBoltHoleWireGroup.Children.ToList,
            .FlangeModels = IFCFlangesGroup.Children.ToList,
            .WireframeModels = WireFrameGroup.Children.ToList
    }
    End Function

    ''' <summary>
    ''' Replaces all five groups with the snapshot's lists, in the same group order that
    ''' AddMemberModels uses.
    ''' </summary>
    Private Sub ApplyModelSnapshot(targetState As ModelSnapshot)
        If targetState Is Nothing Then Exit Sub
        IFCFlangesGroup.Children.Clear()
        WireFrameGroup.Children.Clear()
        IFCBoltHoleFillGroup.Children.Clear()
        IFCBoltHoleWireGroup.Children.Clear()
        BackmarkGroup.Children.Clear()
        For Each iModel In targetState.FlangeModels
            IFCFlangesGroup.Children.Add(iModel)
        Next
        For Each iModel In targetState.WireframeModels
            WireFrameGroup.Children.Add(iModel)
        Next
        For Each iModel In targetState.BoltFillModels
            IFCBoltHoleFillGroup.Children.Add(iModel)
        Next
        For Each iModel In targetState.BoltWireModels
            IFCBoltHoleWireGroup.Children.Add(iModel)
        Next
        For Each iModel In targetState.BackmarkModels
            BackmarkGroup.Children.Add(iModel)
        Next
    End Sub

    ''' <summary>
    ''' Besides returning members, this rebuilds the search names and empties every model group, and
    ''' callers rely on both side effects.
    ''' </summary>
    Private Function GetVisibleMembers() As List(Of AlreTor.Pat_IFC_Member)
        RebuildSearchNames()
        IFCFlangesGroup.Children.Clear()
        WireFrameGroup.Children.Clear()
        IFCBoltHoleFillGroup.Children.Clear()
        IFCBoltHoleWireGroup.Children.Clear()
        BackmarkGroup.Children.Clear()

        ' A member must be returned by GetShownMembers and also pass IsMemberVisible to be drawn.
        Dim iModelsToShow As List(Of AlreTor.Pat_IFC_Member) = AlreTor.Pat_IFC_Member.GetShownMembers(AppGlobals.ViewModel.TowerIFCMembers).Where(Function(xItem) IsMemberVisible(xItem)).ToList()
        Return iModelsToShow
    End Function

#End Region

#Region "HelixModelRefresh"


    Private Sub AddMemberModels(ByVal IFCMember As AlreTor.Pat_IFC_Member)
        If IFCMember Is Nothing Then Exit Sub

        '=======================create mesh model
        Dim nMesh3DO As New MeshGeometry3D
        Dim nLB As New LineBuilder
        Dim nBMLineBuilder As New LineBuilder
        Dim modelDefinition As New MeshGeometryModel3D
        Dim wireframeModelDefinition As New LineGeometryModel3D
        Dim backmarkModelDefinition As New LineGeometryModel3D

        ' Fills the mesh with the flange surfaces and the line builder with its edges; both feed
        ' the models built below.
        CreateLFlangeMeshWithEdges(IFCMember, nMesh3DO, nLB)
        ' When backmarks are disabled for the member, the backmark builder stays empty.
        If IFCMember.IsBackmarkEnabled Then
            AddBackmarkMultibendLinesToBuilder(IFCMember, nBMLineBuilder)
        End If

        Dim nMesh As New MeshGeometryModel3D
        nMesh.Geometry = nMesh3DO
        nMesh.Material = GetMaterial()
        'NOTE: Apr 7 - 2025 - include interior when exploring CSG and flange modelling for future support of booleaning individual members
        nMesh.CullMode = SharpDX.Direct3D11.CullMode.None
        ' Transparency reflects the X-ray mode at the moment of building, and each model carries
        ' the member name in Tag so RemoveMemberModels can find it.
        nMesh.IsTransparent = _IsXRayMode
        nMesh.Tag = IFCMember.Name

        modelDefinition = nMesh

        Dim nWireframe As New LineGeometryModel3D
        Dim nLines As LineGeometry3D
        nLines = nLB.ToLineGeometry3D(False)
        nWireframe.Geometry = nLines
        nWireframe.Thickness = 0.5
        nWireframe.Color = System.Windows.Media.Colors.Black
        ' Edge lines are excluded from hit testing, so picking lands on the flange mesh under
        ' them.
        nWireframe.IsHitTestVisible = False
        nWireframe.RenderOrder = 1
        nWireframe.Tag = IFCMember.Name

        wireframeModelDefinition = nWireframe

        ' The builder was created above, so this check always passes; every member gets a backmark
        ' model, which holds no lines when backmarks are disabled.
        If nBMLineBuilder IsNot Nothing Then
            Dim nBackmark As New LineGeometryModel3D
            Dim nBMLines As LineGeometry3D
            nBMLines = nBMLineBuilder.ToLineGeometry3D(False)
            nBackmark.Geometry = nBMLines
            nBackmark.Thickness = BackmarkLineThickness
            nBackmark.Color = BackmarkLineColor
            nBackmark.IsHitTestVisible = False
            nBackmark.RenderOrder = 2 'I expect range 0-2, but higher prioritizes being on top which is what we want for backmark
            nBackmark.Tag = IFCMember.Name

            backmarkModelDefinition = nBackmark
        End If

        IFCFlangesGroup.Children.Add(modelDefinition)
        WireFrameGroup.Children.Add(wireframeModelDefinition)

        ' Bolt-hole fill and wire models are added to their own groups, and RemoveMemberModels
        ' clears them by member name.
        AddBoltHoleModels(IFCMember)

        If nBMLineBuilder IsNot Nothing Then BackmarkGroup.Children.Add(backmarkModelDefinition)

    End Sub

    ''' <summary>
    ''' Runs after every rebuild, so selection highlighting, member inputs and the global backmark
    ''' toggle match the new models.
    ''' </summary>
    Private Sub RefreshAll()
        UpdateSelectionHighlight()
        RefreshMemberInputs()
        SyncGlobalBackmarkToggle()
    End Sub

#End Region

End Class


End Namespace
