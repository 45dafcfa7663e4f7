''' <summary>
''' Suspension sources are 0 to 2 and Tension sources 3 to 7.
''' </summary>
Public Enum ConductorGeometrySource
    SuspensionIString
    SuspensionVString
    SuspensionYString
    TensionFrontAttachment
    TensionBackAttachment
    TensionJumper
    TensionPilot
    TensionSupportPoint
    ' A panel's phase-1 clearance node taken as a sample (003 ConductorPanelClearanceHelper).
    TowerClearance1P
End Enum
