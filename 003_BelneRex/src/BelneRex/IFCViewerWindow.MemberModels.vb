' Keeps each IFC member's 3D models in step with its visibility and data: the flange surface mesh,
' its black edge wireframe, the backmark line and the bolt hole markers. Every model is tagged
' with the member's name and found again by a case-insensitive tag match in its group, so updates
' reuse or remove existing models instead of stacking new ones. UpdateFlangeModels is the entry
' point: it removes everything for a hidden member, otherwise creates missing flange models, then
' rebuilds bolt holes through RefreshMemberModels and refreshes the backmark. Bolt holes are found
' by projecting each end's brace working point onto lines offset from the member axis along chosen
' flange directions, then drawn as discs and outlines in a plane just off the flange.
Imports System.Collections.Concurrent
Imports System.Windows.Media
Imports SharpDX
Imports SharpDX.Direct3D11
Imports HelixToolkit.Wpf.SharpDX

Namespace BelneRex
Partial Public Class IFCViewerWindow
    Inherits Fluent.RibbonWindow

#Region "Flanges"
    ''' <summary>
    ''' Only when updatePositions is True does the method end with UpdateSelectionHighlight; the
    ''' hidden-member branch returns before that call either way.
    ''' </summary>
    Private Sub UpdateFlangeModels(member As AlreTor.Pat_IFC_Member, Optional updatePositions As Boolean = True)

        ' All four groups must exist or nothing is touched, not even bolt holes; BackmarkGroup is
        ' checked separately inside UpdateBackmarkModel.
        If member Is Nothing OrElse IFCFlangesGroup Is Nothing OrElse WireFrameGroup Is Nothing OrElse IFCBoltHoleFillGroup Is Nothing OrElse IFCBoltHoleWireGroup Is Nothing Then Return

        ' FirstOrDefault takes only the first model whose tag matches, so any further model
        ' carrying the same name is left as it is.
        Dim flange As MeshGeometryModel3D = (From mesh In IFCFlangesGroup.Children.OfType(Of MeshGeometryModel3D) Where mesh IsNot Nothing AndAlso String.Equals(TryCast(mesh.Tag, String), member.Name, StringComparison.OrdinalIgnoreCase)).FirstOrDefault()
        Dim flangeWire As LineGeometryModel3D = (From mesh In WireFrameGroup.Children.OfType(Of LineGeometryModel3D) Where mesh IsNot Nothing AndAlso String.Equals(TryCast(mesh.Tag, String), member.Name, StringComparison.OrdinalIgnoreCase)).FirstOrDefault()

        ' UpdateBackmarkModel is still called here because it runs its own visibility check and
        ' removes the backmark wire for a hidden member.
        If Not IsMemberVisible(member) Then
            If flange IsNot Nothing Then IFCFlangesGroup.Children.Remove(flange)
            If flangeWire IsNot Nothing Then WireFrameGroup.Children.Remove(flangeWire)
            RemoveBoltHoleModels(member.Name)
            UpdateBackmarkModel(member)
            Return
        End If

        ' Geometry is built only when the mesh or the wire is missing; when both already exist the
        ' flange shape is kept as is and only bolt holes and backmark are refreshed, so a changed
        ' profile shows only after its models are removed.
        If flange Is Nothing OrElse flangeWire Is Nothing Then
            Dim mesh As New MeshGeometry3D()
            Dim lineBuilder As New LineBuilder()
            ' One pass fills both the surface mesh and the edge lines, so both models come from
            ' the same geometry.
            CreateLFlangeMeshWithEdges(member, mesh, lineBuilder)

            If flange Is Nothing Then
                ' CullMode.None draws both faces of the thin flange surface; transparency follows
                ' the current X-ray flag.
                flange = New MeshGeometryModel3D With {.Geometry = mesh, .Material = FrontMaterial, .CullMode = CullMode.None, .IsTransparent = _IsXRayMode, .Tag = member.Name}
                IFCFlangesGroup.Children.Add(flange)
            Else
                ' Reached when only the wire was missing: the existing mesh model takes the new
                ' geometry and gets its material and transparency reset.
                flange.Geometry = mesh
                DirectCast(flange, MeshGeometryModel3D).Material = FrontMaterial
                flange.IsTransparent = _IsXRayMode
            End If

            If flangeWire Is Nothing Then
                ' The wire is not hit-testable, so picking falls through to the flange mesh;
                ' RenderOrder 1 puts it before the backmark (2) and bolt hole models (3 to 5).
                flangeWire = New LineGeometryModel3D With {
                    .Geometry = lineBuilder.ToLineGeometry3D(),
                    .Thickness = 0.5,
                    .Color = Colors.Black,
                    .IsHitTestVisible = False,
                    .RenderOrder = 1,
                    .Tag = member.Name}
                WireFrameGroup.Children.Add(flangeWire)
            Else
                flangeWire.Geometry = lineBuilder.ToLineGeometry3D()
            End If
        End If

        ' Bolt hole markers are rebuilt on every call, even when the flange models were reused.
        RefreshMemberModels(member)
        UpdateBackmarkModel(member)

        If updatePositions Then UpdateSelectionHighlight()

    End Sub
#End Region


#Region "Backmark"
    ''' <summary>
    ''' The backmark wire is removed when the member is hidden, when its backmark is disabled, or
    ''' when no backmark geometry comes back.
    ''' </summary>
    Private Sub UpdateBackmarkModel(member As AlreTor.Pat_IFC_Member)

        If member Is Nothing OrElse BackmarkGroup Is Nothing Then Return

        Dim backmarkWire As LineGeometryModel3D = (From line In BackmarkGroup.Children.OfType(Of LineGeometryModel3D) Where line IsNot Nothing AndAlso String.Equals(TryCast(line.Tag, String), member.Name, StringComparison.OrdinalIgnoreCase)).FirstOrDefault()

        If Not IsMemberVisible(member) OrElse Not member.IsBackmarkEnabled Then
            If backmarkWire IsNot Nothing Then BackmarkGroup.Children.Remove(backmarkWire)
            Return
        End If

        ' Starts as Nothing; if it is still Nothing after the call below, that counts as no
        ' backmark and any existing wire is removed.
        Dim lineBuilder As LineBuilder = Nothing

        ' Get IFC backmark geometry
        CreateIFCMemberBackmarkLineBuilder(member, lineBuilder)

        If lineBuilder Is Nothing Then
            If backmarkWire IsNot Nothing Then BackmarkGroup.Children.Remove(backmarkWire)
            Return
        End If

        ' Update or create backmark wire
        If backmarkWire Is Nothing Then
            backmarkWire = New LineGeometryModel3D With {
            .Thickness = BackmarkLineThickness,
            .Color = BackmarkLineColor,
            .IsHitTestVisible = False,
            .RenderOrder = 2,
            .Tag = member.Name}
            BackmarkGroup.Children.Add(backmarkWire)
        End If

        ' Geometry, thickness and colour are assigned on every call, so a reused wire also picks
        ' up current BackmarkLineThickness and BackmarkLineColor values.
        backmarkWire.Geometry = lineBuilder.ToLineGeometry3D()
        backmarkWire.Thickness = BackmarkLineThickness
        backmarkWire.Color = BackmarkLineColor

    End Sub
#End Region


#Region "Bolt Hole Markers"
    ''' <summary>
    ''' Removing before adding means repeated calls never leave duplicate bolt hole models, and a
    ''' hidden member ends up with none.
    ''' </summary>
    Private Sub RefreshMemberModels(member As AlreTor.Pat_IFC_Member)

        If member Is Nothing Then Return

        RemoveBoltHoleModels(member.Name)

        ' Add bolt holes
        If IsMemberVisible(member) Then AddBoltHoleModels(member)

    End Sub

    ''' <summary>
    ''' The ToList calls take a snapshot of matching models before removing them, so Children is not
    ''' changed while the query is still being enumerated.
    ''' </summary>
    Private Sub RemoveBoltHoleModels(memberName As String)

        If String.IsNullOrWhiteSpace(memberName) Then Return

        If IFCBoltHoleFillGroup IsNot Nothing Then
            For Each flangeBoltHole In IFCBoltHoleFillGroup.Children.OfType(Of MeshGeometryModel3D).Where(Function(m) m IsNot Nothing AndAlso String.Equals(TryCast(m.Tag, String), memberName, StringComparison.OrdinalIgnoreCase)).ToList()
                IFCBoltHoleFillGroup.Children.Remove(flangeBoltHole)
            Next
        End If

        If IFCBoltHoleWireGroup IsNot Nothing Then
            For Each flangeBoltHoleWire In IFCBoltHoleWireGroup.Children.OfType(Of LineGeometryModel3D).Where(Function(m) m IsNot Nothing AndAlso String.Equals(TryCast(m.Tag, String), memberName, StringComparison.OrdinalIgnoreCase)).ToList()
                IFCBoltHoleWireGroup.Children.Remove(flangeBoltHoleWire)
            Next
            ' The back centre cross is a filled mesh stored in the wire group, so that group is
            ' searched for both line and mesh models.
            For Each boltHoleBackCenterCrossMesh In IFCBoltHoleWireGroup.Children.OfType(Of MeshGeometryModel3D).Where(Function(m) m IsNot Nothing AndAlso String.Equals(TryCast(m.Tag, String), memberName, StringComparison.OrdinalIgnoreCase)).ToList()
                IFCBoltHoleWireGroup.Children.Remove(boltHoleBackCenterCrossMesh)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Up to three models are added, each tagged with the member's name and only when its geometry
    ''' is non-empty; a member with no bolt holes gets none.
    ''' </summary>
    Private Sub AddBoltHoleModels(member As AlreTor.Pat_IFC_Member)

        If member Is Nothing OrElse IFCBoltHoleFillGroup Is Nothing OrElse IFCBoltHoleWireGroup Is Nothing Then Return

        Dim fillMesh As New MeshGeometry3D()
        Dim lineBuilder As New LineBuilder()
        Dim backCenterCrossMesh As New MeshGeometry3D()
        BuildBoltHoleGeometry(member, fillMesh, lineBuilder, backCenterCrossMesh)

        ' BuildBoltHoleGeometry leaves empty collections when it finds nothing, and this check
        ' keeps an empty mesh model out of the scene.
        If fillMesh.Positions IsNot Nothing AndAlso fillMesh.Positions.Count > 0 AndAlso fillMesh.TriangleIndices IsNot Nothing AndAlso fillMesh.TriangleIndices.Count > 0 Then
            With IFCBoltHoleFillGroup.Children
                .Add(New MeshGeometryModel3D With {
                                .Geometry = fillMesh,
                                .Material = WhiteMaterial1,
                                .CullMode = CullMode.None,
                                .IsHitTestVisible = False,
                                .RenderOrder = 3,
                                .Tag = member.Name})
            End With
        End If

        Dim lineGeometry As LineGeometry3D = lineBuilder.ToLineGeometry3D()
        If lineGeometry.Positions IsNot Nothing AndAlso lineGeometry.Positions.Count > 0 Then
            With IFCBoltHoleWireGroup.Children
                .Add(New LineGeometryModel3D With {
                                .Geometry = lineGeometry,
                                .Thickness = 1.0,
                                .Color = Colors.Black,
                                .IsHitTestVisible = False,
                                .RenderOrder = 4,
                                .Tag = member.Name})
            End With
        End If

        If backCenterCrossMesh.Positions IsNot Nothing AndAlso backCenterCrossMesh.Positions.Count > 0 AndAlso backCenterCrossMesh.TriangleIndices IsNot Nothing AndAlso backCenterCrossMesh.TriangleIndices.Count > 0 Then
            With IFCBoltHoleWireGroup.Children
                .Add(New MeshGeometryModel3D With {
                                .Geometry = backCenterCrossMesh,
                                .Material = LineMarkerMaterial1,
                                .CullMode = CullMode.None,
                                .IsHitTestVisible = False,
                                .RenderOrder = 5,
                                .Tag = member.Name})
            End With
        End If

    End Sub

    ''' <summary>
    ''' The output collections are reset first, so every early return below still hands back valid,
    ''' empty meshes that the callers' count checks skip.
    ''' </summary>
    Private Sub BuildBoltHoleGeometry(member As AlreTor.Pat_IFC_Member, ByRef flangeMesh As MeshGeometry3D, ByRef lineBuilder As LineBuilder, ByRef boltHoleBackCenterCrossMesh As MeshGeometry3D)

        flangeMesh.Positions = New Vector3Collection()
        flangeMesh.TriangleIndices = New IntCollection()
        boltHoleBackCenterCrossMesh.Positions = New Vector3Collection()
        boltHoleBackCenterCrossMesh.TriangleIndices = New IntCollection()

        If member?.DesignGroupData?.TGProfile Is Nothing OrElse member.DesignGroupData.BoltDia <= 0 Then Return

        ' Item1 gives the hole radius, Item2 the outline radius and Item3 the cross diameter; any
        ' non-positive value abandons all bolt hole geometry for the member.
        Dim boltEdgeDistances As Tuple(Of Decimal, Decimal, Decimal) = GetBoltEdgeDistances(member.DesignGroupData)
        Dim boltHoleRadiusMm As Single = CSng(boltEdgeDistances.Item1)
        Dim boltHoleLineRadiusMm As Single = CSng(boltEdgeDistances.Item2)
        Dim backCenterCrossDiameterMm As Single = CSng(boltEdgeDistances.Item3)
        If boltHoleRadiusMm <= 0 OrElse boltHoleLineRadiusMm <= 0 OrElse backCenterCrossDiameterMm <= 0 Then Return

        ' The centre marker radius is 20% of the hole radius, clamped to 0.75–1.0 mm; for example,
        ' 9 mm gives 1.8, capped to 1.0, 3 mm gives 0.6, raised to 0.75, and 4.5 mm gives 0.9.
        Dim backCenterCrossRadiusMm As Single = Math.Max(0.75F, Math.Min(1.0F, boltHoleRadiusMm * 0.2F))

        Dim boltHoleCenters As List(Of BoltHoleMarker) = CollectBoltHoleMarkers(member)

        ' Each marker gets a filled disc, a small centre disc, a circle at the hole radius and a
        ' second outline.
        For Each boltHoleCenter In boltHoleCenters
            CreateCircularMarkerMesh(flangeMesh, boltHoleCenter.Center, boltHoleCenter.AxisDirection, boltHoleCenter.FlangeDirection, boltHoleRadiusMm)
            CreateCircularMarkerMesh(boltHoleBackCenterCrossMesh, boltHoleCenter.Center, boltHoleCenter.AxisDirection, boltHoleCenter.FlangeDirection,
                                     backCenterCrossRadiusMm)
            AddBoltCircle(lineBuilder, boltHoleCenter.Center, boltHoleCenter.AxisDirection, boltHoleCenter.FlangeDirection, boltHoleRadiusMm, 0.0F)
            ' AddBoltCircle uses the cross diameter in place of the radius across the flange, so
            ' this outline has half-widths of boltHoleLineRadiusMm along the axis and
            ' backCenterCrossDiameterMm across; values of 10 and 4 draw a shape 20 long and 8
            ' wide.
            AddBoltCircle(lineBuilder, boltHoleCenter.Center, boltHoleCenter.AxisDirection, boltHoleCenter.FlangeDirection, boltHoleLineRadiusMm,
                          backCenterCrossDiameterMm)
        Next

    End Sub

    ''' <summary>
    ''' Both member ends are tried, giving one marker per flange direction per end whose projection
    ''' succeeds; an end with no working point or no segment is skipped.
    ''' </summary>
    Private Function CollectBoltHoleMarkers(member As AlreTor.Pat_IFC_Member) As List(Of BoltHoleMarker)

        Dim boltHoleProjectionResults As New List(Of BoltHoleMarker)

        If member?.DesignGroupData?.TGProfile Is Nothing Then Return boltHoleProjectionResults

        Dim firstBoltHoleDistanceMm As Single = CSng(member.DesignGroupData.TGProfile.FirstBM)
        ' FirstBM is the offset distance of the hole line from the segment, so a non-positive
        ' value yields no markers.
        If firstBoltHoleDistanceMm <= 0 Then Return boltHoleProjectionResults

        If member.IFCSegments Is Nothing OrElse member.IFCSegments.Count = 0 Then Return boltHoleProjectionResults

        For Each isStartSide In New Boolean() {True, False}
            Dim boltHoleAlignmentPoint As AlreTor.Point3 = If(isStartSide, member.StartBraceCommonWorkingPoint, member.EndBraceCommonWorkingPoint)
            If boltHoleAlignmentPoint Is Nothing Then Continue For

            Dim boltHoleSegment As AlreTor.IFCMemberSegment = member.GetIFCSegmentAtSide(isStartSide)
            If boltHoleSegment Is Nothing Then Continue For

            ' The axis runs from the segment's StartP to EndP; a near-zero length is skipped
            ' before Normalize, which could not give a usable direction.
            Dim memberAxisDirection As New Vector3(CSng(boltHoleSegment.EndP.x - boltHoleSegment.StartP.x), CSng(boltHoleSegment.EndP.y - boltHoleSegment.StartP.y),
                                                   CSng(boltHoleSegment.EndP.z - boltHoleSegment.StartP.z))
            If memberAxisDirection.LengthSquared() < VectorEpsilonSquared Then Continue For
            memberAxisDirection.Normalize()

            For Each flangeDirection In ComputeFlangeVectors(member, boltHoleSegment, memberAxisDirection)
                If flangeDirection.LengthSquared() < VectorEpsilonSquared Then Continue For

                Dim boltHoleCenter As AlreTor.Point3 = Nothing
                Dim boltHoleOffsetDir As Windows.Media.Media3D.Vector3D = New Windows.Media.Media3D.Vector3D(CDbl(flangeDirection.X), CDbl(flangeDirection.Y),
                                                                                                              CDbl(flangeDirection.Z))
                ' Only a successful projection adds a marker; the distance goes through Single
                ' before becoming Decimal, so it carries only Single precision.
                If AlreTor.Pat_IFC_Member.TryProjectPointToOffsetLine(boltHoleAlignmentPoint, boltHoleSegment.StartP, boltHoleSegment.EndP, boltHoleOffsetDir, CDec(firstBoltHoleDistanceMm), boltHoleCenter) Then
                    Dim boltHoleCenterV3 As New Vector3(CSng(boltHoleCenter.x), CSng(boltHoleCenter.y), CSng(boltHoleCenter.z))
                    boltHoleProjectionResults.Add(New BoltHoleMarker With {.Center = boltHoleCenterV3, .AxisDirection = memberAxisDirection, .FlangeDirection = flangeDirection})
                End If
            Next
        Next

        Return boltHoleProjectionResults

    End Function

    ''' <summary>
    ''' Each of the four flange vectors is cleaned the same way: replaced when near zero, projected
    ''' into the plane perpendicular to the axis, and replaced by a perpendicular if the projection
    ''' collapses because it lay along the axis.
    ''' </summary>
    Private Function ComputeFlangeVectors(member As AlreTor.Pat_IFC_Member, segment As AlreTor.IFCMemberSegment, axisDirection As Vector3) As List(Of Vector3)

        Dim flangeDirections As New List(Of Vector3)

        If member Is Nothing OrElse segment Is Nothing Then Return flangeDirections

        Dim flangeADirection As New Vector3(CSng(segment.FlangeA_DirVector.X), CSng(segment.FlangeA_DirVector.Y), CSng(segment.FlangeA_DirVector.Z))
        Dim flangeBDirection As New Vector3(CSng(segment.FlangeB_DirVector.X), CSng(segment.FlangeB_DirVector.Y), CSng(segment.FlangeB_DirVector.Z))
        Dim flangeEDirection As New Vector3(CSng(segment.FlangeE_DirVector.X), CSng(segment.FlangeE_DirVector.Y), CSng(segment.FlangeE_DirVector.Z))
        Dim flangeHDirection As New Vector3(CSng(segment.FlangeH_DirVector.X), CSng(segment.FlangeH_DirVector.Y), CSng(segment.FlangeH_DirVector.Z))

        If flangeADirection.LengthSquared() < VectorEpsilonSquared Then flangeADirection = GetPerpendicularDirection(axisDirection)
        flangeADirection = ProjectOntoAxisPlane(flangeADirection, axisDirection)
        If flangeADirection.LengthSquared() < VectorEpsilonSquared Then flangeADirection = GetPerpendicularDirection(axisDirection)

        ' Crossing the axis with flange A gives a fallback that is perpendicular to both.
        If flangeBDirection.LengthSquared() < VectorEpsilonSquared Then flangeBDirection = Vector3.Cross(axisDirection, flangeADirection)
        flangeBDirection = ProjectOntoAxisPlane(flangeBDirection, axisDirection)
        If flangeBDirection.LengthSquared() < VectorEpsilonSquared Then flangeBDirection = GetPerpendicularDirection(axisDirection)

        ' E borrows A and then B when it has no direction of its own, and H borrows B and then A.
        If flangeEDirection.LengthSquared() < VectorEpsilonSquared Then flangeEDirection = flangeADirection
        If flangeEDirection.LengthSquared() < VectorEpsilonSquared Then flangeEDirection = flangeBDirection
        flangeEDirection = ProjectOntoAxisPlane(flangeEDirection, axisDirection)
        If flangeEDirection.LengthSquared() < VectorEpsilonSquared Then flangeEDirection = GetPerpendicularDirection(axisDirection)

        If flangeHDirection.LengthSquared() < VectorEpsilonSquared Then flangeHDirection = flangeBDirection
        If flangeHDirection.LengthSquared() < VectorEpsilonSquared Then flangeHDirection = flangeADirection
        flangeHDirection = ProjectOntoAxisPlane(flangeHDirection, axisDirection)
        If flangeHDirection.LengthSquared() < VectorEpsilonSquared Then flangeHDirection = GetPerpendicularDirection(axisDirection)

        ' Both A and B are used when the member class contains either key or the global side mode
        ' is the both-sides value; otherwise a single direction is used, H when Surface equals the
        ' reverse key and E for any other value.
        If (Not String.IsNullOrWhiteSpace(member.MClass) AndAlso
            (member.MClass.IndexOf(Resources2.ResourceStrings.BackmarkClassKeyA(), StringComparison.OrdinalIgnoreCase) >= 0 OrElse
             member.MClass.IndexOf(Resources2.ResourceStrings.BackmarkClassKeyB(), StringComparison.OrdinalIgnoreCase) >= 0)) OrElse
            String.Equals(MemberTopology.AppGlobals.ViewModel?.BackmarkSideMode, Resources2.ResourceStrings.BackmarkBothSidesMode(), StringComparison.OrdinalIgnoreCase) Then
            flangeDirections.Add(flangeADirection)
            flangeDirections.Add(flangeBDirection)
        Else
            flangeDirections.Add(If(String.Equals(member.Surface, Resources2.ResourceStrings.SurfaceReverseKey(), StringComparison.OrdinalIgnoreCase), flangeHDirection, flangeEDirection))
        End If

        Return flangeDirections

    End Function

    ''' <summary>
    ''' Draws a closed polyline of _BoltHoleCircleSegments chords in the plane given by
    ''' CreateCircularMarkerPlaneBasis, shifted along the web-out direction by
    ''' _BoltHoleMarkerPlaneOffset; nothing is drawn if the radius is not positive or the basis
    ''' cannot be built.
    ''' </summary>
    Private Sub AddBoltCircle(ByRef lineBuilder As LineBuilder, center As Vector3, axisDirection As Vector3, flangeDirection As Vector3, radiusMm As Single,
                              Optional crossDiameterMm As Single = 0.0F)

        If radiusMm <= 0 Then Return

        Dim axisDirectionBoltHole As Vector3 = Nothing
        Dim flangeOutDirection As Vector3 = Nothing
        Dim webOutDirection As Vector3 = Nothing

        If Not CreateCircularMarkerPlaneBasis(axisDirection, flangeDirection, axisDirectionBoltHole, flangeOutDirection, webOutDirection) Then Return

        Dim markerCenter As Vector3 = center + webOutDirection * _BoltHoleMarkerPlaneOffset
        Dim previousPoint As New Vector3()

        ' The loop includes the end value, so the last point lands back on the first and closes
        ' the ring; 32 segments give 33 points and 32 lines.
        For i As Integer = 0 To _BoltHoleCircleSegments
            Dim angle As Single = CSng(2.0 * Math.PI * i / _BoltHoleCircleSegments)
            ' Cosine runs along the axis at radiusMm and sine across the flange at crossDiameterMm
            ' when that is positive, else radiusMm, so equal values give a circle and different
            ' values give an ellipse.
            Dim point As Vector3 = markerCenter + axisDirectionBoltHole * (CSng(Math.Cos(angle)) * radiusMm) + flangeOutDirection * (
                CSng(Math.Sin(angle)) * If(crossDiameterMm > 0, crossDiameterMm, radiusMm))
            If i > 0 Then lineBuilder.AddLine(previousPoint, point)
            previousPoint = point
        Next

    End Sub

#End Region

End Class
End Namespace
