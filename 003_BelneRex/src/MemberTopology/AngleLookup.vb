' Builds two case-insensitive indexes over angle records so that an angle can be found either by
' size and type together or by size alone. The constructor keeps the first record for each
' size/type key. It also tracks sizes whose records disagree, so a size-only search never has to
' pick among them. Find uses the typed index whenever a type is given, and uses the size index
' only when the trimmed type is empty or whitespace.
Imports AlreTor

Namespace MemberTopology
Friend NotInheritable Class AngleLookup
    Private ReadOnly keyedAngles As New Dictionary(Of String, AnglesDB)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly sizeAngles As New Dictionary(Of String, AnglesDB)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Holds sizes seen with conflicting records; once a size is added here it is kept out of
    ''' sizeAngles for the rest of construction.
    ''' </summary>
    Private ReadOnly ambiguousSizes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(angles As IEnumerable(Of AnglesDB))
        For Each angle In If(angles, Enumerable.Empty(Of AnglesDB)())
            If angle Is Nothing OrElse String.IsNullOrWhiteSpace(angle.AngleSize) Then
                Continue For
            End If

            Dim size = angle.AngleSize.Trim()
            Dim type = If(angle.AngleType, Resources2.ResourceStrings.c()).Trim()
            Dim key = AngleMatcher.FormatKey(size, type)

            ' The first record wins for a repeated size/type key, and later duplicates are ignored
            ' instead of throwing.
            If Not keyedAngles.ContainsKey(key) Then
                keyedAngles.Add(key, angle)
            End If

            If ambiguousSizes.Contains(size) Then
                Continue For
            End If

            If Not sizeAngles.ContainsKey(size) Then
                sizeAngles.Add(size, angle)
                Continue For
            End If

            ' A repeat that matches the stored record's size and type, ignoring case, does not
            ' make the size ambiguous. Example: "L50" with type A, then "L50" with type B, removes
            ' "L50" and marks it ambiguous, and a third "L50" is skipped at the ambiguity check.
            If AngleMatcher.SameAngle(sizeAngles(size), angle) Then
                Continue For
            End If

            sizeAngles.Remove(size)
            ambiguousSizes.Add(size)
        Next
    End Sub

    Public Function Find(angleSize As String, angleType As String) As AnglesDB
        If String.IsNullOrWhiteSpace(angleSize) Then
            Return Nothing
        End If

        Dim size = angleSize.Trim()
        Dim type = If(angleType, Resources2.ResourceStrings.c()).Trim()

        If Not String.IsNullOrWhiteSpace(type) Then
            Dim keyed As AnglesDB = Nothing
            If keyedAngles.TryGetValue(AngleMatcher.FormatKey(size, type), keyed) Then
                Return keyed
            End If

            ' When a type is given there is no fallback to the size index, so a size with the
            ' wrong type yields Nothing.
            Return Nothing
        End If

        Dim bySize As AnglesDB = Nothing
        If sizeAngles.TryGetValue(size, bySize) Then
            Return bySize
        End If

        Return Nothing
    End Function
End Class
End Namespace
