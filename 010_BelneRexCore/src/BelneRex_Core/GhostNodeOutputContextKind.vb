' Declares an assembly-internal enumeration of eleven output context values.
Namespace BelneRex_Core
Friend Enum GhostNodeOutputContextKind
    ''' <summary>
    ''' Body is zero, so an unassigned variable of this type reads as Body.
    ''' </summary>
    Body
    LeftIP
    RightIP
    LeftArm
    RightArm
    BackArm
    FrontArm
    LeftIPArm
    RightIPArm
    BackIPArm
    FrontIPArm
End Enum
End Namespace
