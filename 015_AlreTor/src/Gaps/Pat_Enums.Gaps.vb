' Names of Pat_Enums that BelneRex's view model (003 MainViewModel.5) reads and no file defines.
Partial Public Module Pat_Enums
    ''' <summary>Tower shape texts (the view model keeps the shape as a String); each text is its own name.</summary>
    Public NotInheritable Class TowerShapeEnum
        Public Const Hshaped As String = "Hshaped"
    End Class
End Module
