' Makes sure the bolt parameter lookup file exists on disk. The first time the file is missing, it
' copies the file from a resource embedded in the executing assembly.
Imports System.IO
Imports System.Reflection

Namespace BoltExport
    Friend NotInheritable Class BoltParameterFile

        ' Path to compiled lookup-table
        Friend Const DefaultFilePath As String = "C:\AlviRex\BelneRex\BoltParameters.tglb"

        Friend Shared Sub EnsureFileExists(Optional filePath As String = DefaultFilePath)
            If Not File.Exists(filePath) Then
                ' The parent folder is created first, and a relative path resolves against the
                ' current directory.
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(filePath)))
                Using resourceStream = Assembly.GetExecutingAssembly().GetManifestResourceStream(Resources2.ResourceStrings.aMh())
                    ' A missing resource throws before any file is created.
                    If resourceStream Is Nothing Then Throw New InvalidDataException(Resources2.ResourceStrings.aMI())
                    ' CreateNew throws if the file appeared after the existence check, so an
                    ' existing file is never overwritten.
                    Using targetStream As New FileStream(filePath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                        resourceStream.CopyTo(targetStream)
                    End Using
                End Using
            End If
        End Sub

    End Class
End Namespace
