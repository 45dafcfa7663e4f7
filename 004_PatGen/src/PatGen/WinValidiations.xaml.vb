' Declares the WinValidiations class in the PatGen namespace with no members of its own.
Namespace PatGen
Public Class WinValidiations

End Class
End Namespace
