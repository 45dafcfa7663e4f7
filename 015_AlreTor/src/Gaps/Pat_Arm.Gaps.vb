' Members of Pat_Arm.Clearance that the output program (010) reads and no file defines.
Partial Public Class Pat_Arm
    Partial Public Class Clearance
        ''' <summary>A tapped clearance is left out of the string and insulator sheets (010 Tower.7).</summary>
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
End Class
