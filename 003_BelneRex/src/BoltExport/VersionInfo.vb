' Holds two version strings as compile-time constants.
Namespace BoltExport
    Friend Class VersionInfo
        Friend Const ToolVersion As String = "6.6.4.0"
        Friend Const LibraryVersion As String = "4.1.0.0"
    End Class
End Namespace
