' Represents one validation entry: a panel, its arm-invert flag, and every location header under
' which that panel was found. ValidationBuilder.AddPanel creates the item for the first occurrence
' and adds later occurrences through AddHeaderPart. The builder then reads Header as the key for
' report entries, after setting IsRepeatedPattern when it needs to.
Imports AlreTor

Namespace MemberTopology
Friend NotInheritable Class PanelValidationItem
    ''' <summary>
    ''' The first element is always the constructor's occurrence. Later elements are distinct,
    ''' non-blank occurrences, kept in the order they were added.
    ''' </summary>
    Private ReadOnly headerParts As List(Of String)

    Friend ReadOnly Property Panel As Pat_Panel

    ''' <summary>Arm invert flag for cross arm panels.</summary>
    Friend ReadOnly Property ArmInvert As Boolean

    ''' <summary>Flags a PanelPattern that was already used by an earlier item.</summary>
    Friend Property IsRepeatedPattern As Boolean

    ''' <summary>First occurrence name is the base header, subsequent occurrences are appended.</summary>
    Friend ReadOnly Property Header As String
        Get
            ' Header is rebuilt on every read, so it picks up IsRepeatedPattern and any header
            ' parts added since the last read.
            Dim result As String = headerParts(0)
            If Not String.IsNullOrWhiteSpace(Panel.PanelPattern) Then
                result &= String.Format(Resources2.ResourceStrings.aCQ(), Panel.PanelPattern)
            End If
            If IsRepeatedPattern Then
                result &= Resources2.ResourceStrings.aCq()
            End If
            If headerParts.Count > 1 Then
                ' For example, parts A, B and C keep A as the base. B and C are each formatted
                ' with a resource template, joined with a resource separator, and appended after a
                ' resource prefix.
                Dim occurrences = String.Join(Resources2.ResourceStrings.aV(), headerParts.Skip(1).Select(Function(occurrence) String.Format(Resources2.ResourceStrings.alQ(), occurrence)))
                result &= Resources2.ResourceStrings.aCR() & occurrences
            End If
            Return result
        End Get
    End Property

    Friend Sub New(ByVal firstOccurrence As String, ByVal panel As Pat_Panel, ByVal armInvert As Boolean)
        headerParts = New List(Of String)()
        headerParts.Add(firstOccurrence)
        Me.Panel = panel
        Me.ArmInvert = armInvert
    End Sub

    Friend Sub AddHeaderPart(ByVal occurrence As String)
        ' Blank occurrences are ignored, and so are exact, case-sensitive repeats of any existing
        ' part, the first one included. A panel reached twice under the same header therefore adds
        ' no second part.
        If String.IsNullOrWhiteSpace(occurrence) OrElse headerParts.Any(Function(item) String.Equals(item, occurrence, StringComparison.Ordinal)) Then Return
        headerParts.Add(occurrence)
    End Sub
End Class
End Namespace
