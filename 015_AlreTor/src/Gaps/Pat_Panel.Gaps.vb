' Fields and steps of Pat_Panel that its files use and no file of the first commit defines.

Partial Public Class Pat_Panel
    ' The three nodes of the inclined three-point peak plane and the nodes picked for it.
    Private Ip3NodeA As Pat_Node
    Private Ip3NodeB As Pat_Node
    Private Ip3NodeTop As Pat_Node
    Private Ip3StartNode As Pat_Node
    Private Ip3PeakNode As Pat_Node
    Private Ip3MidNode As Pat_Node
    ' Point numbers (as text) of the three-point peak edge, whose node names take the sEd suffix.
    Private Ip3EdgePoints As New List(Of String)
    ' Set False while CreateBasicNodes runs and True once it has built every basic node.
    Private CreateBasNode As Boolean

    ''' <summary>
    ''' Number of member records read from the panel text (MemData holds 0 to this count).
    ''' </summary>
    Private ReadOnly Property MaxMemNum As Integer
        Get
            Return _MemberCount
        End Get
    End Property

    ''' <summary>
    ''' A closed section is a panel whose basic nodes close on themselves: its first and last basic
    ''' nodes are the same point.
    ''' </summary>
    Private ReadOnly Property IsClosedSection As Boolean
        Get
            Return BasicNodes IsNot Nothing AndAlso BasicNodes.Count > 2 AndAlso BasicNodes(0).IsEqual(BasicNodes(BasicNodes.Count - 1), 0.00002D)
        End Get
    End Property
End Class

''' <summary>
''' Which end of a member a thickness or vertical offset is computed for.
''' </summary>
Friend NotInheritable Class memEndPoint
    Public Shared ReadOnly Property StartPoint As String = hd.ij.ea()
    Public Const EndPoint As String = "End"
End Class
