' Holds tower nodes with decimal coordinates, naming fields and connection flags, plus a Point3
' coordinate type. A parameterless Pat_Node starts at (1,1,1), which Pat_View reads as "not yet
' set". The static helpers parse and build ordinary names, made of an optional ghost prefix, a
' positive id and one of four suffixes, and map special names to negative ids. The geometry
' methods combine Distance, the subtraction operator and Pat_Math.EqualApprox to test equality,
' whether a node lies on a segment, and whether it lies on a plane. Point3 compares coordinates
' within a tolerance.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
''' <summary>
''' The node's Name setter raises PropertyChanged. The other fields are public and change without
''' notification.
''' </summary>
Public Class Pat_Node
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Name passes SpecializedPanels.name explicitly, so the CallerMemberName default is not used
    ''' there.
    ''' </summary>
    Private Sub RaisePropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub


    Public x, y, z As Decimal
    Public Ratio As Decimal

    Public NameOriginal As String
    Public FullPLSName As String
    Public PLSName As String
    Public Symmetry As String
    Public Direction As String

    Public StartName As String
    Public PLSStartName As String
    Public EndName As String
    Public PLSEndName As String

    Public FacePoint As String
    Public NodeSurface As String
    Public FrameWorkNode As Boolean
    Public SymmetrySide As Boolean

    Public DuplicateCheck As Boolean
    Public IsGhost As Boolean
    Public NID As Integer
    Public PG_ID As Integer
    Public OrphanFlag As Integer

    Public BodySlopeConnection As Boolean
    Public LCAConnection As Boolean
    Public RCAConnection As Boolean
    Public BCAConnection As Boolean
    Public FCAConnection As Boolean
    Public IPConnection As Boolean
    Public InsulatorMidConnection As Boolean
    Public InsulatorAllConnection As Boolean


    Private NNname As String
    Public Property Name As String
        Get
            Return NNname
        End Get
        Set(ByVal Value As String)
            NNname = Value
            ' NameOriginal takes the new name only while it still equals
            ' SpecializedPanels.NotAvailable, so later renames leave it alone.
            If NNname IsNot Nothing And NameOriginal = SpecializedPanels.NotAvailable Then
                NameOriginal = NNname
            End If
            RaisePropertyChanged(SpecializedPanels.name)
        End Set
    End Property

    ''' <summary>
    ''' x = y = z = 1 marks an unset node for Pat_View. The other constructors leave Symmetry,
    ''' Direction and PG_ID at their field defaults.
    ''' </summary>
    Public Sub New()
        Name = Nothing
        PG_ID = -1
        Symmetry = SpecializedPanels.BodyDirection
        Direction = SpecializedPanels.BodyDirection
        x = 1 : y = 1 : z = 1
        FrameWorkNode = True

    End Sub

    ''' <summary>
    ''' Builds the midpoint: (0,0,0) and (4,2,6) give (2,1,3).
    ''' </summary>
    Public Sub New(ByVal _Node1 As Pat_Node, ByVal _Node2 As Pat_Node)
        x = (_Node1.x + _Node2.x) / 2
        y = (_Node1.y + _Node2.y) / 2
        z = (_Node1.z + _Node2.z) / 2
    End Sub

    ''' <summary>
    ''' Every coordinate is scaled by _Factor: (2, 3, 4) with 0.5 gives (1, 1.5, 2).
    ''' </summary>
    Public Sub New(ByVal _x As Decimal, ByVal _y As Decimal, ByVal _z As Decimal, Optional ByVal _Factor As Decimal = 1)
        x = _x * _Factor
        y = _y * _Factor
        z = _z * _Factor

    End Sub

    Public Sub New(ByVal _Point As Point3)
        x = _Point.x
        y = _Point.y
        z = _Point.z
    End Sub

    ''' <summary>
    ''' MemberwiseClone also copies the event's delegate field, so the clone notifies the same
    ''' subscribers.
    ''' </summary>
    Public Function Clone() As Pat_Node
        Clone = DirectCast(Me.MemberwiseClone(), Pat_Node)
    End Function

    ''' <summary>
    ''' The outputs are reset first, so any False return leaves NodeId at 0, NodeSuffix at
    ''' NotAvailable and IsGhostName at False. Suffixes are tried in order with case-sensitive
    ''' ordinal matching. The first suffix that matches decides the result: if the remaining text is
    ''' not an integer of at least 1, the method returns False without trying the others.
    ''' </summary>
    Public Shared Function TryParseOrdinaryName(ByVal NodeName As String, ByRef NodeId As Integer,
                                                ByRef NodeSuffix As String, ByRef IsGhostName As Boolean) As Boolean
        NodeId = 0
        NodeSuffix = SpecializedPanels.NotAvailable
        IsGhostName = False

        If String.IsNullOrWhiteSpace(NodeName) Then Return False

        Dim trimmedName = NodeName.Trim()
        If trimmedName.StartsWith(Nodes.GhostPrefix, StringComparison.Ordinal) Then
            IsGhostName = True
            ' Only the first character is dropped once the ghost prefix is matched.
            trimmedName = trimmedName.Substring(1)
        End If

        Dim suffixes = {Nodes.ToeSuffix, Nodes.AntiSlipSuffix, Nodes.HipSuffix, Nodes.CenterSuffix}
        For Each suffix In suffixes
            If Not trimmedName.EndsWith(suffix, StringComparison.Ordinal) Then Continue For

            Dim idText = trimmedName.Substring(0, trimmedName.Length - suffix.Length)
            If idText.Length = 0 OrElse Not Integer.TryParse(idText, NodeId) OrElse NodeId < 1 Then Return False

            NodeSuffix = suffix
            Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Produces names that TryParseOrdinaryName accepts: for id 12, the hip suffix and IsGhostName
    ''' True, the result is the ghost prefix, then 12, then the suffix.
    ''' </summary>
    Public Shared Function FormatOrdinaryName(ByVal NodeId As Integer, ByVal NodeSuffix As String,
                                              ByVal IsGhostName As Boolean) As String
        If NodeId < 1 Then Throw New ArgumentOutOfRangeException(Nodes.NodeIdParameterName)

        ' A Nothing suffix becomes NotAvailable, and the suffix is upper-cased invariantly before
        ' it is checked against the four suffix constants.
        Dim suffix = If(NodeSuffix, SpecializedPanels.NotAvailable).ToUpperInvariant()
        If suffix <> Nodes.AntiSlipSuffix AndAlso
           suffix <> Nodes.HipSuffix AndAlso
           suffix <> Nodes.CenterSuffix AndAlso
           suffix <> Nodes.ToeSuffix Then
            Throw New ArgumentException(Nodes.NodeSuffixInvalidMessage, Nodes.NodeSuffixParameterName)
        End If

        Return If(IsGhostName, Nodes.GhostPrefix, SpecializedPanels.NotAvailable) & NodeId & suffix
    End Function

    ''' <summary>
    ''' The framework check runs before the prism check, so a name containing both returns -1. Only
    ''' names without either marker are parsed, and a parse failure throws FormatException.
    ''' </summary>
    Public Shared Function GetPatGenNodeId(ByVal NodeName As String) As Integer
        If String.IsNullOrWhiteSpace(NodeName) Then Throw New ArgumentException(Nodes.NodeNameRequiredMessage, Nodes.NodeNameParameterName)

        If NodeName.IndexOf(Nodes.FrameworkSuffix, StringComparison.Ordinal) >= 0 Then Return -1
        If NodeName.IndexOf(Nodes.PrismSuffix, StringComparison.Ordinal) >= 0 Then Return -2

        Dim NodeId As Integer, NodeSuffix As String = SpecializedPanels.NotAvailable, IsGhostName As Boolean
        If TryParseOrdinaryName(NodeName, NodeId, NodeSuffix, IsGhostName) Then Return NodeId

        Throw New FormatException(String.Format(Nodes.NodeNameNotOrdinaryMessage, NodeName))
    End Function

    ''' <summary>
    ''' Resets the eight connection flags; coordinates, names and other state are kept.
    ''' </summary>
    Public Sub ClearConnectionFlags()
        BodySlopeConnection = False
        LCAConnection = False
        RCAConnection = False
        BCAConnection = False
        FCAConnection = False
        IPConnection = False
        InsulatorMidConnection = False
        InsulatorAllConnection = False
    End Sub

    Public Function Distance(ObjNode As Pat_Node) As Decimal
        ' The ^ operator works in Double, so the result is converted back to Decimal: (0,0,0) to
        ' (3,4,0) gives 5.
        Distance = Math.Sqrt((x - ObjNode.x) ^ 2 + (y - ObjNode.y) ^ 2 + (z - ObjNode.z) ^ 2)
    End Function

    Public Function IsEqual(ByVal ObjNode As Pat_Node, Optional ByVal factor As Decimal = 0.00002) As Boolean
        Return Pat_Math.EqualApprox(ObjNode, Me, factor)
    End Function

    Public Function IsEqual(ByVal x As Decimal, ByVal y As Decimal, ByVal z As Decimal, Optional ByVal factor As Decimal = 0.00002) As Boolean
        ' Wraps the raw coordinates in a temporary node so the same node comparison is used.
        Return Pat_Math.EqualApprox(New Pat_Node(x, y, z), Me, factor)
    End Function

    ''' <summary>
    ''' cp is the normal of the plane through the three nodes, and its length den is near zero when
    ''' they are collinear or coincide. |cp · v3| / den is this node's distance from the plane. For
    ''' the nodes (0,0,0), (1,0,0) and (0,1,0), den = 1, and (0.3, 0.3, 0.0001) passes. With
    ''' _IgnoreEdge, (0.5, 0, 0) fails because it lies inside an edge.
    ''' </summary>
    Public Function IsNodeOnThreePointPlane(ByVal Node1 As Pat_Node, ByVal Node2 As Pat_Node, ByVal Node3 As Pat_Node,
                                   Optional ByVal _IgnoreEdge As Boolean = True) As Boolean
        If Node1 Is Nothing OrElse Node2 Is Nothing OrElse Node3 Is Nothing Then Return False

        Dim v1 As System.Windows.Media.Media3D.Vector3D = Node3 - Node1
        Dim v2 As System.Windows.Media.Media3D.Vector3D = Node2 - Node1
        Dim v3 As System.Windows.Media.Media3D.Vector3D = Me - Node1
        Dim cp As System.Windows.Media.Media3D.Vector3D = System.Windows.Media.Media3D.Vector3D.CrossProduct(v2, v1)
        Dim den As Double = cp.Length

        If den < 0.0005 Then Return False

        If Math.Abs(System.Windows.Media.Media3D.Vector3D.DotProduct(cp, v3)) > 0.0005 * den Then Return False

        ' InBetween excludes end points, so a node that coincides with one of the three corners is
        ' not rejected by these checks.
        If _IgnoreEdge Then
            If InBetween(Node1, Node2, False, 0.0005) Then Return False
            If InBetween(Node2, Node3, False, 0.0005) Then Return False
            If InBetween(Node3, Node1, False, 0.0005) Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' A point lies on the segment when |SE| ≈ |SM| + |EM|. With S = (0,0,0) and E = (4,0,0), M =
    ''' (1,0,0) gives 4 = 1 + 3, but M = (1,1,0) gives about 4.576. The end-point exclusion always
    ''' uses 0.00002, whatever factor is.
    ''' </summary>
    Public Function InBetween(ByVal StartNode As Pat_Node, ByVal EndNode As Pat_Node,
                              Optional ByVal IncludeEndPoints As Boolean = False, Optional ByVal factor As Decimal = 0.00002) As Boolean
        If (Not IncludeEndPoints AndAlso (IsEqual(StartNode, 0.00002) Or IsEqual(EndNode, 0.00002))) Then Return False
        Return Pat_Math.EqualApprox(StartNode.Distance(EndNode), StartNode.Distance(Me) + EndNode.Distance(Me), factor)
    End Function
    ''' <summary>
    ''' All four conditions must hold, and AndAlso stops at the first that fails.
    ''' </summary>
    Public Function BodySlopeCondition(StartNode As Pat_Node, EndNode As Pat_Node, _Symmetry As String) As Boolean
        Return Not IsGhost AndAlso InBetween(StartNode, EndNode) AndAlso Symmetry = _Symmetry AndAlso
                FacePoint <> SpecializedPanels.NotAvailable
    End Function

    ''' <summary>
    ''' Gives the vector from P2 to P1 in Double precision.
    ''' </summary>
    Public Shared Operator -(ByVal P1 As Pat_Node, ByVal P2 As Pat_Node) As System.Windows.Media.Media3D.Vector3D
        Return New System.Windows.Media.Media3D.Vector3D(CDbl(P1.x - P2.x), CDbl(P1.y - P2.y), CDbl(P1.z - P2.z))
    End Operator

    Public Shared Operator +(ByVal P1 As Pat_Node, ByVal P2 As Pat_Node) As System.Windows.Media.Media3D.Vector3D
        Return New System.Windows.Media.Media3D.Vector3D(CDbl(P1.x + P2.x), CDbl(P1.y + P2.y), CDbl(P1.z + P2.z))
    End Operator

    ''' <summary>
    ''' The result is named NotAvailable and carries no NID.
    ''' </summary>
    Public Shared Operator *(ByVal P1 As Pat_Node, ByVal Val As Decimal) As Point3
        Return New Point3(P1.x * Val, P1.y * Val, P1.z * Val, SpecializedPanels.NotAvailable)
    End Operator

End Class


''' <summary>
''' Holds decimal coordinates with an optional name and NID, and Equals compares each coordinate
''' within 0.00002.
''' </summary>
Public Class Point3
    Public Property x As Decimal
    Public Property y As Decimal
    Public Property z As Decimal
    Public Property Name As String
    Public Property NID As String


    Public Sub New()
    End Sub

    Public Sub New(ByVal _x As Decimal, ByVal _y As Decimal, ByVal _z As Decimal, Optional ByVal _Name As String = "")
        x = _x : y = _y : z = _z
        Name = _Name
    End Sub

    Public Sub New(ByVal _Point As Point3)
        x = _Point.x
        y = _Point.y
        z = _Point.z
        Name = _Point.Name
        NID = _Point.NID
    End Sub

    ''' <summary>
    ''' Name and NID stay Nothing when the point is built from a vector.
    ''' </summary>
    Public Sub New(ByVal _Vec As System.Windows.Media.Media3D.Vector3D)
        x = CDec(_Vec.X)
        y = CDec(_Vec.Y)
        z = CDec(_Vec.Z)
    End Sub

    ''' <summary>
    ''' The integer NID of the node is converted to a string here.
    ''' </summary>
    Public Sub New(ByVal NodeObj As Pat_Node, Optional ByVal Factor As Decimal = 1)
        x = NodeObj.x * Factor
        y = NodeObj.y * Factor
        z = NodeObj.z * Factor
        Name = NodeObj.Name
        NID = NodeObj.NID
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not TypeOf obj Is Point3 Then Return False
        Dim Other As Point3 = CType(obj, Point3)

        Return Pat_Math.EqualApprox(x, Other.x, 0.00002) AndAlso Pat_Math.EqualApprox(y, Other.y, 0.00002) AndAlso Pat_Math.EqualApprox(z, Other.z, 0.00002)
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Equals compares each coordinate within a tolerance, so equal points may differ in their
        ' exact coordinates. A constant hash keeps every pair of equal points in the same bucket.
        Return 17
    End Function

    Public Shared Operator -(ByVal P1 As Point3, ByVal P2 As Point3) As System.Windows.Media.Media3D.Vector3D
        Return New System.Windows.Media.Media3D.Vector3D(CDbl(P1.x - P2.x), CDbl(P1.y - P2.y), CDbl(P1.z - P2.z))
    End Operator

    Public Shared Operator +(ByVal P1 As Point3, ByVal P2 As Point3) As System.Windows.Media.Media3D.Vector3D
        Return New System.Windows.Media.Media3D.Vector3D(CDbl(P1.x + P2.x), CDbl(P1.y + P2.y), CDbl(P1.z + P2.z))
    End Operator

    ''' <summary>
    ''' Adds the same value to all three coordinates: (1,2,3) + 1 gives (2,3,4).
    ''' </summary>
    Public Shared Operator +(ByVal P1 As Point3, ByVal Val As Decimal) As Point3
        Return New Point3(P1.x + Val, P1.y + Val, P1.z + Val, SpecializedPanels.NotAvailable)
    End Operator

    Public Shared Operator *(ByVal P1 As Point3, ByVal Val As Decimal) As Point3
        Return New Point3(P1.x * Val, P1.y * Val, P1.z * Val, SpecializedPanels.NotAvailable)
    End Operator

    Public Function Translate(ByVal Delta As System.Windows.Media.Media3D.Vector3D) As Point3
        ' The Decimal and Double sums are done in Double and then converted back with CDec.
        Return New Point3(CDec(x + Delta.X), CDec(y + Delta.Y), CDec(z + Delta.Z), SpecializedPanels.NotAvailable)
    End Function

    Public Function Distance(ByVal Px As Decimal, ByVal Py As Decimal, ByVal Pz As Decimal) As Decimal
        Distance = Math.Sqrt((x - Px) ^ 2 + (y - Py) ^ 2 + (z - Pz) ^ 2)
    End Function

    Public Function DistanceSquared(ByVal P1 As Point3) As Decimal
        ' The distance is squared after the square root, all through Double: (0,0,0) to (1,2,2)
        ' gives 3, then about 9.
        DistanceSquared = CDec(Distance(P1.x, P1.y, P1.z) ^ 2)
    End Function
End Class
