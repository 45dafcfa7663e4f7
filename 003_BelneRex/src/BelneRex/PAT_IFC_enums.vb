' Declares the enumerations used by IFC member processing: apply-verification results, geometry
' pass reasons, preparation modes and reference phases, dependency edge and group kinds,
' offset-input bit flags, and topology operations and ports. The file holds only values and no
' logic.
Namespace BelneRex
    Friend Enum IFCApplyVerificationStatus
        ''' <summary>
        ''' None is 0, so it is the value that any unset field of this type holds by default.
        ''' </summary>
        None = 0
        NotCompared = 1
        Verified = 2
        Mismatch = 3
    End Enum

    Friend Enum IFCGeometryPassReason
        Baseline = 0
        ClearanceProbe = 1
        Corrected = 2
        Refinement = 3
        PartialRestore = 4
        CompatibilityTrial = 5
        RecoveredFinal = 6
        Rollback = 7
        MemberTopologyReplay = 8
    End Enum

    Friend Enum IFCGeometryPreparationMode
        Unknown = 0
        FullTopology = 1
        RestoredTopologySeed = 2
    End Enum

    Friend Enum IFCGeometryReferencePhase
        RotationBefore = 0
        RotationAfter = 1
        PositionBefore = 2
        PositionAfter = 3
        ThicknessBefore = 4
        ThicknessAfter = 5
        CommonPointBefore = 6
        CommonPointAfter = 7
        HipBefore = 8
        HipAfter = 9
    End Enum

    ''' <summary>
    ''' This enum has no explicit numbers, so Full, Compare and Incremental take 0, 1 and 2 from
    ''' their order, and Full is the default.
    ''' </summary>
    Public Enum IFCIncrementalCalculationMode
        Full
        Compare
        Incremental
    End Enum

    Friend Enum IFCMemberDependencyEdgeKind
        RawConnectionTarget = 0
        SpecialSurfaceAnchor = 1
        LogicalGeometryOwner = 2
        OffsetSource = 3
        CommonArmBottom = 4
        EqualizerWorkingPoint = 5
        Other = 6
        ArmTopBackmarkTarget = 7
        SharedConnectionPoint = 8
    End Enum

    Friend Enum IFCMemberDependencyGroupKind
        SymmetryFamily = 0
        SharedWorkingPoint = 1
        CommonPoint = 2
        MergeCluster = 3
        BackToBackPair = 4
        LengthEqualizerFamily = 5
        Other = 6
    End Enum

    ''' <summary>
    ''' Each field is its own bit so fields combine with Or; for example, ThicknessStart Or AxisEnd
    ''' is 1 + 8 = 9, and All = 15 sets all four bits.
    ''' </summary>
    <Flags>
    Friend Enum IFCMemberOffsetInputFields
        None = 0
        ThicknessStart = 1
        ThicknessEnd = 2
        AxisStart = 4
        AxisEnd = 8
        All = 15
    End Enum

    Friend Enum IFCMemberTopologyOperationKind
        Merge = 0
        Divide = 1
        MoveConnection = 2
    End Enum

    Friend Enum IFCMemberTopologyPort
        Start = 0
        [End] = 1
    End Enum
End Namespace
