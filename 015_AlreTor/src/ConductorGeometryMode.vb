''' <summary>
''' Suspension is 0, so an unset mode falls back to Suspension.
''' </summary>
Public Enum ConductorGeometryMode
    Suspension
    Tension
    ' Modes the BelneRex main window asks for (003 windows); the calculator rejects them as unsupported.
    Auto
    AutoSelect
    [Default]
    HangarToHangar
    Match
    SingleBundle
    SingleSwing
End Enum
