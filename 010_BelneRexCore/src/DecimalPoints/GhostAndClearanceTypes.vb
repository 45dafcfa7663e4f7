Imports AlreTor

' Types that the ghost-node resolver (AliasResolver), the clearance drawing (DrawingWriter,
' ArmDrawing) and the Tower code use.
Namespace DecimalPoints

''' <summary>
''' One part of a panel (body, IP, arm, IP arm) with its nodes, as the ghost-node resolver sees it.
''' Order is its position in the tower's context list; LinkBothWays links two contexts that share nodes.
''' </summary>
Friend NotInheritable Class ContextItem
    Friend ReadOnly Property Name As String
    Friend ReadOnly Property Kind As BelneRex_Core.GhostNodeOutputContextKind
    Friend ReadOnly Property Geometry As Object
    Friend ReadOnly Property BasicNodes As List(Of Pat_Node)
    Friend ReadOnly Property AllNodes As List(Of Pat_Node)
    Friend ReadOnly Property NodeDictionary As Dictionary(Of String, String)
    ''' <summary>Basic nodes below this index are the part's attachment nodes, not its own.</summary>
    Friend ReadOnly Property ConsumerStartIndex As Integer
    Friend ReadOnly Property Order As Integer
    Friend ReadOnly Property ConnectedContexts As New List(Of ContextItem)
    ''' <summary>The context this one mirrors (set with MirrorSuffix), or Nothing.</summary>
    Friend Property RepresentativeContext As ContextItem
    Friend Property MirrorSuffix As String

    Friend Sub New(name As String, kind As BelneRex_Core.GhostNodeOutputContextKind, geometry As Object, basicNodes As List(Of Pat_Node),
                   allNodes As List(Of Pat_Node), nodeDictionary As Dictionary(Of String, String), consumerStartIndex As Integer, order As Integer)
        Me.Name = name
        Me.Kind = kind
        Me.Geometry = geometry
        Me.BasicNodes = If(basicNodes, New List(Of Pat_Node))
        Me.AllNodes = If(allNodes, New List(Of Pat_Node))
        Me.NodeDictionary = If(nodeDictionary, New Dictionary(Of String, String))
        Me.ConsumerStartIndex = consumerStartIndex
        Me.Order = order
    End Sub

    ''' <summary>Links the two contexts both ways.</summary>
    Friend Sub LinkBothWays(other As ContextItem)
        If other Is Nothing OrElse other Is Me Then Return
        If Not ConnectedContexts.Contains(other) Then ConnectedContexts.Add(other)
        If Not other.ConnectedContexts.Contains(Me) Then other.ConnectedContexts.Add(Me)
    End Sub

    ''' <summary>A context whose own nodes may end on ghosts of a linked context.</summary>
    Friend Function IsConsumer() As Boolean
        Return ConnectedContexts.Count > 0 AndAlso ConsumerStartIndex < BasicNodes.Count
    End Function

    ''' <summary>The node of this context with the name (basic nodes first), or Nothing.</summary>
    Friend Function FindNode(nodeName As String) As Pat_Node
        If String.IsNullOrEmpty(nodeName) Then Return Nothing
        Return If(BasicNodes.FirstOrDefault(Function(n) n IsNot Nothing AndAlso n.Name = nodeName),
                  AllNodes.FirstOrDefault(Function(n) n IsNot Nothing AndAlso n.Name = nodeName))
    End Function

    ''' <summary>
    ''' This context's counterpart of a node: the node itself when it is one of its basic nodes,
    ''' else the basic node with the same name without its mirror suffix, else Nothing.
    ''' </summary>
    Friend Function MapNode(node As Pat_Node) As Pat_Node
        If node Is Nothing Then Return Nothing
        If BasicNodes.Contains(node) Then Return node
        Dim baseName As String = AliasResolver.StripSuffix(node.Name)
        Return BasicNodes.FirstOrDefault(Function(n) n IsNot Nothing AndAlso AliasResolver.StripSuffix(n.Name) = baseName)
    End Function

    ''' <summary>The position of the node in BasicNodes, or -1.</summary>
    Friend Function IndexOfNode(node As Pat_Node) As Integer
        Return BasicNodes.IndexOf(node)
    End Function
End Class

''' <summary>A node that found no alias for one of its ghost ends and is written as a node of its own.</summary>
Friend NotInheritable Class PromotionEntry
    Friend ReadOnly Property Context As ContextItem
    Friend ReadOnly Property Node As Pat_Node

    Friend Sub New(context As ContextItem, node As Pat_Node)
        Me.Context = context
        Me.Node = node
    End Sub
End Class

''' <summary>A real node, in a linked context, standing at the position of a ghost node.</summary>
Friend NotInheritable Class AliasCandidate
    Friend ReadOnly Property Context As ContextItem
    Friend ReadOnly Property Node As Pat_Node
    Friend ReadOnly Property PhysicalContext As ContextItem
    Friend ReadOnly Property PhysicalNode As Pat_Node
    Friend ReadOnly Property Suffix As String

    Friend Sub New(context As ContextItem, node As Pat_Node, physicalContext As ContextItem, physicalNode As Pat_Node, suffix As String)
        Me.Context = context
        Me.Node = node
        Me.PhysicalContext = physicalContext
        Me.PhysicalNode = physicalNode
        Me.Suffix = suffix
    End Sub

    Friend Function GetKey() As String
        Return PhysicalContext.Order & "|" & PhysicalContext.IndexOfNode(PhysicalNode) & "|" & PhysicalNode.Name & "|" & Suffix
    End Function

    ''' <summary>The physical node already has its output name.</summary>
    Friend Function IsReady() As Boolean
        Return Not String.IsNullOrWhiteSpace(PhysicalNode.FullPLSName)
    End Function

    ''' <summary>The physical node's output name with this candidate's mirror suffix combined in; blank when not ready.</summary>
    Friend Function GetFullName() As String
        If Not IsReady() Then Return String.Empty
        Return AliasResolver.StripSuffix(PhysicalNode.FullPLSName) & AliasResolver.ResolveSuffixPair(AliasResolver.GetSuffix(PhysicalNode.FullPLSName), Suffix)
    End Function
End Class

''' <summary>The token that stands for a ghost node of a consumer context until its real name is known.</summary>
Friend NotInheritable Class [Alias]
    Friend ReadOnly Property Token As String
    Friend ReadOnly Property ConsumerContext As ContextItem
    Friend ReadOnly Property GhostNode As Pat_Node
    Friend ReadOnly Property Candidates As List(Of AliasCandidate)

    Friend Sub New(token As String, consumerContext As ContextItem, ghostNode As Pat_Node, candidates As List(Of AliasCandidate))
        Me.Token = token
        Me.ConsumerContext = consumerContext
        Me.GhostNode = ghostNode
        Me.Candidates = candidates
    End Sub

    ''' <summary>The first non-blank full name of the candidates (ready ones come first).</summary>
    Friend Function GetFullName() As String
        For Each candidate As AliasCandidate In Candidates
            Dim name As String = candidate.GetFullName()
            If Not String.IsNullOrWhiteSpace(name) Then Return name
        Next
        Return String.Empty
    End Function
End Class

''' <summary>One item of the clearance drawing: a string (ClearanceSpec) or an arm (ArmDrawing).</summary>
Friend MustInherit Class ClearanceResult
    ''' <summary>The comment that leads the item in the script.</summary>
    Friend ReadOnly Property Context As String
    Friend Property GroundShield As GroundShield

    Protected Sub New(context As String)
        Me.Context = context
    End Sub
End Class

''' <summary>The clearance drawing of a suspension, V or Y string, lengths in millimetres.</summary>
Friend NotInheritable Class ClearanceSpec
    Inherits ClearanceResult

    Friend ReadOnly Property AttachmentPoint As DecimalPoint
    Friend ReadOnly Property TowerSide As String
    Friend ReadOnly Property TowerPlane As PlanSegment
    Friend ReadOnly Property ArmBottomPlane As PlanSegment
    Friend ReadOnly Property ArmTopPlane As PlanSegment
    Friend ReadOnly Property HangerLengthMillimetres As Decimal
    Friend ReadOnly Property InsulatorLengthMillimetres As Decimal
    Friend ReadOnly Property AdditionalLinksLengthMillimetres As Decimal
    Friend ReadOnly Property BundleType As String
    Friend ReadOnly Property SpacingMillimetres As Decimal?
    Friend ReadOnly Property WidthSpacingMillimetres As Decimal?
    Friend ReadOnly Property Swings As IReadOnlyList(Of SwingPoint)
    Friend Property StringType As String
    Friend Property SecondAttachmentPoint As DecimalPoint
    Friend Property VerticalOffsetMillimetres As Decimal?
    Friend Property LowerHangerMillimetres As Decimal?
    Friend Property LowerInsulatorMillimetres As Decimal?

    Friend Sub New(context As String, attachmentPoint As DecimalPoint, towerSide As String, towerPlane As PlanSegment, armBottomPlane As PlanSegment, armTopPlane As PlanSegment,
                   hangerLength As Decimal, insulatorLength As Decimal, additionalLinksLength As Decimal, bundleType As String, spacing As Decimal?, widthSpacing As Decimal?,
                   swings As IEnumerable(Of SwingPoint))
        MyBase.New(context)
        Me.AttachmentPoint = attachmentPoint
        Me.TowerSide = towerSide
        Me.TowerPlane = towerPlane
        Me.ArmBottomPlane = armBottomPlane
        Me.ArmTopPlane = armTopPlane
        HangerLengthMillimetres = hangerLength
        InsulatorLengthMillimetres = insulatorLength
        AdditionalLinksLengthMillimetres = additionalLinksLength
        Me.BundleType = bundleType
        SpacingMillimetres = spacing
        WidthSpacingMillimetres = widthSpacing
        Me.Swings = New List(Of SwingPoint)(If(swings, Enumerable.Empty(Of SwingPoint)()))
    End Sub
End Class

''' <summary>One swing position of an insulator: its angle in degrees and radius in millimetres.</summary>
Friend NotInheritable Class SwingPoint
    Friend ReadOnly Property AngleDegrees As Decimal
    Friend ReadOnly Property RadiusMillimetres As Decimal

    Friend Sub New(angleDegrees As Decimal, radiusMillimetres As Decimal)
        Me.AngleDegrees = angleDegrees
        Me.RadiusMillimetres = radiusMillimetres
    End Sub
End Class

''' <summary>A straight line of the drawing plan between two points.</summary>
Friend NotInheritable Class PlanSegment
    Friend ReadOnly Property StartPoint As DecimalPoint
    Friend ReadOnly Property EndPoint As DecimalPoint

    Friend Sub New(startPoint As DecimalPoint, endPoint As DecimalPoint)
        Me.StartPoint = startPoint
        Me.EndPoint = endPoint
    End Sub
End Class

''' <summary>The ground and shield-wire values of a clearance drawing, in millimetres.</summary>
Friend NotInheritable Class GroundShield
    Friend Property ShieldPoint As DecimalPoint
    Friend Property GroundY As Decimal
    Friend Property RequiredGroundClearance As Decimal
    Friend Property MaximumSag As Decimal
    Friend Property SagError As Decimal
End Class

End Namespace

Namespace BelneRex_Core
''' <summary>A wind-load level: its elevation and the row of the wind sheet it takes.</summary>
Friend NotInheritable Class WindLevel
    Public ELev As Double
    Public WRow As Integer
End Class

''' <summary>A row of the drag table: solidity ratio and drag factor.</summary>
Friend NotInheritable Class Drag
    Public SolidityRatio As Double
    Public lx As Double
End Class

''' <summary>A row of the gust table: elevation and gust factor.</summary>
Friend NotInheritable Class Gust
    Public GustElev As Double
    Public GustFac As Double
End Class
End Namespace
