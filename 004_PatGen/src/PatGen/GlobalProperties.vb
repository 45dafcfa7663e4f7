' Provides a shared helper that returns Serilog loggers tagged with a ClassName context property.
Imports System.Runtime.CompilerServices

Namespace PatGen
Module GlobalProperties
    ''' <summary>
    ''' When the argument is omitted, CallerMemberName supplies the calling method or property name,
    ''' not the class name.
    ''' </summary>
    Public Function PLog(<CallerMemberName>
                         Optional ClassName As String = "") As Serilog.ILogger
        Return Serilog.Log.ForContext("ClassName", ClassName)
    End Function

End Module
End Namespace
