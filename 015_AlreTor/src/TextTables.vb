' Text tables the model reads by name.

''' <summary>
''' Placeholder names of nodes, panel types, surfaces and affixes. The names say nothing of the text
''' they hold, which is hidden, so each gives no text.
''' </summary>
Friend NotInheritable Class clsStrings
    Public Const MemberSurfaceA As String = ""
    Public Const NodeA As String = ""
    Public Const NodeB As String = ""
    Public Const NodeC As String = ""
    Public Const NodeD As String = ""
    Public Const NodeE As String = ""
    Public Const NodeF As String = ""
    Public Const NodeG As String = ""
    Public Const NodeH As String = ""
    Public Const NodeI As String = ""
    Public Const NodeJ As String = ""
    Public Const NodeK As String = ""
    Public Const NodeL As String = ""
    Public Const NodeM As String = ""
    Public Const NodeN As String = ""
    Public Const NodeO As String = ""
    Public Const NodeP As String = ""
    Public Const NodeQ As String = ""
    Public Const NodeR As String = ""
    Public Const NodeS As String = ""
    Public Const NodeT As String = ""
    Public Const PanelTypeA As String = ""
    Public Const PanelTypeB As String = ""
    Public Const PanelTypeC As String = ""
    Public Const PanelTypeD As String = ""
    Public Const PanelTypeE As String = ""
    Public Const PanelTypeF As String = ""
    Public Const PanelTypeG As String = ""
    Public Const PanelTypeH As String = ""
    Public Const PanelTypeI As String = ""
    Public Const PanelTypeJ As String = ""
    Public Const PanelTypeK As String = ""
    Public Const PanelTypeL As String = ""
    Public Const PanelTypeM As String = ""
    Public Const PanelTypeN As String = ""
    Public Const PanelTypeO As String = ""
    Public Const PanelTypeP As String = ""
    Public Const PrefixA As String = ""
    Public Const PrefixB As String = ""
    Public Const PrefixC As String = ""
    Public Const PrefixD As String = ""
    Public Const PrefixE As String = ""
    Public Const SuffixA As String = ""
    Public Const SuffixB As String = ""
    Public Const SuffixC As String = ""
    Public Const SurfaceA As String = ""
    Public Const SurfaceB As String = ""
    Public Const SurfaceC As String = ""
    Public Const SurfaceD As String = ""
    Public Const SurfaceE As String = ""
    Public Const SurfaceF As String = ""
    Public Const SurfaceG As String = ""
    Public Const SurfaceH As String = ""
    Public Const SurfaceI As String = ""
    Public Const SurfaceJ As String = ""
    Public Const ViewSurfacePrefix As String = ""
End Class

''' <summary>
''' Messages of the conductor geometry calculator.
''' </summary>
Public NotInheritable Class Catenary_Msgs
    Public Const ArmMissing As String = "Arm missing."
    Public Const AsinOutOfRange As String = "Asin out of range."
    Public Const CenterInsulatorMissing As String = "Center insulator missing."
    Public Const ClearanceIndexOutOfRange As String = "Clearance index out of range."
    Public Const ClearanceMissing As String = "Clearance missing."
    Public Const DownDropOutOfRange As String = "Down drop out of range."
    Public Const InsulatorLengthInvalid As String = "Insulator length invalid."
    Public Const InvalidArrangedPoint As String = "Invalid arranged point."
    Public Const InvalidParabolaInput As String = "Invalid parabola input."
    Public Const NegativeDiscriminant As String = "Negative discriminant."
    Public Const NoGeometry As String = "No geometry."
    Public Const PanelMissing As String = "Panel missing."
    Public Const PathEmpty As String = "Path empty."
    Public Const PathNotFinite As String = "Path not finite."
    Public Const PilotInsulatorMissing As String = "Pilot insulator missing."
    Public Const PilotPointsMismatch As String = "Pilot points mismatch."
    Public Const ReferencePointsInvalid As String = "Reference points invalid."
    Public Const SamplesEmpty As String = "Samples empty."
    Public Const SamplesNotFinite As String = "Samples not finite."
    Public Const SecondPilotPointsMismatch As String = "Second pilot points mismatch."
    Public Const SideFacingDivisorZero As String = "Side facing divisor zero."
    Public Const SuspensionInsulatorMissing As String = "Suspension insulator missing."
    Public Const SuspensionPointMissing As String = "Suspension point missing."
    Public Const SwingListEmpty As String = "Swing list empty."
    Public Const SwingMissing As String = "Swing missing."
    Public Const TensionInsulatorMissing As String = "Tension insulator missing."
    Public Const TensionPointMissing As String = "Tension point missing."
    Public Const TensionPointsInvalid As String = "Tension points invalid."
    Public Const UnsupportedClearanceType As String = "Unsupported clearance type."
    Public Const UnsupportedDirection As String = "Unsupported direction."
    Public Const UnsupportedMode As String = "Unsupported mode."
    Public Const UnsupportedPilotType As String = "Unsupported pilot type."
    Public Const YInsulatorMissing As String = "Y insulator missing."
    Public Const ZeroCoefficient As String = "Zero coefficient."
    Public Const ZeroDenominator As String = "Zero denominator."
    Public Const ZeroEndStep As String = "Zero end step."
    Public Const ZeroStartStep As String = "Zero start step."
End Class

''' <summary>
''' Words, numbers, menu items and symbols used to build names and defaults of arms and clearances.
''' </summary>
Public NotInheritable Class Pat_Lang
    Public NotInheritable Class Lang_MenuItem
        Public Const C1 As String = "C1"
        Public Const C2 As String = "C2"
        Public Const CH6 As String = "CH6"
        Public Const CL4 As String = "CL4"
        Public Const CO8 As String = "CO8"
        Public Const CV3 As String = "CV3"
        Public Const CV4 As String = "CV4"
        Public Const Suspension As String = "Suspension"
        Public Const _InvalidMinLn As String = "Invalid minimum length."
        Public Const _InvalidMaxLn As String = "Invalid maximum length."
        Public Const _InvalidInslLn As String = "Invalid insulator length."
    End Class
    Public NotInheritable Class Lang_Number
        Public Const Empty As String = ""
        Public Const Condition As String = "Condition"
        Public Const Clearance As String = "Clearance {0}"
    End Class
    Public NotInheritable Class Lang_Symbol
        Public Const Underline As String = "_"
    End Class
    Public NotInheritable Class Lang_Word
        Public Const Empty As String = ""
        Public Const Left As String = "L"
        Public Const LeftShort As String = "L"
        Public Const Right As String = "R"
    End Class
End Class

''' <summary>
''' Attribute names, symmetry names and directions of the panel text definitions.
''' </summary>
Public NotInheritable Class Pat_Keywords
    Public Const Surface As String = "Surface"
    Public Const GroupNumber As String = "GroupNumber"
    Public Const DesignType As String = "DesignType"
    Public Const MemberClass As String = "MemberClass"
    Public Const TopBottomSymmetry As String = "TopBottom"
    Public Const LeftRightSymmetry As String = "LeftRight"
    Public Const FrontBackSymmetry As String = "FrontBack"
    Public Const OverallSymmetry As String = "Overall"
    Public Const EastDirection As String = "E"
    Public Const WestDirection As String = "W"
    Public Const MidDirection As String = "M"
End Class

''' <summary>
''' Unit labels, metric and imperial, plain and in brackets.
''' </summary>
Public NotInheritable Class UnitStrings
    Public Const WidthMetric As String = "mm"
    Public Const WidthImperial As String = "in"
    Public Const WidthBracketMetric As String = "(mm)"
    Public Const WidthBracketImperial As String = "(in)"
    Public Const AreaMetric As String = "mm²"
    Public Const AreaImperial As String = "in²"
    Public Const AreaBracketMetric As String = "(mm²)"
    Public Const AreaBracketImperial As String = "(in²)"
    Public Const WeightMetric As String = "kg"
    Public Const WeightImperial As String = "lb"
    Public Const WeightBracketMetric As String = "(kg)"
    Public Const WeightBracketImperial As String = "(lb)"
    Public Const LoadMetric As String = "kN"
    Public Const DistanceMetric As String = "m"
    Public Const DistanceImperial As String = "ft"
    Public Const DistMetric As String = "m"
    Public Const DistImperial As String = "ft"
    Public Const GirderMetric As String = "m"
    Public Const NoUnit As String = ""
    Public Const BracketFormat As String = "({0})"
End Class

''' <summary>
''' Messages and names of the member model, reached through one shared instance.
''' </summary>
Public NotInheritable Class Pat_Language
    Public Shared ReadOnly Property Instance As New Pat_Language()
    Public ReadOnly Property ArmTopBackmarkAlreadyAlignedMessage As String = "The arm top backmark is already aligned."
    Public ReadOnly Property ArmTopBackmarkBraceUpdateFailedMessage As String = "The braces could not be updated after the arm top backmark alignment."
    Public ReadOnly Property ArmTopBackmarkCustomTopologyMessage As String = "The member has a user topology path; the arm top backmark alignment is skipped."
    Public ReadOnly Property ArmTopBackmarkDegenerateFrontMessage As String = "The front projection of the arm top is degenerate."
    Public ReadOnly Property ArmTopBackmarkDegenerateSupportMessage As String = "The support segment is degenerate."
    Public ReadOnly Property ArmTopBackmarkInvalidArmTopMessage As String = "The arm top is not valid."
    Public ReadOnly Property ArmTopBackmarkInvalidCommitMessage As String = "The arm top backmark alignment could not be committed."
    Public ReadOnly Property ArmTopBackmarkInvalidInputMessage As String = "The input of the arm top backmark alignment is not valid."
    Public ReadOnly Property ArmTopBackmarkInvalidRequestMessage As String = "The arm top backmark alignment request is not valid."
    Public ReadOnly Property ArmTopBackmarkInvalidTransferMessage As String = "The arm top backmark could not be transferred."
    Public ReadOnly Property ArmTopBackmarkMissingProfileMessage As String = "The member has no profile with a backmark."
    Public ReadOnly Property ArmTopBackmarkMissingSupportMessage As String = "The support segment is missing."
    Public ReadOnly Property ArmTopBackmarkNoSolutionMessage As String = "No arm top backmark position solves the alignment."
    Public ReadOnly Property ArmTopBackmarkNoValidPlacementMessage As String = "No valid arm top backmark placement was found."
    Public ReadOnly Property ArmTopBackmarkNotArmTopMessage As String = "The member is not an arm top member."
    Public ReadOnly Property ArmTopBackmarkStaleSupportMessage As String = "The support segment does not belong to the member any more."
    Public ReadOnly Property ArmTopBackmarkSuccessMessage As String = "The arm top backmark was aligned."
    Public ReadOnly Property DefaultTag As String = "Default"
    Public ReadOnly Property FlangeSymmetrySideMinusMinus As String = "--"
    Public ReadOnly Property FlangeSymmetrySideMinusPlus As String = "-+"
    Public ReadOnly Property FlangeSymmetrySidePlusMinus As String = "+-"
    Public ReadOnly Property FlangeSymmetrySidePlusPlus As String = "++"
    Public ReadOnly Property SuperElevationMaterial_MemberClassName_Arm As String = "ARM"
End Class
