' Plain data about the running host and the save target path and its directory, with no logic of
' its own; every property stays Nothing or False until a caller sets it.
Namespace MemberTopology
Friend Class EnvironmentInfo
    Property AppVersion As String
    Property WindowsVersion As String
    Property ProcessBitness As String
    Property ExcelVersion As String
    Property ExcelBuild As String
    Property TargetPath As String
    Property TargetDirectory As String
    Property TargetDirectoryExists As Boolean
    Property DriveType As String
    Property IsUncPath As Boolean
    Property IsOneDrivePath As Boolean
    Property IsDesktopPath As Boolean
    Property IsDocumentsPath As Boolean
End Class
End Namespace
