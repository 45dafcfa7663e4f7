''' <summary>
''' Possible results of an arm-top backmark alignment; an unset value defaults to InvalidInput, the
''' zero member.
''' </summary>
Public Enum ArmTopBackmarkAlignmentOutcome
    InvalidInput
    Succeeded
    AlreadyAligned
    NotArmTop
    CustomTopologySkipped
    MissingProfile
    MissingSupportSegment
    DegenerateSupportSegment
    InvalidArmTopGeometry
    DegenerateFrontProjection
    NoSolution
    CommitValidationFailed
End Enum
