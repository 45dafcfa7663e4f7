' Post-processes tower members and loads support libraries for the main window, working mostly on
' shared state in AppGlobals.ViewModel (the member list, the slopes and the backmark group list).
' Slope-angle vectors are copied onto a member from the member its first start connection points
' to and then mirrored to face the slope reference point, and ProcessMembers re-slopes each
' eligible member while reporting progress between 85 and 91. Backmark angles are picked from a
' member's surface and name markers. The backmark and splice libraries load from files and fall
' back to what is already held when a file is missing. Conductor geometry is resolved per slope,
' panel and arm side, then reduced to ordered sample points or single-precision path points.
Imports System.Windows.Media.Media3D
Imports MemberTopology
Imports AlreTor
Imports PatGen
Imports RuleCatalog

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region " Fields "

#End Region

#Region " Methods "
    ''' <summary>
    ''' Walks the shared member list by index so the catch block can name the member that failed.
    ''' When no resolver is given, the paired member is the first one whose InitialID or FinalID is
    ''' a prefix of the first start connection's Id. With a progress callback the error is always
    ''' rethrown and no message box is shown.
    ''' </summary>
    Private Sub ReassignSlopeAngles(Optional ByVal updateprogress As Action(Of Integer, String, String) = Nothing, Optional ByVal Resolver As ConnectionResolver = Nothing, Optional ByVal RethrowException As Boolean = False)
        Dim ICount As Integer = 0
        Try
            For ICount = 0 To AppGlobals.ViewModel.TowerIFCMembers.Count - 1

                Dim mem As Pat_IFC_Member = AppGlobals.ViewModel.TowerIFCMembers(ICount)

                ' Only members with at least one start connection that also allow reassignment
                ' take part, so the later StartIFCMemConnect(0) access always has an element.
                If mem.StartIFCMemConnect.Any And mem.CanReAssignSlopeAngle Then

                    Dim PairedMember As Pat_IFC_Member = If(Resolver Is Nothing,
                                               AppGlobals.ViewModel.TowerIFCMembers.FirstOrDefault(Function(x) mem.StartIFCMemConnect(0).Id.StartsWith(x.InitialID) OrElse
                                                                                                mem.StartIFCMemConnect(0).Id.StartsWith(x.FinalID)),
                                               Resolver.FindMemberByConnection(mem.StartIFCMemConnect(0)))
                    ' A connection that matches no member leaves this member's vectors untouched.
                    If PairedMember Is Nothing Then Continue For

                    ' Vector3D is a structure, so these assignments copy values, and mirroring
                    ' below does not change the paired member.
                    mem.T_OrthoVector = PairedMember.T_OrthoVector
                    mem.T_PlaneVector = PairedMember.T_PlaneVector
                    mem.L_OrthoVector = PairedMember.L_OrthoVector
                    mem.L_PlaneVector = PairedMember.L_PlaneVector

                    'Make sure the local x is aligned with the reference plane
                    Dim TestVector As New Vector3D(mem.SlopeRefPoint.X, mem.SlopeRefPoint.Y, mem.SlopeRefPoint.Z)
                    ' Direction alone matters for the sign test below, so the reference point is
                    ' reduced to a unit vector.
                    TestVector.Normalize()

                    If mem.MemDirection = Resources2.ResourceStrings.bL Then
                        ' A negative dot product means the ortho vector points away from the
                        ' reference point. For example, L_OrthoVector (1,0,0) against TestVector
                        ' (1,0,0) gives a dot of -1 with the negated vector, so both L vectors are
                        ' mirrored. A dot of 0 or more leaves them as they are.
                        If Vector3D.DotProduct(mem.L_OrthoVector, -TestVector) < 0 Then
                            mem.L_OrthoVector = mem.MirrorYVector(mem.L_OrthoVector)
                            mem.L_PlaneVector = mem.MirrorYVector(mem.L_PlaneVector)
                        End If
                    ElseIf mem.MemDirection = Resources2.ResourceStrings.bK Then
                        ' Same test as the L branch, but applied to the T pair and mirrored with
                        ' MirrorXVector.
                        If Vector3D.DotProduct(mem.T_OrthoVector, -TestVector) < 0 Then
                            mem.T_OrthoVector = mem.MirrorXVector(mem.T_OrthoVector)
                            mem.T_PlaneVector = mem.MirrorXVector(mem.T_PlaneVector)
                        End If
                    End If

                End If

            Next
        Catch ex As Exception
            ' ICount still holds the index reached in the loop, so the log names the panel and
            ' member being processed when the error occurred.
            AppGlobals.LoggerFor(Resources2.ResourceStrings.Rx).Error(ex, $"IFC Panel:{AppGlobals.ViewModel.TowerIFCMembers(ICount).PanelID} Member {AppGlobals.ViewModel.TowerIFCMembers(ICount).MemberNum} {Resources2.ResourceStrings.aV}: An error occurred. Message: {ex.Message}")
            If updateprogress Is Nothing Then
                Dim result = MsgBox(ex.Message, vbCritical, Resources2.ResourceStrings.C)
            End If
            If RethrowException = True Or updateprogress IsNot Nothing Then Throw
        End Try
    End Sub


    ''' <summary>
    ''' Returns one of three values: the member's MViewXAng converted to degrees, the supplied
    ''' backmark angle, or 0. A null member gets the supplied angle unchanged. A null Name is
    ''' replaced so the Contains checks never hit a null reference.
    ''' </summary>
    Private Shared Function ResolveBackmarkAngle(mem As Pat_IFC_Member, Backmarks_angs As Decimal) As Decimal
        If mem Is Nothing Then Return Backmarks_angs
        Dim Name As String = If(mem.Name, Resources2.ResourceStrings.c)

        'Diagonals and Redundants
        If mem.Surface = Resources2.ResourceStrings.RY OrElse
           mem.Surface = Resources2.ResourceStrings.Ry OrElse
           mem.Surface = Resources2.ResourceStrings.RZ OrElse
           mem.Surface = Resources2.ResourceStrings.Rz OrElse
           mem.Surface = Resources2.ResourceStrings.rA Then

            ' For the five listed surfaces the rule is inverted compared with the final branch. A
            ' name without any of the three markers takes the member's own view angle, and a
            ' marked name takes the library backmark.
            If Not Name.Contains(Resources2.ResourceStrings.bN) AndAlso
                Not Name.Contains(Resources2.ResourceStrings.bO) AndAlso
                Not Name.Contains(Resources2.ResourceStrings.bo) Then
                Return Pat_Math.ToDeg(mem.MViewXAng)
            Else
                Return Backmarks_angs
            End If

        ElseIf mem.Surface = Resources2.ResourceStrings.bV Then
            'Always 0 for main
            Return 0

        Else
            'HRL / HRT / Ribbons/ Struts / BracedDiagonals / Stubs
            If Name.Contains(Resources2.ResourceStrings.bN) OrElse
               Name.Contains(Resources2.ResourceStrings.bO) OrElse
               Name.Contains(Resources2.ResourceStrings.bo) Then

                ' Every surface not matched above uses the library backmark only when the name
                ' carries one of the three markers.
                Return Backmarks_angs
            Else
                'Attached angles strictly to main member/ connected pieces
                Return 0
            End If

        End If
    End Function


    ''' <summary>
    ''' Defaults to the whole shared member list when no subset is passed. It re-slopes each
    ''' non-null member that allows reassignment, and the callback sees progress only within the 85
    ''' to 91 band.
    ''' </summary>
    Private Sub ProcessMembers(Optional ByVal updateprogress As Action(Of Integer, String, String) = Nothing,
                                        Optional members As IEnumerable(Of Pat_IFC_Member) = Nothing)


        Dim SelectedMembers As IEnumerable(Of Pat_IFC_Member) = If(members Is Nothing, AppGlobals.ViewModel.TowerIFCMembers, members)

        ' Null entries are dropped here so member.Name and ReassignSlope below never run on
        ' Nothing.
        Dim SelectedAndMainMembers As List(Of Pat_IFC_Member) = SelectedMembers.Where(Function(x) x IsNot Nothing AndAlso (x.CanReAssignSlopeAngle)).ToList

        For i As Integer = 0 To SelectedAndMainMembers.Count - 1

            Dim member = SelectedAndMainMembers(i)
            ' Spreads the six percentage points over the members. With 3 members, i = 0, 1, 2 give
            ' 87, 89 and 91. With 12 members, the first gives 85 + floor(6/12) = 85. Math.Max
            ' guards the divisor and Math.Min caps the value at 91.
            Dim Progress = Math.Min(91, 85 + CInt(Math.Floor(((i + 1) * 6D) / Math.Max(1, SelectedAndMainMembers.Count))))
            If updateprogress IsNot Nothing Then
                updateprogress(Progress, Resources2.ResourceStrings.Re, $"{i + 1} of {SelectedAndMainMembers.Count} - {member.Name}")
            End If
            member.ReassignSlope()
        Next
        If updateprogress IsNot Nothing Then
            ' Sent even when no member qualified, so the bar still reaches 91 with a count of 0.
            updateprogress(91, Resources2.ResourceStrings.Re, $"Updated {SelectedAndMainMembers.Count} IFC Members")
        End If
    End Sub


    ''' <summary>
    ''' The group list is replaced before the file check, so a missing or unreadable file leaves an
    ''' empty list rather than stale names.
    ''' </summary>
    Private Sub LoadAngleBackmarkGroups(ByVal filepath As String, Optional RethrowException As Boolean = False)
        AppGlobals.ViewModel.AngleBackmarkGroupsList = New ObservableCollectionFast(Of String)
        If Not IO.File.Exists(filepath) Then
            AppGlobals.LoggerFor(Resources2.ResourceStrings.rN).Warning("Could not find the file for Angle Backmark Library. Ignoring and using default library", filepath)
            Exit Sub
        End If

        Dim backmarkname As String

        Try
            Me._AngleBackmarksLibrary.LoadFromFile(filepath)

            For Each groupName In Me._AngleBackmarksLibrary.GroupNames
                AppGlobals.ViewModel.AngleBackmarkGroupsList.Add(groupName)
            Next

            ' With no groups in the file, the current AngleBackmarkGroup is left as it was.
            If AppGlobals.ViewModel.AngleBackmarkGroupsList.Count = 0 Then Exit Sub

            'Logic to pick an appropriate library
            'Start with current if not pick default first one
            backmarkname = AppGlobals.ViewModel.AngleBackmarkGroupsList.FirstOrDefault(Function(x) x = AppGlobals.ViewModel.AngleBackmarkGroup)

            ' Fallback order: keep the current group if the file has it, else use "Pat", else use
            ' the first group. The warning is logged only when the current group was not found.
            If String.IsNullOrWhiteSpace(backmarkname) Then
                backmarkname = AppGlobals.ViewModel.AngleBackmarkGroupsList.FirstOrDefault(Function(x) x = "Pat")

                If String.IsNullOrWhiteSpace(backmarkname) Then
                    backmarkname = AppGlobals.ViewModel.AngleBackmarkGroupsList(0)
                End If

                AppGlobals.LoggerFor(Resources2.ResourceStrings.rN).Warning("Could not find the Angle Backmark Library group specific in current Type. Switching from {CurrentGroup} to {NewGroup}", AppGlobals.ViewModel.AngleBackmarkGroup, backmarkname)
            End If

            AppGlobals.ViewModel.AngleBackmarkGroup = backmarkname

        Catch ex As Exception
            AppGlobals.LoggerFor(Resources2.ResourceStrings.rN).Error(ex, "An error occurred reading the Angle Backmark library {FilePath}", filepath)
            ' Clears any names added before the failure, so the list never holds a partial set.
            AppGlobals.ViewModel.AngleBackmarkGroupsList = New ObservableCollectionFast(Of String)
            If RethrowException = True Then Throw
        End Try

    End Sub

    ''' <summary>
    ''' When the file is missing or fails to load, the library keeps whatever it held before. The
    ''' error is rethrown only on request.
    ''' </summary>
    Private Sub LoadSpliceConnectionLibraryFromFile(filepath As String, Optional rethrowException As Boolean = False)
        If Not IO.File.Exists(filepath) Then
            AppGlobals.LoggerFor(Resources2.ResourceStrings.rP).Warning("Could not find the file for Splice Connection Library. Ignoring and using default library", filepath)
            Exit Sub
        End If

        Try
            _SpliceConnectionLibrary.LoadFromFile(filepath)
        Catch ex As Exception
            AppGlobals.LoggerFor(Resources2.ResourceStrings.rP).Error(ex, "An error occurred reading the Splice Connection Library {FilePath}", filepath)
            If rethrowException = True Then Throw
        End Try
    End Sub

    ''' <summary>
    ''' Enumerates all model objects of each listed type through the model's object selector and
    ''' calls Delete on every non-null one, whether or not it is a PolyBeam. For PolyBeams with the
    ''' matching name, it first builds a text block of the unit X, Y and Z axes, with Z taken as the
    ''' cross product of X and Y.
    ''' </summary>
    Private Sub ExportPolyBeamAxes()
        Dim beams As New List(Of String) From
            {
                Tekla.Structures.Model.ModelObject.ModelObjectEnum.BEAM,
                Tekla.Structures.Model.ModelObject.ModelObjectEnum.POLYBEAM,
                CType(54, Tekla.Structures.Model.ModelObject.ModelObjectEnum),
                Tekla.Structures.Model.ModelObject.ModelObjectEnum.BOLT_ARRAY,
                Tekla.Structures.Model.ModelObject.ModelObjectEnum.GRIDPLANE,
                Tekla.Structures.Model.ModelObject.ModelObjectEnum.ASSEMBLY,
                Tekla.Structures.Model.ModelObject.ModelObjectEnum.FITTING
            }

        For Each beam In beams
            Dim poly3dBeams = TeklaModel.GetModelObjectSelector.GetAllObjectsWithType(beam)

            Do While poly3dBeams.MoveNext
                Dim mObject = poly3dBeams.Current

                If mObject Is Nothing Then Continue Do

                Dim strPoint As String = Resources2.ResourceStrings.c

                Dim polyBeam = TryCast(mObject, Tekla.Structures.Model.PolyBeam)

                If polyBeam IsNot Nothing Then

                    If polyBeam.Name = Resources2.ResourceStrings.rq Then
                        Dim cs = polyBeam.GetCoordinateSystem()

                        Dim xv = cs.AxisX
                        xv.Normalize()

                        Dim yv = cs.AxisY
                        yv.Normalize()

                        ' Z is derived rather than read, so it is perpendicular to both normalized
                        ' axes.
                        Dim zv = xv.Cross(yv)
                        zv.Normalize()

                        strPoint &= String.Format(Resources2.ResourceStrings.rR, Resources2.ResourceStrings.CD, Resources2.ResourceStrings.CD)
                        strPoint &= String.Format(Resources2.ResourceStrings.rr, xv.X, xv.Y, xv.Z)

                        strPoint &= String.Format(Resources2.ResourceStrings.rS, Resources2.ResourceStrings.CD, Resources2.ResourceStrings.CD)
                        strPoint &= String.Format(Resources2.ResourceStrings.rr, yv.X, yv.Y, yv.Z)

                        strPoint &= String.Format(Resources2.ResourceStrings.rs, Resources2.ResourceStrings.CD, Resources2.ResourceStrings.CD)
                        strPoint &= String.Format(Resources2.ResourceStrings.rr, zv.X, zv.Y, zv.Z)

                        Dim pol = polyBeam.GetSolid

                    End If
                End If

                mObject.Delete()
            Loop
        Next
    End Sub
    <Obsolete>
    Private Sub ExportBeamsToSyleza()

        Try
            ' Collects every beam number from SylezaModel, imports them with fixed arguments, runs
            ' a command string built from the same fixed value and saves. Any failure is only
            ' logged.
            Dim NumberSearch As New API_Interface.SearchLayer.IdentNumberSearchFunctionality(SylezaModel)
            NumberSearch.GetAllBeams(0)

            Dim falist = NumberSearch.ListofBeams
            'Select all the numbers and then erect
            SylezaModel.CstImportInts(falist, 20251016, 1)
            Dim clb As String = String.Format(Resources2.ResourceStrings.rT, 20251016, 20251016)
            SylezaModel.ApiDoClbLis(clb, 0, 0, 0, 0)

            SylezaModel.SaveBoc3db()
        Catch ex As Exception
            AppGlobals.LoggerFor(Resources2.ResourceStrings.rt).Error(ex, Resources2.ResourceStrings.rU)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when either index falls outside SlopesList or its PanelsList. The conductor
    ''' type selects which cross-arm grid (or the panel itself for the horizontal case) and the
    ''' matching panel position are passed to the calculator.
    ''' </summary>
    Private Function ResolvePanelConductorGeometry(slopeIndex As Integer, panelIndex As Integer, arm As Pat_Arm, conductorIndex As Integer, conductorType As String, mode As ConductorGeometryMode) As ConductorGeometryResult
        If slopeIndex < 0 OrElse slopeIndex >= AppGlobals.ViewModel.SlopesList.Count OrElse
            panelIndex < 0 OrElse panelIndex >= AppGlobals.ViewModel.SlopesList(slopeIndex).PanelsList.Count Then Return Nothing

        Dim grid = AppGlobals.ViewModel.SlopesList(slopeIndex).PanelsList(panelIndex)

        Dim geometryGrid As Pat_Panel = Nothing
        Dim panelPosition As Pat_Enums.PanelPositionEnum

        Select Case conductorType
            Case Resources2.ResourceStrings.bv
                geometryGrid = grid.LeftCrossArmGrid
                panelPosition = Pat_Enums.PanelPositionEnum.LCA
            Case Resources2.ResourceStrings.bW
                geometryGrid = grid.RightCrossArmGrid
                panelPosition = Pat_Enums.PanelPositionEnum.RCA
            Case Resources2.ResourceStrings.bw
                geometryGrid = grid.BackCrossArmGrid
                panelPosition = Pat_Enums.PanelPositionEnum.BCA
            Case Resources2.ResourceStrings.bX
                geometryGrid = grid.FrontCrossArmGrid
                panelPosition = Pat_Enums.PanelPositionEnum.FCA
            Case Resources2.ResourceStrings.bs
                geometryGrid = grid
                panelPosition = Pat_Enums.PanelPositionEnum.Horz
        End Select

        ' An unmatched conductor type leaves geometryGrid Nothing and panelPosition at its default
        ' 0. A missing cross-arm grid also ends here, so the calculator only runs with a grid and
        ' a chosen position.
        If geometryGrid Is Nothing OrElse panelPosition = 0 Then Return Nothing

        Return ConductorGeometryCalculator.Resolve(arm, conductorIndex, geometryGrid, mode, panelPosition)
    End Function

    ''' <summary>
    ''' Keeps samples of the given source and, when groupIndex is 0 or more, of that swing only. It
    ''' then takes the first sample of each bundle in ascending bundle order. For example, bundles
    ''' 2, 0, 2, 1 yield three points for bundles 0, 1 and 2, and bundle 2 takes its first sample.
    ''' An empty result is returned as Nothing.
    ''' </summary>
    Private Shared Function GetConductorSamplePoints(result As ConductorGeometryResult, source As ConductorGeometrySource, Optional groupIndex As Integer = -1) As List(Of Vector3D)
        If result Is Nothing OrElse Not result.IsResolved OrElse result.Samples Is Nothing Then Return Nothing

        Dim points = (From q In result.Samples
                      Where q.Source = source AndAlso (groupIndex < 0 OrElse q.SwingIndex = groupIndex)
                      Group q By PathIndex = q.BundleIndex Into Group
                      Order By PathIndex
                      Select Group.First().Position).ToList

        Return If(points.Count > 0, points, Nothing)
    End Function

    ''' <summary>
    ''' Finds the first path matching source, swing and bundle, and converts its points to
    ''' single-precision SharpDX vectors, which can lose precision for large or finely detailed
    ''' coordinates.
    ''' </summary>
    Private Shared Function GetConductorPathPoints(result As ConductorGeometryResult, source As ConductorGeometrySource, groupIndex As Integer, pathIndex As Integer) As List(Of SharpDX.Vector3)
        If result Is Nothing OrElse Not result.IsResolved OrElse result.Paths Is Nothing Then Return Nothing

        Dim path = (From q In result.Paths
                    Where q.Source = source AndAlso q.SwingIndex = groupIndex AndAlso q.BundleIndex = pathIndex).FirstOrDefault

        ' Paths with three or fewer points return Nothing, so a result always has at least four
        ' points.
        If path Is Nothing OrElse path.Points Is Nothing OrElse path.Points.Count <= 3 Then Return Nothing

        Return (From mpoint In path.Points Select New SharpDX.Vector3(CSng(mpoint.X), CSng(mpoint.Y), CSng(mpoint.Z))).ToList
    End Function

#End Region
End Class
End Namespace
