' Checks a clearance's insulator settings and turns arm nodes into plan-scale points and segments.
' ValidateClearance gathers every failed rule into a list of messages, so an empty list means the
' clearance passed. ToScaledNode and BuildInsulatorLine both multiply node coordinates by 1000 and
' round to six decimals, so points built by either method compare equal for the same node.
Imports ClosedXML.Excel
Imports DecimalPoints
Imports Resources
Imports AlreTor

Namespace BelneRex_Core
Partial Public Class Tower

#Region "Validation"
    ''' <summary>
    ''' Every check runs, even after one fails. withPilot chooses between the jumper depth rule and
    ''' the pilot insulator rules.
    ''' </summary>
    Friend Shared Function ValidateClearance(clearance As AlreTor.Pat_Arm.Clearance, withPilot As Boolean) As List(Of String)
        Dim errors As New List(Of String)
        Dim frontInsulator As AlreTor.Pat_Arm.Clearance.Insulator = clearance.TensionFrontInsulator
        Dim backInsulator As AlreTor.Pat_Arm.Clearance.Insulator = clearance.TensionBackInsulator
        ' A missing front or back insulator adds a single error and skips the paired comparisons
        ' that would dereference it. The jumper and pilot checks below still run.
        If frontInsulator Is Nothing OrElse backInsulator Is Nothing Then
            errors.Add(StringTable.GetCachedString969())
        Else
            ' Lengths must be strictly positive, while the width and drop distance checks further
            ' down only reject negatives, so zero is allowed there.
            If frontInsulator.MaxInsulatorLength <= 0 OrElse backInsulator.MaxInsulatorLength <= 0 Then
                errors.Add(StringTable.GetCachedString970())
            End If

            ' The pair must match exactly even when each value is valid alone. Lengths of 0 and 5
            ' raise both this error and the one above.
            If frontInsulator.MaxInsulatorLength <> backInsulator.MaxInsulatorLength Then
                errors.Add(StringTable.GetCachedString971())
            End If

            If frontInsulator.StrainPlateWidth < 0 OrElse backInsulator.StrainPlateWidth < 0 Then
                errors.Add(StringTable.GetCachedString972())
            End If

            If frontInsulator.StrainPlateWidth <> backInsulator.StrainPlateWidth Then
                errors.Add(StringTable.GetCachedString973())
            End If

            If frontInsulator.DeviationAngle <> backInsulator.DeviationAngle Then
                errors.Add(StringTable.GetCachedString974())
            End If

            If frontInsulator.DownDropDistance < 0 OrElse backInsulator.DownDropDistance < 0 Then
                errors.Add(StringTable.GetCachedString975())
            End If

            If frontInsulator.DownDropDistance <> backInsulator.DownDropDistance OrElse frontInsulator.DownDropAngle <> backInsulator.DownDropAngle Then
                errors.Add(StringTable.GetCachedString976())
            End If

            ' Any nonzero additional link count on either side is rejected.
            If frontInsulator.AddlInsulatorLinks <> 0 OrElse backInsulator.AddlInsulatorLinks <> 0 Then
                errors.Add(StringTable.GetCachedString977())
            End If
        End If
        If Not withPilot AndAlso clearance.JumperDepth <= 0 Then
            errors.Add(StringTable.GetCachedString978())
        End If
        If withPilot Then
            If Not clearance.HasPilot Then
                errors.Add(StringTable.GetCachedString980())
            End If
            If clearance.ClearanceType <> AlreTor.Pat_Enums.ClearanceTypeEnum.Vstring Then
                errors.Add(StringTable.GetCachedString981())
            End If
            Dim pilotInsulator As AlreTor.Pat_Arm.Clearance.Insulator = clearance.PilotInsulator
            ' OrElse stops at a null pilot before its fields are read. A hangar length of zero
            ' passes, but the maximum length must be positive.
            If pilotInsulator Is Nothing OrElse pilotInsulator.HangarLength < 0 OrElse pilotInsulator.MaxInsulatorLength <= 0 Then
                errors.Add(StringTable.GetCachedString982())
            Else
                ' The link count is checked only for a pilot insulator that passed the rules
                ' above.
                If pilotInsulator.AddlInsulatorLinks <> 0 Then
                    errors.Add(StringTable.GetCachedString983())
                End If
            End If
        End If
        Return errors
    End Function
#End Region

#Region "Show Details"
    ''' <summary>
    ''' With Math.Round's default midpoint-to-even rounding, X = 1.2345678 scales to 1234.5678,
    ''' which six decimals leave unchanged.
    ''' </summary>
    Friend Shared Function ToScaledNode(node As AlreTor.Pat_Node) As DecimalPoint
        Const decimals As Integer = 6
        Const scale As Decimal = 1000
        Return New DecimalPoint(Math.Round(node.X * scale, decimals), Math.Round(node.Y * scale, decimals))
    End Function

    ''' <summary>
    ''' Runs from BasicNodes(2) to the node that GetArmEndNode returns. A missing or ghost node
    ''' gives Nothing instead of a segment.
    ''' </summary>
    Private Shared Function BuildInsulatorLine(arm As AlreTor.Pat_Arm, isPositiveSide As Boolean) As PlanSegment
        Dim attachNode As AlreTor.Pat_Node = arm.BasicNodes(2)
        Dim endNode As AlreTor.Pat_Node = GetArmEndNode(arm, False)
        If attachNode Is Nothing OrElse endNode Is Nothing OrElse attachNode.IsGhost OrElse endNode.IsGhost Then
            Return Nothing
        End If
        Dim sign As Decimal = If(isPositiveSide, 1D, -1D)
        ' Y is taken as an absolute value and then given the chosen sign, so the line lands on the
        ' requested side. Y = -0.75 gives 750 on the positive side and -750 on the other.
        Dim startPoint As DecimalPoint = New DecimalPoint(Math.Round(attachNode.X * 1000, 6), sign * Math.Round(Math.Abs(attachNode.Y) * 1000, 6))
        Dim finishPoint As DecimalPoint = New DecimalPoint(Math.Round(endNode.X * 1000, 6), sign * Math.Round(Math.Abs(endNode.Y) * 1000, 6))
        ' Ends that coincide after rounding would make a zero-length segment, so Nothing is
        ' returned instead.
        If startPoint.X = finishPoint.X AndAlso startPoint.Y = finishPoint.Y Then
            Return Nothing
        End If
        Return New PlanSegment(startPoint, finishPoint)
    End Function

    Private Const MaxLoadLimit As Decimal = 55000D
    Private Const MinLoadLimit As Decimal = 5000D
    Private Const WindLimit As Decimal = 50000D
    Private Const AngleLimit As Decimal = 45D
    Private Const HeightLimit As Decimal = 200D

#End Region

    ''' <summary>
    ''' Groups one arm's clearance data with its panel, side label and SourceOrder value.
    ''' </summary>
    Private Structure ClearanceEntry

        Public Property SourceOrder As Integer
        Public Property Panel As Panel
        Public Property Arm As AlreTor.Pat_Arm
        Public Property Side As String
        Public Property ClearanceData As AlreTor.Pat_Arm.ClearanceData

    End Structure

End Class
End Namespace
