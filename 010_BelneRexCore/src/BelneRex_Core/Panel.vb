' Extends the inherited panel type with name lookup tables, wind values and two geometry routines
' for one panel. ComputeCG builds the panel's outline in the X–Z and Y–Z planes and lifts the top
' corners to the highest attached peak node. It then passes each four-point outline to
' GetCentroid, which returns centre-of-gravity heights above the panel base.
' UpdateAllStartAndEndNames copies node start and end names from a reference panel onto this
' panel's nodes, renaming them through a key-to-name map with corner-specific suffix rules. A
' small immutable decimal point type sits alongside in its own namespace.
Imports AlreTor
Imports System.Windows
Imports Resources

Namespace BelneRex_Core
Public Class Panel
    Inherits Pat_Panel
    Public dict As New Dictionary(Of String, String)
    Public LArmdict As New Dictionary(Of String, String)
    Public RArmdict As New Dictionary(Of String, String)
    Public BArmdict As New Dictionary(Of String, String)
    Public FArmdict As New Dictionary(Of String, String)
    Public LIPDict As New Dictionary(Of String, String)
    Public RIPDict As New Dictionary(Of String, String)
    Public LCAIPDict As New Dictionary(Of String, String)
    Public RCAIPDict As New Dictionary(Of String, String)
    Public BCAIPDict As New Dictionary(Of String, String)
    Public FCAIPDict As New Dictionary(Of String, String)
    Public SectionNum As Integer
    Public ExistFlag As Boolean
    Public Viewsdict As New Dictionary(Of String, Integer)
    Public TranWindArea As Decimal
    Public TranCG As Decimal
    Public LongCG As Decimal
    Public Gust As Decimal
    Public Drag As Decimal
    Public SolidityRatio As Decimal
    Public SolidArea As Decimal
    Public HasWindLevel As Boolean
    Public ExtnName As String
    Public IsCommonNode As Boolean
    Public ExtensionRowIndex As Integer
    Public IsTerminalLegCombination As Boolean
    Public TreatAsBodyExtensionOutput As Boolean
    ''' <summary>
    ''' Stores the height and pattern on the inherited members and starts Gust and Drag at 1, so a
    ''' panel never given wind data still holds unit values for both.
    ''' </summary>
    Public Sub New(ByVal _PanelHt As Decimal, ByVal _PanelPattern As String)
        PanelHeight = _PanelHt
        PanelPattern = _PanelPattern
        Gust = 1
        Drag = 1
        BWTHgt = StringTable.GetText161() 'Added 10/09/2012
    End Sub
    ''' <summary>
    ''' Results go to TranCG and LongCG as heights measured up from BaseHeightZ, and to
    ''' PanelHeightIncludingPeak. The inherited widths and heights, and any LeftIP, LeftIP_Arm,
    ''' RightIP or RightIP_Arm nodes, must be set before calling.
    ''' </summary>
    Sub ComputeCG()
        TranCG = (BaseWidthX + 2 * TopWidthX) * Math.Abs(PanelHeight) / (3 * (BaseWidthX + TopWidthX))
        LongCG = (BaseWidthY + 2 * TopWidthY) * Math.Abs(PanelHeight) / (3 * (BaseWidthY + TopWidthY))
        ' Base corners sit at plus and minus half the base width and top corners at half the top
        ' width, so each outline is symmetric unless a peak node replaces a top corner.
        Dim BasePtX1 As New Point(-BaseWidthX / 2, BaseHeightZ)
        Dim BasePtX2 As New Point(BaseWidthX / 2, BaseHeightZ)
        Dim BasePtY1 As New Point(-BaseWidthY / 2, BaseHeightZ)
        Dim BasePtY2 As New Point(BaseWidthY / 2, BaseHeightZ)
        Dim TopPtX1 As New Point(-TopWidthX / 2, TopHeightZ)
        Dim TopPtX2 As New Point(TopWidthX / 2, TopHeightZ)
        Dim TopPtY1 As New Point(-TopWidthY / 2, TopHeightZ)
        Dim TopPtY2 As New Point(TopWidthY / 2, TopHeightZ)
        ' Starts from the plain top-to-base height; each present peak node can only raise it, so
        ' it ends as the greatest of this and every present node's BasicNodes(1).z minus
        ' BaseHeightZ.
        PanelHeightIncludingPeak = TopHeightZ - BaseHeightZ
        ' When both LeftIP and LeftIP_Arm exist, the left top corner takes whichever BasicNodes(1)
        ' sits higher; this block and the next make the same choice, and on equal heights the
        ' later block leaves LeftIP's node in place. The node's x feeds the X–Z outline, its y the
        ' Y–Z outline, both at the node's z.
        If Not LeftIP Is Nothing Then
            If PanelHeightIncludingPeak < LeftIP.BasicNodes(1).z - BaseHeightZ Then
                PanelHeightIncludingPeak = LeftIP.BasicNodes(1).z - BaseHeightZ
            End If
            If Not LeftIP_Arm Is Nothing Then
                If LeftIP.BasicNodes(1).z > LeftIP_Arm.BasicNodes(1).z Then
                    TopPtX1.X = LeftIP.BasicNodes(1).x
                    TopPtX1.Y = LeftIP.BasicNodes(1).z
                    TopPtY1.X = LeftIP.BasicNodes(1).y
                    TopPtY1.Y = LeftIP.BasicNodes(1).z
                Else
                    If PanelHeightIncludingPeak < LeftIP_Arm.BasicNodes(1).z - BaseHeightZ Then
                        PanelHeightIncludingPeak = LeftIP_Arm.BasicNodes(1).z - BaseHeightZ
                    End If
                    TopPtX1.X = LeftIP_Arm.BasicNodes(1).x
                    TopPtX1.Y = LeftIP_Arm.BasicNodes(1).z
                    TopPtY1.X = LeftIP_Arm.BasicNodes(1).y
                    TopPtY1.Y = LeftIP_Arm.BasicNodes(1).z
                End If
            Else
                TopPtX1.X = LeftIP.BasicNodes(1).x
                TopPtX1.Y = LeftIP.BasicNodes(1).z
                TopPtY1.X = LeftIP.BasicNodes(1).y
                TopPtY1.Y = LeftIP.BasicNodes(1).z
            End If
        End If
        ' Repeats the comparison from the arm's side, so an arm node alone is enough to set the
        ' left top corner and raise the peak height.
        If Not LeftIP_Arm Is Nothing Then
            If PanelHeightIncludingPeak < LeftIP_Arm.BasicNodes(1).z - BaseHeightZ Then
                PanelHeightIncludingPeak = LeftIP_Arm.BasicNodes(1).z - BaseHeightZ
            End If
            If Not LeftIP Is Nothing Then
                If LeftIP_Arm.BasicNodes(1).z > LeftIP.BasicNodes(1).z Then
                    TopPtX1.X = LeftIP_Arm.BasicNodes(1).x
                    TopPtX1.Y = LeftIP_Arm.BasicNodes(1).z
                    TopPtY1.X = LeftIP_Arm.BasicNodes(1).y
                    TopPtY1.Y = LeftIP_Arm.BasicNodes(1).z
                Else
                    If PanelHeightIncludingPeak < LeftIP.BasicNodes(1).z - BaseHeightZ Then
                        PanelHeightIncludingPeak = LeftIP.BasicNodes(1).z - BaseHeightZ
                    End If
                    TopPtX1.X = LeftIP.BasicNodes(1).x
                    TopPtX1.Y = LeftIP.BasicNodes(1).z
                    TopPtY1.X = LeftIP.BasicNodes(1).y
                    TopPtY1.Y = LeftIP.BasicNodes(1).z
                End If
            Else
                TopPtX1.X = LeftIP_Arm.BasicNodes(1).x
                TopPtX1.Y = LeftIP_Arm.BasicNodes(1).z
                TopPtY1.X = LeftIP_Arm.BasicNodes(1).y
                TopPtY1.Y = LeftIP_Arm.BasicNodes(1).z
            End If
        End If
        ' Same selection as on the left, applied to the right top corners TopPtX2 and TopPtY2,
        ' with ties again going to RightIP.
        If Not RightIP Is Nothing Then
            If PanelHeightIncludingPeak < RightIP.BasicNodes(1).z - BaseHeightZ Then
                PanelHeightIncludingPeak = RightIP.BasicNodes(1).z - BaseHeightZ
            End If
            If Not RightIP_Arm Is Nothing Then
                If RightIP.BasicNodes(1).z > RightIP_Arm.BasicNodes(1).z Then
                    TopPtX2.X = RightIP.BasicNodes(1).x
                    TopPtX2.Y = RightIP.BasicNodes(1).z
                    TopPtY2.X = RightIP.BasicNodes(1).y
                    TopPtY2.Y = RightIP.BasicNodes(1).z
                Else
                    If PanelHeightIncludingPeak < RightIP_Arm.BasicNodes(1).z - BaseHeightZ Then
                        PanelHeightIncludingPeak = RightIP_Arm.BasicNodes(1).z - BaseHeightZ
                    End If
                    TopPtX2.X = RightIP_Arm.BasicNodes(1).x
                    TopPtX2.Y = RightIP_Arm.BasicNodes(1).z
                    TopPtY2.X = RightIP_Arm.BasicNodes(1).y
                    TopPtY2.Y = RightIP_Arm.BasicNodes(1).z
                End If
            Else
                TopPtX2.X = RightIP.BasicNodes(1).x
                TopPtX2.Y = RightIP.BasicNodes(1).z
                TopPtY2.X = RightIP.BasicNodes(1).y
                TopPtY2.Y = RightIP.BasicNodes(1).z
            End If
        End If
        If Not RightIP_Arm Is Nothing Then
            If PanelHeightIncludingPeak < RightIP_Arm.BasicNodes(1).z - BaseHeightZ Then
                PanelHeightIncludingPeak = RightIP_Arm.BasicNodes(1).z - BaseHeightZ
            End If
            If Not RightIP Is Nothing Then
                If RightIP_Arm.BasicNodes(1).z > RightIP.BasicNodes(1).z Then
                    TopPtX2.X = RightIP_Arm.BasicNodes(1).x
                    TopPtX2.Y = RightIP_Arm.BasicNodes(1).z
                    TopPtY2.X = RightIP_Arm.BasicNodes(1).y
                    TopPtY2.Y = RightIP_Arm.BasicNodes(1).z
                Else
                    If PanelHeightIncludingPeak < RightIP.BasicNodes(1).z - BaseHeightZ Then
                        PanelHeightIncludingPeak = RightIP.BasicNodes(1).z - BaseHeightZ
                    End If
                    TopPtX2.X = RightIP.BasicNodes(1).x
                    TopPtX2.Y = RightIP.BasicNodes(1).z
                    TopPtY2.X = RightIP.BasicNodes(1).y
                    TopPtY2.Y = RightIP.BasicNodes(1).z
                End If
            Else
                TopPtX2.X = RightIP_Arm.BasicNodes(1).x
                TopPtX2.Y = RightIP_Arm.BasicNodes(1).z
                TopPtY2.X = RightIP_Arm.BasicNodes(1).y
                TopPtY2.Y = RightIP_Arm.BasicNodes(1).z
            End If
        End If
        '**To calculate center of gravity
        Dim nc As Point = GetCentroid(BasePtX1, BasePtX2, TopPtX1, TopPtX2)
        Dim dv As Point = GetCentroid(BasePtY1, BasePtY2, TopPtY1, TopPtY2)
        ' Example: base width 4 at z 0 and top width 2 at z 3 give a trapezoid whose centroid lies
        ' at z 3×(4+2×2)/(3×(4+2)) ≈ 1.333, so TranCG becomes about 1.333.
        TranCG = CDec(nc.Y - BaseHeightZ)
        LongCG = CDec(dv.Y - BaseHeightZ)

    End Sub

    ''' <summary>
    ''' Returns the area centroid of the quadrilateral spanned by four points given in any order,
    ''' using the shoelace sums for area and first moments.
    ''' </summary>
    Function GetCentroid(ByVal p1 As Point, ByVal p2 As Point, ByVal p3 As Point, ByVal p4 As Point) As Point
        Dim points As New List(Of Point) From {p1, p2, p3, p4}
        Dim centreX As Double = points.Average(Function(p) p.X)
        Dim centreY As Double = points.Average(Function(p) p.Y)
        ' Sorting by angle around the mean point makes the loop walk round the outline rather than
        ' along crossing diagonals; reversing the direction only flips signs that cancel in the
        ' final division.
        points = points.OrderBy(Function(p) Math.Atan2(p.Y - centreY, p.X - centreX)).ToList()
        Dim area As Double = 0.0
        Dim cx As Double = 0.0
        Dim cy As Double = 0.0
        ' i2 wraps to 0 on the last step, closing the outline. For the rectangle
        ' (-2,0),(2,0),(2,2),(-2,2) the sums end at area 16 and cy 48, giving y = 48/(3×16) = 1.
        For i As Integer = 0 To points.Count - 1
            Dim i2 As Integer = (i + 1) Mod points.Count
            Dim f As Double = points(i).X * points(i2).Y - points(i2).X * points(i).Y
            area += f
            cx += (points(i).X + points(i2).X) * f
            cy += (points(i).Y + points(i2).Y) * f
        Next

        ' Collinear or coincident points, such as zero widths or equal base and top heights, give
        ' near-zero area, so the plain mean is returned instead of dividing by it.
        If Math.Abs(area) < 0.000000000001 Then
            ' Degenerate case: return average of points
            Return New Point(centreX, centreY)
        Else
            Return New Point(cx / (3 * area), cy / (3 * area))
        End If
    End Function

    ''' <summary>
    ''' Writes PLSStartName and PLSEndName on this panel's nodes from the names at the same index in
    ''' GlobalPanel, so GlobalPanel must hold at least as many BasicNodes. A name is rewritten only
    ''' when it equals a NodeDict key followed by one of five recognised suffixes; any other name
    ''' keeps this panel's current value.
    ''' </summary>
    Sub UpdateAllStartAndEndNames(ByVal GlobalPanel As Panel, ByVal NodeDict As Dictionary(Of String, String), Optional ByVal Corner As Integer = 0, Optional ByVal CurrentSymm As String = "")
        Dim IPName As String
        Dim PeakName As String
        ' HasCommonNode keeps its default unless GlobalPanel's third node and CurrentSymm hold the
        ' two known symmetry values in opposite roles; which way round picks one of the two corner
        ' modes used below.
        Dim HasCommonNode As String = StringTable.GetText37()
        If GlobalPanel.BasicNodes(2).Symmetry = StringTable.GetText34() And CurrentSymm = StringTable.GetText36() Then
            HasCommonNode = StringTable.GetCachedString779()
        ElseIf GlobalPanel.BasicNodes(2).Symmetry = StringTable.GetText36() And CurrentSymm = StringTable.GetText34() Then
            HasCommonNode = StringTable.GetCachedString984()
        End If
        For Each key As String In NodeDict.Keys
            ' The plain mapping applies when no corner is given, when the key lacks the GetText10
            ' marker, or when no symmetry mode was found; keys mapped to themselves are skipped
            ' here.
            If Corner = 0 Or InStr(key, StringTable.GetText10()) = 0 Or HasCommonNode = StringTable.GetText37() Then
                If key <> NodeDict(key) Then
                    For j As Integer = 0 To BasicNodes.Count - 1
                        IPName = GlobalPanel.BasicNodes(j).PLSStartName
                        If IPName = (key & StringTable.GetText2()) Or IPName = (key & StringTable.GetText3()) Then
                            ' Names with the GetText2 or GetText3 suffix become the mapped name
                            ' followed by its own first character; for the other three suffixes
                            ' the suffix is kept and every occurrence of the key text is swapped.
                            BasicNodes(j).PLSStartName = NodeDict(key) & NodeDict(key)(0)
                        ElseIf IPName = (key & StringTable.GetText12()) Or IPName = (key & StringTable.GetText13()) Or IPName = (key & StringTable.GetText11()) Then
                            BasicNodes(j).PLSStartName = IPName.Replace(key, NodeDict(key))
                        End If
                        PeakName = GlobalPanel.BasicNodes(j).PLSEndName
                        If PeakName = (key & StringTable.GetText2()) Or PeakName = (key & StringTable.GetText3()) Then
                            BasicNodes(j).PLSEndName = NodeDict(key) & NodeDict(key)(0)
                        ElseIf PeakName = (key & StringTable.GetText12()) Or PeakName = (key & StringTable.GetText13()) Or PeakName = (key & StringTable.GetText11()) Then
                            BasicNodes(j).PLSEndName = PeakName.Replace(key, NodeDict(key))
                        End If
                    Next
                End If
            Else
                ' The new suffix depends only on Corner and the mode, not on the old suffix. In
                ' the GetCachedString984 mode every key here contains GetText10, so Corners 1, 2,
                ' 3 give GetText12, GetText13, GetText11. In the GetCachedString779 mode, keys
                ' containing GetCachedString985 get GetText2, GetText13, GetText13; keys
                ' containing GetCachedString986 get GetText12, GetText2, GetText12. Any other
                ' Corner leaves the name as it is.
                For j As Integer = 0 To BasicNodes.Count - 1
                    IPName = GlobalPanel.BasicNodes(j).PLSStartName
                    If IPName = (key & StringTable.GetText2()) Or IPName = (key & StringTable.GetText3()) Or IPName = (key & StringTable.GetText12()) Or IPName = (key & StringTable.GetText13()) Or IPName = (key & StringTable.GetText11()) Then
                        If Corner = 1 Then
                            ' InStr gives a position and And with a Boolean works bitwise; True is
                            ' -1, which keeps every bit of a non-zero position, so the test holds
                            ' exactly when the substring is found.
                            If (HasCommonNode = StringTable.GetCachedString779()) And InStr(key, StringTable.GetCachedString985()) Then
                                BasicNodes(j).PLSStartName = NodeDict(key) & StringTable.GetText2()
                            ElseIf (HasCommonNode = StringTable.GetCachedString984()) And InStr(key, StringTable.GetText10()) Then
                                BasicNodes(j).PLSStartName = NodeDict(key) & StringTable.GetText12()
                            ElseIf (HasCommonNode = StringTable.GetCachedString779()) And InStr(key, StringTable.GetCachedString986()) Then
                                BasicNodes(j).PLSStartName = NodeDict(key) & StringTable.GetText12()
                            End If
                        ElseIf Corner = 2 Then
                            If (HasCommonNode = StringTable.GetCachedString779()) And InStr(key, StringTable.GetCachedString985()) Then
                                BasicNodes(j).PLSStartName = NodeDict(key) & StringTable.GetText13()
                            ElseIf (HasCommonNode = StringTable.GetCachedString984()) And InStr(key, StringTable.GetText10()) Then
                                BasicNodes(j).PLSStartName = NodeDict(key) & StringTable.GetText13()
                            ElseIf (HasCommonNode = StringTable.GetCachedString779()) And InStr(key, StringTable.GetCachedString986()) Then
                                BasicNodes(j).PLSStartName = NodeDict(key) & StringTable.GetText2()
                            End If
                        ElseIf Corner = 3 Then
                            If (HasCommonNode = StringTable.GetCachedString779()) And InStr(key, StringTable.GetCachedString985()) Then
                                BasicNodes(j).PLSStartName = NodeDict(key) & StringTable.GetText13()
                            ElseIf (HasCommonNode = StringTable.GetCachedString984()) And InStr(key, StringTable.GetText10()) Then
                                BasicNodes(j).PLSStartName = NodeDict(key) & StringTable.GetText11()
                            ElseIf (HasCommonNode = StringTable.GetCachedString779()) And InStr(key, StringTable.GetCachedString986()) Then
                                BasicNodes(j).PLSStartName = NodeDict(key) & StringTable.GetText12()
                            End If
                        End If
                    End If
                    ' End names follow the same corner table as the start names above.
                    PeakName = GlobalPanel.BasicNodes(j).PLSEndName
                    If PeakName = (key & StringTable.GetText2()) Or PeakName = (key & StringTable.GetText3()) Or PeakName = (key & StringTable.GetText12()) Or PeakName = (key & StringTable.GetText13()) Or PeakName = (key & StringTable.GetText11()) Then
                        If Corner = 1 Then
                            If (HasCommonNode = StringTable.GetCachedString779()) And InStr(key, StringTable.GetCachedString985()) Then
                                BasicNodes(j).PLSEndName = NodeDict(key) & StringTable.GetText2()
                            ElseIf (HasCommonNode = StringTable.GetCachedString984()) And InStr(key, StringTable.GetText10()) Then
                                BasicNodes(j).PLSEndName = NodeDict(key) & StringTable.GetText12()
                            ElseIf (HasCommonNode = StringTable.GetCachedString779()) And InStr(key, StringTable.GetCachedString986()) Then
                                BasicNodes(j).PLSEndName = NodeDict(key) & StringTable.GetText12()
                            End If
                        ElseIf Corner = 2 Then
                            If (HasCommonNode = StringTable.GetCachedString779()) And InStr(key, StringTable.GetCachedString985()) Then
                                BasicNodes(j).PLSEndName = NodeDict(key) & StringTable.GetText13()
                            ElseIf (HasCommonNode = StringTable.GetCachedString984()) And InStr(key, StringTable.GetText10()) Then
                                BasicNodes(j).PLSEndName = NodeDict(key) & StringTable.GetText13()
                            ElseIf (HasCommonNode = StringTable.GetCachedString779()) And InStr(key, StringTable.GetCachedString986()) Then
                                BasicNodes(j).PLSEndName = NodeDict(key) & StringTable.GetText2()
                            End If
                        ElseIf Corner = 3 Then
                            If (HasCommonNode = StringTable.GetCachedString779()) And InStr(key, StringTable.GetCachedString985()) Then
                                BasicNodes(j).PLSEndName = NodeDict(key) & StringTable.GetText13()
                            ElseIf (HasCommonNode = StringTable.GetCachedString984()) And InStr(key, StringTable.GetText10()) Then
                                BasicNodes(j).PLSEndName = NodeDict(key) & StringTable.GetText11()
                            ElseIf (HasCommonNode = StringTable.GetCachedString779()) And InStr(key, StringTable.GetCachedString986()) Then
                                BasicNodes(j).PLSEndName = NodeDict(key) & StringTable.GetText12()
                            End If
                        End If
                    End If
                Next
            End If
        Next
    End Sub
End Class
End Namespace

Namespace DecimalPoints
    ''' <summary>
    ''' Immutable pair of Decimal coordinates: Left becomes X and Top becomes Y, and neither can
    ''' change after construction.
    ''' </summary>
    Friend NotInheritable Class DecimalPoint
        Private _x As Decimal
        Private _y As Decimal
        Friend Sub New(ByVal Left As Decimal, ByVal Top As Decimal)
            _x = Left
            _y = Top
        End Sub
        Friend ReadOnly Property X As Decimal
            Get
                Return _x
            End Get
        End Property
        Friend ReadOnly Property Y As Decimal
            Get
                Return _y
            End Get
        End Property
    End Class
End Namespace
