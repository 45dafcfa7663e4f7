Imports KeyCabinet
Imports Serilog
Imports System.Runtime.CompilerServices

Namespace BelneRex
Module GlobalProperties
    Public Property VM As MainViewModel

    Public Property KEYCABINETCLIENTCONNECTION As KeyCabinetClient
    Public Property LICENSEPLAN As String


    ''' <summary>
    ''' Wrapper to extend the log output with the corresponding ClassName
    ''' </summary>
    Public Function TLOG(<CallerMemberName> Optional ClassName As String = "") As ILogger
        ' CallerMemberName fills this with the calling method or property name, not its class,
        ' unless passed explicitly.
        Return Log.ForContext("ClassName", ClassName)
    End Function

End Module
End Namespace
