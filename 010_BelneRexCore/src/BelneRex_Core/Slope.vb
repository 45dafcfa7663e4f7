' Holds one slope's widths, elevations and panels, with helpers for the Y width at an elevation
' and the X-plane centroid height.
Imports Resources

Namespace BelneRex_Core
Public Class Slope
    Public slopeName As String = StringTable.GetText0()

    Public BaseWidthX As Double
    Public TopWidthX As Double
    Public BaseWidthY As Double
    Public TopWidthY As Double
    Public BaseElev As Double
    Public TopElev As Double
    Public SlopeHt As Double
    Public nPanels As Integer
    Public panels As New List(Of BelneRex_Core.Panel)
    Private mShape As String
    ''' <summary>
    ''' Returns the set shape if there is one, otherwise one of two texts chosen by whether the base
    ''' widths agree within 0.00002; setting Nothing restores the derived value.
    ''' </summary>
    Public Property Shape As String
        Get
            If mShape IsNot Nothing Then Return mShape
            Return If(AlreTor.Pat_Math.EqualApprox(CDec(BaseWidthX), CDec(BaseWidthY), 0.00002D), StringTable.CachedText487(), StringTable.CachedText471())
        End Get
        Set(value As String)
            mShape = value
        End Set
    End Property
    Public CG As Double

    Public ExtnPrimPoint As Boolean
    Public WindCorner As String = StringTable.GetText0()
    Public IsExtensionRow As Boolean
    Public ExtensionRowIndex As Integer
    Public IsLegCombination As Boolean
    Public IsTerminalLegCombination As Boolean
    Public HasCommonLegCombinationBottom As Boolean
    Public TreatAsBodyExtensionOutput As Boolean
    Public CommonBottomElevation As Double
    Public CommonBottomWidthX As Double
    Public CommonBottomWidthY As Double
    'New 11/05/2010
    Function GetYValue(ByVal z As Decimal) As Decimal
        Try
            ' Example: elevations 0 and 10 with Y widths 6 and 4 give 5 at z 5. Equal elevations
            ' give an infinite or NaN Double that CDec rejects, so 0 is returned.
            GetYValue = CDec((CDbl(z) - BaseElev) * (TopWidthY - BaseWidthY) / (TopElev - BaseElev) + BaseWidthY)
        Catch ex As Exception
            GetYValue = 0
        End Try
    End Function
    Sub ComputeCG()
        ' Example: X widths 4 and 2 over height 3 give 3×8/18 ≈ 1.333.
        CG = (BaseWidthX + 2 * TopWidthX) * SlopeHt / (3 * (BaseWidthX + TopWidthX))
    End Sub
End Class
End Namespace
