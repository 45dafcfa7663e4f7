''' <summary>
''' Kinds of source for a view point, visible only inside this assembly; an unset value reads as
''' Node.
''' </summary>
Friend Enum PatViewPointSourceKind
    Node
    MidPoint
    CrossPoint
End Enum
