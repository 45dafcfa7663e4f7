''' <summary>
''' SpanAttachment is 0, so an unset role means SpanAttachment.
''' </summary>
Public Enum ConductorPointRole
    SpanAttachment
    LocalJumper
    ' Role the BelneRex main window tests for (003 windows); the calculator gives it to no sample.
    WireCenter
End Enum
