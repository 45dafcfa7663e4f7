' Hosts the pattern-generator window's editing state: the current panel, its node and member text
' lines, numbering prefixes and the selected node pairs. TryApplyMembers validates ghost and
' framing nodes, plans a new member layout, writes the plan into an undo snapshot, carries
' per-member visibility over to the new numbering, and applies everything by restoring that
' snapshot. NewDrawing rebuilds the panel from scratch, including view menus, matching views,
' framework nodes and, optionally, basic nodes and members chosen by panel type. Messages pass
' through NotifyMessage and ShowTimedNotification, which reuse a single notification window.
Imports HelixToolkit.Wpf.SharpDX
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Media
Imports AlreTor
Imports CommonUI.Notifications
Imports App.Text
Namespace PatGen
Partial Public Class MainPWindow
    Inherits Fluent.RibbonWindow

    Public ViewModel As MainPViewModel
    Public CADPanel As Pat_Panel

    Public PanelName, PanelShape, PanelType As String
    ''' <summary>
    ''' NewDrawing sets NodePrefix to the next free basic-node number and resets MemberPrefix to 1.
    ''' TempNodePrefix and tempMemprefix are later copied from NodePrefix and MemberPrefix once a
    ''' change has been applied.
    ''' </summary>
    Public TempNodePrefix, NodePrefix, MemberPrefix, tempMemprefix, MemGroup As Integer
    Public SNum As Integer 'To store no. of members in case beam is discretized.
    Public DefVal As DefaultValues
    Public LastClsIndex As Int16
    Public LastFaceIndex, LastSymmIndex As Int16
    Public LastSurfIndex As Short, LastDesgnIndex As Short
    Public NodesText, MembersText As List(Of String)

    ''' <summary>
    ''' ResolveMemberSurface reads the StartN/EndN pair, and reads the StartN2/EndN2 pair only for
    ''' one member kind.
    ''' </summary>
    Public StartN, EndN, StartN2, EndN2 As Pat_Node

    ''' <summary>
    ''' Set True while NewDrawing creates the view menu items and attaches their handlers, and set
    ''' back to False once the menu list has been handed to the view model.
    ''' </summary>
    Private BlockHandlers As Boolean
    Private MemCross As Boolean, MemCrossLong As Boolean

    Private SaveChanges As Boolean
    ''' <summary>
    ''' Each ShowMessage call receives the previously returned window, and the window it returns is
    ''' stored here for the next call.
    ''' </summary>
    Private _PatGenTimeoutNotification As ViewerNotificationWindow
    ''' <summary>
    ''' Zero-based position of the ghost-node field inside a semicolon-separated member line, as
    ''' written by SetMemberFields.
    ''' </summary>
    Private Const _GhostNodeFieldIndex As Integer = 10
    Private Shared ReadOnly _PatGenMessageTheme As ViewerNotificationTheme
    Friend WithEvents MainPView3D As Viewport3DX

    ''' <summary>
    ''' Returns False with message describing the failure when node validation or layout planning
    ''' fails; state is changed only after both succeed. idMap is filled by the validation step and
    ''' then passed to the planner.
    ''' </summary>
    Private Function TryApplyMembers(ghostNodeIds As HashSet(Of Integer), ByRef message As String, Optional excludedIds As HashSet(Of Integer) = Nothing, Optional newNodesText As IList(Of String) = Nothing) As Boolean
        Dim idMap As New Dictionary(Of Integer, Integer)()

        If Not EnsureFramingNodesDoNotHaveRadialSupports(ghostNodeIds, idMap, message, excludedIds) Then
            Return False
        End If

        ' The snapshot is taken before anything changes. Its effective-length text feeds the
        ' planner, and the snapshot then becomes the carrier for the new state.
        Dim snapshot = CreateUndoSnapshot()

        Dim plan As Grouping.LayoutSnapshot = Nothing
        If Not Grouping.LayoutPlanner.TryPlan(MembersText, idMap, snapshot.EffecLenText, plan, message) Then
            Return False
        End If

        ' A copy of the current member lines is kept because restoring the snapshot replaces
        ' MembersText, and the visibility remap still needs the old numbering.
        Dim oldMembersText As New List(Of String)(MembersText)
        If newNodesText IsNot Nothing Then snapshot.NodesText = New List(Of String)(newNodesText)

        snapshot.MembersText = New List(Of String)(plan.MembersText)
        snapshot.EffecLenText = New List(Of String)(plan.EffectiveLengthText)
        ' Both prefixes take the plan's next number so that the next member created continues
        ' after the planned numbering.
        snapshot.MemberPrefix = plan.NextMemberPrefix
        snapshot.TempMemberPrefix = plan.NextMemberPrefix

        snapshot.SaveChanges = False

        ' This must run before RestoreUndoSnapshot because it rewrites snapshot.Display, which the
        ' restore then applies.
        RemapMemberVisibility(snapshot.Display, oldMembersText, snapshot.MembersText)
        If newNodesText IsNot Nothing Then ApplyPanelNodeNames(snapshot)
        RestoreUndoSnapshot(snapshot)

        ' The restore has already run at this point, so TempNodePrefix is aligned with the
        ' NodePrefix now in effect, but only when node text was replaced.
        If newNodesText IsNot Nothing Then TempNodePrefix = NodePrefix
        ' Sent as a topology notice, so it closes on its own and is suppressed when the view model
        ' turns those notices off.
        NotifyMessage(plan.ToDiffText(), True)

        Return True
    End Function

    ''' <summary>
    ''' Visibility keys are a member number followed by one of four suffixes. Old and new member
    ''' lines are paired by list position, and each old member's flags are copied to the new member
    ''' numbers produced from the same line.
    ''' </summary>
    Private Sub RemapMemberVisibility(display As DisplaySettings, oldMembers As IList(Of String), newMembers As IList(Of String))
        ' Nothing is changed when the settings, their visibility map or either list is missing.
        If display?.MemberVisibility Is Nothing OrElse oldMembers Is Nothing OrElse newMembers Is Nothing Then Return

        ' Old keys are looked up case-insensitively, while the rebuilt map uses ordinal
        ' comparison.
        Dim oldVisibility = New Dictionary(Of String, Boolean)(display.MemberVisibility, StringComparer.OrdinalIgnoreCase)
        Dim newVisibility = New Dictionary(Of String, Boolean)(StringComparer.Ordinal)
        Dim seenIds = New HashSet(Of Integer)()
        ' Only positions present in both lists are paired; extra lines in the longer list are not
        ' compared.
        Dim count = Math.Min(oldMembers.Count, newMembers.Count)

        Dim suffixes = {StringTable.GetString4(), StringTable.GetString13(), StringTable.GetString14(), StringTable.GetString15()}

        For i = 0 To count - 1
            Dim oldIds = GetMemberNumbersInOrder(oldMembers(i))
            Dim newIds = GetMemberNumbersInOrder(newMembers(i))

            ' Old numbers are recorded before the empty-list check. As a result, a line that
            ' produced no new numbers still counts as seen, and its old keys are not carried over
            ' below.
            seenIds.UnionWith(oldIds)

            If oldIds.Count = 0 OrElse newIds.Count = 0 Then Continue For

            Dim fields = oldMembers(i).Split(";"c)
            ' When field 5 matches the marker string, the line's numbers are treated as two equal
            ' halves that are remapped separately; otherwise the whole list is one run.
            Dim repeat = If(fields.Length > 5 AndAlso String.Equals(fields(5).Trim(), StringTable.GetString114(), StringComparison.OrdinalIgnoreCase), 2, 1)

            ' Each half is spread proportionally. With 4 old ids, 6 new ids and repeat 2:
            ' sourceSegCount is 2 and targetSegCount is 3, so offsets come out as trunc(0*2/3)=0,
            ' trunc(1*2/3)=0 and trunc(2*2/3)=1. New positions 0,1,2 therefore take old 0,0,1, and
            ' new positions 3,4,5 take old 2,2,3.
            Dim sourceSegCount = Math.Max(1, oldIds.Count \ repeat)
            Dim targetSegCount = Math.Max(1, newIds.Count \ repeat)
            For seg = 0 To repeat - 1
                For copy = 0 To targetSegCount - 1
                    ' The Math.Min clamps keep both indexes inside their lists when a count does
                    ' not divide evenly by repeat.
                    Dim sourceOffset = Math.Min(CInt(Math.Truncate(CDbl(copy) * sourceSegCount / targetSegCount)), sourceSegCount - 1)
                    Dim sourceIndex = Math.Min(seg * sourceSegCount + sourceOffset, oldIds.Count - 1)
                    Dim targetIndex = Math.Min(seg * targetSegCount + copy, newIds.Count - 1)

                    For Each suffix In suffixes
                        Dim visible As Boolean
                        ' Only suffixes that already had a flag are copied; a suffix with no entry
                        ' stays absent under the new number.
                        If oldVisibility.TryGetValue(oldIds(sourceIndex).ToString() & suffix, visible) Then
                            newVisibility(newIds(targetIndex).ToString() & suffix) = visible
                        End If
                    Next
                Next
            Next
        Next

        Dim memberNum As Integer
        ' Entries whose key does not parse as a member number, or whose number was not in any
        ' compared old line, are kept unchanged.
        For Each entry In oldVisibility
            If Not Grouping.PanelNumbering.TryParseMemberNum(entry.Key, memberNum) OrElse Not seenIds.Contains(memberNum) Then
                newVisibility(entry.Key) = entry.Value
            End If
        Next

        ' The rebuilt map replaces the old one, so later lookups against it are case-sensitive.
        display.MemberVisibility = newVisibility
    End Sub

    Private Sub NotifyMessage(message As String, Optional isTopologyNotice As Boolean = False)
        ' Topology notices are dropped only when a view model exists and has them switched off;
        ' every other message is always shown.
        If isTopologyNotice AndAlso ViewModel IsNot Nothing AndAlso Not ViewModel.ShowMemberTopologyNotifications Then Return

        ShowTimedNotification(message, isTopologyNotice)
    End Sub

    Private Sub ShowTimedNotification(message As String, Optional autoClose As Boolean = False)
        ' Empty or whitespace-only messages produce no notification.
        If String.IsNullOrWhiteSpace(message) Then
            Return
        End If

        Dim timeout As TimeSpan? = Nothing
        Dim requireClose As Boolean = True

        ' An auto-closing message disappears after 6 seconds and need not be dismissed. Otherwise
        ' there is no timeout and the user must close it.
        If autoClose Then
            timeout = TimeSpan.FromSeconds(6)
            requireClose = False
        End If

        _PatGenTimeoutNotification = ViewerNotificationService.ShowMessage(Me, MainPView3D, message, timeout, _PatGenTimeoutNotification, _PatGenMessageTheme, True, requireClose)
    End Sub

    Private Function ResolveNodeSymmetry(node As Pat_Node) As String
        Return PatGenPanelValidator.GetBaseNodeSymmetry(CADPanel, node)
    End Function

    ''' <summary>
    ''' A missing node fails the check. Otherwise the node's base symmetry from the panel is
    ''' compared with the requested symmetry, with the node's x and y coordinates passed in.
    ''' </summary>
    Private Function CheckNodeSymmetry(node As Pat_Node, symmetry As String) As Boolean
        If node Is Nothing Then Return False

        Return Grouping.MemberChainClassifier.IsSymmetryPairValid(ResolveNodeSymmetry(node), symmetry, node.x, node.y)
    End Function

    Private Function ResolveMemberSurface(memberKind As String) As String
        ' Without a panel or a complete start/end pair, the default surface string is returned.
        If CADPanel Is Nothing OrElse StartN Is Nothing OrElse EndN Is Nothing Then Return StringTable.GetString4()

        Dim surface As String = CADPanel.GetMemberMidpointSurface(StartN, EndN, DefVal?.ArmInvert)
        ' A blank midpoint surface is reported with the same string used later for mismatched
        ' pairs.
        If String.IsNullOrWhiteSpace(surface) Then Return StringTable.GetString519()

        ' Only the one member kind that also uses the second node pair goes on; every other kind
        ' keeps the first surface.
        If memberKind <> StringTable.GetString115() Then Return surface
        If StartN2 Is Nothing OrElse EndN2 Is Nothing Then Return surface

        Dim secondSurface As String = CADPanel.GetMemberMidpointSurface(StartN2, EndN2, DefVal?.ArmInvert)
        ' A missing or blank second surface leaves the first surface as the result. Two surfaces
        ' that differ only in letter case also count as equal.
        If String.IsNullOrWhiteSpace(secondSurface) Then Return surface
        If String.Equals(surface, secondSurface, StringComparison.OrdinalIgnoreCase) Then Return surface

        Return StringTable.GetString519()
    End Function

    ''' <summary>
    ''' Overwrites fields 6 through 10 of a semicolon-separated member line and rejoins it with the
    ''' separator from StringTable. The line must have at least 11 fields, or the indexing throws.
    ''' </summary>
    Friend Shared Function SetMemberFields(memberLine As String, field6 As String, field7 As String, field8 As String, field9 As Long, ghostNode As String) As String
        Dim fields = memberLine.Split(";"c)

        fields(6) = field6
        fields(7) = field7
        fields(8) = field8
        fields(9) = field9.ToString()
        fields(_GhostNodeFieldIndex) = ghostNode

        Return String.Join(StringTable.GetString12(), fields)
    End Function

    ''' <summary>
    ''' Discards the current panel and builds a new one from PanelName, PanelShape, PanelType and
    ''' DefVal. The optional flags control the camera reset, the reset of the last-used list
    ''' indexes, and whether basic nodes and, with them, starting members are added. ViewModel is
    ''' read for the title and the view menu.
    ''' </summary>
    Public Sub NewDrawing(OptionalNodes As Boolean, Optional ResetView As Boolean = True, Optional ResetMemberIndex As Boolean = True, Optional OptionalMembers As Boolean = False)
        'Create new Panel and draw basics
        '------------------------------------------------------------------
        CADPanel = Nothing

        ' Places the camera at (-200,-200,200) looking along (200,200,-200), which points back
        ' through the origin, with Z up, then zooms to fit the model.
        If ResetView And ViewModel IsNot Nothing Then
            ViewModel.Camera.Position = New Media3D.Point3D(-200, -200, 200)
            ViewModel.Camera.LookDirection = New Media3D.Vector3D(200, 200, -200)
            ViewModel.Camera.UpDirection = New Media3D.Vector3D(0, 0, 1)

            PCommands.ZoomExtents.Execute(Nothing, Me)
        End If

        If ResetMemberIndex Then
            LastClsIndex = 0
            LastFaceIndex = 0
            LastSurfIndex = 0
            LastSymmIndex = 0
            LastDesgnIndex = 0
        End If

        Dim MyArm As Pat_Arm = Nothing
        CADPanel = New Pat_Panel
        CADPanel.PanelPattern = PanelName
        CADPanel.PanelShape = PanelShape
        CADPanel.PanelType = PanelType

        ViewModel.Title = PanelName

        'Menu items
        '---------------------------------
        BlockHandlers = True

        Dim MainViewMenu As New List(Of MenuItem)
        Dim MainMenuItem_WP As New MenuItem With {.IsCheckable = True, .IsChecked = True, .Header = StringTable.GetString520(), .Tag = StringTable.GetString430()}
        AddHandler MainMenuItem_WP.Checked, AddressOf OnViewSettingChanged
        AddHandler MainMenuItem_WP.Unchecked, AddressOf OnViewSettingChanged
        MainViewMenu.Add(MainMenuItem_WP)

        Dim MainMenuItem_FW As New MenuItem With {.IsCheckable = True, .IsChecked = True, .Header = StringTable.GetString521(), .Tag = StringTable.GetString430()}
        AddHandler MainMenuItem_FW.Checked, AddressOf OnViewSettingChanged
        AddHandler MainMenuItem_FW.Unchecked, AddressOf OnViewSettingChanged
        MainViewMenu.Add(MainMenuItem_FW)

        CADPanel.Views.Add(New Pat_View With {.Name = StringTable.GetString430()})

        ' InStr returns the match position or 0, so a nonzero result acts as a contains test on
        ' the panel type.
        If InStr(PanelType, StringTable.GetString203()) Then
            Dim ProjectionMenu As New MenuItem With {.IsCheckable = True, .IsChecked = True, .Header = StringTable.GetString300(), .Tag = StringTable.GetString496()}
            AddHandler ProjectionMenu.Checked, AddressOf OnViewSettingChanged
            AddHandler ProjectionMenu.Unchecked, AddressOf OnViewSettingChanged
            MainViewMenu.Add(ProjectionMenu)
            CADPanel.Views.Add(New Pat_View With {.Name = StringTable.GetString496()})

            Dim WeatherMenu As New MenuItem With {.IsCheckable = True, .IsChecked = True, .Header = StringTable.GetString301(), .Tag = StringTable.GetString498()}
            AddHandler WeatherMenu.Checked, AddressOf OnViewSettingChanged
            AddHandler WeatherMenu.Unchecked, AddressOf OnViewSettingChanged
            MainViewMenu.Add(WeatherMenu)
            CADPanel.Views.Add(New Pat_View With {.Name = StringTable.GetString498()})
        Else
            ' For this panel type only the shared base view and its two menu items exist.
            If PanelType = StringTable.GetString25() Then

            ElseIf PanelType = StringTable.GetString28() Or InStr(PanelType, StringTable.GetString201()) Then
                Dim TempMenu As New MenuItem With {.IsCheckable = True, .IsChecked = True, .Header = StringTable.GetString500(), .Tag = StringTable.GetString500()}
                AddHandler TempMenu.Checked, AddressOf OnViewSettingChanged
                AddHandler TempMenu.Unchecked, AddressOf OnViewSettingChanged
                MainViewMenu.Add(TempMenu)
                CADPanel.Views.Add(New Pat_View With {.Name = StringTable.GetString500()})

            ElseIf InStr(PanelType, StringTable.GetString33()) Then
                Dim BarrelMenu As New MenuItem With {.IsCheckable = True, .IsChecked = True, .Header = StringTable.GetString200(), .Tag = StringTable.GetString200()}
                AddHandler BarrelMenu.Checked, AddressOf OnViewSettingChanged
                AddHandler BarrelMenu.Unchecked, AddressOf OnViewSettingChanged
                MainViewMenu.Add(BarrelMenu)
                CADPanel.Views.Add(New Pat_View With {.Name = StringTable.GetString200()})

                Dim TriMenu As New MenuItem With {.IsCheckable = True, .IsChecked = True, .Header = StringTable.GetString504(), .Tag = StringTable.GetString504()}
                AddHandler TriMenu.Checked, AddressOf OnViewSettingChanged
                AddHandler TriMenu.Unchecked, AddressOf OnViewSettingChanged
                MainViewMenu.Add(TriMenu)
                CADPanel.Views.Add(New Pat_View With {.Name = StringTable.GetString504()})

            ElseIf InStr(PanelType, StringTable.GetString34()) Then
                Dim TriMenu As New MenuItem With {.IsCheckable = True, .IsChecked = True, .Header = StringTable.GetString504(), .Tag = StringTable.GetString504()}
                AddHandler TriMenu.Checked, AddressOf OnViewSettingChanged
                AddHandler TriMenu.Unchecked, AddressOf OnViewSettingChanged
                MainViewMenu.Add(TriMenu)
                CADPanel.Views.Add(New Pat_View With {.Name = StringTable.GetString504()})


            ElseIf InStr(PanelType, StringTable.GetString206()) Or PanelType = StringTable.GetString21() Then
                Dim SadlleMenu As New MenuItem With {.IsCheckable = True, .IsChecked = True, .Header = StringTable.GetString502(), .Tag = StringTable.GetString502()}
                AddHandler SadlleMenu.Checked, AddressOf OnViewSettingChanged
                AddHandler SadlleMenu.Unchecked, AddressOf OnViewSettingChanged
                MainViewMenu.Add(SadlleMenu)
                CADPanel.Views.Add(New Pat_View With {.Name = StringTable.GetString502()})

                Dim ImgMenu As New MenuItem With {.IsCheckable = True, .IsChecked = True, .Header = StringTable.GetString488(), .Tag = StringTable.GetString488()}
                AddHandler ImgMenu.Checked, AddressOf OnViewSettingChanged
                AddHandler ImgMenu.Unchecked, AddressOf OnViewSettingChanged
                MainViewMenu.Add(ImgMenu)
                CADPanel.Views.Add(New Pat_View With {.Name = StringTable.GetString488()})

                If PanelType = StringTable.GetString21() Then
                    Dim RShapeMenu As New MenuItem With {.IsCheckable = True, .IsChecked = True, .Header = StringTable.GetString494(), .Tag = StringTable.GetString494()}
                    AddHandler RShapeMenu.Checked, AddressOf OnViewSettingChanged
                    AddHandler RShapeMenu.Unchecked, AddressOf OnViewSettingChanged
                    MainViewMenu.Add(RShapeMenu)
                    CADPanel.Views.Add(New Pat_View With {.Name = StringTable.GetString494()})
                End If
            Else
                ' Panel types not matched above get the fallback views: one view for a single
                ' exact type, two views for all remaining types.
                If PanelType = StringTable.GetString200() Then
                    Dim BarrelMenu As New MenuItem With {.IsCheckable = True, .IsChecked = True, .Header = StringTable.GetString200(), .Tag = StringTable.GetString200()}
                    AddHandler BarrelMenu.Checked, AddressOf OnViewSettingChanged
                    AddHandler BarrelMenu.Unchecked, AddressOf OnViewSettingChanged
                    MainViewMenu.Add(BarrelMenu)
                    CADPanel.Views.Add(New Pat_View With {.Name = StringTable.GetString200()})
                Else
                    Dim TempMenu_PO As New MenuItem With {.IsCheckable = True, .IsChecked = True, .Header = StringTable.GetString200(), .Tag = StringTable.GetString200()}
                    AddHandler TempMenu_PO.Checked, AddressOf OnViewSettingChanged
                    AddHandler TempMenu_PO.Unchecked, AddressOf OnViewSettingChanged
                    MainViewMenu.Add(TempMenu_PO)
                    CADPanel.Views.Add(New Pat_View With {.Name = StringTable.GetString200()})

                    Dim RShapeMenu As New MenuItem With {.IsCheckable = True, .IsChecked = True, .Header = StringTable.GetString494(), .Tag = StringTable.GetString494()}
                    AddHandler RShapeMenu.Checked, AddressOf OnViewSettingChanged
                    AddHandler RShapeMenu.Unchecked, AddressOf OnViewSettingChanged
                    MainViewMenu.Add(RShapeMenu)
                    CADPanel.Views.Add(New Pat_View With {.Name = StringTable.GetString494()})
                End If
            End If
        End If

        ' The complete menu list is handed to the view model in one step; handlers stay blocked
        ' until after this call.
        ViewModel.SplitPanelViews.Reset(MainViewMenu)

        BlockHandlers = False

        ' An arm is built only for panel types containing this marker. Otherwise MyArm stays
        ' Nothing when the framework nodes are created.
        If InStr(PanelType, StringTable.GetString203()) Then

            MyArm = New Pat_Arm With {
                .Projection = DefVal.Projection,
                .EndWidth = DefVal.EndWidth,
                .TipHeight = DefVal.TipHeight,
                .IsInverted = DefVal.ArmInvert
            }

            ' The double-slope values are copied only when the type also contains the double-slope
            ' marker.
            If InStr(PanelType, StringTable.GetString205()) Then
                MyArm.WithDoubleSlope = True
                MyArm.OArmSlope.SlopeBotLength = DefVal.MSLength
                MyArm.OArmSlope.SlopeTopLength = DefVal.MSOLength
                MyArm.OArmSlope.SlopeHeightShift = DefVal.MSHeight

                MyArm.OArmSlope.SlopeHeight = DefVal.MSOHeight
                MyArm.OArmSlope.SlopeBotWidth = DefVal.MSWidth
                MyArm.OArmSlope.SlopeTopWidth = DefVal.MSOWidth
                MyArm.OArmSlope.BotWbasedonTopW = DefVal.BWbasedonTW
            End If
        End If
        ' Framework nodes are created first, because the node numbering and the transition branch
        ' below depend on the nodes this call produces.
        CADPanel.FrameWorkNodes(DefVal, MyArm, False)
        'Draw Body Nodes
        '--------------------------
        NodePrefix = CADPanel.BasicNodes.Count + 1
        MemberPrefix = 1
        MemGroup = 1
        SNum = 1
        MemCross = False
        MemCrossLong = False

        'Draw Basic Nodes
        '--------------------------
        If OptionalNodes Then
            ' Basic body nodes are added only for panel types without the arm marker.
            If InStr(PanelType, StringTable.GetString203()) = 0 Then

                '******************SADDLE***************************
                If PanelType = StringTable.GetString18() Then
                    Dim WPN_FE As New Pat_Node With {
                        .Name = StringTable.GetString193(),
                        .NID = -1
                    }
                    WPN_FE.x = 0
                    WPN_FE.y = -DefVal.TY / 2
                    WPN_FE.z = DefVal.TZ
                    WPN_FE.Symmetry = StringTable.GetString317()
                    WPN_FE.FacePoint = StringTable.GetString522()
                    WPN_FE.Direction = StringTable.GetString434()
                    WPN_FE.FrameWorkNode = False
                    WPN_FE.NodeSurface = StringTable.GetString523()
                    CADPanel.BasicNodes.Add(WPN_FE)
                    'Symmetry Nodes
                    CADPanel.CreateSymmetryNodes(WPN_FE, False, False)
                    If DefVal.IsBodySlopeAdded Then CADPanel.CreateSymmetryNodes(WPN_FE, False, True)

                    Dim WPN_FM As New Pat_Node With {
                        .Name = StringTable.GetString522(),
                        .NID = -2
                    }
                    WPN_FM.x = -DefVal.TX / 2
                    WPN_FM.y = 0
                    WPN_FM.z = DefVal.TZ
                    WPN_FM.Symmetry = StringTable.GetString316()
                    WPN_FM.FacePoint = StringTable.GetString193()
                    WPN_FM.Direction = StringTable.GetString432()
                    WPN_FM.FrameWorkNode = False
                    WPN_FM.NodeSurface = StringTable.GetString523()
                    CADPanel.BasicNodes.Add(WPN_FM)
                    'Symmetry Nodes
                    CADPanel.CreateSymmetryNodes(WPN_FM, False, False)
                    If DefVal.IsBodySlopeAdded Then CADPanel.CreateSymmetryNodes(WPN_FM, False, True)

                    NodesText.Add(StringTable.GetString524())

                    NodePrefix = 3

                ElseIf PanelType = StringTable.GetString19() Then 'F+S Transition
                    Dim WPN_B_FE, WPN_F_FE, WPN_B_FM, WPN_F_FM, WPN_B_FE2, WPN_F_FE2, WCross_1, WCross_2 As Pat_Node
                    WPN_B_FE = CADPanel.AllNodes(0)
                    WPN_B_FM = CADPanel.AllNodes(1)

                    WPN_F_FE = CADPanel.AllNodes(4)
                    WPN_F_FM = CADPanel.AllNodes(5)

                    WCross_1 = New Pat_Node

                    'Lines are as follows
                    'WPN_B_FE-WPN_F_FM and WPN_B_FM-WPN_F_FE
                    Pat_Math.ComputeCrossPoint(WCross_1, WPN_B_FE, WPN_F_FM, WPN_B_FM, WPN_F_FE, StringTable.GetString4())

                    'LetsOName the common point X and Y accordingly
                    WCross_1.Name = StringTable.GetString525()
                    WCross_1.NID = 3

                    WCross_1.Symmetry = StringTable.GetString317()
                    WCross_1.FacePoint = StringTable.GetString526()
                    WCross_1.Direction = StringTable.GetString434()
                    WCross_1.FrameWorkNode = False
                    WCross_1.NodeSurface = StringTable.GetString527()

                    CADPanel.BasicNodes.Add(WCross_1)

                    'Symmetry Nodes
                    CADPanel.CreateSymmetryNodes(WCross_1, False, False)


                    WPN_B_FE2 = CADPanel.AllNodes(2)
                    WPN_F_FE2 = CADPanel.AllNodes(6)
                    WCross_2 = New Pat_Node
                    Pat_Math.ComputeCrossPoint(WCross_2, WPN_B_FE, WPN_F_FE2, WPN_B_FE2, WPN_F_FE, StringTable.GetString4())

                    WCross_2.Name = StringTable.GetString526()
                    WCross_2.NID = 4

                    WCross_2.Symmetry = StringTable.GetString316()
                    WCross_2.FacePoint = StringTable.GetString525()
                    WCross_2.Direction = StringTable.GetString432()
                    WCross_2.FrameWorkNode = False
                    WCross_2.NodeSurface = StringTable.GetString527()

                    CADPanel.BasicNodes.Add(WCross_2)

                    'Symmetry Nodes
                    CADPanel.CreateSymmetryNodes(WCross_2, False, False)

                    NodesText.Add(StringTable.GetString528())

                    NodePrefix = 5
                ElseIf PanelType = StringTable.GetString20() Then 'TORUS
                    '***********************************
                    Dim WPN_FE_Body As New Pat_Node With {
                        .Name = StringTable.GetString194(),
                        .NID = -1
                    }
                    WPN_FE_Body.x = 0
                    WPN_FE_Body.y = -DefVal.BY / 2
                    WPN_FE_Body.z = DefVal.BZ
                    WPN_FE_Body.Symmetry = StringTable.GetString317()
                    WPN_FE_Body.FacePoint = StringTable.GetString529()
                    WPN_FE_Body.Direction = StringTable.GetString434()
                    WPN_FE_Body.FrameWorkNode = False
                    WPN_FE_Body.NodeSurface = StringTable.GetString527()
                    CADPanel.BasicNodes.Add(WPN_FE_Body)

                    'Symmetry Nodes
                    CADPanel.CreateSymmetryNodes(WPN_FE_Body, False, False)
                    If DefVal.IsBodySlopeAdded Then CADPanel.CreateSymmetryNodes(WPN_FE_Body, False, True)

                    Dim WPN_FM_Body As New Pat_Node With {
                        .Name = StringTable.GetString529(),
                        .NID = -2
                    }
                    WPN_FM_Body.x = -DefVal.BX / 2
                    WPN_FM_Body.y = 0
                    WPN_FM_Body.z = DefVal.BZ
                    WPN_FM_Body.Symmetry = StringTable.GetString316()
                    WPN_FM_Body.FacePoint = StringTable.GetString194()
                    WPN_FM_Body.Direction = StringTable.GetString432()
                    WPN_FM_Body.FrameWorkNode = False
                    WPN_FM_Body.NodeSurface = StringTable.GetString527()
                    CADPanel.BasicNodes.Add(WPN_FM_Body)

                    'Symmetry Nodes
                    CADPanel.CreateSymmetryNodes(WPN_FM_Body, False, False)
                    If DefVal.IsBodySlopeAdded Then CADPanel.CreateSymmetryNodes(WPN_FM_Body, False, True)

                    NodesText.Add(StringTable.GetString530())

                    NodePrefix = 3
                ElseIf PanelType = StringTable.GetString21() Then 'Transition Saddle
                    Dim WPN_FE_Body As New Pat_Node With {
                        .Name = StringTable.GetString193(),
                        .NID = -1
                    }
                    WPN_FE_Body.x = 0
                    WPN_FE_Body.y = -DefVal.TY / 2
                    WPN_FE_Body.z = DefVal.TZ
                    WPN_FE_Body.Symmetry = StringTable.GetString317()
                    WPN_FE_Body.FacePoint = StringTable.GetString522()
                    WPN_FE_Body.Direction = StringTable.GetString434()
                    WPN_FE_Body.FrameWorkNode = False
                    WPN_FE_Body.NodeSurface = StringTable.GetString531()
                    CADPanel.BasicNodes.Add(WPN_FE_Body)

                    'Symmetry Nodes
                    CADPanel.CreateSymmetryNodes(WPN_FE_Body, False, False)


                    Dim WPN_FM_Body As New Pat_Node With {
                        .Name = StringTable.GetString522(),
                        .NID = -2
                    }
                    WPN_FM_Body.x = -DefVal.TX / 2
                    WPN_FM_Body.y = 0
                    WPN_FM_Body.z = DefVal.TZ
                    WPN_FM_Body.Symmetry = StringTable.GetString316()
                    WPN_FM_Body.FacePoint = StringTable.GetString193()
                    WPN_FM_Body.Direction = StringTable.GetString432()
                    WPN_FM_Body.FrameWorkNode = False
                    WPN_FM_Body.NodeSurface = StringTable.GetString531()
                    CADPanel.BasicNodes.Add(WPN_FM_Body)

                    'Symmetry Nodes
                    CADPanel.CreateSymmetryNodes(WPN_FM_Body, False, False)

                    NodesText.Add(StringTable.GetString524())

                    NodePrefix = 3
                End If
            End If
        End If

        'Body nodes are members as follows
        If OptionalNodes Then
            ' Starting members are added only when both flags are set. Each resolved line is
            ' recorded in MembersText and also built into members, and tempMemprefix then takes
            ' the MemberPrefix reached after the loop.
            If OptionalMembers Then
                For Each memberLine In Grouping.LayoutFieldResolver.ResolveFieldNames(PanelType)
                    MembersText.Add(memberLine)
                    AddMembersFromString(memberLine)
                Next
                tempMemprefix = MemberPrefix
            End If
        End If
    End Sub
End Class
End Namespace
