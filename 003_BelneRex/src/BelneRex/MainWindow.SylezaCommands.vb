' Opens a Syleza project and drives the open job with generated command lists. TryOpenSylezaRun
' checks the run folder from the settings and starts Syleza through StartSylezaAPI. It accepts the
' job only if it has more than 10 properties and a positive open status, and otherwise may
' reconnect and retry once. The job is stored in the SylezaModel field, which
' ExecuteSylezaCommands and SendPointCommands require and otherwise return False. The remaining
' helpers build slope-band raster commands and point and label commands, derive coordinate keys
' rounded to 3 decimals, and group brace member ends by a shared working point.
#Region "Imports"
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports API_Interface.FunctionalityLayer
Imports API_Interface.Geometry
Imports Fluent
Imports MemberTopology
Imports AlreTor
Imports glo = Resources2.ResourceStrings
#End Region


Namespace BelneRex

Partial Public Class MainWindow
    Inherits RibbonWindow

#Region "Declarations"

#End Region


#Region "Syleza Methods"

    ''' <summary>
    ''' Starts a new Syleza session and opens <paramref name="sylezaPath"/>.
    ''' </summary>
    ''' <param name="isSilent">No message boxes are shown if True.</param>
    ''' <param name="sylezaPath">The path of the Syleza project to open.</param>
    ''' <param name="showSuccessMessage">Shows a message when the project opened correctly.</param>
    ''' <param name="allowOneRetry">Allows one more attempt after a reconnection was requested.</param>
    ''' <returns>True if opened correctly, False if failed to open.</returns>
    Private Function TryOpenSylezaRun(isSilent As Boolean, sylezaPath As String, Optional showSuccessMessage As Boolean = True, Optional allowOneRetry As Boolean = True) As Boolean
        ' A blank or nonexistent project folder is only logged, and no message box is shown even
        ' when isSilent is False.
        If String.IsNullOrWhiteSpace(sylezaPath) OrElse Not Directory.Exists(sylezaPath) Then
            AppGlobals.LoggerFor(glo.LoggerName_SylezaRun).Warning(glo.Message_PathNotValid, sylezaPath)
            Return False
        End If

        ' Elapsed milliseconds from here appear in every later log entry. A retry call starts its
        ' own timer, so its times do not include this attempt.
        Dim timer = Stopwatch.StartNew()

        ' The normalized run path is the single source for the working directory, the executable
        ' path and the library path built below.
        Dim sylezaRunPath = AssemblyResolver.NormalizeSylezaRunPath(My.Settings.SylezaRunPath)
        ' Declared outside the Try so that the Catch block can log it even if the exception
        ' happens before it is assigned.
        Dim sylezaOpenCwd = glo.Empty

        Try
            ' The working directory passed to Syleza is the parent of the run folder. It stays
            ' empty if the settings give no run path, which fails the check below.
            Dim sylezaRunFileInfo = If(String.IsNullOrWhiteSpace(sylezaRunPath), Nothing, Directory.GetParent(sylezaRunPath))
            sylezaOpenCwd = If(sylezaRunFileInfo IsNot Nothing, sylezaRunFileInfo.FullName, glo.Empty)
            ' Path.Combine is reached even when sylezaRunPath is empty, so the existence checks
            ' below fail rather than the call being skipped.
            Dim sylezaRunExePath = Path.Combine(sylezaRunPath, glo.SylezaRunExecutableName)
            Dim sylezaRunLibPath = Path.Combine(sylezaRunPath, glo.SylezaLibraryName)
            ' All four conditions must hold. The log entry records which of the two files exists,
            ' which shows whether the folder or a single file is missing.
            If Not AssemblyResolver.IsSylezaRunFolder(sylezaRunPath) OrElse
               String.IsNullOrWhiteSpace(sylezaOpenCwd) OrElse
               Not File.Exists(sylezaRunExePath) OrElse
               Not File.Exists(sylezaRunLibPath) Then
                Dim sylezaRunMissingMessage = glo.Message_SylezaRunMissing
                AppGlobals.LoggerFor(glo.LoggerName_SylezaRun).Warning(glo.Message_SylezaRunMissing_Debug, sylezaRunPath, sylezaOpenCwd, File.Exists(sylezaRunExePath), File.Exists(sylezaRunLibPath))
                If isSilent = False Then MessageBox.Show(sylezaRunMissingMessage, glo.Message_Error, MessageBoxButton.OK, MessageBoxImage.Error)
                Return False
            End If

            ' The array is passed to SylezaStart in this order: project path, command argument,
            ' working directory, then the two flag arguments.
            Dim parameters = {sylezaPath, glo.SylezaArgument_Cmd, sylezaOpenCwd, glo.SylezaArgument_NoSplash, glo.SylezaArgument_NoInstalledApps}
            AppGlobals.LoggerFor(glo.LoggerName_SylezaRun).Information(glo.Message_BootStart_Information, sylezaPath, sylezaRunPath, sylezaOpenCwd, Directory.Exists(sylezaRunPath), isSilent, showSuccessMessage, Thread.CurrentThread.ManagedThreadId, Thread.CurrentThread.GetApartmentState.ToString)
            ' The arguments are joined with spaces only for this debug entry. They are passed to
            ' SylezaStart as a separate array.
            AppGlobals.LoggerFor(glo.LoggerName_SylezaRun).Debug(glo.Message_BootStart_Debug, String.Join(glo.Char_Space, parameters))

            Dim sylezaStartResult = StartSylezaAPI.SylezaStart(False, parameters)
            Dim sylezaStartedResult = StartSylezaAPI.IsSylezaStarted()

            AppGlobals.LoggerFor(glo.LoggerName_SylezaRun).Information(glo.Message_BootStarted_Information, sylezaStartResult, sylezaStartedResult, StartSylezaAPI.GetSylezaLastOpenError, timer.ElapsedMilliseconds)

            ' Both the start call and the started check must report True. Any other case skips to
            ' the start-failure block after this If.
            If sylezaStartResult = True AndAlso
               sylezaStartedResult = True Then

                ' Overwrites SylezaModel with whatever GetSylezaJob returns, including Nothing.
                ' The other Syleza methods in this class read this field.
                SylezaModel = StartSylezaAPI.GetSylezaJob()

                If SylezaModel Is Nothing Then
                    AppGlobals.LoggerFor(glo.LoggerName_SylezaRun).Warning(glo.Message_BootStartNoJob_Warning, sylezaPath)
                    StartSylezaAPI.AbandonSylezaJob(SylezaModel)
                    If isSilent = False Then MessageBox.Show(glo.Message_CantOpenSyleza, glo.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return False
                Else
                    AppGlobals.LoggerFor(glo.LoggerName_SylezaRun).Debug(glo.Message_BootStartNewJob_Debug, sylezaPath)
                    ' GetJobProperties must run before JobProperties is read. A Nothing collection
                    ' counts as 0 properties, which fails the health check below.
                    SylezaModel.GetJobProperties()
                    Dim sylezaProperties = If(SylezaModel.JobProperties IsNot Nothing, SylezaModel.JobProperties.Count, 0)
                    Dim jobOpenStatus = StartSylezaAPI.GetSylezaJobOpenStatus
                    AppGlobals.LoggerFor(glo.LoggerName_SylezaRun).Information(glo.Message_BootStartedCorrectly_Information, StartSylezaAPI.GetSylezaProjectName, sylezaProperties, jobOpenStatus, timer.ElapsedMilliseconds)

                    ' Example: 25 properties with status 1 succeeds. 8 properties with status 1
                    ' takes the reconnection branch. 25 properties with status 0 takes the abandon
                    ' branch.
                    If sylezaProperties > 10 AndAlso jobOpenStatus > 0 Then
                        ' The connection is confirmed only on this success path, before any
                        ' message is shown.
                        StartSylezaAPI.ConfirmSylezaJobConnection()
                        If isSilent = False Then
                            ' The success box needs both isSilent False and showSuccessMessage
                            ' True. Failure boxes depend only on isSilent.
                            If showSuccessMessage Then
                                MessageBox.Show(String.Format(glo.Message_SylezaStartedCorrectly_Information, StartSylezaAPI.GetSylezaProjectName), glo.AppTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                            End If

                        End If
                        Return True
                    Else
                        Dim lastOpenError = StartSylezaAPI.GetSylezaLastOpenError
                        Dim reconnectRequired = StartSylezaAPI.IsSylezaReconnectionRequired

                        ' With a positive open status but too few properties, the job is kept and
                        ' marked for reconnection instead of being abandoned.
                        If jobOpenStatus > 0 AndAlso sylezaProperties <= 10 Then
                            StartSylezaAPI.RequireSylezaReconnection(SylezaModel, String.Format(glo.Message_ReconnectReason, jobOpenStatus, sylezaProperties))
                            ' The recursive call passes allowOneRetry as False, so there is at
                            ' most one retry. The retry is also skipped when a reconnection was
                            ' already required before this attempt, because reconnectRequired is
                            ' read before RequireSylezaReconnection is called.
                            If allowOneRetry AndAlso Not reconnectRequired Then
                                AppGlobals.LoggerFor(glo.LoggerName_SylezaRun).Information(glo.Message_RetryAfterReconnect_Information, sylezaPath, jobOpenStatus)
                                ' The retry result is returned as it is, so the retry alone shows
                                ' any message and writes the final log entries.
                                Return TryOpenSylezaRun(isSilent, sylezaPath, showSuccessMessage, False)
                            End If
                        Else
                            ' Covers every case where the open status is 0 or negative, whatever
                            ' the property count.
                            StartSylezaAPI.AbandonSylezaJob(SylezaModel)
                        End If

                        ' Read again after the reconnection or abandon call, so the log and the
                        ' message show the latest error text.
                        lastOpenError = StartSylezaAPI.GetSylezaLastOpenError
                        AppGlobals.LoggerFor(glo.LoggerName_SylezaRun).Warning(glo.Message_CantOpen_Warning, sylezaPath, sylezaProperties, jobOpenStatus, StartSylezaAPI.IsSylezaReconnectionRequired, lastOpenError)
                        If isSilent = False Then
                            Dim lastOpenErrorMessage = glo.Message_OpenFailed
                            ' The error text is appended after the colon separator only when it is
                            ' not empty. Otherwise the message is the plain failure text.
                            If lastOpenError <> glo.Empty Then lastOpenErrorMessage &= glo.Message_ColonSpace & lastOpenError
                            MessageBox.Show(lastOpenErrorMessage, glo.Message_Error, MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                        Return False
                    End If
                End If
            End If

            ' This is reached only when Syleza did not start or did not report as started.
            Dim lastOpenErrorFailedOpen As String = StartSylezaAPI.GetSylezaLastOpenError
            ' Runs when SylezaStart or IsSylezaStarted did not return True, before the failure is
            ' logged and reported.
            StartSylezaAPI.AbandonSylezaJob(SylezaModel)
            AppGlobals.LoggerFor(glo.LoggerName_SylezaRun).Warning(glo.Message_StartFailed_Warning, sylezaPath, lastOpenErrorFailedOpen, timer.ElapsedMilliseconds)
            If isSilent = False Then
                Dim lastOpenErrorMessage = glo.Message_StartFailed
                If lastOpenErrorFailedOpen <> glo.Empty Then lastOpenErrorMessage &= glo.Message_ColonSpace & lastOpenErrorFailedOpen
                MessageBox.Show(lastOpenErrorMessage, glo.AppTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
            Return False
        Catch ex As Exception
            ' Any exception in the steps above lands here. The log captures the paths, the thread
            ' id and the apartment state alongside the exception.
            AppGlobals.LoggerFor(glo.LoggerName_SylezaRun).Error(ex, glo.Message_ExceptionWhileOpening_Error, sylezaPath, sylezaRunPath, sylezaOpenCwd, Thread.CurrentThread.ManagedThreadId, Thread.CurrentThread.GetApartmentState.ToString, timer.ElapsedMilliseconds)
            ' A job that was already assigned is marked for reconnection, with the exception
            ' message as the reason, instead of being abandoned.
            If SylezaModel IsNot Nothing Then
                StartSylezaAPI.RequireSylezaReconnection(SylezaModel, String.Format(glo.Message_ExceptionReconnectReason, ex.Message))
            Else
                StartSylezaAPI.AbandonSylezaJob(SylezaModel)
            End If
            ' The user sees the exception message between a fixed prefix and suffix. The method
            ' still returns False.
            If isSilent = False Then MessageBox.Show(glo.Message_ExceptionOpenPrefix & ex.Message & glo.Message_ExceptionOpenSuffix, glo.Message_Error, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Executes the raster commands of every slope band in the open Syleza model.
    ''' </summary>
    Private Function ExecuteSylezaCommands() As Boolean
        ' Requires a job opened earlier by TryOpenSylezaRun.
        If SylezaModel Is Nothing Then Return False

        Dim missingPropertiesWarnings As New List(Of String)
        ' The same list collects warnings about missing slope data and about long commands found
        ' while the commands are built.
        Dim allCommands = AssignMemberNames(missingPropertiesWarnings)

        ' Warnings are logged even when commands were produced. The log uses Text_ListSeparator,
        ' while the message box below uses Text_JoinSeparator.
        If missingPropertiesWarnings.Any Then AppGlobals.LoggerFor(glo.LoggerName_RasterExport).Warning(glo.Message_MissingSlopeProperties_Warning, String.Join(glo.Text_ListSeparator, missingPropertiesWarnings))
        ' With no command lists, the user always gets a warning box, because this method has no
        ' silent option, and nothing is executed.
        If allCommands.Any = False Then
            Dim warningMessage As String = glo.Message_NoRasterCommands
            If missingPropertiesWarnings.Any Then warningMessage = warningMessage & glo.Message_ColonSpace & String.Join(glo.Text_JoinSeparator, missingPropertiesWarnings)
            MessageBox.Show(warningMessage, glo.AppTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            Return False
        End If

        Try
            ' One plane is created and reused to initialize every batch.
            Dim peakPlate = CreateDefaultPlane()

            ' Each slope band runs as its own batch: set the action type, initialize, add that
            ' band's lines, then execute.
            For Each thisFileCommands In allCommands

                SylezaModel.Commands.ActionType = CommandsActionType.Single
                SylezaModel.Commands.Initialize(peakPlate, CoordinateType.Global, 1, glo.Empty)

                SylezaModel.Commands.CommandList.AddRange(thisFileCommands)
                SylezaModel.Commands.Execute(2, True, True)

            Next
            ' True only if every batch ran without an exception. An exception stops the remaining
            ' batches, and batches already executed stay applied.
            Return True
        Catch ex As Exception
            AppGlobals.LoggerFor(glo.LoggerName_RasterExport).Error(ex, glo.Message_ErrorExecutingCommands)
            MessageBox.Show(glo.Message_ErrorExportingBrep & ex.Message, glo.AppTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates the raster commands for every slope band of the selected tower combination.
    ''' </summary>
    ''' <param name="missingPropertiesWarnings">The collection that holds the message(s) to be returned to the user if data is missing in the slopes.</param>
    ''' <returns>One list of commands per slope band.</returns>
    Private Function AssignMemberNames(missingPropertiesWarnings As List(Of String)) As List(Of List(Of String))
        Dim GeneralCommands As New List(Of List(Of String))

        Dim newInfo As List(Of RasterProfile) = TowBandBuilder.BuildBands(AppGlobals.ViewModel.SlopesList, AppGlobals.ViewModel.TowCombSelected, Convert.ToDouble(AppGlobals.ViewModel.PeakPlateWidth), missingPropertiesWarnings)

        ' A 1-based band number written into each band's comment command, following the order
        ' BuildBands returned.
        Dim counter As Integer = 1
        For Each slope In newInfo
            ' The export file name is the raster name with one name part replaced. It is reused in
            ' every export command of this band.
            Dim rasterFileName = slope.RasterName.Replace(glo.NamePart_NewLayerBrep, glo.NamePart_PeakPlate)
            ' Each corner line holds a symmetric pair, so an XBottomHalfWidth of 2.5 produces the
            ' pair -2.5 and 2.5, formatted by FormatCoordinate.
            Dim G2_ThisSlopeCommands As New List(Of String) From {
                                        String.Format(glo.Command_XBottomCorners, FormatCoordinate(-slope.XBottomHalfWidth), FormatCoordinate(slope.XBottomHalfWidth)),
                                        String.Format(glo.Command_XTopCorners, FormatCoordinate(-slope.XTopHalfWidth), FormatCoordinate(slope.XTopHalfWidth)),
                                        glo.Command_XCornersEnd,
                                        String.Format(glo.Command_YBottomCorners, FormatCoordinate(-slope.YBottomHalfWidth), FormatCoordinate(slope.YBottomHalfWidth)),
                                        String.Format(glo.Command_YTopCorners, FormatCoordinate(-slope.YTopHalfWidth), FormatCoordinate(slope.YTopHalfWidth)),
                                        glo.Command_YCornersEnd}
            ' The formatted levels are passed to WrapLines with the levels command and its
            ' separator, and every line it returns is appended.
            G2_ThisSlopeCommands.AddRange(WrapLines(glo.Command_Levels, slope.Levels.Select(Function(level) FormatCoordinate(level)).ToList, glo.Command_LevelsSeparator))
            G2_ThisSlopeCommands.Add(String.Format(glo.Command_Comment, counter))
            G2_ThisSlopeCommands.Add(String.Format(glo.Comment_ExportGeoFile, rasterFileName))
            ' The four export sub-commands all name the same file and are passed to WrapLines with
            ' the new-line separator.
            G2_ThisSlopeCommands.AddRange(WrapLines(glo.Command_ExportGeoFile, New List(Of String) From {
                                            String.Format(glo.Command_DrawLayerBrep, rasterFileName),
                                            String.Format(glo.Command_SetInterpolation, rasterFileName),
                                            String.Format(glo.Command_NewFile, rasterFileName),
                                            String.Format(glo.Comment_LayerRasterName, rasterFileName)}, glo.Command_NewLine))
            ' Only the first line longer than 8 characters is reported, so each band adds at most
            ' one warning, which gives that line's length.
            Dim tooLongCommand As String = G2_ThisSlopeCommands.FirstOrDefault(Function(command) command IsNot Nothing AndAlso command.Length > 8)
            If tooLongCommand IsNot Nothing Then
                missingPropertiesWarnings.Add(String.Format(glo.Message_CommandTooLong, slope.RasterName, tooLongCommand.Length))
            End If

            ' The band's lines are kept even when a warning was added, so warnings never stop
            ' execution.
            GeneralCommands.Add(G2_ThisSlopeCommands)
            counter = counter + 1
        Next

        Return GeneralCommands
    End Function

    ''' <summary>
    ''' Returns the label followed by the rounded coordinates of the three points.
    ''' </summary>
    Private Shared Function FormatCoordinateLabel(label As String, startWp As Point3, midWp As Point3, endWp As Point3) As String
        ' An empty label or any missing point gives an empty string instead of a partial label.
        If label = glo.Empty OrElse startWp Is Nothing OrElse midWp Is Nothing OrElse endWp Is Nothing Then
            Return glo.Empty
        End If

        ' Uses signed coordinates, unlike FormatCoordinateText, so mirrored points produce
        ' different text here.
        Return String.Format(glo.Format_CoordinateLabel, label, FormatPointRaw(startWp), FormatPointRaw(midWp), FormatPointRaw(endWp))
    End Function

    ''' <summary>
    ''' Returns the label followed by the rounded coordinates of the three points, with X and Y taken as absolute values.
    ''' </summary>
    Private Shared Function FormatCoordinateText(label As String, startWp As Point3, midWp As Point3, endWp As Point3) As String
        If label = glo.Empty OrElse startWp Is Nothing OrElse midWp Is Nothing OrElse endWp Is Nothing Then
            Return glo.Empty
        End If

        ' Because X and Y are absolute, the points (1.2, -3.4, 5) and (-1.2, 3.4, 5) give the same
        ' text. FormatUniqueLabel relies on this to share keys between mirrored point sets.
        Return String.Format(glo.Format_CoordinateLabel, label, FormatRoundedPoint(startWp), FormatRoundedPoint(midWp), FormatRoundedPoint(endWp))
    End Function

    ''' <summary>
    ''' Formats a point rounded to 3 decimals, with X and Y taken as absolute values.
    ''' </summary>
    Private Shared Function FormatRoundedPoint(point As Point3) As String
        If point Is Nothing Then
            Return glo.Empty
        End If

        ' Example: an x of -1.23456 becomes 1.23456 and is rounded to 1.235. Z keeps its sign.
        Dim roundedX As Decimal = Math.Round(Math.Abs(point.x), 3, MidpointRounding.AwayFromZero)
        Dim roundedY As Decimal = Math.Round(Math.Abs(point.y), 3, MidpointRounding.AwayFromZero)
        Dim roundedZ As Decimal = Math.Round(point.z, 3, MidpointRounding.AwayFromZero)
        Return String.Format(glo.Format_Triple, FormatCoordinate(CDbl(roundedX)), FormatCoordinate(CDbl(roundedY)), FormatCoordinate(CDbl(roundedZ)))
    End Function

    ''' <summary>
    ''' Returns a unique key for the provided points. Points with the same coordinates share the same key.
    ''' </summary>
    Private Shared Function FormatUniqueLabel(label As String, startWp As Point3, midWp As Point3, endWp As Point3,
                                              dictionaryOfSumsFromEachPanel As Dictionary(Of String, String),
                                              theGeoWedgeCoordinatesDictionary As Dictionary(Of String, Integer)) As String
        ' This text is the lookup key for the sums dictionary. It is empty for invalid input, and
        ' then neither dictionary is touched.
        Dim coordinateSum As String = FormatCoordinateText(label, startWp, midWp, endWp)
        If coordinateSum = glo.Empty Then
            Return glo.Empty
        End If


        Dim key As String = glo.Empty
        ' Point sets with the same text reuse the cached key. A new text gets a new numbered key,
        ' which is cached. Without a sums dictionary, every call makes a new key.
        If dictionaryOfSumsFromEachPanel Is Nothing OrElse Not dictionaryOfSumsFromEachPanel.TryGetValue(coordinateSum, key) Then
            key = MakeUniqueKey(label, theGeoWedgeCoordinatesDictionary)
            If dictionaryOfSumsFromEachPanel IsNot Nothing Then dictionaryOfSumsFromEachPanel.Add(coordinateSum, key)
        End If

        ' The flags come from the signed points on every call, so mirrored sets share the base key
        ' but can differ in their suffix.
        Return key & BuildPointFlags(startWp, midWp, endWp)
    End Function

    ''' <summary>
    ''' Returns a numbered key for the provided label.
    ''' </summary>
    Private Shared Function MakeUniqueKey(label As String, theGeoWedgeCoordinatesDictionary As Dictionary(Of String, Integer)) As String
        ' If(label, ...) turns a Nothing label into an empty one before four name parts are
        ' removed.
        Dim dictionaryKey As String = Replace(Replace(Replace(Replace(If(label, glo.Empty), glo.Text_IllegalForKey, glo.Empty), glo.Text_InvalidIdCharacters, glo.Empty), glo.NamePart_LayerBrep, glo.Empty), glo.NamePart_NewLayerBrep, glo.Empty)
        ' A label that is empty after the removals falls back to the default key, so it still gets
        ' a number.
        If dictionaryKey = glo.Empty Then
            dictionaryKey = glo.Text_DefaultKey
        End If
        ' Without a counter dictionary the number is always 1, so keys are not unique across
        ' calls.
        Dim maxId As Integer = 1
        If theGeoWedgeCoordinatesDictionary IsNot Nothing Then
            ' The counter rises on each call for a cleaned label, so "A" gives 1, then 2.
            ' FormatUniqueLabel calls this only for new coordinate texts, so the number counts
            ' distinct point sets per label.
            If theGeoWedgeCoordinatesDictionary.ContainsKey(dictionaryKey) Then
                theGeoWedgeCoordinatesDictionary(dictionaryKey) += 1
            Else
                theGeoWedgeCoordinatesDictionary.Add(dictionaryKey, 1)
            End If
            maxId = theGeoWedgeCoordinatesDictionary(dictionaryKey)
        End If

        Return String.Format(glo.Format_UniqueKey, dictionaryKey, maxId)
    End Function

    ''' <summary>
    ''' Returns an empty string, Flag_X, Flag_Y, or both in X-then-Y order, depending on whether the
    ''' largest-magnitude X and Y values among the three points are positive.
    ''' </summary>
    Private Shared Function BuildPointFlags(firstPoint As Point3, secondPoint As Point3, thirdPoint As Point3) As String
        Dim coordinates As New List(Of Point3) From {firstPoint, secondPoint, thirdPoint}

        Dim flags As String = glo.Empty
        If HasDominantPositiveAxis(coordinates, True) Then
            flags &= glo.Flag_X
        End If
        If HasDominantPositiveAxis(coordinates, False) Then
            flags &= glo.Flag_Y
        End If

        Return flags
    End Function

    ''' <summary>
    ''' A Nothing list or a Nothing point does not throw. The list gives False and a Nothing point
    ''' is skipped.
    ''' </summary>
    Private Shared Function HasDominantPositiveAxis(coordinates As List(Of Point3), checkX As Boolean) As Boolean
        If coordinates Is Nothing Then
            Return False
        End If
        ' Takes the component with the largest absolute value and keeps its sign.
        Dim maxAbsValue As Double = 0.0
        Dim maxSignedValue As Double = 0.0
        For Each item In coordinates
            If item Is Nothing Then Continue For

            Dim relativeTest As Double = CDbl(If(checkX, item.x, item.y))
            Dim relativeTestAbs As Double = Math.Abs(relativeTest)
            ' The strict comparison keeps the first of equal magnitudes. Example: x values 2, -5
            ' and 3 give -5, so the result is False.
            If relativeTestAbs > maxAbsValue Then
                maxAbsValue = relativeTestAbs
                maxSignedValue = relativeTest
            End If
        Next
        ' All-zero or all-missing values leave 0 and give False. A positive value of 0.000001 or
        ' less also gives False.
        Return maxSignedValue > 0.000001
    End Function

    ''' <summary>
    ''' Sends the three points with their label to the Syleza model. Returns true if the commands were executed.
    ''' </summary>
    Private Function SendPointCommands(label As String, startWp As Point3, midWp As Point3, endWp As Point3, ByRef nextPointId As Integer) As Boolean
        ' Requires an open job, a non-empty label and all three points.
        If SylezaModel Is Nothing OrElse label = glo.Empty OrElse startWp Is Nothing OrElse midWp Is Nothing OrElse endWp Is Nothing Then
            Return False
        End If

        ' Three consecutive ids are taken and nextPointId moves past them before the commands are
        ' built. A start of 7 gives ids 7, 8 and 9 and leaves 10, even if the build or execution
        ' fails.
        Dim firstId As Integer = nextPointId
        nextPointId += 1
        Dim secondId As Integer = nextPointId
        nextPointId += 1
        Dim thirdId As Integer = nextPointId
        nextPointId += 1
        Dim newCommands As List(Of String) = BuildPointCommandList(label, startWp, midWp, endWp, firstId, secondId, thirdId)

        ' The list is empty when any id is 0 or less, for example if the caller starts nextPointId
        ' at 0.
        If newCommands.Any = False Then
            Return False
        End If

        Try
            SylezaModel.Commands.ActionType = CommandsActionType.Single
            SylezaModel.Commands.Initialize(CreateDefaultPlane(), CoordinateType.Global, 1, glo.Empty)

            ' Clearing removes lines from any earlier batch, so only this point set and label run.
            SylezaModel.Commands.CommandList.Clear()
            SylezaModel.Commands.CommandList.AddRange(newCommands)
            SylezaModel.Commands.Execute(2, True, True)

            Return True
        Catch ex As Exception
            AppGlobals.LoggerFor(glo.LoggerName_PointCommands).Error(ex, String.Format(glo.Message_ErrorSendingPointCommands, label, ex.Message))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates the commands that place the three points and their label.
    ''' </summary>
    Private Shared Function BuildPointCommandList(label As String, startWp As Point3, midWp As Point3, endWp As Point3,
                                                  firstId As Integer, secondId As Integer, thirdId As Integer) As List(Of String)
        Dim newCommands As New List(Of String)
        If label = glo.Empty OrElse startWp Is Nothing OrElse midWp Is Nothing OrElse endWp Is Nothing OrElse
           firstId <= 0 OrElse secondId <= 0 OrElse thirdId <= 0 Then
            Return newCommands
        End If

        ' The point set is named after the first id, and the label block reuses that name.
        Dim pointSetName As String = String.Format(glo.Format_PointSetName, firstId)
        newCommands.Add(glo.Command_PointsBegin)
        newCommands.Add(glo.Command_PointsHeader)
        ' Point lines use full coordinates through FormatCoordinate, not the 3-decimal rounding
        ' used for keys.
        newCommands.Add(String.Format(glo.Command_PointFormat, firstId, FormatCoordinate(CDbl(startWp.x)), FormatCoordinate(CDbl(startWp.y)), FormatCoordinate(CDbl(startWp.z))))
        newCommands.Add(String.Format(glo.Command_PointFormat, secondId, FormatCoordinate(CDbl(midWp.x)), FormatCoordinate(CDbl(midWp.y)), FormatCoordinate(CDbl(midWp.z))))
        newCommands.Add(String.Format(glo.Command_PointFormat, thirdId, FormatCoordinate(CDbl(endWp.x)), FormatCoordinate(CDbl(endWp.y)), FormatCoordinate(CDbl(endWp.z))))
        newCommands.Add(glo.Command_PointsEnd)
        ' The ids are written with the invariant culture, so the output does not depend on the
        ' machine's culture settings.
        newCommands.AddRange(WrapLines(String.Format(glo.Command_PointSetFormat, pointSetName), New List(Of String) From {
                                firstId.ToString(CultureInfo.InvariantCulture),
                                secondId.ToString(CultureInfo.InvariantCulture),
                                thirdId.ToString(CultureInfo.InvariantCulture)}, glo.Command_PointSetSeparator))
        ' The label block holds the set name and the label text through FormatDisplayValue, two
        ' fixed options, and the first point id.
        newCommands.AddRange(WrapLines(glo.Command_Label, New List(Of String) From {
                                String.Format(glo.Command_LabelName, FormatDisplayValue(pointSetName, False)),
                                String.Format(glo.Command_LabelText, FormatDisplayValue(label, False)),
                                glo.Command_LabelOption1,
                                glo.Command_LabelOption2,
                                String.Format(glo.Command_LabelId, firstId.ToString(CultureInfo.InvariantCulture))}, glo.Command_LabelSeparator))
        Return newCommands
    End Function

    ''' <summary>
    ''' Formats a point rounded to 3 decimals.
    ''' </summary>
    Private Shared Function FormatPointRaw(point As Point3) As String
        If point Is Nothing Then
            Return glo.Empty
        End If

        ' Signed and rounded, so this text serves as the grouping key in GroupMemberSides. For
        ' example, 1.0001 and 1.0004 both become 1 and fall into the same group.
        Dim roundedX As Decimal = Math.Round(point.x, 3, MidpointRounding.AwayFromZero)
        Dim roundedY As Decimal = Math.Round(point.y, 3, MidpointRounding.AwayFromZero)
        Dim roundedZ As Decimal = Math.Round(point.z, 3, MidpointRounding.AwayFromZero)
        Return String.Format(glo.Format_Triple, FormatCoordinate(CDbl(roundedX)), FormatCoordinate(CDbl(roundedY)), FormatCoordinate(CDbl(roundedZ)))
    End Function

    ''' <summary>
    ''' Groups the brace member ends that share a common working point.
    ''' </summary>
    Private Shared Function GroupMemberSides(members As List(Of Pat_IFC_Member), ByRef nextPointId As Integer) As List(Of BraceConnection)
        ' Both dictionaries use ordinal comparison, so point keys must match character for
        ' character.
        Dim connectionsByKey As New Dictionary(Of String, BraceConnection)(StringComparer.Ordinal)
        Dim sideKeysByPoint As New Dictionary(Of String, HashSet(Of String))(StringComparer.Ordinal)

        ' For a Nothing list, the result is empty and nextPointId is unchanged.
        If members Is Nothing Then
            Return New List(Of BraceConnection)
        End If

        ' Only members with a common working point at the start or the end take part. The full
        ' list is still used to find connected members.
        Dim braceMembers As List(Of Pat_IFC_Member) = members.Where(Function(member) member IsNot Nothing AndAlso (member.StartBraceCommonWorkingPoint IsNot Nothing OrElse member.EndBraceCommonWorkingPoint IsNot Nothing)).ToList
        For Each member In braceMembers
            ' Both ends are checked. An end is skipped when its common point or its node is
            ' Nothing.
            For Each isStart As Boolean In New Boolean() {True, False}
                Dim commonPoint As Point3 = If(isStart, member.StartBraceCommonWorkingPoint, member.EndBraceCommonWorkingPoint)
                Dim node As Pat_Node = If(isStart, member.PG_StartNode, member.PG_EndNode)
                If commonPoint IsNot Nothing AndAlso node IsNot Nothing Then
                    Dim pointKey As String = FormatPointRaw(commonPoint)
                    If pointKey <> glo.Empty Then
                        Dim connection As BraceConnection = Nothing
                        If Not connectionsByKey.TryGetValue(pointKey, connection) Then
                            ' A new point key takes the next id, so connections are numbered in
                            ' first-seen order.
                            connection = New BraceConnection With {.PointId = nextPointId, .PointKey = pointKey, .CommonPoint = commonPoint}
                            nextPointId += 1
                            connectionsByKey.Add(pointKey, connection)
                            sideKeysByPoint.Add(pointKey, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
                        End If

                        ' The side key is the panel, the member number and the end, so a member
                        ' listed twice adds each end only once. The set ignores case.
                        Dim sideKey As String = String.Format(glo.Format_Triple, member.PanelID, member.MemberNum, If(isStart, glo.Text_Start, glo.Text_End))
                        If sideKeysByPoint(pointKey).Add(sideKey) Then
                            ' The primary member is looked up in the full members list, not just
                            ' among the brace members.
                            connection.Sides.Add(New BraceSide With {.Member = member, .IsStartSide = isStart, .PrimaryMember = FindConnectedMember(member, members, isStart)})
                        End If
                    End If
                End If
            Next
        Next

        ' Only points shared by at least two ends are returned, ordered by id. Ids of dropped
        ' single-end points stay used, so returned ids can skip numbers.
        Return connectionsByKey.Values.Where(Function(connection) connection.Sides.Count > 1).OrderBy(Function(connection) connection.PointId).ToList
    End Function

    ''' <summary>
    ''' True when FindPrimaryMemberFromSelections finds a member and at least one side holds a
    ''' different member object, compared by reference.
    ''' </summary>
    Private Shared Function HasSidesWithBeam(connection As BraceConnection) As Boolean
        Dim target = FindPrimaryMemberFromSelections(connection)
        Return target IsNot Nothing AndAlso connection.Sides.Any(Function(side) side.Member IsNot target)
    End Function

    ''' <summary>
    ''' Returns the primary member that the start or end of <paramref name="member"/> connects to.
    ''' </summary>
    Private Shared Function FindConnectedMember(member As Pat_IFC_Member, members As List(Of Pat_IFC_Member), isStart As Boolean) As Pat_IFC_Member
        If member Is Nothing OrElse members Is Nothing Then
            Return Nothing
        End If

        ' The start or end connector is chosen by isStart. A missing connector means no primary
        ' member.
        Dim connector = If(isStart, member.PrimStartConnBeamID, member.PrimEndConnBeamID)
        If connector Is Nothing Then
            Return Nothing
        End If

        ' Matches on both PanelID and MemberNum and returns the first match, or Nothing if none
        ' matches.
        Return members.FirstOrDefault(Function(candidate) candidate IsNot Nothing AndAlso candidate.PanelID = connector.PanelID AndAlso candidate.MemberNum = connector.MemberNum)
    End Function

#End Region


End Class

End Namespace
