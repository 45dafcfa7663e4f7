' Reads and writes panel patterns in a text library format, and keeps the undo baseline in step
' with those changes. LoadPanelFromText splits one pattern into records and rebuilds the drawing
' in four stages: nodes, members, elevations and effective lengths. Each stage's count record
' fixes where the next stage starts. SavePanelToLibrary writes the same layout back, after first
' removing any entry with the same name from the library file, and mirrors names for symmetric
' types so that a later load mirrors them into place. Default_values seeds DefVal for each panel
' type before a redraw, LoadLibraryFile picks and remembers library paths, and the undo members
' compare PanelState snapshots against _lastUndoSnapshot to decide what to push and how to label
' it.
Imports System.IO
Imports System.Text
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs
Imports System.ComponentModel
Imports AlreTor
Imports System.Timers
Imports Microsoft.Win32
Imports System.Windows.Input
Imports System.Windows.Media.Media3D
Imports SW = System.Windows
Imports HWC = HelixToolkit.Wpf.SharpDX
Imports System.Windows.Threading
Imports App.Text
Imports App.UndoBinding

Namespace PatGen
Partial Public Class MainPWindow
    Inherits Fluent.RibbonWindow
    'Panel Viewmodel
    'Data Input=========================================

    ''' <summary>
    ''' Easy Fix.. Decompose the Panel data from string and re-create.
    ''' Data is needed to be reset as adding Nodes in Re-design for second time also wrong in handling elevation nodes
    ''' </summary>
    ''' <param name="PatternString"></param>
    ''' <remarks></remarks>
    Private Sub LoadPanelFromText(ByVal PatternString As String, Optional ByVal ShowWarnings As Boolean = True)

        'Input Panel Details for string Design
        Dim PanelNameString, NodesString As String
        ' stage records how far parsing got, so the Catch block can name the section that failed;
        ' 0 covers the name, shape, type and reset steps.
        Dim stage As Integer = 0
        ' Collects the formatted entries for nodes that BuildNodeList reported by name; they are
        ' shown after a successful load.
        Dim autoNodeIgnored As New List(Of String)
        Dim AutoNodeIndex = 0
        ' Set only after every stage finishes, so the ignored-node notice is skipped when parsing
        ' threw.
        Dim IsLoaded As Boolean = False
        Try
            ' The whole pattern is split into records: 0 is the name, 1 the shape, 2 the type, 3
            ' the node count line, and node lines follow.
            PanelNameString = Split(PatternString, StringTable.GetString532())(0) 'Get Panel Name
            PanelName = Replace(PanelNameString, StringTable.GetString350(), StringTable.GetString4()) 'Replace _ with . in form name
            ' SavePanelToLibrary writes names of panels that failed validation between
            ' GetString349 and GetString533, so this keeps the piece after the first GetString349
            ' when the marker is present.
            If InStr(PanelName, StringTable.GetString533()) Then PanelName = Split(PanelName, StringTable.GetString349())(1)
            PanelShape = Split(PatternString, StringTable.GetString532())(1)
            PanelType = Split(PatternString, StringTable.GetString532())(2)

            'TOP, BOT, BodySlope can not be added due to addition of elevations. Reset them back
            Dim ResetBodySlope As Boolean = False
            ' The body slope node references are cleared before the redraw whether or not defaults
            ' are reset, because they name nodes that are about to be rebuilt.
            If DefVal IsNot Nothing Then
                DefVal.BodySlopeNode = StringTable.GetString4()
                DefVal.BodySlopeFaceNode = StringTable.GetString4()
            End If
            ' Defaults are rebuilt only when the panel type changes or TempPanelType still holds
            ' the GetString4 value, so loading another panel of the same type keeps the user's
            ' DefVal settings.
            If TempPanelType <> PanelType Or TempPanelType = StringTable.GetString4() Then
                Default_values()
                ResetBodySlope = True
            End If
            TempPanelType = PanelType
            ' Symmetric means the type contains GetString201 and DefVal is not in long direction;
            ' SavePanelToLibrary uses the same test, so both sides agree on when to mirror.
            Dim IsSymmetric As Boolean = PanelType.Contains(StringTable.GetString201()) AndAlso Not DefVal.IsLongDirection
            NodesText.Clear()
            MembersText.Clear()

            ' NewDrawing clears the drawing before any node is added; ResetBodySlope tells it
            ' whether defaults were rebuilt above.
            NewDrawing(False, ResetBodySlope, True, False)

            stage = 1
            'Get Node Details======================================

            Dim NumberOfNodes As Integer
            PanelNameString = Split(PatternString, StringTable.GetString532())(3)
            ' The loop runs NumberOfNodes + 1 times over records 4 to 4 + N. SavePanelToLibrary
            ' writes one header line after each count line, so the extra pass lands on that
            ' header.
            NumberOfNodes = Split(PanelNameString, StringTable.GetString534())(1)
            Dim iNodeRun As Integer
            For iNodeRun = 0 To NumberOfNodes 'List Start with node 0
                NodesString = Split(PatternString, StringTable.GetString532())(4 + iNodeRun)
                If InStr(NodesString, StringTable.GetString358()) = 0 Then 'Not Short Line Filter
                    ' Counts only lines that pass the filter, so the index in the notice matches
                    ' the node's position among the kept lines.
                    AutoNodeIndex += 1 'To display Original Node Count
                    Dim autoName = BuildNodeList(NodesString)
                    If Not String.IsNullOrEmpty(autoName) Then
                        autoNodeIgnored.Add(String.Format(StringTable.GetString535(), AutoNodeIndex, autoName))
                    End If
                    NodesString = NormalizeFields(NodesString) 'Convert the node details in legacy format from GUI list output so that add node string could interpret
                    ' NodesText keeps the unmirrored, normalized text; only the geometry gets the
                    ' mirrored copy, so saving writes back what was read.
                    NodesText.Add(NodesString) 'Add Nodes in Nodes Text Data stream
                    Dim resolvedNodesString = If(Not IsSymmetric, NodesString, AlreTor.Pat_Panel.Replace_X_Y_Symmetry(NodesString))
                    AddNodesFromString(resolvedNodesString)
                End If
            Next
            'Get Member Details======================================
            stage = 2
            ' Node records end at 4 + N, so the member count sits at 5 + N. For example, with N =
            ' 3 the nodes occupy records 4 to 7 and the member count is record 8.
            NodesString = Split(PatternString, StringTable.GetString532())(5 + NumberOfNodes) 'Member Count
            Dim MemberNumber As Integer = Split(NodesString, StringTable.GetString414())(1)
            For iNodeRun = 0 To MemberNumber
                ' Members start at 6 + N and the loop runs M + 1 times, covering the header line
                ' again. Each line is normalized before the filter test, so the test sees the
                ' current format.
                NodesString = AlreTor.PatGenMemberSurfacePolicy.NormalizeLegacyMemberTextLine(Split(PatternString, StringTable.GetString532())(5 + NumberOfNodes + 1 + iNodeRun)) 'Start with member 0
                'Members can be filtered
                If InStr(NodesString, StringTable.GetString536()) = 0 Then 'Check ender couldn't find dimension 
                    MembersText.Add(NodesString)
                    Dim resolvedMembersString = If(Not IsSymmetric, NodesString, AlreTor.Pat_Panel.Replace_X_Y_Symmetry(NodesString))
                    ' Like nodes, MembersText keeps the unmirrored text while the drawing receives
                    ' the mirrored copy.
                    AddMembersFromString(resolvedMembersString) 'Member can be added as there is no center node.. Till there is center, only node and member data will be added
                End If
            Next
            'Get Elevation Details===================================== 
            stage = 3
            Dim ElevCount As Integer
            ' The elevation count follows the last member record at 6 + N + M. With N = 3 and M =
            ' 2, members take records 9 to 11 and the elevation count is record 12.
            NodesString = Split(PatternString, StringTable.GetString532())(5 + NumberOfNodes + 2 + MemberNumber)
            ElevCount = Split(NodesString, StringTable.GetString414())(1)
            Dim IgnoredSurface As Integer = 0 'Count of ignored Surfaces
            ' Without warnings no elevations are built. The count was still read above, so the
            ' effective length offsets remain correct.
            If ShowWarnings Then
                For iSurfaceRun = 0 To ElevCount
                    NodesString = Split(PatternString, StringTable.GetString532())(5 + NumberOfNodes + 2 + MemberNumber + 1 + iSurfaceRun) 'Start with member 0
                    If InStr(NodesString, StringTable.GetString537()) = 0 Then 'Short Elevation. Ignore elevation string 
                        ' SNum and the name suffix come from the loop index, and field 0 of the
                        ' line is not read. Points are found by node name. SavePanelToLibrary
                        ' writes the names mirrored back for a symmetric type, so they are mirrored
                        ' again here to match the geometry, which was built from mirrored text.
                        Dim viewNames() As String = Split(NodesString, StringTable.GetString12())
                        If IsSymmetric Then Pat_Panel.Replace_X_Y_Symmetry(viewNames(1), viewNames(2), viewNames(3))
                        Dim NewView As New Pat_View With {
                                        .SNum = iSurfaceRun,
                                        .Name = StringTable.GetString138() & iSurfaceRun,
                                        .Point1 = CADPanel.FindNode(viewNames(1), Pat_Enums.NodeNameEnum.DefaultName, False),
                                        .Point2 = CADPanel.FindNode(viewNames(2), Pat_Enums.NodeNameEnum.DefaultName, False),
                                        .Point3 = CADPanel.FindNode(viewNames(3), Pat_Enums.NodeNameEnum.DefaultName, False),
                                        .IsDefault = False}
                        ' IgnoredSurface is handed to AddSurfacesFromString with each view and is
                        ' tested after all stages to decide on the information message.
                        AddSurfacesFromString(NewView, IgnoredSurface)
                    End If
                Next
            End If
            'Get Effective Length string
            stage = 4
            ' Continuing the example, with E = 1 the elevation records are 13 and 14 and the
            ' effective length count is record 15.
            NodesString = Split(PatternString, StringTable.GetString532())(5 + NumberOfNodes + 2 + MemberNumber + 2 + ElevCount)
            Dim EffecLenNumber As Integer = Split(NodesString, StringTable.GetString414())(1)
            For iSurfaceRun = 0 To EffecLenNumber
                NodesString = Split(PatternString, StringTable.GetString532())(5 + NumberOfNodes + 2 + MemberNumber + 2 + ElevCount + 1 + iSurfaceRun) 'Start with 0
                If InStr(NodesString, StringTable.GetString538()) = 0 Then 'Short Elevation. Ignore elevation string 
                    AddEffecLenFromString(NodesString)
                End If
            Next

            ' When surfaces were dropped, SaveChanges is set to False so the panel is treated as
            ' differing from what is stored.
            If IgnoredSurface > 0 Then MsgBox(IgnoredSurface & StringTable.GetString539(), vbInformation, StringTable.GetString134()) : SaveChanges = False
            CADPanel.SetAllNodesSurfaces() 'Convert Element based Surface of Pattern to Plane Surface type.. Worked only if starting node of surface is not plane

            ' On a silent reload, the handler of whichever view toggle is selected is run again
            ' with Nothing arguments so the current view mode is redrawn; the first selected
            ' toggle in this order wins.
            If Not ShowWarnings Then
                If TglBtnElev.IsSelected Then
                    TglBtnElev_SelectionChanged(Nothing, Nothing)
                ElseIf TglBtnDia.IsSelected Then
                    TglBtnDia_SelectionChanged(Nothing, Nothing)
                ElseIf TglBtnHip.IsSelected Then
                    TglBtnHip_SelectionChanged(Nothing, Nothing)
                ElseIf TglBtnAbot.IsSelected Then
                    TglBtnAbot_SelectionChanged(Nothing, Nothing)
                ElseIf TglBtnAtop.IsSelected Then
                    TglBtnAtop_SelectionChanged(Nothing, Nothing)
                ElseIf TglBtnPInner.IsSelected Then
                    TglBtnPInner_SelectionChanged(Nothing, Nothing)
                ElseIf TglBtnBotDia.IsSelected Then
                    TglBtnBotDia_SelectionChanged(Nothing, Nothing)
                ElseIf TglBtnWInner.IsSelected Then
                    TglBtnWInner_SelectionChanged(Nothing, Nothing)
                End If
            End If
            IsLoaded = True

        Catch ex As Exception
            ' The message defaults to the stage 0 text and is replaced by the text for the stage
            ' that threw; the exception text is appended for the user.
            Dim Message = StringTable.GetString540()
            Select Case stage
                Case 1 : Message = StringTable.GetString541()
                Case 2 : Message = StringTable.GetString542()
                Case 3 : Message = StringTable.GetString543()
                Case 4 : Message = StringTable.GetString544()
            End Select
            MsgBox(StringTable.GetString545() & Message & StringTable.GetString546() & ex.Message, vbCritical, StringTable.GetString134())
        End Try
        ' Runs even after a failure, so whatever nodes and members were added before the exception
        ' are drawn.
        RefreshDrawing() 'Draw View 1
        If IsLoaded AndAlso autoNodeIgnored.Count > 0 Then
            ' At most five ignored entries are listed. For example, with 8 entries the first five
            ' are joined and GetString547 is formatted with the remaining 3.
            Dim ignoredText As String = String.Join(StringTable.GetString125(), autoNodeIgnored.Take(5))
            If autoNodeIgnored.Count > 5 Then
                ignoredText &= String.Format(StringTable.GetString547(), autoNodeIgnored.Count - 5)
            End If
            ShowTimedNotification(StringTable.GetString548() & ignoredText & StringTable.GetString549(), False)
        End If
    End Sub

    ''' <summary>
    ''' Save Panel Data in library file.. Assume File Exist 
    ''' </summary>
    ''' <remarks></remarks>
    Private Function SavePanelToLibrary() As Boolean
        ' Tracks the copy state while the library is rewritten: 0 copies lines, 1 is inside the
        ' old entry with this name, 2 has just passed the line that ends it. The final value also
        ' decides whether a header is written below.
        Dim IsDataomitted As Integer = 0
        Dim errorMessage As String = StringTable.GetString4()
        ' Member naming must succeed before anything is written; on failure the error is shown as
        ' a notification and nothing is saved.
        If Not TryFindMemberName(New List(Of String)(), errorMessage) Then
            ShowTimedNotification(errorMessage, False)
            Return False
        End If

        ' UpdateNodePrefix and LoadMemberState may touch the undo baseline. The Finally block puts
        ' the earlier snapshot back, so these preparation steps are never recorded as a user
        ' change.
        Dim snapshot As PanelState = _lastUndoSnapshot
        Try
            UpdateNodePrefix()
            LoadMemberState()
        Finally
            _lastUndoSnapshot = snapshot
        End Try

        ' With errors the user may still save, and the name is then stored with the error marker
        ' below. With warnings only, declining also aborts.
        Dim validation As PatGenPanelValidationResult = ValidatePanel(True)
        If validation.HasErrors Then
            If MsgBox(StringTable.GetString550(), vbYesNo Or vbCritical Or vbQuestion, StringTable.GetString134()) <> MsgBoxResult.Yes Then Return False
        ElseIf validation.HasWarnings AndAlso MsgBox(StringTable.GetString551(), vbYesNo Or vbCritical Or vbQuestion, StringTable.GetString134()) <> MsgBoxResult.Yes Then
            Return False
        End If

        Dim saveWindow As New WinSavePattern With {.Owner = Me, .ParentWin = Me}
        ' A cancelled dialog clears In_Middle_Of_a_Function before returning, so the window is not
        ' left in a busy state.
        If Not saveWindow.ShowDialog() Then
            In_Middle_Of_a_Function = False
            Return False
        End If

        ' --- Handle existing panel name duplication ---
        If saveWindow.SaveDataExists Then
            Dim result = MsgBox(StringTable.GetString552(), vbYesNo, StringTable.GetString553())
            If result = MsgBoxResult.No Then Return False

            IsDataomitted = 0
            ' The old entry is removed by copying every other line into a temp file and then
            ' swapping that file in for the library.
            Dim tempFile As String = Path.GetTempFileName()
            Dim line As String

            Using sr As New StreamReader(My.MySettings.Default.SaveLibPath),
                  sw As New StreamWriter(tempFile, True)
                While Not sr.EndOfStream
                    line = sr.ReadLine
                    ' A line matches the entry when it equals PanelName or begins with
                    ' GetString349 followed by PanelName, so an entry saved with the error marker
                    ' is replaced as well.
                    If line = PanelName Then
                        IsDataomitted = 1
                    ElseIf InStr(line, StringTable.GetString349()) = 1 Then
                        If Split(line, StringTable.GetString349())(1) = PanelName Then IsDataomitted = 1
                    End If
                    ' One line after the terminator, copying resumes; because this runs after the
                    ' name test, a line that matches the name keeps state 1.
                    If IsDataomitted = 2 Then IsDataomitted = 0

                    ' The GetString386 line that starts the next entry ends the skip and is itself
                    ' dropped; the GetString386 line in front of the old name was already copied
                    ' in state 0.
                    If IsDataomitted = 1 And InStr(line, StringTable.GetString386()) > 0 Then IsDataomitted = 2
                    If IsDataomitted = 0 Then sw.WriteLine(line)
                End While
            End Using

            ' The library is deleted before the move because File.Move does not overwrite an
            ' existing file.
            File.Delete(My.MySettings.Default.SaveLibPath)
            File.Move(tempFile, My.MySettings.Default.SaveLibPath)
        End If

        ' --- Build panel string ---
        Dim sb As New StringBuilder()
        'Make data string=================================
        If IsDataomitted = 0 Then sb.AppendLine(StringTable.GetString386())
        ' Panels saved despite validation errors get the GetString349 and GetString533 marker
        ' around their name, which LoadPanelFromText strips again.
        If Not validation.HasErrors Then
            sb.AppendLine(PanelName)
        Else
            sb.AppendLine(StringTable.GetString349() & PanelName & StringTable.GetString533())
        End If
        Dim IsSymmetric As Boolean = PanelType.Contains(StringTable.GetString201()) AndAlso Not DefVal.IsLongDirection

        ' --- Nodes ---
        sb.AppendLine(StringTable.GetString554())
        sb.AppendLine(PanelType) 'Add Panel Type
        ' Each count line is followed by one header line, which is why the loader's 0 To count
        ' loops read count + 1 records.
        sb.AppendLine(StringTable.GetString555() & NodesText.Count) : sb.AppendLine(StringTable.GetString556())
        For iNodeRun As Integer = 0 To NodesText.Count - 1
            ' Stored node text is normalized again on the way out, so lines kept from older loads
            ' are written in the current format.
            sb.AppendLine(NormalizeFields(NodesText(iNodeRun)))
        Next
        ' --- Members ---
        sb.AppendLine(StringTable.GetString557() & MembersText.Count) : sb.AppendLine(StringTable.GetString558())
        For iMemRun As Integer = 0 To MembersText.Count - 1
            sb.AppendLine(MembersText(iMemRun))
        Next

        ' --- Surfaces ---
        Dim totalElevations = CADPanel.Views.Where(Function(v) Not v.IsDefault).Count()
        sb.AppendLine(StringTable.GetString559() & totalElevations)
        sb.AppendLine(StringTable.GetString560())
        For Each tempView In CADPanel.Views.Where(Function(v) v.IsDefault = False)
            Dim name1 As String = tempView.Point1.Name
            Dim name2 As String = tempView.Point2.Name
            Dim name3 As String = tempView.Point3.Name
            ' Names come from the mirrored geometry, so they are mirrored back here; the loader
            ' mirrors them again to find the built nodes.
            If IsSymmetric Then
                Pat_Panel.Replace_X_Y_Symmetry(name1, name2, name3)
            End If
            ' SNum is written as field 0, but LoadPanelFromText does not read it and numbers views
            ' by position instead.
            sb.AppendLine(tempView.SNum & StringTable.GetString12() & name1 & StringTable.GetString12() & name2 & StringTable.GetString12() & name3)
        Next

        ' --- Effective Length String
        sb.AppendLine(StringTable.GetString561() & CADPanel.Members.Count)
        sb.AppendLine(StringTable.GetString562())
        For iMemRun As Integer = 0 To CADPanel.Members.Count - 1
            sb.AppendLine(CADPanel.Members(iMemRun).MemberNum & StringTable.GetString12() & CADPanel.Members(iMemRun).PG_EffecLenType & StringTable.GetString12() &
                                    CADPanel.Members(iMemRun).PG_Rxfac & StringTable.GetString12() & CADPanel.Members(iMemRun).PG_Ryfac & StringTable.GetString12() &
                                    CADPanel.Members(iMemRun).PG_Rminfac & StringTable.GetString12() & CADPanel.Members(iMemRun).PG_Bendlenfac)
        Next
        sb.AppendLine() 'Add Empty line at last to avoid concatination in future with lines
        ' The new entry is appended, so after a replacement it ends up at the end of the library.
        Using sw As New StreamWriter(My.MySettings.Default.SaveLibPath, True)
            Dim panelText = sb.ToString()
            sw.Write(panelText)
        End Using
        ' Records the saved name on the panel and the window title, marks the panel as saved, and
        ' resets the undo baseline so the save itself is not recorded as a change.
        DirectCast(CADPanel, PanelsInfo).PanelPattern = PanelName
        ViewModel.Title = PanelName
        SaveChanges = True
        RefreshDrawing()
        RefreshUndoSnapshot()
        Return True
    End Function

    ''' <summary>
    ''' The 200 ms delay lets the caller return before ApplyViewChanges runs. As an Async Sub, its
    ''' caller cannot await it or see its exceptions.
    ''' </summary>
    Public Async Sub UpdateViews(ViewNum As Integer, ByVal Operation As String)
        Await Task.Delay(200)
        ' The view delete / edit / non-view work is ApplyViewChanges (MainWindow.ViewChanges.vb), which nothing else calls.
        ApplyViewChanges(ViewNum, Operation)
    End Sub

    ''' <summary>
    ''' Get Files Path from Library Folder Location Stored in setting
    ''' </summary>
    ''' <param name="BrowseMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function LoadLibraryFile(ByVal BrowseMode As String) As String
        ' BrowseMode selects which stored library path seeds the dialog; an unknown mode leaves
        ' LibPath at GetString4.
        Dim LibPath As String = StringTable.GetString4()
        Select Case BrowseMode
            Case StringTable.GetString485() : LibPath = My.MySettings.Default.ViewLibPath
            Case StringTable.GetString385() : LibPath = My.MySettings.Default.OpenLibPath
            Case StringTable.GetString563() : LibPath = My.MySettings.Default.SaveLibPath
        End Select
        Dim RootFolder As String
        ' If the stored file no longer exists, the dialog starts at the fixed GetString565 folder
        ' instead of that file's directory.
        If Not File.Exists(LibPath) Then
            RootFolder = StringTable.GetString565()
        Else
            RootFolder = Path.GetDirectoryName(LibPath)
        End If

        Dim Ofile As New OpenFileDialog With {.Title = StringTable.GetString564(), .InitialDirectory = RootFolder, .Filter = StringTable.GetString566(), .RestoreDirectory = True, .Multiselect = False}
        ' On OK, the chosen file is written back into the setting for the same mode, so the next
        ' browse starts there. On cancel, GetString4 is returned and no setting changes.
        If Ofile.ShowDialog Then
            If Not Ofile.FileName = StringTable.GetString4() Then
                If BrowseMode = StringTable.GetString485() Then
                    My.MySettings.Default.ViewLibPath = Ofile.FileName
                ElseIf BrowseMode = StringTable.GetString385() Then
                    My.MySettings.Default.OpenLibPath = Ofile.FileName
                ElseIf BrowseMode = StringTable.GetString563() Then
                    My.MySettings.Default.SaveLibPath = Ofile.FileName
                End If
            End If
            Return Ofile.FileName
        Else
            Return StringTable.GetString4()
        End If
    End Function

#Region "Functions for Initializatio before redraw"
    ''' <summary>
    ''' Rebuilds DefVal from scratch, so any per-panel edits are lost; LoadPanelFromText calls it
    ''' only when the panel type changes.
    ''' </summary>
    Public Sub Default_values()
        DefVal = New DefaultValues(1000)
        DefVal.IsBodySlopeAdded = False
        DefVal.BodySlopeNode = StringTable.GetString4() : DefVal.BodySlopeFaceNode = StringTable.GetString4()
        DefVal.BodySlopeWidTran = 0.0 : DefVal.BodySlopeHgtTran = 0.0 : DefVal.BodySlopeWidLong = 0.0 : DefVal.BodySlopeHgtLong = 0.0
        ' Branch order matters: exact matches and the StartsWith(GetString203) test come before
        ' the Contains tests, so a type matching several tests takes the first.
        If PanelType = StringTable.GetString25() Then
            DefVal.TX = 0 : DefVal.TY = 0 : DefVal.TZ = 6
        ElseIf PanelType.StartsWith(StringTable.GetString203()) Then
            DefVal.TZ = 3 : DefVal.Projection = 9 : DefVal.EndWidth = 3 : DefVal.TipHeight = 0
            If PanelType.Contains(StringTable.GetString205()) Then
                DefVal.Projection = 15
                ' Both middle section lengths are a third of the projection set just above, which
                ' gives 15 / 3 = 5.
                DefVal.MSLength = DefVal.Projection / 3 : DefVal.MSOLength = DefVal.Projection / 3
                DefVal.MSHeight = 0 : DefVal.MSOHeight = 2.2 : DefVal.MSWidth = 0 : DefVal.MSOWidth = 0
                DefVal.BWbasedonTW = False
            End If
        ElseIf PanelType = StringTable.GetString200() Then
            DefVal.TX = 0 : DefVal.TY = 0 : DefVal.TZ = 0
        ElseIf PanelType = StringTable.GetString21() Then
            DefVal.TZ = 1.5 : DefVal.GirdLenTran = 2 : DefVal.GirdLenLong = 2
        ElseIf PanelType = StringTable.GetString22() Then
            DefVal.GirdLenTran = 2 : DefVal.GirdLenLong = 2
        ElseIf PanelType.Contains(StringTable.GetString201()) Then
            DefVal.BX = 4 : DefVal.BY = 4 : DefVal.TX = 8 : DefVal.TY = 8 : DefVal.TZ = 5
        ElseIf PanelType = StringTable.GetString33() Then
            DefVal.BX = 4 : DefVal.BY = 4 : DefVal.TX = 6 : DefVal.TY = 2.5 : DefVal.TZ = 5
        ElseIf PanelType = StringTable.GetString34() Then
            DefVal.BX = 7 : DefVal.BY = 3 : DefVal.TX = 10 : DefVal.TY = 2.5 : DefVal.TZ = 5 : DefVal.BWTLength = 3
        ElseIf PanelType.Contains(StringTable.GetString206()) Or PanelType = StringTable.GetString28() Then
            DefVal.BX = 10 : DefVal.BY = 1.5 : DefVal.TX = 11 : DefVal.TY = 1.5 : DefVal.TZ = 2
            DefVal.P4Length = 3.5 : DefVal.BMHeight = 1.7 : DefVal.P4Height = 1.7
            ' Types containing GetString567 widen TX from 11 to 11.5 and set an unequal distance
            ' value.
            If InStr(PanelType, StringTable.GetString567()) <> 0 Then DefVal.TX = 11.5 : DefVal.UnequalDist = StringTable.GetString568()
            If PanelType = StringTable.GetString28() Then
                DefVal.IncPeakHgt = 3.2 : DefVal.IncPeakWid = 6.5 : DefVal.P4Height = 0
            Else
                DefVal.InsLen = 1 : DefVal.BWTLength = 2.5
            End If
        End If
    End Sub
#End Region

#Region "Undo/Redo"
    ''' <summary>
    ''' Baseline state that the next recorded change is compared against.
    ''' </summary>
    Private _lastUndoSnapshot As PanelState
    ''' <summary>
    ''' Holds recording off while a snapshot is being applied, so restoring does not push a new
    ''' action.
    ''' </summary>
    Private _isRestoringUndoState As Boolean

    ''' <summary>
    ''' Takes a fresh baseline without pushing anything and asks WPF to requery command states so
    ''' the undo and redo buttons update.
    ''' </summary>
    Private Sub RefreshUndoSnapshot()
        If ViewModel Is Nothing Then Exit Sub
        _lastUndoSnapshot = CreateUndoSnapshot()
        CommandManager.InvalidateRequerySuggested()
    End Sub

    Private Sub RecordUndoState(
                                  ByVal description As String,
                                  Optional ByVal beforeSnapshot As PanelState = Nothing)
        ' Nothing is recorded while undo or redo is being applied or before the view model exists.
        If _isRestoringUndoState OrElse _undoRedoManager.IsApplying OrElse ViewModel Is Nothing Then Exit Sub

        ' An explicit before snapshot takes precedence over the baseline, so callers that captured
        ' state ahead of a multi-step edit get one action for the whole edit.
        Dim before As PanelState = If(beforeSnapshot, _lastUndoSnapshot)
        Dim after As PanelState = CreateUndoSnapshot()

        ' If beforeSnapshot is unknown, just refresh the baseline and skip recording.
        If before Is Nothing Then
            _lastUndoSnapshot = after
            Exit Sub
        End If

        ' Only real differences are pushed; the baseline moves to the current state in either
        ' case, so the next change is measured from here.
        If Not SnapshotsEqual(before, after) Then
            Dim finalDescription As String = BuildUndoLabel(description, before, after)
            _undoRedoManager.Push(New ValueAction(Of PanelState)(finalDescription, before, after, AddressOf RestoreUndoSnapshot))
        End If

        _lastUndoSnapshot = after
        CommandManager.InvalidateRequerySuggested()
    End Sub

    Private Function BuildUndoLabel(
                                          ByVal description As String,
                                          ByVal before As PanelState,
                                          ByVal after As PanelState) As String
        ' Descriptions that are not undoable are returned unchanged; the others get a summary of
        ' what changed.
        If Not IsUndoableOperation(description) Then Return description

        ' Node changes are named through the seventh column of changed lines, and member changes
        ' through node columns, effective length member columns and visibility changes, merged
        ' without duplicates.
        Dim nodeChanges As List(Of String) = CollectChangedLines(before?.NodesText, after?.NodesText, AddressOf ParseSeventhColumn)
        Dim memberChanges As List(Of String) = CollectChangedLines(before?.MembersText, after?.MembersText, AddressOf ParseNodeColumn)
        AddUniqueRange(memberChanges, CollectChangedLines(before?.EffecLenText, after?.EffecLenText, AddressOf ParseMemberColumn))
        AddUniqueRange(memberChanges, VisibilityChangedMembers(before?.Display, after?.Display))

        ' Elevation changes come from comparing the before and after view lists, plus changes in
        ' panel view display, again without duplicates.
        Dim elevationChanges As List(Of String) = AddUniqueRange(before?.Views, after?.Views)
        AddUniqueRange(elevationChanges, PanelViewChangedMembers(before?.Display, after?.Display))

        Return SummaryBuilder.BuildSummary(
            description,
            nodeChanges,
            memberChanges,
            elevationChanges)
    End Function

    Private Function IsUndoableOperation(ByVal description As String) As Boolean
        ' Exclusion words are tested first, so a description holding both an excluded and an
        ' included word is not labelled.
        If String.IsNullOrWhiteSpace(description) Then Return False

        Dim lowerDescription = description.ToLowerInvariant()
        If lowerDescription.Contains(StringTable.GetString569()) Then Return False
        If lowerDescription.Contains(StringTable.GetString570()) Then Return False

        Return lowerDescription.Contains(StringTable.GetString571()) _
            OrElse lowerDescription.Contains(StringTable.GetString572()) _
            OrElse lowerDescription.Contains(StringTable.GetString573()) _
            OrElse lowerDescription.Contains(StringTable.GetString574())
    End Function

    Private Function CollectChangedLines(
                                      ByVal beforeItems As List(Of String),
                                      ByVal afterItems As List(Of String),
                                      ByVal formatter As Func(Of String, List(Of String))) As List(Of String)
        ' Compares the lists as multisets: each distinct line is counted on both sides. A line
        ' whose count fell or rose is reported once through formatter, so reordering alone reports
        ' nothing.
        Dim changes As New List(Of String)
        ' Nothing is treated as an empty list, so a missing side reports every line of the other
        ' side as changed.
        Dim beforeCounts As Dictionary(Of String, Integer) = BuildGroupedTree(If(beforeItems, New List(Of String)))
        Dim afterCounts As Dictionary(Of String, Integer) = BuildGroupedTree(If(afterItems, New List(Of String)))
        Dim beforeCount As Integer
        Dim afterCount As Integer

        For Each item In beforeCounts.Keys
            beforeCount = beforeCounts(item)
            afterCount = If(afterCounts.ContainsKey(item), afterCounts(item), 0)
            ' Removed or reduced lines: for example, a line present twice before and once after is
            ' reported.
            If beforeCount > afterCount Then
                AddUniqueRange(changes, formatter(item))
            End If
        Next

        For Each item In afterCounts.Keys
            beforeCount = If(beforeCounts.ContainsKey(item), beforeCounts(item), 0)
            afterCount = afterCounts(item)
            ' Added or increased lines; a line whose count did not change on either side never
            ' reaches formatter.
            If afterCount > beforeCount Then
                AddUniqueRange(changes, formatter(item))
            End If
        Next

        Return changes
    End Function
#End Region

End Class
End Namespace
