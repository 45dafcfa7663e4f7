' Data types that describe edits to member topology. An operation has a kind and a group ID and
' lists its symmetry transforms. Each transform names source, result and participant member nodes
' and may carry a connection offset. A node identifies a member by panel ID, member number and
' endpoint port.
Namespace MemberTopology
Class MemberNode

#Region "Properties"

    Public Property NodeID As String

    Public Property PanelID As String

    Public Property MemberNum As String

    Public Property Name As String

    Public Property EndpointPort As String

#End Region

End Class

Class SymmetryTransform

#Region "Properties"

    Public Property SymmetryLane As String

    Public Property SymmetryGroupID As String

    Public Property Sources As New List(Of MemberNode)

    Public Property Results As New List(Of MemberNode)

    Public Property Participants As New List(Of MemberNode)

    ''' <summary>
    ''' Can stay Nothing when a transform moves no connection.
    ''' </summary>
    Public Property MoveConnection As ConnectionOffset

#End Region

End Class

Class ConnectionOffset

    Public Property AbsoluteOffsetFromOriginalMillimeters As Decimal

End Class

Class TopologyOperation

#Region "Properties"

    Public Property Kind As String

    Public Property OperationGroupID As String

    Public Property Transforms As New List(Of SymmetryTransform)

#End Region

End Class
End Namespace
