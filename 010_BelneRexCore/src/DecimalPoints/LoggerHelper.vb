Imports System.Runtime.CompilerServices
Imports Serilog

Namespace DecimalPoints
Friend Module LoggerHelper
    ''' <summary>
    ''' When the argument is omitted, the compiler passes the calling member's name, not the type
    ''' name.
    ''' </summary>
    Public Function CreateLogger(<CallerMemberName> Optional ClassName As String = "") As ILogger
        Return Log.ForContext(Resources.StringTable.GetCachedString1081(), ClassName)
    End Function

End Module
End Namespace
