Namespace DecimalPoints
''' <summary>
''' DrawingWriter.WriteDrawing writes every ClearanceResult that is not a ClearanceSpec as an
''' ArmDrawing. DescribeArm needs PlanOrigin, FrontPlanPoint, BackPlanPoint and at least one swing,
''' because it takes the largest swing radius.
''' </summary>
Friend NotInheritable Class ArmDrawing
    Inherits ClearanceResult

    ''' <summary>
    ''' The context is written quoted, and QuoteText rejects null.
    ''' </summary>
    Friend Sub New(context As String)
        MyBase.New(context)
    End Sub

    ''' <summary>Gets or sets the source AlreTor arm.</summary>
    ''' <value>The source arm.</value>
    Friend Property SourceArm As AlreTor.Pat_Arm
    ''' <summary>Gets or sets the source panel.</summary>
    Friend Property SourcePanel As BelneRex_Core.Panel
    ''' <summary>Gets or sets the source placement data.</summary>
    ''' <value>The source placement.</value>
    Friend Property SourcePlacement As AlreTor.Pat_Arm.ClearanceData

    ''' <summary> Gets or sets the side of the structure.</summary>
    Friend Property Side As String

    ''' <summary>
    ''' The plan points are relative to PlanOrigin, which DescribeArm adds before writing.
    ''' ElevationPoint is written unchanged.
    ''' </summary>
    Friend Property PlanOrigin As DecimalPoint
    Friend Property FrontPlanPoint As DecimalPoint
    Friend Property BackPlanPoint As DecimalPoint
    Friend Property PilotPlanPoint As DecimalPoint
    Friend Property ElevationPoint As DecimalPoint

    ''' <summary>
    ''' DescribeArm offsets the front and back plan planes by PlanOrigin, but not the tower and arm
    ''' planes.
    ''' </summary>
    Friend Property FrontPlanPlane As PlanSegment
    Friend Property BackPlanPlane As PlanSegment
    Friend Property TowerPlane As PlanSegment
    Friend Property ArmBottomPlane As PlanSegment
    Friend Property ArmTopPlane As PlanSegment

    ''' <summary>Gets or sets the width of the strain plate.</summary>
    ''' <value>The width.</value>
    Friend Property StrainPlateWidth As Decimal

    ''' <summary>The jumper wire deviation, in radians.</summary>
    Friend Property DeviationRadians As Decimal

    ''' <summary>The overall length of the insulator assembly.</summary>
    Friend Property InsulatorLength As Decimal

    ''' <summary>Gets or sets the downward drop of the conductor clip.</summary>
    Friend Property DownDrop As Decimal

    Friend Property JumperDepth As Decimal

    ''' <summary>Gets or sets the type of the bundle.</summary>
    Friend Property BundleType As String

    ''' <summary>Gets or sets the spacing across the bundle or within the bundlette.</summary>
    Friend Property Spacing As Decimal?

    ''' <summary>Gets or sets the spacing between bundlettes within a bundle.</summary>
    Friend Property WidthSpacing As Decimal?

    ''' <summary>Gets or sets the swing positions of the insulator.</summary>
    Friend Property Swings As IReadOnlyList(Of SwingPoint)

    ''' <summary>Gets or sets the pilot count.</summary>
    Friend Property PilotCount As Integer
    ''' <summary>Gets or sets the height, in plan, of the pilot centerline.</summary>
    Friend Property PilotHanger As Decimal
    ''' <summary>Gets or sets the horizontal length of the pilot centerline.</summary>
    Friend Property PilotLength As Decimal

End Class
End Namespace
