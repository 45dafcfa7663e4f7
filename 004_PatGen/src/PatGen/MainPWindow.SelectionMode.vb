' Defines the main ribbon window's private selection states: none, or single or multiple nodes or
' members.
Imports Fluent

Namespace PatGen
Partial Public Class MainPWindow
    Inherits RibbonWindow
#Region "UI"
    Private Enum SelectionModeEnum
        ''' <summary>
        ''' As the first member, None is zero and the enum's default value.
        ''' </summary>
        None
        SingleNode
        MultiNode
        SingleMember
        MultiMember
    End Enum
#End Region
End Class
End Namespace
