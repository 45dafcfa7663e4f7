Imports WpfPoint3D = System.Windows.Media.Media3D.Point3D
Imports AlreTor
Imports HelixToolkit.Wpf.SharpDX
Imports MemberTopology
Imports RuleCatalog
Imports Resources2
Imports SharpDX

Namespace BelneRex
Partial Public Class IFCViewerWindow

    ''' <summary>
    ''' The validation report (IFCViewerWindow.MultiSelectionAndReport.vb) calls its lambdas through
    ''' DelegateCache.SharedInstance and LengthMatcher. Each member does what its name
    ''' and its one caller say; the length rule is the one OffsetSolver applies to mirrored members.
    ''' </summary>
    Partial Friend NotInheritable Class DelegateCache
        Public Shared ReadOnly SharedInstance As New DelegateCache()

        Friend Function IsNonNull(m As Pat_IFC_Member) As Boolean
            Return m IsNot Nothing
        End Function

        Friend Function IsBackmarkOn(m As Pat_IFC_Member) As Boolean
            Return m.IsBackmarkEnabled
        End Function

        Friend Function HasTgProfile(m As Pat_IFC_Member) As Boolean
            Return m?.DesignGroupData?.TGProfile IsNot Nothing
        End Function

        Friend Function TgProfile(m As Pat_IFC_Member) As AnglesDB
            Return m.DesignGroupData.TGProfile
        End Function

        ''' <summary>Members of one angle type and size share a group.</summary>
        Friend Function AngleDescription(m As Pat_IFC_Member) As String
            Return TgProfile(m).AngleType & " " & TgProfile(m).AngleSize
        End Function

        Friend Function GroupKeyName(g As IGrouping(Of String, Pat_IFC_Member)) As String
            Return g.Key
        End Function

        ''' <summary>A member with a flange symmetry side is a mirrored copy of another.</summary>
        Friend Function IsNotSymmetrySide(m As Pat_IFC_Member) As Boolean
            Return String.IsNullOrWhiteSpace(CStr(If(m.FlangeSymmetrySide, ResourceStrings.c())))
        End Function

        Friend Function NameForOrder(m As Pat_IFC_Member) As String
            Return m.Name
        End Function

        Friend Function NameForFilter(m As Pat_IFC_Member) As String
            Return If(String.IsNullOrWhiteSpace(m.Name), m.MemberNum, m.Name)
        End Function

        Friend Function HasText(s As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(s)
        End Function

        Friend Function HasTextValue(s As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(s)
        End Function

        ''' <summary>With the non-redundant option off only the members marked diagonal or redundant are compared.</summary>
        Friend Function IsDesignated(m As Pat_IFC_Member) As Boolean
            Return m IsNot Nothing AndAlso m.IsDiagonalOrRedundantMember()
        End Function

        Friend Function FirstMemberBaseName(l As List(Of Pat_IFC_Member)) As String
            Return OffsetSolver.NormalizeFamilyKey(l.First().Name)
        End Function

        Friend Function FirstMemberDirection(l As List(Of Pat_IFC_Member)) As String
            Return If(DirectCast(l.First(), Pat_Member).MemDirection, ResourceStrings.c())
        End Function

        Friend Function MeasureEndpoint(m As Pat_IFC_Member) As NamedLength(Of Pat_IFC_Member, Decimal)
            Return New NamedLength(Of Pat_IFC_Member, Decimal)(m, m.GetEndpointLengthMillimeters())
        End Function

        Friend Function HasPositiveLength(x As NamedLength(Of Pat_IFC_Member, Decimal)) As Boolean
            Return x.Length > 0D
        End Function

        Friend Function MemberNumber(x As NamedLength(Of Pat_IFC_Member, Decimal)) As String
            Return x.Member.MemberNum
        End Function

        Friend Function DescribeLength(x As NamedLength(Of Pat_IFC_Member, Decimal)) As String
            Return x.ToString()
        End Function

        Friend Function CorrectionWarningText(m As Pat_IFC_Member) As String
            Return m.EqualLengthCorrectionWarning
        End Function

        Friend Function IsNotDefaultText(s As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(s)
        End Function
    End Class

    ''' <summary>Holds the first measured length of a symmetry group; the others must match it.</summary>
    Friend NotInheritable Class LengthMatcher
        Public TargetLength As Decimal

        Public Sub New(source As LengthMatcher)
            If source IsNot Nothing Then TargetLength = source.TargetLength
        End Sub

        Friend Function HasApproxLength(x As NamedLength(Of Pat_IFC_Member, Decimal)) As Boolean
            Return Pat_Math.EqualApprox(TargetLength, x.Length, 0.00002D)
        End Function
    End Class

    ' ---- Members the viewer's other pieces call. ----

    ''' <summary>Names of view-model properties whose change redraws the viewer (OnViewModelPropertyChanged).</summary>
    Friend NotInheritable Class IFCProjectPropertyNames
        Public Const IsShown As String = "IsShown"
        Public Const BackmarkLayer As String = "BackmarkLayer"
    End Class

    ''' <summary>Key of the CollectionViewSource (window resources) that feeds the member search box.</summary>
    Private Const SEARCH_ITEMS_SOURCE_KEY As String = "IFCMemberSearchItemsSource"

    Private ReadOnly FrontMaterial As New PhongMaterial With {.DiffuseColor = New Color4(0.75F, 0.75F, 0.78F, 1.0F), .SpecularColor = New Color4(0.2F, 0.2F, 0.2F, 1.0F), .SpecularShininess = 20.0F}
    Private ReadOnly _HighlightMaterial As New PhongMaterial With {.DiffuseColor = New Color4(1.0F, 0.55F, 0.0F, 1.0F)}
    Private ReadOnly WhiteMaterial1 As New PhongMaterial With {.DiffuseColor = New Color4(1.0F, 1.0F, 1.0F, 1.0F), .EmissiveColor = New Color4(1.0F, 1.0F, 1.0F, 1.0F)}
    Private ReadOnly LineMarkerMaterial1 As New PhongMaterial With {.DiffuseColor = New Color4(0.0F, 0.0F, 0.0F, 1.0F)}

    ''' <summary>The see-through materials of the X-ray mode.</summary>
    Private Sub PrepareViewerMaterials()
        _XRayMaterial = New PhongMaterial With {.DiffuseColor = New Color4(0.6F, 0.7F, 0.85F, 0.35F)}
        _XRayHighlightMaterial = New PhongMaterial With {.DiffuseColor = New Color4(1.0F, 0.55F, 0.0F, 0.6F)}
    End Sub

    Private Function GetFlangeMaterial() As PhongMaterial
        Return If(_IsXRayMode AndAlso _XRayMaterial IsNot Nothing, _XRayMaterial, FrontMaterial)
    End Function

    Private Function GetMaterial() As PhongMaterial
        Return GetFlangeMaterial()
    End Function

    Private ReadOnly Property SelectedMemberMat As PhongMaterial
        Get
            Return If(_IsXRayMode AndAlso _XRayHighlightMaterial IsNot Nothing, _XRayHighlightMaterial, _HighlightMaterial)
        End Get
    End Property

    Private ReadOnly Property UnselectedMemberMat As PhongMaterial
        Get
            Return GetFlangeMaterial()
        End Get
    End Property

    ''' <summary>The viewport shows the view model's IFC camera and renderer.</summary>
    Private Sub ApplyViewSettings()
        If IFCViewPort Is Nothing OrElse AppGlobals.ViewModel Is Nothing Then Return
        IFCViewPort.EffectsManager = AppGlobals.ViewModel.EffectsManager
        IFCViewPort.Camera = AppGlobals.ViewModel.IFCCamera
    End Sub

    Private Sub UpdateViewerControls()
        SyncGlobalBackmarkToggle()
    End Sub

    ''' <summary>One member's editor, or the common editor of a multi-selection.</summary>
    Private Sub UpdateEditorVisibility()
        If SingleMemberInputsGrid Is Nothing OrElse MultiMemberInputsPanel Is Nothing Then Return
        Dim isMultiSelection As Boolean = SelectedMembers.Count > 1
        SingleMemberInputsGrid.Visibility = If(isMultiSelection, Visibility.Collapsed, Visibility.Visible)
        MultiMemberInputsPanel.Visibility = If(isMultiSelection, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>UI_FlangeDirection holds the Flange value's name; an unknown name gives the first value.</summary>
    Private Shared Function ConvertToFlangeDirection(uiValue As String) As Pat_IFC_Member.Flange
        Dim result As Pat_IFC_Member.Flange
        If Not String.IsNullOrWhiteSpace(uiValue) AndAlso [Enum].TryParse(uiValue.Trim(), True, result) Then Return result
        Return CType(0, Pat_IFC_Member.Flange)
    End Function

    Private Sub ViewModelSelectMember(member As Pat_IFC_Member)
        If AppGlobals.ViewModel Is Nothing Then Return
        AppGlobals.ViewModel.SelectedIFCMember = If(member, New Pat_IFC_Member)
    End Sub

    ''' <summary>The camera turns about the member's model.</summary>
    Private Sub SetCameraTargetMember(member As Pat_IFC_Member)
        If member Is Nothing OrElse IFCViewPort Is Nothing OrElse IFCFlangesGroup Is Nothing Then Return
        Dim flangeModel = IFCFlangesGroup.Children.OfType(Of MeshGeometryModel3D)().FirstOrDefault(Function(w) w.Tag IsNot Nothing AndAlso String.Equals(w.Tag.ToString(), member.Name, StringComparison.OrdinalIgnoreCase))
        If flangeModel?.Geometry Is Nothing Then Return
        Dim bounds As BoundingBox = flangeModel.Geometry.Bound
        Dim center As Vector3 = (bounds.Minimum + bounds.Maximum) * 0.5F
        IFCViewPort.FixedRotationPoint = New WpfPoint3D(center.X, center.Y, center.Z)
        IFCViewPort.FixedRotationPointEnabled = True
    End Sub

    Private Shared Function IFCMemberSearchFilterMatches(item As Object, searchText As String) As Boolean
        Dim name As String = If(TryCast(item, String), item?.ToString())
        Return name IsNot Nothing AndAlso name.IndexOf(If(searchText, String.Empty), StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' The angle of each segment: its six section corners (IFCMemberSegment.Flange3DPoints, at StartP) drawn along the
    ''' segment, with the section's outline at both ends and its six long edges.
    ''' </summary>
    Private Sub CreateLFlangeMeshWithEdges(member As Pat_IFC_Member, mesh As MeshGeometry3D, lineBuilder As LineBuilder)
        If mesh.Positions Is Nothing Then mesh.Positions = New Vector3Collection()
        If mesh.TriangleIndices Is Nothing Then mesh.TriangleIndices = New IntCollection()
        If member?.IFCSegments Is Nothing Then Return
        For Each segment As IFCMemberSegment In member.IFCSegments
            If segment?.StartP Is Nothing OrElse segment.EndP Is Nothing OrElse segment.Flange3DPoints Is Nothing OrElse segment.Flange3DPoints.Count < 6 Then Continue For
            Dim along As New Vector3(CSng(segment.EndP.x - segment.StartP.x), CSng(segment.EndP.y - segment.StartP.y), CSng(segment.EndP.z - segment.StartP.z))
            Dim first As Integer = mesh.Positions.Count
            Dim section As List(Of Vector3) = segment.Flange3DPoints.Take(6).Select(Function(p) New Vector3(CSng(p.x), CSng(p.y), CSng(p.z))).ToList()
            mesh.Positions.AddRange(section)
            mesh.Positions.AddRange(section.Select(Function(p) p + along))
            For i As Integer = 1 To 4
                ' Both end faces as a fan from the heel (the L section is seen whole from it).
                mesh.TriangleIndices.AddRange({first, first + i, first + i + 1, first + 6, first + 6 + i + 1, first + 6 + i})
            Next
            For i As Integer = 0 To 5
                Dim j As Integer = (i + 1) Mod 6
                mesh.TriangleIndices.AddRange({first + i, first + j, first + 6 + j, first + i, first + 6 + j, first + 6 + i})
                lineBuilder?.AddLine(section(i), section(j))
                lineBuilder?.AddLine(section(i) + along, section(j) + along)
                lineBuilder?.AddLine(section(i), section(i) + along)
            Next
        Next
    End Sub

    ''' <summary>
    ''' The backmark of every segment (a bent member gets one line per piece): the segment's heel line moved by the
    ''' profile's first backmark along each flange that carries holes. False when nothing was added.
    ''' </summary>
    Private Function AddBackmarkMultibendLinesToBuilder(member As Pat_IFC_Member, lineBuilder As LineBuilder) As Boolean
        Dim added As Boolean = False
        If member?.IFCSegments Is Nothing OrElse lineBuilder Is Nothing OrElse member.DesignGroupData?.TGProfile Is Nothing Then Return False
        Dim backmark As Single = CSng(member.DesignGroupData.TGProfile.FirstBM)
        If backmark <= 0 Then Return False
        For Each segment As IFCMemberSegment In member.IFCSegments
            If segment?.StartP Is Nothing OrElse segment.EndP Is Nothing Then Continue For
            Dim startPoint As New Vector3(CSng(segment.StartP.x), CSng(segment.StartP.y), CSng(segment.StartP.z))
            Dim endPoint As New Vector3(CSng(segment.EndP.x), CSng(segment.EndP.y), CSng(segment.EndP.z))
            Dim axis As Vector3 = endPoint - startPoint
            If axis.LengthSquared() < VectorEpsilonSquared Then Continue For
            axis.Normalize()
            For Each flangeDirection As Vector3 In ComputeFlangeVectors(member, segment, axis)
                If flangeDirection.LengthSquared() < VectorEpsilonSquared Then Continue For
                lineBuilder.AddLine(startPoint + flangeDirection * backmark, endPoint + flangeDirection * backmark)
                added = True
            Next
        Next
        Return added
    End Function

    ''' <summary>A new builder holding the member's backmark, or Nothing when it has none.</summary>
    Private Sub CreateIFCMemberBackmarkLineBuilder(member As Pat_IFC_Member, ByRef lineBuilder As LineBuilder)
        Dim builder As New LineBuilder()
        lineBuilder = If(AddBackmarkMultibendLinesToBuilder(member, builder), builder, Nothing)
    End Sub

    ''' <summary>Any unit vector square to the axis.</summary>
    Private Shared Function GetPerpendicularDirection(axisDirection As Vector3) As Vector3
        Dim reference As Vector3 = If(Math.Abs(axisDirection.Z) < 0.9F, Vector3.UnitZ, Vector3.UnitX)
        Dim result As Vector3 = Vector3.Cross(axisDirection, reference)
        If result.LengthSquared() >= VectorEpsilonSquared Then result.Normalize()
        Return result
    End Function

    ''' <summary>The part of the vector square to the (unit) axis, as a unit vector; a zero vector when it has none.</summary>
    Private Shared Function ProjectOntoAxisPlane(direction As Vector3, axisDirection As Vector3) As Vector3
        Dim result As Vector3 = direction - axisDirection * Vector3.Dot(direction, axisDirection)
        If result.LengthSquared() < VectorEpsilonSquared Then Return Vector3.Zero
        result.Normalize()
        Return result
    End Function

    ''' <summary>
    ''' The plane of a hole marker: the member axis and the flange direction span the flange's face; the third direction
    ''' points out of that face (away from the other leg). False when the two directions do not span a plane.
    ''' </summary>
    Private Shared Function CreateCircularMarkerPlaneBasis(axisDirection As Vector3, flangeDirection As Vector3, ByRef axisDirectionBoltHole As Vector3, ByRef flangeOutDirection As Vector3, ByRef webOutDirection As Vector3) As Boolean
        If axisDirection.LengthSquared() < VectorEpsilonSquared Then Return False
        axisDirectionBoltHole = Vector3.Normalize(axisDirection)
        flangeOutDirection = ProjectOntoAxisPlane(flangeDirection, axisDirectionBoltHole)
        If flangeOutDirection.LengthSquared() < VectorEpsilonSquared Then Return False
        webOutDirection = Vector3.Normalize(Vector3.Cross(flangeOutDirection, axisDirectionBoltHole))
        Return True
    End Function

    ''' <summary>A filled disc (a fan of triangles) in the marker plane, just off the flange face.</summary>
    Private Sub CreateCircularMarkerMesh(mesh As MeshGeometry3D, center As Vector3, axisDirection As Vector3, flangeDirection As Vector3, radiusMm As Single)
        If mesh Is Nothing OrElse radiusMm <= 0 Then Return
        Dim axisDirectionBoltHole, flangeOutDirection, webOutDirection As Vector3
        If Not CreateCircularMarkerPlaneBasis(axisDirection, flangeDirection, axisDirectionBoltHole, flangeOutDirection, webOutDirection) Then Return
        If mesh.Positions Is Nothing Then mesh.Positions = New Vector3Collection()
        If mesh.TriangleIndices Is Nothing Then mesh.TriangleIndices = New IntCollection()
        Dim markerCenter As Vector3 = center + webOutDirection * _BoltHoleMarkerPlaneOffset
        Dim centerIndex As Integer = mesh.Positions.Count
        mesh.Positions.Add(markerCenter)
        For i As Integer = 0 To _BoltHoleCircleSegments - 1
            Dim angle As Single = CSng(2.0 * Math.PI * i / _BoltHoleCircleSegments)
            mesh.Positions.Add(markerCenter + axisDirectionBoltHole * (CSng(Math.Cos(angle)) * radiusMm) + flangeOutDirection * (CSng(Math.Sin(angle)) * radiusMm))
            mesh.TriangleIndices.AddRange({centerIndex, centerIndex + 1 + i, centerIndex + 1 + (i + 1) Mod _BoltHoleCircleSegments})
        Next
    End Sub

End Class
End Namespace

Namespace CommonUI
    ''' <summary>
    ''' The viewer's search and selection messages (IFCViewerWindow.SearchAndVisibility.vb) read through
    ''' CommonUI.ELANG. Readable names: plain values from the names and the callers.
    ''' </summary>
    Friend NotInheritable Class ELANG
        Public Const MIRILIO_UI_Global_Information As String = "Information"
        Public Const MIRILIO_UI_Title_IFCMemberSearch_No_SearchText_Dialog As String = "Enter a member name to search for."
        ''' <summary>{0}: the search text.</summary>
        Public Const MIRILIO_UI_Title_IFCMemberSearch_No_Match_Dialog As String = "No member matches '{0}'."
        Public Const MIRILIO_UI_Title_IFCMemberSearch_Multiple_Match_Dialog As String = "More than one member matches. Enter more of the name."
        ''' <summary>{0}: the number of selected members.</summary>
        Public Const MIRILIO_UI_IFCViewerWindow_UI_Multi_Selection_Title As String = "{0} members selected"
    End Class
End Namespace

Namespace BelneRex
    ''' <summary>
    ''' The member summary of the validation report (IFCViewerWindow.SettingsApply.vb, BuildMemberSummary) reads
    ''' IsDropModeEnabled, AssemblyPos and IFCMember.IFCMemberThickness / FirstCoatingName from each member.
    ''' They read what the member holds: a member merged into its continuous neighbour is left out (as the
    ''' IFC export leaves it out), its mark is its member number, its plate thickness is its profile's, and its material
    ''' stands for the finish.
    ''' </summary>
    Friend Module IFCViewerMemberSummaryFields
        <Runtime.CompilerServices.Extension>
        Friend Function IsDropModeEnabled(member As AlreTor.Pat_IFC_Member) As Boolean
            Return member.MergeContinuos
        End Function

        <Runtime.CompilerServices.Extension>
        Friend Function AssemblyPos(member As AlreTor.Pat_IFC_Member) As String
            Return member.MemberNum
        End Function

        <Runtime.CompilerServices.Extension>
        Friend Function IFCMember(member As AlreTor.Pat_IFC_Member) As AlreTor.Pat_IFC_Member
            Return member
        End Function

        <Runtime.CompilerServices.Extension>
        Friend Function IFCMemberThickness(member As AlreTor.Pat_IFC_Member) As Decimal
            Return If(member.DesignGroupData?.TGProfile Is Nothing, 0D, member.DesignGroupData.TGProfile.Thickness)
        End Function

        <Runtime.CompilerServices.Extension>
        Friend Function FirstCoatingName(member As AlreTor.Pat_IFC_Member) As String
            Return member.Material
        End Function
    End Module
End Namespace

Namespace BelneRex
Partial Public Class MainViewModel
    ''' <summary>
    ''' IFCViewerWindow.SettingsApply.vb calls it after a settings refresh that left no member:
    ''' with no tower member left, the IFC viewer and the Mirilio settings window that show them are closed.
    ''' </summary>
    Friend Sub CloseTowerAndMirilioWindowIfNoMember()
        If TowerIFCMembers IsNot Nothing AndAlso TowerIFCMembers.Any() Then Return
        If System.Windows.Application.Current Is Nothing Then Return
        For Each openWindow As Window In System.Windows.Application.Current.Windows.OfType(Of Window)().
                Where(Function(w) TypeOf w Is IFCViewerWindow OrElse TypeOf w Is MirilioSettingsWindow).ToList()
            openWindow.Close()
        Next
    End Sub
End Class
End Namespace
