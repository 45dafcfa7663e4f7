' Holds the geometric inputs of a tower panel and turns a pattern text file into its nodes,
' members, surfaces, effective lengths, views and IFC members. Callers set dimensions through
' FrameWorkNodes, the long CreateGeometry overload, or the overload that copies another panel.
' Both CreateGeometry overloads end in the file-reading CreateGeometry, which slices the file into
' count-headed sections and runs the Build steps in a fixed order. UpdateSpecialSurfaceViewAnchors
' walks the IFC members and, through a chain of TryGet helpers, ties each special-surface member
' to three anchor points of a matching view. Node lookups by name or coordinates return an empty
' Pat_Node rather than Nothing on a miss, and callers detect this by testing the returned Name.
Imports System.ComponentModel
Imports AlreTor.Pat_Enums
Imports Tekla.Structures.Geometry3d

Partial Public Class Pat_Panel
    Inherits PanelsInfo



    ''' <summary>
    ''' Count read from the node section header of the pattern file; NodesData gets one more slot
    ''' than this because VB array bounds are inclusive.
    ''' </summary>
    Dim _NodeCount As Integer

    ''' <summary>
    ''' Member count from its section header; it sizes MemData and places the surface header, which
    ''' sits _NodeCount + _MemberCount + 7 lines into the file.
    ''' </summary>
    Dim _MemberCount As Integer

    ''' <summary>
    ''' Surface and effective-length counts, read the same way; each section spans count + 1 data
    ''' lines after its header.
    ''' </summary>
    Dim _SurfaceCount As Integer
    Dim _EffecLenCount As Integer



    Dim _WindLoadLevel As String
    ''' <summary>
    ''' Overridable, so a derived panel type can change how the wind load level is stored or read.
    ''' </summary>
    Public Overridable Property WindLoadLevel() As String
        Get
            Return _WindLoadLevel
        End Get
        Set(ByVal value As String)
            _WindLoadLevel = value
        End Set
    End Property
    ''' <summary>
    ''' Only stored here; the constructor sets it to False.
    ''' </summary>
    Dim _WindLoadAtTip As Boolean

    Public Property WindLoadAtTip() As Boolean
        Get
            Return _WindLoadAtTip
        End Get
        Set(ByVal value As Boolean)
            _WindLoadAtTip = value
        End Set
    End Property

    Dim _HorzBeamArm As Pat_Arm

    Public Property HorzBeamArm() As Pat_Arm
        Get
            Return _HorzBeamArm
        End Get
        Set(ByVal value As Pat_Arm)
            _HorzBeamArm = value
        End Set
    End Property


    'Stub-Angle 
    Dim _P4Length As Decimal
    'P4-Cutout Height 
    Dim _P4Height As Decimal
    'Top bracket node flats at bottom of horizontal beam 
    Dim _BMHeight As Decimal
    '#Top bracket node flats along the longitudinal direction 
    Dim _BMHShift As Decimal
    Public Property P4Length As Decimal
        Get
            Return _P4Length
        End Get
        Set(ByVal value As Decimal)
            _P4Length = value
        End Set
    End Property
    Public Property P4Height As Decimal
        Get
            Return _P4Height
        End Get
        Set(ByVal value As Decimal)
            _P4Height = value
        End Set
    End Property
    Public Property BMHeight As Decimal
        Get
            Return _BMHeight
        End Get
        Set(ByVal value As Decimal)
            _BMHeight = value
        End Set
    End Property
    Public Property BMHShift As Decimal
        Get
            Return _BMHShift
        End Get
        Set(ByVal value As Decimal)
            _BMHShift = value
        End Set
    End Property
    Dim _Location As String
    Public Property Location As String
        Get
            Return _Location
        End Get
        Set(ByVal value As String)
            _Location = value
        End Set
    End Property
    ''' <summary>
    ''' Computed at the end of file parsing: true for auxiliary panels, or when PanelType contains
    ''' strings.BL and the panel is not in the longitudinal direction.
    ''' </summary>
    Dim _IsTransverseFrame As Boolean
    ''' <summary>
    ''' True only after the copying CreateGeometry overload; the parameter-based overload resets it
    ''' to False.
    ''' </summary>
    Dim _IsCopiedGeometry As Boolean
    ''' <summary>
    ''' ClearPanelObjects, FrameWorkNodes and every CreateGeometry overload clear this flag, so any
    ''' rebuild marks the surface geometry as not ready.
    ''' </summary>
    Dim _IsSurfaceGeometryReady As Boolean
    Dim _WithLeftCrossArm As Boolean
    Dim _WithRightCrossArm As Boolean
    Dim _WithBackCrossArm As Boolean
    Dim _WithFrontCrossArm As Boolean
    ''' <summary>
    ''' Friend and read-only: code outside the assembly cannot see it, and nothing outside this
    ''' class can set it.
    ''' </summary>
    Friend ReadOnly Property IsSurfaceGeometryReady() As Boolean
        Get
            Return _IsSurfaceGeometryReady
        End Get
    End Property
    Public Property WithLeftCrossArm() As Boolean
        Get
            Return _WithLeftCrossArm
        End Get
        Set(ByVal value As Boolean)
            _WithLeftCrossArm = value
        End Set
    End Property
    Public Property WithRightCrossArm() As Boolean
        Get
            Return _WithRightCrossArm
        End Get
        Set(ByVal value As Boolean)
            _WithRightCrossArm = value
        End Set
    End Property
    Public Property WithBackCrossArm() As Boolean
        Get
            Return _WithBackCrossArm
        End Get
        Set(ByVal value As Boolean)
            _WithBackCrossArm = value
        End Set
    End Property
    Public Property WithFrontCrossArm() As Boolean
        Get
            Return _WithFrontCrossArm
        End Get
        Set(ByVal value As Boolean)
            _WithFrontCrossArm = value
        End Set
    End Property
    Private _UsedMidCutSuffixes As List(Of String) 'List of the entire used suffix in naming the mid cuts points to avoid naming-conflict
    Private _MidPointCuts As List(Of String) 'List of all the mid point cuts to avoid OM-IFC normalization errors
    Dim _Render As Boolean
    ''' <summary>
    ''' The constructor defaults this to True.
    ''' </summary>
    Public Property Render As Boolean
        Get
            Return _Render
        End Get
        Set(ByVal value As Boolean)
            _Render = value
        End Set
    End Property
    ''' <summary>
    ''' Sets defaults, then calls ClearPanelObjects to allocate every node, member and view list, so
    ''' a new panel never holds Nothing lists. Ip3Axis starts as Chr(0), the null character, and
    ''' Ip3MidPrefix and UnequalPeak start as empty strings.
    ''' </summary>
    Public Sub New()
        LegCorner = 0
        WindLoadAtTip = False
        UnequalPeak = ""
        Me.Ip3Axis = Chr(0)
        Me.Ip3MidPrefix = ""
        Me._UsedMidCutSuffixes = New List(Of String)
        Me._MidPointCuts = New List(Of String)
        Me.Render = True
        ClearPanelObjects()
    End Sub

    ''' <summary>
    ''' Empties the panel for a rebuild by replacing every list with a new instance rather than
    ''' clearing it, so lists handed out earlier keep their old contents. It also resets the mid-cut
    ''' naming lists, so suffixes used in a previous build no longer count as taken.
    ''' </summary>
    Public Sub ClearPanelObjects()
        Me._IsSurfaceGeometryReady = False
        Me.BasicNodes = New List(Of Pat_Node)
        Me.AllNodes = New List(Of Pat_Node)
        Me.UnModifiedAllNodes = New List(Of Pat_Node)
        Me.Members = New List(Of Pat_Member)
        Me.AllMembers = New List(Of Pat_Member)
        Me.AllSubMembers = New List(Of Pat_Member)
        Me.QuadMembers = New List(Of Pat_Member)
        Me.QuadSubMembers = New List(Of Pat_Member)
        Me.DSymmMembers = New List(Of Pat_Member)
        Me.IFC_Members = New List(Of Pat_IFC_Member)
        Me.Views = New List(Of Pat_View)
        Me.Ip3Axis = Chr(0)
        Me.Ip3MidPrefix = "" ' The prefix for the parent member nodes point 
        Me._UsedMidCutSuffixes = New List(Of String) 'List of the entire used suffix in naming the mid cuts points to avoid naming-conflict
        Me._MidPointCuts = New List(Of String) 'List of all the mid point cuts to avoid OM-IFC normalization errors


    End Sub

    ''' <summary>
    ''' Makes a shallow copy with MemberwiseClone, then creates new list objects for nodes, members,
    ''' sub-members and views, so adding or removing items on the clone leaves the source lists
    ''' alone. The Pat_Node and Pat_Member items inside are the same objects in both panels.
    ''' IFC_Members and the two private mid-cut lists are not recreated, so the clone and the source
    ''' share those list instances.
    ''' </summary>
    Public Function BaseClone() As Pat_Panel
        Dim PanelClone As Pat_Panel = CType(Me.MemberwiseClone(), Pat_Panel)
        ' LeftArm and RightArm get their own copies through Clone, and only when present; other
        ' references copied by MemberwiseClone stay shared.
        If Me.LeftArm IsNot Nothing Then
            PanelClone.LeftArm = Me.LeftArm.Clone()
        End If
        If Me.RightArm IsNot Nothing Then
            PanelClone.RightArm = Me.RightArm.Clone()
        End If
        PanelClone.BasicNodes = New List(Of Pat_Node)(Me.BasicNodes)
        PanelClone.AllNodes = New List(Of Pat_Node)(Me.AllNodes)
        PanelClone.UnModifiedAllNodes = New List(Of Pat_Node)(Me.UnModifiedAllNodes)
        PanelClone.Members = New List(Of Pat_Member)(Me.Members)
        PanelClone.AllMembers = New List(Of Pat_Member)(Me.AllMembers)
        PanelClone.AllSubMembers = New List(Of Pat_Member)(Me.AllSubMembers)
        PanelClone.QuadMembers = New List(Of Pat_Member)(Me.QuadMembers)
        PanelClone.QuadSubMembers = New List(Of Pat_Member)(Me.QuadSubMembers)
        PanelClone.DSymmMembers = New List(Of Pat_Member)(Me.DSymmMembers)
        PanelClone.Views = New List(Of Pat_View)(Me.Views)
        PanelClone.Ip3Axis = Me.Ip3Axis
        PanelClone.Ip3MidPrefix = Me.Ip3MidPrefix
        Return PanelClone
    End Function

    ''' <summary>
    ''' Copies frame dimensions from a DefaultValues record into the panel and initializes the arm.
    ''' Unlike CreateGeometry, it reads no pattern file and builds no nodes or members, though it
    ''' still marks surface geometry as not ready.
    ''' </summary>
    Public Sub FrameWorkNodes(MainPanel As DefaultValues, Arm As Pat_Arm, Optional _IsAuxilary As Boolean = False)
        Me._IsSurfaceGeometryReady = False
        Me.IsAuxilary = _IsAuxilary
        Me.BaseWidthX = MainPanel.BX
        Me.BaseWidthY = MainPanel.BY
        Me.TopWidthX = MainPanel.TX
        Me.TopWidthY = MainPanel.TY
        Me.BaseHeightZ = MainPanel.BZ
        Me.TopHeightZ = MainPanel.TZ
        Me.BodySlopeNode = MainPanel.BodySlopeNode
        Me.BodySlopeFaceNode = MainPanel.BodySlopeFaceNode
        Me.BodySlopeWidTran = MainPanel.BodySlopeWidTran
        Me.BodySlopeHgtTran = MainPanel.BodySlopeHgtTran
        Me.BodySlopeWidLong = MainPanel.BodySlopeWidLong
        Me.BodySlopeHgtLong = MainPanel.BodySlopeHgtLong
        Me.WidthOfGirderTran = MainPanel.GirdLenTran
        Me.WidthOfGirderLong = MainPanel.GirdLenLong
        Me.KinkHeight = MainPanel.KinkHeight
        Me.KinkWidth = MainPanel.KinkWidth
        Me.UnequalPeak = MainPanel.UnequalDist
        Me.IsLongDirection = MainPanel.IsLongDirection
        Me.BWTLen = MainPanel.BWTLength
        ' BWTHgt is a String on the panel, so the numeric height is converted with CStr.
        Me.BWTHgt = CStr(MainPanel.BWTHeight)
        Me.P4Length = MainPanel.P4Length
        Me.P4Height = MainPanel.P4Height
        Me.BMHeight = MainPanel.BMHeight
        Me.BMHShift = MainPanel.BMHShift
        Me.InitializeArm(Arm)
    End Sub

    ''' <summary>
    ''' Stores explicit dimensions and settings, marks the geometry as not copied, then hands off to
    ''' the file-reading overload with the IsAuxilary flag.
    ''' </summary>
    Public Sub CreateGeometry(_Name As String,
                              FilePath As String,
                              _BaseWidthTran As Decimal,
                              _BaseWidthLong As Decimal,
                              _TopWidthTran As Decimal,
                              _TopWidthLong As Decimal,
                              _BaseElev As Decimal,
                              _TopElev As Decimal,
                              _GirderLenTran As Decimal,
                              _GirderLenLong As Decimal,
                              Corner As Integer,
                              _KinkHeight As Decimal,
                              _KinkWidth As Decimal,
                              _IsLongDirection As Boolean,
                              _UnequalPeak As String,
                              _BWTLen As Decimal,
                              _BWTHgt As String,
                              _P4Length_ As Decimal,
                              _P4Height_ As Decimal,
                              _BMHeight_ As Decimal,
                              _BMHShift_ As Decimal,
                              _BSlopeNode As String,
                              _BSlopeWdtTran As Decimal,
                              _BSlopeHgtTran As Decimal,
                              _BSlopeWidLong As Decimal,
                              _BSlopeHgtLong As Decimal,
                              _Arm As Pat_Arm,
                              _WithoutRed As Boolean,
                              Optional IsAuxilary As Boolean = False)
        Me._IsSurfaceGeometryReady = False
        Me.PanelPattern = _Name
        ' PanelID is taken from the arm only when it still equals strings.A and an arm is given;
        ' an ID already set is kept.
        If Me.PanelID = strings.A AndAlso _Arm IsNot Nothing Then
            Me.PanelID = _Arm.PanelName
        End If
        Me.BaseWidthX = _BaseWidthTran
        Me.BaseWidthY = _BaseWidthLong
        Me.BaseHeightZ = _BaseElev
        Me.TopWidthX = _TopWidthTran
        Me.TopWidthY = _TopWidthLong
        Me.TopHeightZ = _TopElev
        Me.Arm = _Arm
        Me.WithoutRed = _WithoutRed
        Me._IsCopiedGeometry = False
        Me.BodySlopeNode = _BSlopeNode
        ' The face node is reset to strings.A instead of being taken from a parameter, so any
        ' earlier value is dropped.
        Me.BodySlopeFaceNode = strings.A
        Me.BodySlopeWidTran = _BSlopeWdtTran
        Me.BodySlopeHgtTran = _BSlopeHgtTran
        Me.BodySlopeWidLong = _BSlopeWidLong
        Me.BodySlopeHgtLong = _BSlopeHgtLong
        Me.WidthOfGirderTran = _GirderLenTran
        Me.WidthOfGirderLong = _GirderLenLong
        Me.LegCorner = Corner
        Me.KinkHeight = _KinkHeight
        Me.KinkWidth = _KinkWidth
        Me.IsLongDirection = _IsLongDirection
        Me.UnequalPeak = _UnequalPeak
        Me.BWTHgt = _BWTHgt
        Me.BWTLen = _BWTLen
        Me.P4Length = _P4Length_
        Me.P4Height = _P4Height_
        Me.BMHeight = _BMHeight_
        Me.BMHShift = _BMHShift_
        CreateGeometry(FilePath, IsAuxilary)
    End Sub

    ''' <summary>
    ''' Rebuilds geometry from another panel's dimensions instead of explicit values and marks the
    ''' result as copied. LegCorner is forced to 0 and WithoutRed to False, so the redundant-member
    ''' pass never runs for a copied panel. IsAuxilary comes from the source and is passed on to the
    ''' file-reading overload.
    ''' </summary>
    Public Sub CreateGeometry(_Name As String,
                              FilePath As String,
                              _Pat_Panel_Obj As Pat_Panel,
                              _Arm As Pat_Arm)
        Me._IsSurfaceGeometryReady = False
        Me.PanelPattern = _Name
        Dim SourcePanel As Pat_Panel = _Pat_Panel_Obj
        Me.BaseWidthX = SourcePanel.BaseWidthX
        Me.BaseWidthY = SourcePanel.BaseWidthY
        Me.BaseHeightZ = SourcePanel.BaseHeightZ
        Me.TopWidthX = SourcePanel.TopWidthX
        Me.TopWidthY = SourcePanel.TopWidthY
        Me.TopHeightZ = SourcePanel.TopHeightZ
        Me.Arm = _Arm
        Me.WithoutRed = False
        Me._IsCopiedGeometry = True
        Me.BodySlopeNode = SourcePanel.BodySlopeNode
        Me.BodySlopeFaceNode = SourcePanel.BodySlopeFaceNode
        Me.BodySlopeWidTran = SourcePanel.BodySlopeWidTran
        Me.BodySlopeHgtTran = SourcePanel.BodySlopeHgtTran
        Me.BodySlopeWidLong = SourcePanel.BodySlopeWidLong
        Me.BodySlopeHgtLong = SourcePanel.BodySlopeHgtLong
        Me.WidthOfGirderTran = SourcePanel.WidthOfGirderTran
        Me.WidthOfGirderLong = SourcePanel.WidthOfGirderLong
        Me.LegCorner = 0
        Me.KinkHeight = SourcePanel.KinkHeight
        Me.KinkWidth = SourcePanel.KinkWidth
        Me.IsLongDirection = SourcePanel.IsLongDirection
        Me.UnequalPeak = SourcePanel.UnequalPeak
        Me.BWTHgt = SourcePanel.BWTHgt
        Me.BWTLen = SourcePanel.BWTLen
        Me.P4Length = SourcePanel.P4Length
        Me.P4Height = SourcePanel.P4Height
        Me.BMHeight = SourcePanel.BMHeight
        Me.BMHShift = SourcePanel.BMHShift
        Me.IsAuxilary = SourcePanel.IsAuxilary
        ' Clears only the local reference; the source panel itself is untouched.
        SourcePanel = Nothing
        CreateGeometry(FilePath, Me.IsAuxilary)
    End Sub

    Public Sub CreateGeometry(FilePath As String, Optional _IsAuxilary As Boolean = False)
        Me._IsSurfaceGeometryReady = False
        ' PanelHeight is derived only while it is still zero, as the absolute elevation
        ' difference; for example, base 12.5 and top 4.0 give 8.5 whichever is higher. A nonzero
        ' height set earlier is kept.
        If Me.PanelHeight = 0 Then
            Me.PanelHeight = Math.Abs(Me.BaseHeightZ - Me.TopHeightZ)
        End If
        Me.IsAuxilary = _IsAuxilary
        Dim i As Integer
        Dim FileLines() As String = Me.ReadPatternFile(FilePath)
        Me.TowerShape = FileLines(1)
        Me.PanelType = FileLines(2)
        ' Equal base widths in both directions select strings.gd1 as the panel shape, otherwise
        ' strings.gE; the top widths are not considered.
        If Me.BaseWidthX = Me.BaseWidthY Then
            Me.PanelShape = strings.gd1
        Else
            Me.PanelShape = strings.gE
        End If
        Me.InitializeArm(Me.Arm)

        Dim CountLine As String = FileLines(3)
        _NodeCount = CInt(Split(CountLine, strings.ge1)(1))
        Me.NodesData = New String(_NodeCount) {}
        For i = 0 To _NodeCount
            Me.NodesData(i) = FileLines(4 + i)
        Next

        CountLine = FileLines(5 + _NodeCount)
        _MemberCount = CInt(Split(CountLine, strings.ge1)(1))
        Me.MemData = New String(_MemberCount) {}
        For i = 0 To _MemberCount
            ' Member lines pass through NormalizeLegacyMemberTextLine before storage, so the
            ' builders see only the normalized text; node, surface and effective-length lines are
            ' stored as read.
            Me.MemData(i) = PatGenMemberSurfacePolicy.NormalizeLegacyMemberTextLine(FileLines(5 + _NodeCount + 1 + i))
        Next

        ' Continuing the example with 2 members: member lines are 9 to 11 and the surface header
        ' is at 5 + 3 + 2 + 2 = 12.
        CountLine = FileLines(5 + _NodeCount + 2 + _MemberCount)
        _SurfaceCount = CInt(Split(CountLine, strings.ge1)(1))
        Me.SurfacesData = New String(_SurfaceCount) {}
        For i = 0 To _SurfaceCount
            Me.SurfacesData(i) = FileLines(5 + _NodeCount + 2 + _MemberCount + 1 + i)
        Next

        CountLine = FileLines(5 + _NodeCount + 2 + _MemberCount + 2 + _SurfaceCount)
        _EffecLenCount = CInt(Split(CountLine, strings.ge1)(1))
        Me.EffecLenData = New String(_EffecLenCount) {}
        For i = 0 To _EffecLenCount
            Me.EffecLenData(i) = FileLines(5 + _NodeCount + 2 + _MemberCount + 2 + _SurfaceCount + 1 + i)
        Next

        ' VB gives And higher precedence than Or, so this reads as (type contains strings.BL And
        ' Not longitudinal) Or auxiliary; an auxiliary panel therefore always counts as
        ' transverse.
        _IsTransverseFrame = Me.PanelType.Contains(strings.BL) And Not Me.IsLongDirection Or Me.IsAuxilary
        BuildNodes()
        BuildMembers()
        BuildSurfaces()
        BuildEffectiveLengths()
        BuildSubMembers()
        BuildViews()
        BuildIFCMembers()
        ' Redundant members are removed last, after the IFC members exist, and only when
        ' WithoutRed is set.
        If Me.WithoutRed Then
            RemoveRedundantMembers()
        End If
    End Sub

    ''' <summary>
    ''' Recomputes SpecialSurfaceViewAnchors on every IFC member and does nothing if IFC_Members or
    ''' Views is Nothing. For a PanelType starting with strings.FI, it first builds its own default
    ''' views from fixed node-name triplets. Members on surface strings.ChT of such panels are
    ''' matched against those views; other special-surface members are matched against the panel's
    ''' default Views of the same surface family.
    ''' </summary>
    Private Sub UpdateSpecialSurfaceViewAnchors()
        If Me.IFC_Members Is Nothing OrElse Me.Views Is Nothing Then Return

        Dim GP_DefaultViews As New List(Of Pat_View)
        If Me.PanelType IsNot Nothing AndAlso Me.PanelType.StartsWith(strings.FI) Then
            ' Auxiliary panels use strings.CI as the peak-node suffix and others use strings.AJ;
            ' the same suffix is appended to several names in the triplets below.
            Dim BeamPeakSuffix As String = If(Me.IsAuxilary, strings.CI, strings.AJ)
            Dim PanelPeakNodeName As String = strings.dp & BeamPeakSuffix

            ' FindNode returns an empty node rather than Nothing on a miss, so a missing peak is
            ' detected by comparing names; for types containing strings.GT the peak then falls
            ' back to strings.cW.
            If Me.PanelType.Contains(strings.GT) AndAlso Me.FindNode(PanelPeakNodeName).Name <> PanelPeakNodeName Then
                PanelPeakNodeName = strings.cW
            End If


            Dim GPViewsTopNodes As New List(Of String())
            ' An arm with a double slope gives four candidate view triplets; otherwise there are
            ' two.
            If Me.Arm IsNot Nothing AndAlso Me.Arm.WithDoubleSlope Then
                GPViewsTopNodes.Add({strings.k, strings.l, strings.cW})
                GPViewsTopNodes.Add({strings.m, strings.n, strings.k})
                GPViewsTopNodes.Add({strings.dq & BeamPeakSuffix, strings.dr & BeamPeakSuffix, PanelPeakNodeName})
                GPViewsTopNodes.Add({strings.dQ1 & BeamPeakSuffix, strings.dS & BeamPeakSuffix, strings.dq & BeamPeakSuffix})
            Else
                GPViewsTopNodes.Add({strings.m, strings.n, strings.cW})
                GPViewsTopNodes.Add({strings.dQ1 & BeamPeakSuffix, strings.dS & BeamPeakSuffix, PanelPeakNodeName})
            End If

            For Each ViewNodes As String() In GPViewsTopNodes
                Dim n1 As Pat_Node
                Dim n2 As Pat_Node
                Dim n3 As Pat_Node

                n1 = Me.FindNode(ViewNodes(0))
                n2 = Me.FindNode(ViewNodes(1))
                n3 = Me.FindNode(ViewNodes(2))

                ' A triplet becomes a view only when all three names resolve to real nodes; a
                ' partial match is dropped without notice.
                If n1.Name = ViewNodes(0) AndAlso n2.Name = ViewNodes(1) AndAlso n3.Name = ViewNodes(2) Then
                    'This view is found
                    Dim newView As New Pat_View(n1, n2, n3, 0, True)
                    newView.Name = strings.gD
                    ' Recording node-name sources lets TryGetPointAnchor later resolve each point
                    ' by name instead of by position.
                    newView.SetViewSources(PatViewPointSource.Node(ViewNodes(0)), PatViewPointSource.Node(ViewNodes(1)), PatViewPointSource.Node(ViewNodes(2)))
                    GP_DefaultViews.Add(newView)

                End If


            Next
        End If

        For Each IFC_Mem As Pat_IFC_Member In Me.IFC_Members
            If IFC_Mem Is Nothing Then Continue For
            ' Cleared first, so a member that finds no view or no anchors ends with Nothing
            ' instead of keeping anchors from an earlier run.
            IFC_Mem.SpecialSurfaceViewAnchors = Nothing
            Dim IsGussetPlateMember As Boolean = Me.PanelType IsNot Nothing AndAlso Me.PanelType.StartsWith(strings.FI) AndAlso IFC_Mem.Surface = strings.ChT
            Dim SpecialSurfaceFamily As String = Pat_IFC_Member.NormalizeSpecialSurfaceFamily(IFC_Mem.Surface)
            ' A member gets no anchors if it is neither on the strings.ChT surface of such a panel
            ' nor in a special-surface family, that is, if its normalized family equals strings.A.
            If Not IsGussetPlateMember AndAlso SpecialSurfaceFamily = strings.A Then Continue For

            Dim FoundView As Pat_View = Nothing
            If IsGussetPlateMember Then
                For Each View As Pat_View In GP_DefaultViews
                    ' The first view containing both end nodes wins, so the order of the triplets
                    ' above sets priority when a member lies in several views.
                    If View.MemberViewCheck(IFC_Mem.StartNode, IFC_Mem.EndNode) Then
                        FoundView = View
                        Exit For
                    End If
                Next
            Else
                For Each View As Pat_View In Me.Views
                    ' Only default views whose name maps to the member's surface family are
                    ' considered.
                    If View Is Nothing OrElse Not View.IsDefault Then Continue For
                    If Pat_IFC_Member.GetViewSurfaceFamily(View.Name) <> SpecialSurfaceFamily Then Continue For
                    If View.MemberViewCheck(IFC_Mem.StartNode, IFC_Mem.EndNode) Then
                        FoundView = View
                        Exit For
                    End If
                Next
            End If
            If FoundView Is Nothing Then Continue For

            Dim SurfaceAnchors As Pat_SpecialSurfaceViewAnchors = Nothing
            ' If any of the three points cannot be anchored, the member is skipped and keeps
            ' Nothing.
            If Not Me.TryGetViewAnchors(FoundView, SurfaceAnchors) Then Continue For
            IFC_Mem.SpecialSurfaceViewAnchors = SurfaceAnchors
        Next
    End Sub

    ''' <summary>
    ''' All-or-nothing: Anchors is set only when all three view points resolve, and stays Nothing on
    ''' any failure, including a view that lacks a point.
    ''' </summary>
    Private Function TryGetViewAnchors(view As Pat_View,
                                       ByRef Anchors As Pat_SpecialSurfaceViewAnchors) As Boolean
        Anchors = Nothing
        If view Is Nothing OrElse view.Point1 Is Nothing OrElse view.Point2 Is Nothing OrElse view.Point3 Is Nothing Then Return False

        Dim point1 As Pat_SpecialSurfacePointAnchor = Nothing
        Dim point2 As Pat_SpecialSurfacePointAnchor = Nothing
        Dim point3 As Pat_SpecialSurfacePointAnchor = Nothing
        If Not TryGetPointAnchor(view, view.Point1, view.Point1Source, point1) Then Return False
        If Not TryGetPointAnchor(view, view.Point2, view.Point2Source, point2) Then Return False
        If Not TryGetPointAnchor(view, view.Point3, view.Point3Source, point3) Then Return False

        Anchors = New Pat_SpecialSurfaceViewAnchors() With {
            .Point1 = point1,
            .Point2 = point2,
            .Point3 = point3
        }
        Return True
    End Function

    ''' <summary>
    ''' Turns one view point into an anchor according to how the view recorded it: by node name, as
    ''' the midpoint of two named nodes, or as the crossing of two lines given by node pairs. When
    ''' no source is recorded, or its kind matches none of these cases, the point is located
    ''' geometrically on a member through TryGetMemberRatioAnchor.
    ''' </summary>
    Private Function TryGetPointAnchor(view As Pat_View,
                                       view_point As Pat_Node,
                                       source As PatViewPointSource,
                                       ByRef Anchor As Pat_SpecialSurfacePointAnchor) As Boolean
        Anchor = Nothing
        If view_point Is Nothing Then Return False
        If source IsNot Nothing Then

            Select Case source.Kind
                Case PatViewPointSourceKind.Node
                    Return TryGetNamedPointAnchor(view, view_point, source.NodeName, Anchor)
                Case PatViewPointSourceKind.MidPoint
                    Dim firstPoint As Pat_SpecialSurfacePointAnchor = Nothing
                    Dim secondPoint As Pat_SpecialSurfacePointAnchor = Nothing
                    ' Each endpoint is anchored on its own through FindNode and
                    ' TryGetNamedPointAnchor; failure of either one fails the whole midpoint.
                    If Not TryGetNamedPointAnchor(view, FindNode(source.NodeName), source.NodeName, firstPoint) Then Return False
                    If Not TryGetNamedPointAnchor(view, FindNode(source.NodeName2), source.NodeName2, secondPoint) Then Return False

                    Anchor = New Pat_SpecialSurfacePointAnchor() With {
                        .Kind = SpecialSurfacePointAnchorKind.MidPoint,
                        .FirstPoint = firstPoint,
                        .SecondPoint = secondPoint
                    }
                    Return True

                Case PatViewPointSourceKind.CrossPoint
                    Dim Line1Member As Pat_IFC_Member = Nothing
                    Dim Line2Member As Pat_IFC_Member = Nothing
                    ' Each line is bound to the IFC member whose ordered nodes hold both names
                    ' closest together, and its endpoints are then anchored on that same member.
                    If Not TryFindLineMember(source.Line1StartNodeName, source.Line1EndNodeName, Line1Member) Then Return False
                    If Not TryFindLineMember(source.Line2StartNodeName, source.Line2EndNodeName, Line2Member) Then Return False

                    Dim Line1Start As Pat_SpecialSurfacePointAnchor = Nothing
                    Dim Line1End As Pat_SpecialSurfacePointAnchor = Nothing
                    Dim Line2Start As Pat_SpecialSurfacePointAnchor = Nothing
                    Dim Line2End As Pat_SpecialSurfacePointAnchor = Nothing
                    If Not TryGetNodeAnchor(Line1Member, source.Line1StartNodeName, Line1Start) Then Return False
                    If Not TryGetNodeAnchor(Line1Member, source.Line1EndNodeName, Line1End) Then Return False
                    If Not TryGetNodeAnchor(Line2Member, source.Line2StartNodeName, Line2Start) Then Return False
                    If Not TryGetNodeAnchor(Line2Member, source.Line2EndNodeName, Line2End) Then Return False

                    ' IgnoreAxis is copied unchanged from the view source.
                    Anchor = New Pat_SpecialSurfacePointAnchor() With {
                        .Kind = SpecialSurfacePointAnchorKind.CrossPoint,
                        .Line1Start = Line1Start,
                        .Line1End = Line1End,
                        .Line2Start = Line2Start,
                        .Line2End = Line2End,
                        .IgnoreAxis = source.IgnoreAxis
                    }
                    Return True
            End Select
        End If

        Return TryGetMemberRatioAnchor(view, view_point, Anchor)
    End Function

    ''' <summary>
    ''' Prefers an exact node anchor on the first candidate member that has an exported core point
    ''' ratio for the name. If no candidate has one, it falls back to a geometric ratio on a member,
    ''' using the node's position. A name equal to strings.A fails at once.
    ''' </summary>
    Private Function TryGetNamedPointAnchor(view As Pat_View,
                                            view_point As Pat_Node,
                                            PName As String,
                                            ByRef Anchor As Pat_SpecialSurfacePointAnchor) As Boolean
        Anchor = Nothing
        If PName = strings.A Then Return False

        For Each IFC_Mem As Pat_IFC_Member In GetAnchorCandidateMembers(view, PName)
            If TryGetNodeAnchor(IFC_Mem, PName, Anchor) Then Return True
        Next
        Return TryGetMemberRatioAnchor(view, view_point, Anchor)
    End Function

    ''' <summary>
    ''' Scans every candidate member with exported core nodes, in the order
    ''' GetAnchorCandidateMembers gives, and anchors the point on the first member it lies on. It
    ''' stores both the overall ratio and the segment endpoints with the ratio within that segment.
    ''' </summary>
    Private Function TryGetMemberRatioAnchor(view As Pat_View,
                                             view_point As Pat_Node,
                                             ByRef Anchor As Pat_SpecialSurfacePointAnchor) As Boolean
        Anchor = Nothing
        If view_point Is Nothing Then Return False

        For Each IFC_Mem As Pat_IFC_Member In GetAnchorCandidateMembers(view, strings.A)
            Dim MidpointRatio As Decimal = 0D
            Dim SegmentStartName As String = strings.A
            Dim SegmentEndName As String = strings.A
            Dim SegmentRatio As Decimal = 0D
            If IFC_Mem.IsPointOnMember(view_point, MidpointRatio, SegmentStartName, SegmentEndName, SegmentRatio) Then
                Anchor = New Pat_SpecialSurfacePointAnchor() With {
                    .Kind = SpecialSurfacePointAnchorKind.MemberRatio,
                    .AnchorMember = IFC_Mem,
                    .Ratio = MidpointRatio,
                    .SegmentStartNodeName = SegmentStartName,
                    .SegmentEndNodeName = SegmentEndName,
                    .SegmentRatio = SegmentRatio
                }
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Collects IFC members with exported core nodes that contain the named node, or all such
    ''' members when no name is given, then narrows them to the view where possible. Members whose
    ''' ends both pass MemberViewCheck come first, followed by members with either end on the view
    ''' plane; a member passing both tests appears twice. If the view is Nothing or no member lies
    ''' in it, the unfiltered list is returned, so a view that matches nothing does not empty the
    ''' search.
    ''' </summary>
    Private Function GetAnchorCandidateMembers(view As Pat_View,
                                               Optional PName As String = "") As List(Of Pat_IFC_Member)
        Dim matchedMembers As List(Of Pat_IFC_Member) = IFC_Members.Where(Function(IFC_Mem As Pat_IFC_Member) _
                IFC_Mem.HasExportedCoreNodes _
                AndAlso (PName = strings.A OrElse IFC_Mem.IsPointOnMember(PName))).ToList

        If view Is Nothing OrElse Not matchedMembers.Any Then Return matchedMembers

        Dim FilteredMembers As List(Of Pat_IFC_Member) = matchedMembers.Where(
            Function(IFC_Mem As Pat_IFC_Member) _
                view.MemberViewCheck(IFC_Mem.StartNode, IFC_Mem.EndNode)).ToList
        If Not FilteredMembers.Any Then Return matchedMembers

        FilteredMembers.AddRange(matchedMembers.Where(
            Function(IFC_Mem As Pat_IFC_Member) _
                view.NodeOnViewPlane(IFC_Mem.StartNode) _
                OrElse view.NodeOnViewPlane(IFC_Mem.EndNode)))
        Return FilteredMembers
    End Function

    ''' <summary>
    ''' Among members with core nodes, picks the one whose OrderNodesArray holds both names with the
    ''' smallest index distance; a tie keeps the earlier member. For example, a member with the
    ''' names at indices 2 and 5 (span 3) loses to one holding them at 0 and 1 (span 1). The order
    ''' of the two names does not matter because the span is absolute.
    ''' </summary>
    Private Function TryFindLineMember(StartNodeName As String,
                                       EndNodeName As String,
                                       ByRef IFC_Mem As Pat_IFC_Member) As Boolean
        IFC_Mem = Nothing
        If StartNodeName = strings.A OrElse EndNodeName = strings.A Then Return False

        Dim shortestSpan As Integer = Integer.MaxValue
        For Each currentMember As Pat_IFC_Member In IFC_Members.Where(
            Function(MemberItem As Pat_IFC_Member) _
                MemberItem IsNot Nothing AndAlso
                MemberItem.HasCoreNodes)

            Dim StartNodeIndex As Integer = Array.FindIndex(currentMember.OrderNodesArray,
                                                            Function(NodeItem As Pat_Node) _
                                                                (NodeItem.Name = StartNodeName))
            Dim EndNodeIndex As Integer = Array.FindIndex(currentMember.OrderNodesArray,
                                                          Function(NodeItem As Pat_Node) _
                                                              (NodeItem.Name = EndNodeName))

            If StartNodeIndex >= 0 AndAlso EndNodeIndex >= 0 Then
                Dim span As Integer = Math.Abs(EndNodeIndex - StartNodeIndex)
                If span < shortestSpan Then
                    shortestSpan = span
                    IFC_Mem = currentMember
                End If
            End If
        Next

        Return IFC_Mem IsNot Nothing
    End Function

    ''' <summary>
    ''' Builds a node anchor only when the member reports an exported core point ratio for the name;
    ''' the ratio is stored together with the member and the name.
    ''' </summary>
    Private Function TryGetNodeAnchor(IFC_Mem As Pat_IFC_Member,
                                      PName As String,
                                      ByRef Anchor As Pat_SpecialSurfacePointAnchor) As Boolean
        Anchor = Nothing
        If IFC_Mem Is Nothing OrElse PName = strings.A Then Return False

        Dim nodeRatio As Decimal = 0D
        If Not IFC_Mem.TryFindExportedCorePointRatio(PName, nodeRatio) Then Return False

        Anchor = New Pat_SpecialSurfacePointAnchor() With {
            .Kind = SpecialSurfacePointAnchorKind.Node,
            .AnchorMember = IFC_Mem,
            .NodeName = PName,
            .Ratio = nodeRatio
        }
        Return True
    End Function

    ''' <summary>
    ''' Scans AllNodes in order and returns the first node within 0.00002 of x, y and z each. With
    ''' no match it returns a new empty Pat_Node, never Nothing, so callers must check the result's
    ''' name.
    ''' </summary>
    Public Function FindNode(x As Decimal, _
                             y As Decimal, _
                             z As Decimal) As Pat_Node
        'This could fail if the the distance is small by design 
        For i = 0 To Me.AllNodes.Count - 1
            ' And, not AndAlso, so all three comparisons run even after one fails; the result is
            ' the same.
            If Pat_Math.EqualApprox(x, Me.AllNodes(i).x, 0.00002D) And
               Pat_Math.EqualApprox(y, Me.AllNodes(i).y, 0.00002D) And
               Pat_Math.EqualApprox(z, Me.AllNodes(i).z, 0.00002D) Then

                Return Me.AllNodes(i)

            End If
        Next

        Return New Pat_Node()
    End Function

    ''' <summary>
    ''' Looks a node up by name in AllNodes, or in UnModifiedAllNodes when _CheckUnmodified is set,
    ''' comparing against NameOriginal, PLSName or Name as chosen; the first match wins. A name of
    ''' Nothing or strings.A, and any miss, returns a new empty Pat_Node.
    ''' </summary>
    Public Function FindNode(PName As String, _
                             Optional _CheckName As NodeNameEnum = NodeNameEnum.DefaultName,
                             Optional _CheckUnmodified As Boolean = False) As Pat_Node
        If PName IsNot Nothing AndAlso PName <> strings.A Then
            Dim _Nodes As List(Of Pat_Node) = If(_CheckUnmodified, Me.UnModifiedAllNodes, Me.AllNodes)
            For i = 0 To _Nodes.Count - 1
                If _CheckName = NodeNameEnum.OriginalName Then
                    If PName <> _Nodes.Item(i).NameOriginal Then Continue For
                    Return _Nodes.Item(i)
                ElseIf _CheckName = NodeNameEnum.PLSName Then
                    If PName <> _Nodes.Item(i).PLSName Then Continue For
                    Return _Nodes.Item(i)
                Else
                    If PName = _Nodes.Item(i).Name Then Return _Nodes.Item(i)
                End If
            Next
        End If

        Return New Pat_Node()
    End Function

    ''' <summary>
    ''' Wraps FindNode as a Boolean: success means the found node has a non-blank Name. A node
    ''' matched by PLSName or original name whose Name is blank is therefore reported as missing,
    ''' and _Node is set to Nothing.
    ''' </summary>
    Public Function TryFindNode(PName As String, ByRef _Node As Pat_Node,
                                Optional _CheckName As NodeNameEnum = NodeNameEnum.DefaultName,
                                Optional _CheckUnmodified As Boolean = False) As Boolean
        _Node = Me.FindNode(PName, _CheckName, _CheckUnmodified)

        If _Node IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_Node.Name) Then Return True

        _Node = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Gives the Name of the first node at these coordinates within tolerance; the two-argument If
    ''' substitutes strings.A when that Name is Nothing.
    ''' </summary>
    Public Function FindNodeName(x As Decimal, _
                                 y As Decimal, _
                                 z As Decimal) As String
        Return If(Me.FindNode(x, y, z).Name, strings.A)
    End Function


End Class
