''' <summary>
''' A conductor point is either a span attachment or a local jumper; SpanAttachment is the zero
''' default.
''' </summary>
Public Enum ConductorPointRole
    SpanAttachment
    LocalJumper
End Enum
