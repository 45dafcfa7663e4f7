' Runs three background jobs for the main window, each as a DoWork handler. CreateGaDrawings makes
' one general arrangement drawing per distinct panel of the tower members. It switches the Tekla
' work plane to a new TransformationPlane for the run and puts the user's plane back at the end or
' on error. ReadDialogSettings reads an optional keep-open flag and project path into a
' SylezaProjectOpener, then runs its OpenProject on the UI thread and passes that tuple back
' through e.Result. UpdateSylezaModel builds the model in stages: panels and per-segment profiles,
' special-surface plates, then optional splice connections and unit frames. It reports a (success,
' message) tuple through e.Result.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports API_Interface
Imports BoltExport
Imports MemberTopology
Imports Ookii.Dialogs.Wpf
Imports AlreTor
Imports Tekla.Structures.Model

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Variables"


    Partial Private Class SylezaProjectOpener
        ''' <summary>
        ''' Set to the calling window in ReadDialogSettings before OpenProject is dispatched.
        ''' </summary>
        Public Window As MainWindow
        ''' <summary>
        ''' False unless the worker argument supplies a Boolean, either on its own or as the first
        ''' item of a tuple.
        ''' </summary>
        Public KeepOpen As Boolean
        ''' <summary>
        ''' Comes from the second tuple item when one is given; otherwise it keeps the resource
        ''' default.
        ''' </summary>
        Public ProjectPath As String
    End Class

#End Region

#Region "Event handler"

    Private Sub CreateGaDrawings(sender As Object, e As DoWorkEventArgs)
        ' Captured before the Try so that both the normal path and the Catch can restore the
        ' user's work plane.
        Dim startingPoint = TeklaModel.GetWorkPlaneHandler.GetCurrentTransformationPlane

        Try
            ' Avoid to delete the previous WorkPlane
            TeklaModel.GetWorkPlaneHandler.SetCurrentTransformationPlane(New TransformationPlane)

            ' Create a general arrangement drawing for each panel
            Dim generalArrangementList = AppGlobals.ViewModel.TowerIFCMembers.Select(Function(member) member.PanelID).Distinct()
            ' With a panelCount of zero the loop body never runs and no drawing is made.
            Dim panelCount = generalArrangementList.Count
            ' The body also advances index to skip a tapered panel, so fewer than panelCount
            ' drawings may be made.
            For index = 0 To panelCount - 1
                ' Cancellation is checked before each panel, and Exit For still reaches the work
                ' plane restore after the loop.
                If CreateGADrawingProgress.CancellationPending Then
                    e.Cancel = True
                    Exit For
                End If

                ' Progress is reported before the UNDEFINED skip, so skipped panels still move the
                ' bar; with 4 panels, index 0 reports 1*100/4 = 25.
                CreateGADrawingProgress.ReportProgress(CInt((index + 1) * 100 / panelCount), Localization.Resources.lblCreateGADrawingProcess, generalArrangementList(index))
                ' Members without a real panel share the UNDEFINED id and get no drawing.
                If generalArrangementList(index) = PartType.UNDEFINED.ToString() Then Continue For

                ' If the panel is not found in TowerPanels, both points keep their default of 0
                ' and the drawing is still requested.
                Dim frontViewPoint1 As Decimal
                Dim frontViewPoint2 As Decimal

                Dim panelID As String = generalArrangementList(index)
                Dim panelIndex1 = TowerPanels.FindIndex(Function(p) p.PanelID = panelID)
                If panelIndex1 <> -1 Then
                    ' The bound check keeps panelIndex1+1 inside TowerPanels. The skip advances
                    ' the position in generalArrangementList, so the entry after this panel gets
                    ' no drawing of its own.
                    If panelIndex1 < TowerPanels.Count - 1 AndAlso TowerPanels(panelIndex1 + 1).PanelType = PartType.TAPER.ToString Then
                        index += 1 ' Skip next panel if it is a tapered panel
                    End If

                    ' Get Z points dimensions for front view to set on general arrangement drawing
                    ' The front view will be slightly larger than the Z height of the panel
                    frontViewPoint1 = (TowerPanels(panelIndex1).BaseHeightZ - TowerPanels(panelIndex1).PanelHeight * 0.15)
                    ' Take a later panel with BaseHeightZ 10 and PanelHeight 4: the line above
                    ' gives 10 - 0.6 = 9.4, and the mm conversion and margin below turn that into
                    ' 9370.
                    If panelIndex1 = 0 Then
                        ' Special case for first panel (to avoid setting negative coord)
                        frontViewPoint1 = TowerPanels(panelIndex1).BaseHeightZ - TowerPanels(panelIndex1).LegZOffset
                    End If

                    ' The same 15% margin applies upward: TopHeightZ 14 with height 4 gives 14.6,
                    ' which becomes 14600 + 30 = 14630.
                    frontViewPoint2 = (TowerPanels(panelIndex1).TopHeightZ + TowerPanels(panelIndex1).PanelHeight * 0.15)

                    ' Change to mm 
                    frontViewPoint1 *= 1000
                    frontViewPoint2 *= 1000
                    ' Add or Substract a certain distance just to be shure the front view is larger than the rear view. 
                    frontViewPoint1 -= 30
                    frontViewPoint2 += 30
                End If

                ' Each drawing gets only the members whose PanelID matches, and the worker
                ' argument is passed to the exporter as a string.
                DrawingExporter.CreateDrawing(Localization.Resources.croppedViewPrefix & panelID, AppGlobals.ViewModel.AutoExportPDF, CStr(e.Argument), frontViewPoint1, frontViewPoint2, AppGlobals.ViewModel.TowerIFCMembers.Where(Function(member) member.PanelID = panelID).ToList())
            Next

            ' Restore the user working plane
            TeklaModel.GetWorkPlaneHandler.SetCurrentTransformationPlane(startingPoint)

        Catch ex As Exception
            ' Any exception ends the whole run, so the remaining panels are not drawn.
            AppGlobals.LoggerFor(Localization.Resources.clsPatUtils).Error(ex, ex.Message)

            ' Close active drawing if one is still open
            DrawingExporter.DrawingHandler.CloseActiveDrawing(True)

            ' on expection, restore the original workplane
            TeklaModel.GetWorkPlaneHandler.SetCurrentTransformationPlane(startingPoint)

            MessageBox.Show(ex.Message, Localization.Resources.lblError)
        End Try

    End Sub

    ''' <summary>
    ''' Accepts either a Tuple(Of Boolean, String) giving keep-open and path, or a bare Boolean
    ''' giving keep-open only. Any other argument leaves KeepOpen False.
    ''' </summary>
    Private Sub ReadDialogSettings(sender As Object, e As DoWorkEventArgs)
        Dim opener As New SylezaProjectOpener()
        opener.Window = Me
        Dim openProgressDialog As ProgressDialog = CType(sender, ProgressDialog)
        opener.KeepOpen = False
        ' This default is the same resource string the code compares against elsewhere. When only
        ' a Boolean is passed it stays in place, and the whitespace check below decides whether to
        ' go on.
        opener.ProjectPath = Localization.Resources.clsPatUtils

        Dim argument = TryCast(e.Argument, Tuple(Of Boolean, String))
        If argument IsNot Nothing Then
            opener.KeepOpen = argument.Item1
            opener.ProjectPath = argument.Item2
        Else
            opener.KeepOpen = If(TypeOf e.Argument Is Boolean, CBool(e.Argument), False)
        End If

        Try
            openProgressDialog.ReportProgress(0, Localization.Resources.lblOpenSylezaModel, Localization.Resources.clsPatUtils)

            ' An empty or whitespace path only logs a warning and returns with e.Result unset, so
            ' the caller gets no result tuple.
            If String.IsNullOrWhiteSpace(opener.ProjectPath) Then
                AppGlobals.LoggerFor(Localization.Resources.lblInfoSylezaProject).Warning(Localization.Resources.WarningSylezaProjectPath, Thread.CurrentThread.ManagedThreadId)
                Return
            End If

            AppGlobals.LoggerFor(Localization.Resources.lblInfoSylezaProject).Information(Localization.Resources.InfoOpenSylezaProject, opener.ProjectPath, Thread.CurrentThread.ManagedThreadId, Thread.CurrentThread.GetApartmentState().ToString())

            ' Open the project on the UI thread
            Dim openResult As Tuple(Of Boolean, Boolean, String, String) = System.Windows.Application.Current.Dispatcher.Invoke(Of Tuple(Of Boolean, Boolean, String, String))(AddressOf opener.OpenProject)
            ' Dispatcher.Invoke blocks this worker thread until OpenProject finishes on the UI
            ' thread, so its tuple is ready to hand over here.
            e.Result = openResult

            openProgressDialog.ReportProgress(100, Localization.Resources.lblBuildSylezaModel, Localization.Resources.clsPatUtils)
        Catch ex As Exception
            AppGlobals.LoggerFor(Localization.Resources.lblInfoSylezaProject).Error(ex, ex.Message)
            ' Rethrowing after logging lets the failure reach the background operation's
            ' completion rather than being swallowed.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns (True, default message) on success and (False, message) when no members qualify or
    ''' any exception occurs. A cancelled run leaves e.Result unset.
    ''' </summary>
    Private Sub UpdateSylezaModel(sender As Object, e As DoWorkEventArgs)
        Dim UpdateSylezaProgressDialog As ProgressDialog = CType(sender, ProgressDialog)

        'Syleza Profile properties
        Dim initialSylezaProfileID As Integer = 10001
        ' This value is passed only to SendPointCommands for plate points, and 10001 above only to
        ' GroupMemberSides.
        Dim initialSylezaMemberFamilyID As Integer = 1001
        ' Used for members whose PanelID yields no positive number.
        Dim defaultSylezaPanelID As Integer = 1
        Dim sylezaMemberFamilyValue As Integer = 1

        ' progressInfo and segmentInfo track the current stage and item, so the Catch can say
        ' where the run failed.
        Dim progressInfo = Localization.Resources.lblInitializeSylezaModel
        Dim segmentInfo = Localization.Resources.clsPatUtils

        Dim IFCMembersList As List(Of Pat_IFC_Member) = Nothing
        Dim member As Pat_IFC_Member = Nothing

        Try
            'Report initialization
            EnsureSylezaJobOpen(progressInfo)
            SetMemberProperties()

            'Get tower members
            IFCMembersList = AppGlobals.ViewModel.TowerIFCMembers.Where(Function(im) (im.IsBasicMember OrElse im.IsSubMember OrElse im.IsGirtMember)).ToList()

            'Check members collection
            If (IFCMembersList Is Nothing OrElse IFCMembersList.Count = 0) Then
                ' Returns early with a failure tuple, before ExecuteSylezaCommands or any profile
                ' is created.
                e.Result = Tuple.Create(False, Localization.Resources.lblGetTowerMemberError)
                Return
            End If

            'Report Geometry initialization
            progressInfo = Localization.Resources.lblInitialGeometry
            EnsureSylezaJobOpen(progressInfo)
            UpdateSylezaModelProgress.ReportProgress(0, Localization.Resources.lblInitialGeometry, Localization.Resources.clsPatUtils)

            ExecuteSylezaCommands()

            'Create the profiles
            progressInfo = Localization.Resources.lblBuildSylezaModel
            UpdateSylezaModelProgress.ReportProgress(0, Localization.Resources.lblBuildSylezaModel, Localization.Resources.clsPatUtils)
            Dim pointEndBer, pointStartBer, pointBer3 As Geometry.Point3D
            Dim vectorVBar As Geometry.Vector3D
            ' One ProfileCreationData and one service are reused for every segment. Points is
            ' cleared before each profile, so only the current segment's two points are sent.
            Dim _SylezaProfileData = New CreationService.ProfileCreationData With {
                    .DebugMode = 0
                }
            Dim oSylezaProfilePlane As Geometry.Plane3D = Nothing
            Dim _ProfileService As CreationService.ProfileCreationFunctionality = New CreationService.ProfileCreationFunctionality(_SylezaProfileData, SylezaModel)

            ' Holds the panel numbers already created, so each panel's commands run once however
            ' many members share it.
            Dim _In_P_RE_MemberIDs = New HashSet(Of Integer)()
            ' Keys of special-surface plate point sets already sent, which keeps a frame from
            ' being sent twice across members.
            Dim _IN_P_RE_ExistingUnitFrames = New HashSet(Of String)(StringComparer.Ordinal)
            ' Both dictionaries live for the whole run and are handed to FormatUniqueLabel on
            ' every call.
            Dim _IN_P_RE_PointToKeyHash = New Dictionary(Of String, String)(StringComparer.Ordinal)
            Dim _IN_P_RE_KeyToCountHash = New Dictionary(Of String, Integer)(StringComparer.Ordinal)
            ' Incremented once per member, after all its segments, so every segment of a member
            ' uses the same profile id.
            Dim sylezaProfileID As Integer = 1
            Dim _Midx As Integer = 0 'For Print information
            Dim totalMembers = IFCMembersList.Count

            For Each member In IFCMembersList
                _Midx = _Midx + 1
                segmentInfo = String.Format(Localization.Resources.lblMemSuccess, _Midx, totalMembers)
                EnsureSylezaJobOpen($"{progressInfo} [{segmentInfo}]")
                ' The member stage fills 0–70 percent: member 5 of 10 reports 5*70/10 = 35.
                UpdateSylezaModelProgress.ReportProgress(CInt((_Midx * 70) / totalMembers), Localization.Resources.lblBuildSylezaModel, String.Format(Localization.Resources.lblBuildSylezaModelMgs, _Midx, totalMembers))

                Dim panelNumber As Integer = 0
                Dim sylezaPanelID As Integer = defaultSylezaPanelID

                'Get Panel number
                If (TryParseNumberedId(member.PanelID, panelNumber) AndAlso panelNumber > 0) Then
                    sylezaPanelID = panelNumber
                    'Find panel number
                    If (Not _In_P_RE_MemberIDs.Contains(panelNumber)) Then
                        ' If the panel cannot be created the method throws, which ends the run in
                        ' the Catch with an error result.
                        If Not ExecuteCommands(sylezaPanelID, String.Format(Localization.Resources.lblInfoSylezaModelPanel, panelNumber)) Then
                            'Error creating panel
                            Throw New Exception(String.Format(Localization.Resources.errorSylezaModelPanel, panelNumber))
                        Else
                            _In_P_RE_MemberIDs.Add(panelNumber)
                        End If
                    End If
                Else
                    AppGlobals.LoggerFor(Localization.Resources.lblInfoSylezaModel).Warning(Localization.Resources.lblWarningPanelID, member.PanelID)
                    sylezaPanelID = defaultSylezaPanelID
                End If


                'Create each segment of the member
                For Each member_Segment As IFCMemberSegment In member.IFCSegments
                    ' Exit For leaves only the segment loop. e.Cancel then skips the plate step,
                    ' and the check at the end of the member loop leaves that loop too.
                    If UpdateSylezaProgressDialog.CancellationPending Then
                        e.Cancel = True
                        Exit For
                    End If

                    pointStartBer = New Geometry.Point3D(member_Segment.StartP.x, member_Segment.StartP.y, member_Segment.StartP.z)
                    pointEndBer = New Geometry.Point3D(member_Segment.EndP.x, member_Segment.EndP.y, member_Segment.EndP.z)

                    vectorVBar = ToApiVector3D(member_Segment.OrientationV)
                    ' The third point lies 200 units from the start along the segment's
                    ' orientation vector, so the plane through the three points carries that
                    ' orientation.
                    pointBer3 = pointStartBer + (vectorVBar * 200)

                    oSylezaProfilePlane = New Geometry.Plane3D(pointStartBer, pointEndBer, pointBer3, Geometry.Plane3DType.GlobalXY)

                    _SylezaProfileData.Points.Clear()

                    _SylezaProfileData.Points.Add(pointStartBer)
                    _SylezaProfileData.Points.Add(pointEndBer)

                    'Create the profile
                    member_Segment.SylezaID = _ProfileService.CreateProfile(sylezaProfileID, member.Name, member.UI_AngleSection, member.Material, oSylezaProfilePlane, API_Interface.Geometry.CoordinateType.Local, API_Interface.Geometry.CardinalPoint.BottomRight,
                                                                                API_Interface.Geometry.ProfileView.Front, 0, 0, 0, False, Localization.Resources.SubProductPrefix, True)

                    ' A SylezaID of 0 means no profile was made, and such a segment gets no family,
                    ' assembly or mark.
                    If (member_Segment.SylezaID <> 0) Then
                        ' Type2 is used only when the view model's setting equals that resource
                        ' text; any other value gives Type1.
                        sylezaMemberFamilyValue = Pat_IFC_Member.GetSylezaMemberFamily(If(AppGlobals.ViewModel.MemberFamilyAssignmentType = Localization.Resources.TextBlockUseddlMemberNameAssignmentContent, SylezaMemberFamilyAssignmentType.Type2, SylezaMemberFamilyAssignmentType.Type1),
                                                                                     member.PanelID, member.Surface, member.MemDirection, member.MClass)

                        'Join profiles to the same family
                        SylezaModel.Commands.CommandList.Clear()
                        ' The command list is cleared first, so each Execute sends only this
                        ' segment's family, panel assembly and mark commands.
                        SylezaModel.Commands.CommandList.Add($"PRE 302 PROFILES_IDS {member_Segment.SylezaID} {sylezaMemberFamilyValue} WhichMemberInt")
                        SylezaModel.Commands.CommandList.Add($"PRE 204 ASSEMBLIES {member_Segment.SylezaID} {sylezaPanelID} PartPieceLongInt")
                        SylezaModel.Commands.CommandList.Add($"PRE 1099 PROFILES_IDS {member_Segment.SylezaID} {member.SylezaMarkNo} PartPieceStringLonginteger")

                        SylezaModel.Commands.ActionType = Geometry.CommandsActionType.Single
                        SylezaModel.Commands.Execute(2, True, True)
                    End If
                Next

                'Create extra plate point of member
                If (Not e.Cancel AndAlso Pat_IFC_Member.IsSpecialSurfaceFamily(member.Surface)) Then
                    Dim normalizedSpecialSurface = Pat_IFC_Member.NormalizeSpecialSurfaceFamily(member.Surface)
                    Dim connectionPoint1 As Point3 = Nothing
                    Dim connectionPoint2 As Point3 = Nothing
                    Dim connectionPoint3 As Point3 = Nothing
                    ' Missing points only log a warning, and the member still counts as processed.
                    If Not member.TryGetSpecialSurfaceViewPoints(connectionPoint1, connectionPoint2, connectionPoint3) Then
                        AppGlobals.LoggerFor(Localization.Resources.lblInfoSylezaModel).Warning(Localization.Resources.WarningPlatePoints, member.MemberNum, member.PanelID)
                    Else
                        Dim uniquePointKey = FormatCoordinateLabel(normalizedSpecialSurface, connectionPoint1, connectionPoint2, connectionPoint3)
                        ' A key equal to the default resource string, or one already in the set,
                        ' is skipped, so each distinct plate frame is sent once.
                        If uniquePointKey <> Localization.Resources.clsPatUtils AndAlso Not _IN_P_RE_ExistingUnitFrames.Contains(uniquePointKey) Then
                            Dim pointValue = FormatUniqueLabel(normalizedSpecialSurface, connectionPoint1, connectionPoint2, connectionPoint3, _IN_P_RE_PointToKeyHash, _IN_P_RE_KeyToCountHash)
                            ' Unlike a failed unit frame, a failed plate throws and aborts the
                            ' whole run.
                            If Not SendPointCommands(pointValue, connectionPoint1, connectionPoint2, connectionPoint3, initialSylezaMemberFamilyID) Then
                                Throw New Exception(String.Format(Localization.Resources.ErrorPlate, member.MemberNum, member.PanelID))
                            End If
                            ' The key is recorded only after a successful send.
                            _IN_P_RE_ExistingUnitFrames.Add(uniquePointKey)
                        End If
                    End If
                End If

                'Stop process
                If e.Cancel Then Exit For
                sylezaProfileID += 1
            Next

            ' The connection stages run only when the run was not cancelled and IFC connections
            ' mode is on.
            If (Not e.Cancel AndAlso AppGlobals.ViewModel.IFC_ConnectionsMode) Then
                'Call Connections
                progressInfo = Localization.Resources.lblConnectionModel
                Dim connectionMembers = IFCMembersList.Where(Function(col) col.IsConnectionMember).ToList()
                Dim connectionHash = New HashSet(Of String)(StringComparer.Ordinal)
                Dim connectionOrder = 0
                ' The count falls back to 1 so the progress division below never divides by zero.
                Dim totalConnectionMembers = If(connectionMembers.Any(), connectionMembers.Count, 1)
                For Each member In connectionMembers
                    connectionOrder += 1
                    segmentInfo = String.Format(Localization.Resources.lblMemSuccess, connectionOrder, totalConnectionMembers)
                    EnsureSylezaJobOpen($"{progressInfo} [{segmentInfo}]")
                    ' Connections fill 70–100 percent: connection 3 of 6 reports 70 + 3*30/6 = 85.
                    UpdateSylezaModelProgress.ReportProgress(CInt(70 + ((connectionOrder * 30) / totalConnectionMembers)), Localization.Resources.lblConnectionModel, String.Format(Localization.Resources.lblBuildSylezaModelMgs, connectionOrder, totalConnectionMembers))

                    ' Progress is reported before this check, so the cancelled item still shows on
                    ' the bar.
                    If UpdateSylezaProgressDialog.CancellationPending Then
                        e.Cancel = True
                        Exit For
                    End If

                    If (member.IFCSegments.Any()) Then
                        ' The first segment is passed with True and the last with False, so a
                        ' single-segment member passes the same segment twice. connectionHash is
                        ' shared across all members.
                        TryAddSpliceConnection(member, member.IFCSegments.First(), True, IFCMembersList, connectionHash)
                        TryAddSpliceConnection(member, member.IFCSegments.Last(), False, IFCMembersList, connectionHash)
                    End If
                Next

                ' Unit frames are skipped when the view model asks for splice connections only.
                If (Not e.Cancel AndAlso Not AppGlobals.ViewModel.AddOnlySpliceConnectionsInSyleza) Then
                    progressInfo = Localization.Resources.lblUnitFrameModel
                    Dim unitFramesInternalPoints = GroupMemberSides(IFCMembersList, initialSylezaProfileID)

                    If Not e.Cancel Then
                        Dim pointOrder = 0
                        Dim totalPoints = If(unitFramesInternalPoints.Any(), unitFramesInternalPoints.Count, 1)
                        For Each unitFramePoint In unitFramesInternalPoints
                            pointOrder += 1
                            segmentInfo = String.Format(Localization.Resources.lblMemSuccess, pointOrder, totalPoints, unitFramePoint.PointKey)
                            EnsureSylezaJobOpen($"{progressInfo} [{segmentInfo}]")
                            AppGlobals.LoggerFor(Localization.Resources.lblInfoSylezaModel).Debug(Localization.Resources.DebuggingCreatingUnitFrame, pointOrder, totalPoints, unitFramePoint.PointKey)
                            ' Unit frames report 97–100 percent: frame 1 of 3 gives 97 + 1*3/3 =
                            ' 98.
                            UpdateSylezaModelProgress.ReportProgress(CInt(97 + ((pointOrder * 3) / totalPoints)), Localization.Resources.lblUnitFrameModel, String.Format(Localization.Resources.lblBuildSylezaModelMgs, pointOrder, totalPoints))

                            If UpdateSylezaProgressDialog.CancellationPending Then
                                e.Cancel = True
                                Exit For
                            End If

                            ' Create unit frame
                            Dim unitFrameError As String = Localization.Resources.clsPatUtils
                            ' A failed frame only logs a warning and the loop goes on. An empty
                            ' error text from TryConnectSides falls back to a generic message.
                            If (Not TryConnectSides(unitFramePoint, AppGlobals.ViewModel.SaveSylezaRefPoints, unitFrameError)) Then
                                EnsureSylezaJobOpen($"{progressInfo} [{segmentInfo}]")
                                AppGlobals.LoggerFor(Localization.Resources.lblInfoSylezaModel).Warning(Localization.Resources.WarningUnitFrame, unitFramePoint.PointKey, If(String.IsNullOrWhiteSpace(unitFrameError), Localization.Resources.lblCreateSpecialSurfacePointFail, unitFrameError))
                            End If
                        Next
                    End If
                End If
            End If

            ' A cancelled run returns here without setting e.Result and without abandoning the
            ' job.
            If e.Cancel Then Return

            'Report final process
            progressInfo = Localization.Resources.lblFinishProcess
            segmentInfo = Localization.Resources.clsPatUtils
            EnsureSylezaJobOpen(progressInfo)
            UpdateSylezaModelProgress.ReportProgress(100, Localization.Resources.lblBuildSylezaModel, Localization.Resources.clsPatUtils)

            e.Result = Tuple.Create(True, Localization.Resources.clsPatUtils)
        Catch ex As Exception
            AppGlobals.LoggerFor(Localization.Resources.lblInfoSylezaModel).Error(ex, Localization.Resources.lblErrorMessageSyleza, progressInfo, segmentInfo)

            Dim errorMsg = String.Format(Localization.Resources.lblErrorFunctions, progressInfo)
            ' Item detail is appended only when a per-item stage was under way.
            If segmentInfo <> Localization.Resources.clsPatUtils Then
                errorMsg &= String.Format(Localization.Resources.lblErrorMessageDirectory, segmentInfo)
            End If
            errorMsg &= $"{vbNewLine}{ex.Message}{vbNewLine}" & Localization.Resources.lblVerifyErrorMessage

            ' The open job is abandoned before the failure is reported. The exception is not
            ' rethrown, so the caller learns of it only through e.Result.
            StartSylezaAPI.AbandonSylezaJob(SylezaModel)

            e.Result = Tuple.Create(False, errorMsg)
        End Try
    End Sub
#End Region

End Class
End Namespace
