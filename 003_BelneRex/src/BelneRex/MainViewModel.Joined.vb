Namespace BelneRex
''' <summary>
''' Members of MainViewModel that MainWindow uses and no piece of the first commit defines (written
''' for this build from the callers).
''' </summary>
Partial Public Class MainViewModel

    ' Plane and panel type names MainWindow compares the panels with.
    Public Const CrossArmLeft As String = "CrossArmLeft"
    Public Const CrossArmRight As String = "CrossArmRight"
    Public Const CrossArmFront As String = "CrossArmFront"
    Public Const CrossArmBack As String = "CrossArmBack"
    Public Const BSegment As String = "BSegment"
    Public Const PYLON As String = "Pylon"

    Public NotInheritable Class bodyPanel
        Private Sub New()
        End Sub
        Public Const PBPS As String = "PBPS"
    End Class

    ''' <summary>Name prefix and tag of the temporary node markers of a body-node pick.</summary>
    Public ReadOnly Property TempBodyNodeName As String = "TempBodyNode_"
    Public ReadOnly Property TempBodyNodeTag As String = "BelneRex.TempBodyNode"

    ''' <summary>The design workbook whose Mirilio inputs are open (closed on New, Open and Close).</summary>
    Public Property DesignWorkbookName As String = String.Empty

    ''' <summary>
    ''' Recomputes the slope angles of every slope from its bottom and top web sizes over the height
    ''' it uses: web thickness gives the transverse angle, web length the longitudinal one (degrees).
    ''' </summary>
    Public Sub CalculateSlops()
        For Each slope In SlopesList
            If slope Is Nothing OrElse slope.UsedHeight <= 0 Then Continue For
            slope.TranSlopeAngle = CDec(Math.Atan2((slope.BottomWebThickness - slope.TopWebThickness) / 2, CDbl(slope.UsedHeight)) * 180 / Math.PI)
            slope.LongSlopeAngle = CDec(Math.Atan2((slope.BottomWebLength - slope.TopWebLength) / 2, CDbl(slope.UsedHeight)) * 180 / Math.PI)
        Next
    End Sub
End Class
End Namespace
