' Nested class f stores two names, and its checks report whether a node exists and its Name equals
' Hj or HK.
Partial Public Class Pat_Panel

    Inherits PanelsInfo


    Partial Friend NotInheritable Class f
        Public Hj As String
        Public HK As String

        Friend Function MatchesFirstName(ByVal node As Pat_Node) As Boolean
            Return node IsNot Nothing AndAlso node.Name = Hj
        End Function

        Friend Function MatchesSecondName(ByVal node As Pat_Node) As Boolean
            Return node IsNot Nothing AndAlso node.Name = HK
        End Function
    End Class


End Class
