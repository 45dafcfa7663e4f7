Namespace DecimalPoints
Friend Module FileCleanup

    Friend Function IsWithinLimit(values As String()) As Boolean
        If values Is Nothing Then Throw New ArgumentNullException(Resources.StringTable.GetCachedString1082())
        ' A trailing marker element is not counted. For example, 18 elements ending in the marker
        ' count as 17, so this returns True.
        Dim count = If(values.Length > 0 AndAlso values(values.Length - 1) = Resources.StringTable.GetCachedString989(), values.Length - 1, values.Length)

        If count <= 17 Then Return True
        ' CBool throws InvalidCastException when the text is not a Boolean.
        Return CBool(values(17))
    End Function

    Friend Function IsEligible(isEnabled As Boolean, isForced As Boolean, firstCount As Integer, secondCount As Integer) As Boolean
        ' isEnabled is always required. A firstCount of 0 or below also qualifies.
        Return isEnabled AndAlso (isForced OrElse firstCount <= 1 OrElse secondCount = 1)
    End Function
    ''' <summary>
    ''' Deletes any of the given files.
    ''' </summary>
    ''' <returns>The number of files deleted.</returns>
    Friend Function DeleteFiles(ByVal files As IEnumerable(Of String)) As Integer
        If files Is Nothing Then Throw New ArgumentNullException(Resources.StringTable.GetCachedString1083())
        Dim deleted As Integer
        ' Duplicates are matched on the full path, ignoring case.
        Dim seen = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each file In files
            If String.IsNullOrWhiteSpace(file) Then Continue For
            Dim fullPath As String = System.IO.Path.GetFullPath(file)

            ' A wrong extension throws partway through, after earlier files may already be
            ' deleted.
            If Not String.Equals(System.IO.Path.GetExtension(fullPath), Resources.StringTable.GetCachedString1084(), StringComparison.OrdinalIgnoreCase) _
                    Then Throw New ArgumentException(Resources.StringTable.GetCachedString1085(), Resources.StringTable.GetCachedString1083())

            ' Duplicates and files that do not exist are skipped and not counted.
            If Not seen.Add(fullPath) OrElse Not System.IO.File.Exists(fullPath) Then Continue For

            System.IO.File.Delete(fullPath)
            deleted += 1
        Next

        Return deleted
    End Function
End Module
End Namespace
