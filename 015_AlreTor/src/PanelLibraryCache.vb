Imports System.IO
Imports System.Threading

''' <summary>
''' Thread-safe shared cache for "Global Panels_Library" files.
''' Key: library file path (as given).
''' Value: Dictionary(PanelPattern -> lines) (all lines of the panel, in order).
''' </summary>
Public NotInheritable Class PanelLibraryCache
    ''' <summary>
    ''' With NoRecursion a thread holding the lock cannot enter it again, so no locked section here
    ''' calls another locked method.
    ''' </summary>
    Private Shared ReadOnly _lock As New ReaderWriterLockSlim(LockRecursionPolicy.NoRecursion)

    ' filePath -> (PanelPattern -> Text)
    Private Shared ReadOnly _cache As _
        New Dictionary(Of String, Dictionary(Of String, String())) _
            (StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Force reload (e.g. optional "Refresh Library" button).
    ''' </summary>
    Public Shared Sub Reload(ByVal filePath As String)
        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentException(gString162, gString172)
        End If

        If Not System.IO.File.Exists(filePath) Then
            Throw New System.IO.FileNotFoundException(gString163, filePath)
        End If

        ' Parse first, then swap into cache under write-lock
        Dim parsed = ParseLibrary(filePath)

        ' Parsing runs before the lock, so readers are not blocked during a long file read. If
        ' parsing throws, the old entry stays.
        _lock.EnterWriteLock()
        Try
            ' The whole dictionary is swapped in one step, so readers see either the old or the
            ' new panels, never a partial set. Keys ignore case but are not normalised, so a
            ' relative and an absolute spelling of one file are separate entries.
            _cache(filePath) = parsed
        Finally
            _lock.ExitWriteLock()
        End Try
    End Sub

    ''' <summary>
    ''' Preferred API: returns the full panel string array, or throws on any anomaly.
    ''' </summary>
    Public Shared Function GetPanel(ByVal filePath As String, ByVal PanelPattern As String) As String()
        ' --- Strict parameter validation ---
        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentException(gString164, gString172)
        End If

        If String.IsNullOrWhiteSpace(PanelPattern) Then
            Throw New ArgumentException(gString165, gString173)
        End If

        _lock.EnterReadLock()
        Try
            Dim fileDict As Dictionary(Of String, String()) = Nothing
            ' Nothing is loaded on a miss; Reload must have run for this path first.
            If Not _cache.TryGetValue(filePath, fileDict) OrElse fileDict Is Nothing Then
                Throw New InvalidOperationException(String.Format(gString166, filePath))
            End If

            Dim lines As String() = Nothing
            If fileDict.TryGetValue(PanelPattern, lines) Then
                ' Returns the cached array itself, so changing its elements changes what every
                ' later caller gets.
                Return lines
            Else
                ' A plain Exception, so callers catching InvalidOperationException for a missing
                ' file do not catch a missing panel.
                Throw New Exception(String.Format(gString167, PanelPattern, filePath))
            End If

        Finally
            _lock.ExitReadLock()
        End Try
    End Function

    ''' <summary>
    ''' Safe accessor: returns Boolean and provides the panel array via ByRef parameter.
    ''' Does NOT throw.
    ''' </summary>
    Public Shared Function TryGetPanel(ByVal filePath As String,
                                   ByVal PanelPattern As String,
                                   ByRef panel As String()) _
                          As Boolean

        ' Cleared first so every False return leaves panel as Nothing.
        panel = Nothing

        If String.IsNullOrWhiteSpace(filePath) OrElse
       String.IsNullOrWhiteSpace(PanelPattern) Then
            Return False
        End If

        _lock.EnterReadLock()
        Try
            Dim fileDict As Dictionary(Of String, String()) = Nothing
            If Not _cache.TryGetValue(filePath, fileDict) OrElse fileDict Is Nothing Then
                Return False
            End If

            ' TryGetValue already returns False on miss; cache contains only fully formed arrays
            Return fileDict.TryGetValue(PanelPattern, panel)

        Finally
            _lock.ExitReadLock()
        End Try
    End Function

    ''' <summary>
    ''' Clear cached content for a given file path.
    ''' </summary>
    Public Shared Sub Clear(ByVal filePath As String)
        ' A blank path is ignored, and an unknown path is a no-op.
        If String.IsNullOrWhiteSpace(filePath) Then Exit Sub
        _lock.EnterWriteLock()
        Try
            _cache.Remove(filePath)
        Finally
            _lock.ExitWriteLock()
        End Try
    End Sub

    ' ---------------------------------------------------------------------
    ' Internal parser

    Private Shared Function ParseLibrary(ByVal filePath As String) _
                           As Dictionary(Of String, String())

        ' Panel names ignore case, and a name repeated later in the file replaces the earlier
        ' panel.
        Dim fileDict As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)

        Dim beginSeen As Boolean = False    ' section marker line encountered
        Dim expectingName As Boolean = False

        Dim currentName As String = Nothing
        Dim currentLines As List(Of String) = Nothing

        ' Open with a StreamReader so we can read text line-by-line;
        ' ReadAllLines is not appropriate for maybe hundreds of MBs.
        Using reader As New StreamReader(filePath)

            ' Lines before the first section marker are skipped.
            While Not reader.EndOfStream

                ' READ LINE 
                Dim line As String = reader.ReadLine()
                ' ReadLine returns Nothing at end of stream.
                If line Is Nothing Then
                    Exit While
                End If

                Dim trimmed As String = line.Trim()

                ' --- 1. Section marker: starts a new panel ---
                If trimmed = gString168 Then
                    ' If a panel was in progress, close it and store.
                    If currentLines IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(currentName) Then
                        ' A marker followed by another marker before any name stores nothing.
                        fileDict(currentName) = currentLines.ToArray()  ' store
                    End If

                    beginSeen = True
                    expectingName = True   ' next non-blank is panel name
                    currentName = Nothing
                    currentLines = Nothing

                ElseIf beginSeen Then

                    ' --- 2a. First non-blank line after the marker: panel name
                    If expectingName Then
                        ' Blank lines between the marker and the name are skipped.
                        If trimmed.Length <> 0 Then
                            currentName = trimmed
                            currentLines = New List(Of String)(256)
                            ' The trimmed name is element 0 and data lines are kept untrimmed, so
                            ' elements 1 and 2 are the shape and type lines read by
                            ' GetAllPanelHeaders.
                            currentLines.Add(currentName)
                            expectingName = False      ' subsequent lines are data, not further name
                        End If
                    Else
                        ' --- 2b. Any other line in a panel (blank lines included)
                        currentLines.Add(line)
                    End If

                End If

            End While
        End Using

        ' EOF flush (last panel)
        If currentLines IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(currentName) Then
            ' The last panel has no following marker, so it is stored here.
            fileDict(currentName) = currentLines.ToArray()
        End If

        Return fileDict
    End Function

    ''' <summary>
    ''' Returns (PanelPattern, PanelShape, PanelType) from the first three lines of each cached panel.
    ''' Performs no caching, no sorting, no interpretation.
    ''' </summary>
    Public Shared Function GetAllPanelHeaders(ByVal filePath As String) As List(Of PanelsInfo)

        ' --- Strict parameter validation (consistent with public GetPanel) 
        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentException(gString164, gString172)
        End If

        ' --- Read the fully-built dictionary under the read-lock 
        _lock.EnterReadLock()
        Try

            Dim fileDict As Dictionary(Of String, String()) = Nothing
            If Not _cache.TryGetValue(filePath, fileDict) OrElse fileDict Is Nothing Then
                Throw New InvalidOperationException(String.Format(gString170, filePath))
            End If

            ' --- For each panel, take the 3 header lines (trimmed) 
            Dim result As New List(Of PanelsInfo)(fileDict.Count)

            ' Output order follows dictionary enumeration, not file order.
            For Each kvp As KeyValuePair(Of String, String()) In fileDict
                Dim lines As String() = kvp.Value
                ' Panels with fewer than three lines are left out, e.g. a name followed by one
                ' data line.
                If lines IsNot Nothing AndAlso lines.Length >= 3 Then
                    Dim nameLine As String = lines(0).Trim()
                    Dim shapeLine As String = lines(1).Trim()
                    Dim typeLine As String = lines(2).Trim()

                    ' Only skip totally empty name
                    If nameLine.Length <> 0 Then
                        result.Add(New PanelsInfo(nameLine, shapeLine, typeLine))
                    End If
                End If
            Next

            Return result

        Finally
            _lock.ExitReadLock()
        End Try
    End Function

End Class
