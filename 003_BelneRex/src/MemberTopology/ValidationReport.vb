' Collects validation results as two ordered lists of header-and-message pairs, one for errors and
' one for warnings. The lists themselves are returned, so callers add entries directly. HasErrors
' and HasWarnings read the current counts.
Namespace MemberTopology
Friend NotInheritable Class ValidationReport
    ''' <summary>
    ''' Duplicate headers are allowed, so one header can appear once from each validation pass.
    ''' </summary>
    Private errorList As New List(Of KeyValuePair(Of String, String))()
    Private warningList As New List(Of KeyValuePair(Of String, String))()

    Friend ReadOnly Property ErrorCategories As List(Of KeyValuePair(Of String, String))
        Get
            Return errorList
        End Get
    End Property

    Friend ReadOnly Property WarningCategories As List(Of KeyValuePair(Of String, String))
        Get
            Return warningList
        End Get
    End Property

    Friend ReadOnly Property HasErrors As Boolean
        Get
            Return ErrorCategories.Count > 0
        End Get
    End Property

    Friend ReadOnly Property HasWarnings As Boolean
        Get
            Return WarningCategories.Count > 0
        End Get
    End Property
End Class
End Namespace
