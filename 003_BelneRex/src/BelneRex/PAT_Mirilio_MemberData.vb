' Declares the status enums for saving and loading Mirilio model input, plus bit flags that name
' member input fields.
Namespace BelneRex
Friend Enum SaveOutcomeEnum
    Unknown
    Success
    StageSaveFailed
    TargetWriteBlocked
    ExtensionBlocked
    CreatedThenMissing
End Enum

Friend Enum MirilioModelInputLoadStatus
    Missing
    Loaded
    Malformed
    UnsupportedVersion
End Enum

''' <summary>
''' All = 255 is the eight single-bit fields from 1 through 128 combined.
''' </summary>
<Flags>
Friend Enum MirilioMemberInputFields
    None = 0
    FlangeDirection = 1
    SectionProfile = 2
    ThicknessOffsets = 4
    AxisOffsets = 8
    BackmarkEnabled = 16
    FlangeABSwapped = 32
    HorizontalFlangeDown = 64
    HiddenInViewer = 128
    All = 255
End Enum


End Namespace
