' Members of Pat_Arm.Clearance that the output program (010) reads.
Partial Public Class Pat_Arm
    Partial Public Class Clearance
        ''' <summary>A tapped clearance is left out of the string and insulator sheets (010 Tower.ClearanceSheets).</summary>
        Public Property Tapped As Boolean

        ''' <summary>
        ''' True when the clearance holds a tension string: its front or back tension insulator has
        ''' a length (maximum length plus added links, as the tension sheet writes it).
        ''' </summary>
        Public ReadOnly Property HasTension As Boolean
            Get
                Return HasLength(TensionFrontInsulator) OrElse HasLength(TensionBackInsulator)
            End Get
        End Property

        Private Shared Function HasLength(insulator As Insulator) As Boolean
            Return insulator IsNot Nothing AndAlso insulator.MaxInsulatorLength + insulator.AddlInsulatorLinks > 0
        End Function
    End Class

    ' Default texts of BelneRex's view model (003 MainViewModel.DefaultsAndCatalog) for its clearance tower type and its
    ' dimension type, both String settings; each text is its own name, as the other setting names.
    Public NotInheritable Class clearance_tower_type
        Public Const Normal As String = "Normal"
    End Class

    Public NotInheritable Class eDim_Override
        Public Const ByLine As String = "ByLine"
    End Class
End Class
