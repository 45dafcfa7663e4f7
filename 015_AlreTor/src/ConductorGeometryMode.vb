''' <summary>
''' Conductor geometry is either Suspension or Tension; an unset value defaults to Suspension.
''' </summary>
Public Enum ConductorGeometryMode
    Suspension
    Tension
End Enum
