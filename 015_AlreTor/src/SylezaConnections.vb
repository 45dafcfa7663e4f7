' Connection records for the Syleza host.

''' <summary>
''' A named connection; its field values are text as the host takes them.
''' </summary>
Public Class SylezaConnection
    Public Property Name As String

    Public Sub New(ByVal _Name As String)
        Name = _Name
    End Sub
End Class

''' <summary>
''' Bolts and gusset of a brace connection.
''' </summary>
Public Class SylezaBraceConnection
    Inherits SylezaConnection
    Public Property BoltSize As String = SylezaHelper.LBL_DASH
    Public Property BoltQuantity As String = SylezaHelper.LBL_DASH
    Public Property BoltForcedOutsideQuantity As String = SylezaHelper.LBL_DASH
    Public Property BoltDistance As String = SylezaHelper.LBL_DASH
    Public Property BoltDistanceA_Edge As String = SylezaHelper.LBL_DASH
    Public Property BoltOMQuantity As String
    Public Property BoltMTQuantity As String
    Public Property Gusset_Profile As String
    Public Property Gusset_QU As String
    Public Property Gusset_BEN As String
    Public Property Gusset_GraMode As String
    Public Property GaugeDistance1_Main As String
    Public Property GaugeDistance2_Main As String
    Public Property StaggerMode_Main As String
    Public Property GaugeDistance1_Side As String
    Public Property GaugeDistance2_Side As String
    Public Property StaggerMode_Side As String

    Public Sub New(ByVal _Name As String)
        MyBase.New(_Name)
    End Sub
End Class

''' <summary>
''' Bolts, splice plates, cover and filler of a splice connection.
''' </summary>
Public Class SylezaSpliceConnection
    Inherits SylezaConnection
    Public Property BoltSize As String
    Public Property BoltQuantity As String
    Public Property BoltDistance As String
    Public Property BoltDistanceA_Edge As String
    Public Property BoltDistanceUp As String
    Public Property GaugeQuantity As String
    Public Property GaugeDistance1 As String
    Public Property GaugeDistance2 As String
    Public Property Splice_Gap As String
    Public Property Splice_Profile As String
    Public Property Splice_Width As String
    Public Property Splice_BEN As String
    Public Property Splice_QU As String
    Public Property Splice_LGT As String
    Public Property Splice_ThckMin As String
    Public Property Splice_TKG As String
    Public Property GrindingDim As String
    Public Property Tolerance As String
    Public Property Printing As String
    Public Property Filler_ThckMin As String
    Public Property Filler_Profile As String
    Public Property Filler_Width As String
    Public Property Filler_BEN As String
    Public Property Filler_QU As String
    Public Property Cover_Profile As String
    Public Property Cover_Width As String
    Public Property Cover_BEN As String
    Public Property Cover_QU As String
    Public Property Cover_MOD As String

    Public Sub New(ByVal _Name As String)
        MyBase.New(_Name)
    End Sub
End Class
