Imports System.Management
Imports System.Security.Cryptography
Imports System.Text

Namespace KeyCabinet
''' <summary>
''' This machine's code: GetDecryptedSystemCode is the plain hardware text (processor id and board
''' serial from WMI, or the machine name where WMI is missing); Get is its SHA-256 in hex, the
''' request code a licence is bound to.
''' </summary>
Friend NotInheritable Class ComputerIdentifier
    Private Sub New()
    End Sub

    Friend Shared Function [Get]() As String
        Using sha = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(GetDecryptedSystemCode()))).Replace("-", String.Empty)
        End Using
    End Function

    Friend Shared Function GetDecryptedSystemCode() As String
        Try
            Return ReadWmi("Win32_Processor", "ProcessorId") & "-" & ReadWmi("Win32_BaseBoard", "SerialNumber")
        Catch ex As Exception
            Return Environment.MachineName
        End Try
    End Function

    Private Shared Function ReadWmi(wmiClass As String, wmiProperty As String) As String
        Using searcher As New ManagementObjectSearcher("SELECT " & wmiProperty & " FROM " & wmiClass)
            For Each item As ManagementObject In searcher.Get()
                Return Convert.ToString(item(wmiProperty)).Trim()
            Next
        End Using
        Return String.Empty
    End Function
End Class
End Namespace
