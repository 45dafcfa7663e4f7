Namespace RuleCatalog
Friend NotInheritable Class ProgressReport
    ''' <summary>
    ''' Describes one bounded pass in the export-time geometry-preparation pipeline:
    ''' - The reason for this pass attempt.
    ''' - Progress-stage metadata for emitted progress updates.
    ''' - Whether the physical topology is unchanged and user topology paths are preserved.
    ''' </summary>
    Friend Sub New(ByVal passReason As BelneRex.IFCGeometryPassReason,
                   ByVal header As String,
                   ByVal progressStartPercent As Integer,
                   ByVal progressEndPercent As Integer,
                   ByVal topologyUnchanged As Boolean,
                   Optional ByVal preservePaths As Boolean = False)
        Me.Reason = passReason
        ' A null header becomes the default string, so ProgressHeader is never null.
        Me.ProgressHeader = If(header, Resources2.ResourceStrings.c())
        ' Start and end are stored as given, with no range check and no check that start is at
        ' most end.
        Me.ProgressStart = progressStartPercent
        Me.ProgressEnd = progressEndPercent
        Me.PhysicalTopologyUnchanged = topologyUnchanged
        ' If preservePaths is omitted, user topology paths are not preserved.
        Me.PreserveUserTopologyPaths = preservePaths
    End Sub
    Friend ReadOnly Property PhysicalTopologyUnchanged() As Boolean
    Friend ReadOnly Property PreserveUserTopologyPaths() As Boolean
    Friend ReadOnly Property ProgressEnd() As Integer
    Friend ReadOnly Property ProgressHeader() As String
    Friend ReadOnly Property ProgressStart() As Integer
    Friend ReadOnly Property Reason() As BelneRex.IFCGeometryPassReason
End Class
End Namespace
