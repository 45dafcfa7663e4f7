' Nests enums in Pat_IFC_Member; the two private ones are usable only inside the class, while
' Flange is public.
Partial Public Class Pat_IFC_Member
    Inherits Pat_Member

    Private Enum ArmTopBackmarkEvaluationOutcome As Integer
        Succeeded = 0
        InvalidMaterialization = 1
        DegenerateFrontProjection = 2
    End Enum

    Private Enum CrossarmOffsetDriveAxis As Integer
        None = 0
        X = 1
        Y = 2
        Z = 3
    End Enum

    ''' <summary>
    ''' Members get implicit values 0 through 5, so an unset Flange defaults to Leg, not None.
    ''' </summary>
    Public Enum Flange
        Leg
        ITPI
        ITPO
        OTPI
        OTPO
        None
    End Enum

End Class
