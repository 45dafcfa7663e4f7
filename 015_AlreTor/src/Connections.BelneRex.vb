' Names of the member connections that BelneRex's connection builder (003) reads.

Partial Public Class IFCMemConnect
    ''' <summary>The connected member as BelneRex names it: its panel (node) and its member number (beam).</summary>
    Public ReadOnly Property ConnNodeId As String
        Get
            Return PanelID
        End Get
    End Property
    Public ReadOnly Property BeamId As String
        Get
            Return MemberNum
        End Get
    End Property
End Class

Partial Public Class IFCMemberConnectionReference
    Public ReadOnly Property ConnNodeId As String
        Get
            Return PanelID
        End Get
    End Property
    Public ReadOnly Property BeamId As String
        Get
            Return MemberNum
        End Get
    End Property
    ''' <summary>Topology node id of the connected member, where the connection was made from one (else Nothing).</summary>
    Public Property ConnectedBeamID As String
End Class
