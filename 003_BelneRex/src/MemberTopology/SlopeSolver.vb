Imports AlreTor

Namespace MemberTopology
''' <summary>
''' MainWindow.InsulatorChain.vb CalculateClearanceAngles calls it: the
''' body node an arm's clearance line aims at, and the projection the arm lacks when that line is
''' steeper than the last rigid-string angle allows.
''' </summary>
Friend NotInheritable Class SlopeSolver
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The highest real node of the body panel on the arm's side (Right/Back: the positive side,
    ''' Left/Front: the negative side), measured along Y for a panel in the long direction, else X.
    ''' The first such node in the panel's order wins; Nothing when there is none.
    ''' </summary>
    Friend Shared Function FindFirstNode(panelType As String, isLongDirection As Boolean, symb As String, allNodes As IEnumerable(Of Pat_Node)) As Pat_Node
        Dim positiveSide As Boolean = String.Equals(symb, "Right", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(symb, "Back", StringComparison.OrdinalIgnoreCase)
        Dim onSide = If(allNodes, Enumerable.Empty(Of Pat_Node)()).
            Where(Function(n) n IsNot Nothing AndAlso Not n.IsGhost).
            Where(Function(n) If(positiveSide, 1D, -1D) * If(isLongDirection, n.y, n.x) > 0D).ToList()
        If onSide.Count = 0 Then Return Nothing
        Dim top As Decimal = onSide.Max(Function(n) n.z)
        Return onSide.First(Function(n) n.z = top)
    End Function

    ''' <summary>
    ''' The arm's current projection beyond the body node and the projection that would bring the
    ''' line from the start point to the opposite point within lastRsAngle of the vertical; Nothing
    ''' when nothing is missing.
    ''' </summary>
    Friend Shared Function TryBuildCandidate(startSide As Double, startHeight As Double, oppositeSide As Double, oppositeHeight As Double,
                                             bodyNodeSide As Double, topWidth As Decimal, lastRsAngle As Decimal, symb As String) As ProjectionState
        Dim allowedOffset As Double = Math.Abs(oppositeHeight - startHeight) * Math.Tan(Pat_Math.ToRad(CDbl(lastRsAngle)))
        Dim missing As Double = Math.Abs(oppositeSide - startSide) - allowedOffset
        If missing <= 0 Then Return Nothing
        Dim current As Double = Math.Abs(startSide - bodyNodeSide)
        Return New ProjectionState(symb, CDec(Math.Round(current, 2)), CDec(Math.Round(current + missing, 2)))
    End Function
End Class

''' <summary>
''' MainWindow.OutputProcess.vb shows it when the output program fails: the text of a
''' failed run for the user.
''' </summary>
Friend NotInheritable Class ErrorMessages
    Private Sub New()
    End Sub

    ''' <summary>The program's error output, trimmed.</summary>
    Friend Shared Function Describe(log As String) As String
        Return If(log, String.Empty).Trim()
    End Function

    ''' <summary>The exception's message and those of its inner exceptions, one a line, indented by depth.</summary>
    Friend Shared Function Describe(ex As Exception, depth As Integer) As String
        If ex Is Nothing Then Return String.Empty
        Dim text As String = New String(" "c, 2 * depth) & ex.Message
        If ex.InnerException Is Nothing Then Return text
        Return text & Environment.NewLine & Describe(ex.InnerException, depth + 1)
    End Function
End Class
End Namespace
