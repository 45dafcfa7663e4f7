''' <summary>
''' Ways to anchor a special surface point, visible only inside this assembly; Node is the zero
''' default.
''' </summary>
Friend Enum SpecialSurfacePointAnchorKind
    Node
    MemberRatio
    CrossPoint
    MidPoint
End Enum
