' Reloads the calculation library file named in the settings and pushes its panel name lists into
' the shared view model. The file is parsed on a thread-pool thread while a progress bar is shown.
' Back on the calling context, twelve collections are replaced, each slope panel's pattern is
' brought in line, and tower geometry is optionally rebuilt. The BlockHandlers flag is the shared
' state: it stops a second load from starting and is cleared in the Finally block whatever the
' outcome.
Imports System.IO
Imports KeyDic
Imports Tekla.Structures.Catalogs
Imports System.Runtime.InteropServices
Imports AlreTor.PanelsInfo
Imports System.Threading
Imports AlreTor
Imports MemberTopology

Namespace BelneRex
Partial Public Class MainWindow

#Region "Methods"

    ''' <summary>
    ''' Must be started from the UI thread, because it touches window controls both before and after
    ''' the awaits. refreshViews decides only whether RebuildTowerGeometry runs at the end.
    ''' </summary>
    Private Async Function LoadCalculationLibraryAsync(refreshViews As Boolean) As Task

        ' This check sits before the Try, so a skipped call returns without reaching the Finally.
        ' The BlockHandlers flag set by the running load therefore stays True until that load
        ' finishes.
        If BlockHandlers Then
            AppGlobals.LoggerFor(NameOf(LoadCalculationLibraryAsync)).Debug("Calculation Library Async: skipped — a load is already running")
            Return
        End If

        Dim sw As Stopwatch = Stopwatch.StartNew()
        AppGlobals.LoggerFor(NameOf(LoadCalculationLibraryAsync)).Debug("Calculation Library Async: requested — refreshViews={0}, thread={1}", refreshViews, Thread.CurrentThread.ManagedThreadId)
        BlockHandlers = True

        Try
            AppGlobals.LoggerFor(NameOf(LoadCalculationLibraryAsync)).Debug("Calculation Library Async: START")
            FlyOutAdditionalInputs.IsOpen = False
            FlyOutTowCombInputs.IsOpen = False

            Dim [lib] As String = My.Settings.DefLibPath
            ' An empty or nonexistent path clears the name lists instead of loading them. The
            ' Return still passes through Finally, so BlockHandlers is reset and the progress bar
            ' is collapsed.
            If String.IsNullOrWhiteSpace([lib]) OrElse Not System.IO.File.Exists([lib]) Then
                AppGlobals.LoggerFor(NameOf(LoadCalculationLibraryAsync)).Debug("Calculation Library Async: Invalid or missing library path: {0}", [lib])
                ClearPanelNameLists()
                Return
            End If

            Dim fi As New FileInfo([lib])
            AppGlobals.LoggerFor(NameOf(LoadCalculationLibraryAsync)).Debug("Calculation Library Async: Loading from: {0} Size: {1} bytes LastWriteUtc: {2}", [lib], fi.Length, fi.LastWriteTimeUtc)
            PrgLibraryLoading.Visibility = Visibility.Visible
            AppGlobals.LoggerFor(NameOf(LoadCalculationLibraryAsync)).Debug("Calculation Library Async: Progress bar is now visible")

            ' Give the UI one chance to paint the progress bar before we begin the heavy work.
            Await Task.Yield()

            ' Only the parsing runs off the UI thread. Because the Await has no
            ' ConfigureAwait(False), the code after it resumes on the captured UI context. That is
            ' what lets the bound collections below be modified directly.
            Dim result = Await Task.Run(Function() HF.ReadCalculationParameters(InputFilePath:=[lib]))

            AppGlobals.LoggerFor(NameOf(LoadCalculationLibraryAsync)).Debug("Calculation Library Async: Reload={0}ms, Headers={1}ms, Categorize={2}ms, Sort={3}ms, Work={4}ms, NumberOfPanels={5}",
                result.ReloadMs, result.HeadersMs, result.CategorizeMs, result.SortMs, result.WorkMs, result.PanelCount)
            AppGlobals.LoggerFor(NameOf(LoadCalculationLibraryAsync)).Debug("Calculation Library Async: counts — FullBodyPanelNames={0}, FullNonDiaPanelNames={1}, FullBeamPanels={2}, FullArms={3}, FullDArms={4}, FullExt={5}",
                result.Body.Count, result.NonDia.Count, result.Beam.Count, result.Arms.Count, result.Inclined.Count, result.Ext.Count)

            Dim swPopulate As Stopwatch = Stopwatch.StartNew()
            ' The six Full lists are filled first and the six filtered lists second. Each pair
            ' gets the matching property of the same result object.
            ReplaceItems(AppGlobals.ViewModel.FullBodyPanelNamesList, result.FullBody)
            ReplaceItems(AppGlobals.ViewModel.FullExtensionsNamesList, result.FullExt)
            ReplaceItems(AppGlobals.ViewModel.FullBeamPanelsNamesList, result.FullBeam)
            ReplaceItems(AppGlobals.ViewModel.FullCrossarmsNamesList, result.FullArms)
            ReplaceItems(AppGlobals.ViewModel.FullInclinedPeakNamesList, result.FullInclined)
            ReplaceItems(AppGlobals.ViewModel.FullNonDiaPanelNames, result.FullNonDia)

            ReplaceItems(AppGlobals.ViewModel.BodyPanelNamesList, result.Body)
            ReplaceItems(AppGlobals.ViewModel.NonDiaPanelNames, result.NonDia)
            ReplaceItems(AppGlobals.ViewModel.BeamPanelsNamesList, result.Beam)
            ReplaceItems(AppGlobals.ViewModel.CrossarmsNamesList, result.Arms)
            ReplaceItems(AppGlobals.ViewModel.InclinedPeakNamesList, result.Inclined)
            ReplaceItems(AppGlobals.ViewModel.ExtensionsNamesList, result.Ext)
            swPopulate.Stop()
            AppGlobals.LoggerFor(NameOf(LoadCalculationLibraryAsync)).Debug("Calculation Library Async: Populate — 12 collections took {0}ms", swPopulate.ElapsedMilliseconds)

            ' Mirror the library panel pattern back into the panels whose pattern differs.
            Dim swSync As Stopwatch = Stopwatch.StartNew()
            Dim slopes As Integer = 0, panelsIterated As Integer = 0, patternSynced As Integer = 0
            Dim vmSlopes = AppGlobals.ViewModel.SlopesList
            If vmSlopes IsNot Nothing Then
                slopes = vmSlopes.Count
                For Each slope In vmSlopes
                    Dim panels = slope?.PanelsList
                    If panels Is Nothing Then Continue For
                    panelsIterated += panels.Count
                    For Each op In panels
                        ' The panel is converted to Pat_Panel and then read back through
                        ' PanelsInfo to get the pattern. A panel that converts to Nothing is
                        ' skipped without being counted as synced.
                        Dim libPanel As Pat_Panel = op
                        If libPanel Is Nothing Then Continue For
                        Dim libPattern As String = CType(libPanel, PanelsInfo).PanelPattern
                        ' The comparison is ordinal, so patterns that differ only in letter case
                        ' count as different and are overwritten. patternSynced counts only the
                        ' panels actually changed; for example, 3 slopes of 4 panels with 2
                        ' mismatches logs panels=12 and syncedPattern=2.
                        If Not String.Equals(op.PanelPattern, libPattern, StringComparison.Ordinal) Then
                            op.PanelPattern = libPattern
                            patternSynced += 1
                        End If
                    Next
                Next
            End If
            swSync.Stop()
            AppGlobals.LoggerFor(NameOf(LoadCalculationLibraryAsync)).Debug("Calculation Library Async: operation pattern sync — slopes={0} panels={1} syncedPattern={2} in {3}ms",
                slopes, panelsIterated, patternSynced, swSync.ElapsedMilliseconds)

            ' When refreshViews is False, the lists and patterns are still updated, but the
            ' geometry is not rebuilt.
            If refreshViews Then
                Dim swSave As Stopwatch = Stopwatch.StartNew()
                RebuildTowerGeometry()
                swSave.Stop()
                AppGlobals.LoggerFor(NameOf(LoadCalculationLibraryAsync)).Debug("Calculation Library Async: SavePS took {0}ms", swSave.ElapsedMilliseconds)
            Else
                AppGlobals.LoggerFor(NameOf(LoadCalculationLibraryAsync)).Debug("Calculation Library Async: skipped SavePS — BlockHandlers is False (StartUp database with no libraries)")
            End If

        Catch ex As Exception
            ' The exception is reported and logged but not rethrown. Callers that await this task
            ' always see it complete normally, and any lists replaced before the failure keep
            ' their new contents.
            MessageBox.Show(ex.Message, Nam, MessageBoxButton.OK, MessageBoxImage.Error)
            AppGlobals.LoggerFor(NameOf(LoadCalculationLibraryAsync)).Error(ex, "Calculation Library Async: An error occurred")
        Finally
            ' Runs on success, on early return and on error, so the progress bar never stays
            ' visible and later loads are never locked out.
            PrgLibraryLoading.Visibility = Visibility.Collapsed
            BlockHandlers = False
            sw.Stop()
            AppGlobals.LoggerFor(NameOf(LoadCalculationLibraryAsync)).Debug("Calculation Library Async: starting LoadCalculationLibraryAsync completed in {0}ms", sw.ElapsedMilliseconds)
        End Try

    End Function

#End Region
End Class

#Region "Classes"

#End Region
End Namespace
