' Computes body-slope geometry for a panel. AdjustSlopeChangeRatios splits a run of slope change
' ratios at a given slope node into a before group and an after group, and rescales each group to
' sum to 1. SetBodyslopeFace pairs BodySlopeNode with the node at the same position in the other
' half of a tab-separated name list, storing it in BodySlopeFaceNode. AdjustBodySlopeNode moves a
' slope node to its slope height, offsets it by the slope width from the line through the first
' two basic nodes, and solves its remaining coordinate from a plane, so BasicNodes must hold up to
' four nodes.
Imports System.Math
Imports System.Windows
Imports syleza_api.Syleza_Bridge_Deck_Civil_API.Create_Object
Imports System.Web.Script.Serialization
Imports syleza_api.Syleza_Bridge_Deck_Civil_API
Imports AlreTor.Pat_InitGeom
Imports Tekla.Structures.Model

Partial Public Class Pat_Panel
    Inherits PanelsInfo
#Region "Public Objects"

#End Region

    ''' <summary>
    ''' Adjust Slope Change Ratios. If they don't add to 1.0, adjust them to do so.
    ''' </summary>
    ''' <param name="_NodeNum">Index of BodySlopeTransverseNode in Slope Node Array </param>
    ''' <param name="_NodeNames">All of _Node Names in Panel from TopLeftNode to BottomRight Node </param>
    ''' <param name="_RatioArray">Slope Change Ratio from TopLeftNode To _NodeNum </param>
    ''' <param name="BeforeRatio">List to fill of BeforeRatio</param>
    ''' <param name="AfterRatio">List to fill of AfterRatio</param>
    Public Sub AdjustSlopeChangeRatios(_NodeNum As Integer,
                                       _NodeNames As String,
                                       _RatioArray() As String,
                                       ByRef BeforeRatio As List(Of String),
                                       ByRef AfterRatio As List(Of String),
                                       TmpSlopeNode As String)

        BeforeRatio = New List(Of String)
        AfterRatio = New List(Of String)
        Dim m_NodeNames() As String = Split(_NodeNames, vbTab)
        ' When the slope node's index lies beyond _NodeNum, names are read from the second block
        ' starting at _NodeNum + 1. If the index is earlier, or the node is absent so IndexOf
        ' gives -1, reading starts at 0.
        Dim NodeIndexNum As Integer = If(Array.IndexOf(m_NodeNames, TmpSlopeNode) > _NodeNum, _NodeNum + 1, 0)

        Dim TotalRatio As Double = 0
        Dim IsBefore As Boolean = True
        ' Example: ratios 0.2, 0.3, 0.1 with _NodeNum 2 and the slope node at i = 1 give Before
        ' 0.2, 0.3, rescaled to 0.4, 0.6. After becomes 0.1 plus the remainder 0.4, rescaled to
        ' 0.2, 0.8.
        For i As Integer = 0 To _NodeNum
            If Not m_NodeNames(i + NodeIndexNum) = TmpSlopeNode Then
                If IsBefore Then BeforeRatio.Add(CDbl(_RatioArray(i))) Else AfterRatio.Add(CDbl(_RatioArray(i)))
            Else
                IsBefore = False
                ' The slope node's own ratio closes the before group, which is then rescaled. If
                ' the slope node never appears, BeforeRatio is never rescaled and AfterRatio
                ' receives nothing except the remainder.
                BeforeRatio.Add(CDbl(_RatioArray(i)))
                Dim BeforeRatioSum As Double
                For b As Integer = 0 To BeforeRatio.Count - 1
                    BeforeRatioSum += CDbl(BeforeRatio(b))
                Next

                For b As Integer = 0 To BeforeRatio.Count - 1
                    BeforeRatio(b) = CDbl(BeforeRatio(b)) / BeforeRatioSum
                Next

            End If
            TotalRatio += CDbl(_RatioArray(i))
            If i = _NodeNum Then
                ' Whatever is left of 1.0 after all listed ratios becomes the last after entry, so
                ' the after group covers the rest of the span before it is rescaled.
                AfterRatio.Add(1.0 - TotalRatio)
                Dim AfterRatioSum As Double
                For a As Integer = 0 To AfterRatio.Count - 1
                    AfterRatioSum += CDbl(AfterRatio(a))
                Next

                For a As Integer = 0 To AfterRatio.Count - 1
                    AfterRatio(a) = CDbl(AfterRatio(a)) / AfterRatioSum
                Next
            End If
        Next
    End Sub

    Private Sub SetBodyslopeFace(_nodes As String, ByVal NodesNum As Integer)

        ' _nodes holds two rows of NodesNum names back to back, so it needs at least 2 × NodesNum
        ' entries. A match at position i in either row picks position i in the other row. If
        ' nothing matches, BodySlopeFaceNode keeps its previous value.
        For i As Integer = 0 To NodesNum - 1
            If BodySlopeNode = Split(_nodes, vbTab)(i) Then
                BodySlopeFaceNode = Split(_nodes, vbTab)(i + NodesNum)
                Exit For
            ElseIf BodySlopeNode = Split(_nodes, vbTab)(i + NodesNum) Then
                BodySlopeFaceNode = Split(_nodes, vbTab)(i)
                Exit For
            End If
        Next
    End Sub

    Public Sub AdjustBodySlopeNode(ByRef SlopeNode As Pat_Node)

        ' Direction chooses between the transverse and longitudinal height. A zero or negative
        ' height leaves z unchanged.
        Dim SlopeDistance As Decimal = If(SlopeNode.Direction <> hd.ij.EZ(), Me.BodySlopeHgtTran, Me.BodySlopeHgtLong)

        Dim BasicNode0 As Pat_Node = Me.BasicNodes(0)
        Dim BasicNode1 As Pat_Node = Me.BasicNodes(1)

        If SlopeDistance > 0 Then
            ' For these two panel types the height is measured down from TopHeightZ, and for the
            ' third it is measured up from BaseHeightZ; any other type keeps z. Example:
            ' TopHeightZ 10 with height 2 gives z = 8.
            If Me.PanelType = hd.ij.CR() Or Me.PanelType = hd.ij.BT() Then
                SlopeNode.z = Me.TopHeightZ - SlopeDistance
            ElseIf Me.PanelType = hd.ij.fW() Then
                SlopeNode.z = Me.BaseHeightZ + SlopeDistance
            End If
        End If

        If SlopeNode.Direction <> hd.ij.EZ() Then
            'Find OrderNodes Position at its Direction

            Dim BasicNode01FormerX As Decimal = Pat_Math.LinePoint(BasicNode0, BasicNode1, 0, 0, SlopeNode.z, hd.ij.cX(), hd.ij.db())

            ' The transverse width moves x only when it is positive, and is added or subtracted by
            ' LegCorner: added for 0, 2, 3 and non-BT panels, subtracted for 1 and 4. y is then
            ' solved on the plane through BasicNode0, BasicNode1 and a third point, which is
            ' BasicNode1 with x set to 0 or BasicNodes(2). BT panels with another LegCorner keep x
            ' and y.
            If Not Me.PanelType = hd.ij.BT() OrElse Me.LegCorner = 0 OrElse Me.LegCorner = 2 Then
                If Me.BodySlopeWidTran > 0 Then SlopeNode.x = BasicNode01FormerX + Me.BodySlopeWidTran
                SlopeNode.y = Pat_Math.Find_Node_Position_In_a_Given_Plane(BasicNode0, BasicNode1, New Pat_Node(0, BasicNode1.y, BasicNode1.z, 1.0), SlopeNode.x, Nothing, SlopeNode.z)

            ElseIf Me.LegCorner = 1 Then
                If Me.BodySlopeWidTran > 0 Then SlopeNode.x = BasicNode01FormerX - Me.BodySlopeWidTran
                SlopeNode.y = Pat_Math.Find_Node_Position_In_a_Given_Plane(BasicNode0, BasicNode1, Me.BasicNodes(2), SlopeNode.x, Nothing, SlopeNode.z)

            ElseIf Me.LegCorner = 3 Then

                If Me.BodySlopeWidTran > 0 Then SlopeNode.x = BasicNode01FormerX + Me.BodySlopeWidTran
                SlopeNode.y = Pat_Math.Find_Node_Position_In_a_Given_Plane(BasicNode0, BasicNode1, Me.BasicNodes(2), SlopeNode.x, Nothing, SlopeNode.z)

            ElseIf Me.LegCorner = 4 Then
                If Me.BodySlopeWidTran > 0 Then SlopeNode.x = BasicNode01FormerX - Me.BodySlopeWidTran
                SlopeNode.y = Pat_Math.Find_Node_Position_In_a_Given_Plane(BasicNode0, BasicNode1, Me.BasicNodes(2), SlopeNode.x, Nothing, SlopeNode.z)

            End If
        Else
            ' The longitudinal branch offsets y and solves x instead, using BasicNode1 with y set
            ' to 0 or BasicNodes(3) as the third plane point.
            Dim BasicNode01FormerX As Decimal = Pat_Math.LinePoint(BasicNode0, BasicNode1, 0, 0, SlopeNode.z, hd.ij.cw(), hd.ij.db())

            ' Here LegCorner 1 adds the width, unlike the transverse branch, while 3 and 4
            ' subtract it.
            If Not Me.PanelType = hd.ij.BT() OrElse Me.LegCorner = 0 OrElse Me.LegCorner = 2 Then
                If Me.BodySlopeWidLong > 0 Then SlopeNode.y = BasicNode01FormerX + Me.BodySlopeWidLong
                SlopeNode.x = Pat_Math.Find_Node_Position_In_a_Given_Plane(BasicNode0, BasicNode1, New Pat_Node(BasicNode1.x, 0, BasicNode1.z, 1.0), Nothing, SlopeNode.y, SlopeNode.z)

            ElseIf Me.LegCorner = 1 Then
                If Me.BodySlopeWidLong > 0 Then SlopeNode.y = BasicNode01FormerX + Me.BodySlopeWidLong
                SlopeNode.x = Pat_Math.Find_Node_Position_In_a_Given_Plane(BasicNode0, BasicNode1, Me.BasicNodes(3), Nothing, SlopeNode.y, SlopeNode.z)

            ElseIf Me.LegCorner = 3 Then
                If Me.BodySlopeWidLong > 0 Then SlopeNode.y = BasicNode01FormerX - Me.BodySlopeWidLong
                SlopeNode.x = Pat_Math.Find_Node_Position_In_a_Given_Plane(BasicNode0, BasicNode1, Me.BasicNodes(3), Nothing, SlopeNode.y, SlopeNode.z)

            ElseIf Me.LegCorner = 4 Then
                If Me.BodySlopeWidLong > 0 Then SlopeNode.y = BasicNode01FormerX - Me.BodySlopeWidLong
                SlopeNode.x = Pat_Math.Find_Node_Position_In_a_Given_Plane(BasicNode0, BasicNode1, Me.BasicNodes(3), Nothing, SlopeNode.y, SlopeNode.z)

            End If
        End If

    End Sub

End Class
