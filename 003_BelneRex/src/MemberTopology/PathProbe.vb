' One probe's source and target paths, whether its create, delete and rename steps worked, and any
' error text.
Namespace MemberTopology
Friend Class PathProbe
    Property ProbeName As String
    Property SourcePath As String
    Property TargetPath As String
    Property CreateSucceeded As Boolean
    Property DeleteSucceeded As Boolean
    Property RenameSucceeded As Boolean
    Property ErrorMessage As String
End Class
End Namespace
