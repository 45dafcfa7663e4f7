''' <summary>
''' Carries the name and dimensions of an angle profile; the four subclasses below add no members,
''' so only their type tells the profile kinds apart.
''' </summary>
Public Class IFCProfileShape
    Public Property ProfileName As String
    Public Property WidthA As Double
    Public Property WidthB As Double
    Public Property Thickness As Double
    Public Property FilletRadius As Double
    Public Property EdgeRadius As Double
    Public Property LegSlope As Double
End Class

Public Class LShapedProfile
    Inherits IFCProfileShape
End Class

Public Class DLShapedProfile
    Inherits IFCProfileShape
End Class

Public Class STLShapedProfile
    Inherits IFCProfileShape
End Class

Public Class QLShapedProfile
    Inherits IFCProfileShape
End Class
