' Names of Pat_Enums that BelneRex's view model (003 MainViewModel.DefaultsAndCatalog) reads.
Partial Public Module Pat_Enums
    ''' <summary>Tower shape texts (the view model keeps the shape as a String); each text is its own name.</summary>
    Public NotInheritable Class TowerShapeEnum
        Public Const Hshaped As String = "Hshaped"
    End Class
End Module

' Names the BelneRex main window (003 windows) reads on Pat_Enums; texts are their own names.
Partial Public Module Pat_Enums
    Public Enum CrossArmTypes
        Left
        Right
        Back
        Front
    End Enum

    ''' <summary>Kinds of node the arm and body pickers offer; a body node (Primary, Cartesian, NodeType.Body) is the 0 every node holds.</summary>
    Public Enum NodeTypeEnum
        Primary
        Cartesian = Primary
        Insulator
        V_Insulator
        Y_Insulator
    End Enum

    Public Enum NodeType
        Body
    End Enum

    ''' <summary>The markers an unequal peak distance carries after its number (the text box's radio buttons): a space and the side, as its readers split it ("300 Left").</summary>
    Public NotInheritable Class UnequalPeak
        Public Const Left As String = " Left"
        Public Const Right As String = " Right"
    End Class

    ''' <summary>The text a removed (empty) input shows and stores.</summary>
    Public NotInheritable Class uiValueRemoved
        Public Const NoData As String = "NoData"
    End Class

    ''' <summary>Attachment kinds of the back-wall top insulators; ArmClrEnum has the same members and values.</summary>
    Public Enum BWTOPEnum
        BWTOPSpanInsulator
        BWTOPVInsulator
        BWTOPYInsulator
    End Enum

    Public Enum ArmClrEnum
        BWTOPSpanInsulator
        BWTOPVInsulator
        BWTOPYInsulator
    End Enum
End Module
