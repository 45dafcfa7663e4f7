' Stages a file, copies it to a target path and then checks the copy by sampling its presence and
' SHA-256 hash at timed checkpoints. It classifies the result and writes diagnostics, a recovery
' copy and a bundle folder. CreateSaveRequest builds the SaveReport that every later step reads
' and extends. A stage file must exist before SaveToTarget runs. SaveToTarget then verifies the
' stage, copies, verifies the target and classifies, and FinalizeResult writes the files, builds
' the SaveResult and deletes the stage and seed. BuildFailureResult is the alternative ending when
' producing the stage file threw. The report's Exceptions list collects messages from every step,
' and GetFailureDetail later picks one to show the user.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization
Imports Microsoft.Office.Interop
Imports Resources2
Imports BelneRex

Namespace MemberTopology
Friend Module SaveWorkflow
    Public Const BaseDirectory As String = "C:\AlviRex\BelneRex"
    Public Const DiagnosticsDirectory As String = "C:\AlviRex\BelneRex\logs\save-diagnostics"
    Public Const StagingDirectory As String = "C:\AlviRex\BelneRex\save-staging"
    Public Const RecoveryDirectory As String = "C:\AlviRex\BelneRex\save-recovery"
    Public Const DiagnosticsBundlesDirectory As String = "C:\AlviRex\BelneRex\save-diagnostics-bundles"

    ''' <summary>
    ''' Values are offsets from the start of the checkpoint run, not gaps between checks.
    ''' CaptureCheckpoints sleeps only the difference: 0, 250, 750, 4000 and 10000 ms. Verifying a
    ''' target therefore blocks the calling thread for at least 15 seconds, whether the copy worked
    ''' or not.
    ''' </summary>
    Private ReadOnly TargetCheckpointDelaysMs As Integer() = {0, 250, 1000, 5000, 15000}
    ''' <summary>
    ''' Offsets for checks on the stage file, used only by CaptureStageDiagnostics. The sleeps come
    ''' to 250, 750 and 2000 ms, so about 3 seconds in total.
    ''' </summary>
    Private ReadOnly StageCheckpointDelaysMs As Integer() = {0, 250, 1000, 3000}

    ''' <summary>
    ''' The GUID fragment makes ids unique even when two runs start in the same timestamp unit. The
    ''' id names the stage file, the recovery copy, the diagnostics files and the bundle folder.
    ''' </summary>
    Public Function CreateRunId() As String
        Return Date.UtcNow.ToString(ResourceStrings.aAy()) & ResourceStrings.DK() & Guid.NewGuid().ToString(ResourceStrings.gV()).Substring(0, 8)
    End Function

    ''' <summary>
    ''' GetFullPath resolves a relative target against the process's current directory and throws on
    ''' an invalid path, before any report exists. Because the stage path comes only from
    ''' correlationId, two requests that share an id also share one stage file.
    ''' </summary>
    Public Function CreateSaveRequest(correlationId As String, targetPath As String) As SaveReport
        EnsureDirectories()

        Dim fullPath As String = Path.GetFullPath(targetPath)
        Return New SaveReport() With {
            .CorrelationId = correlationId,
            .TargetPath = fullPath,
            .TargetDirectory = Path.GetDirectoryName(fullPath),
            .BaseFileName = Path.GetFileNameWithoutExtension(fullPath),
            .StageFilePath = GetStagePath(correlationId),
            .Environment = DescribeTargetLocation(fullPath)
        }
    End Function

    Public Function GetStagePath(correlationId As String) As String
        EnsureDirectories()
        Return Path.Combine(ResourceStrings.aAZ(), correlationId & ResourceStrings.Bz())
    End Function

    ''' <summary>
    ''' Shares the staging folder with GetStagePath and differs only in the appended suffix, so the
    ''' two files for one id sit side by side.
    ''' </summary>
    Public Function GetTemporaryPath(correlationId As String) As String
        EnsureDirectories()
        Return Path.Combine(ResourceStrings.aAZ(), correlationId & ResourceStrings.aAz())
    End Function

    ''' <summary>
    ''' Gathers location facts for the diagnostics. None of them changes how the save itself
    ''' behaves; they only appear in the JSON and summary.
    ''' </summary>
    Public Function DescribeTargetLocation(targetPath As String) As EnvironmentInfo
        Dim targetDirectory As String = Path.GetDirectoryName(targetPath)
        Dim isUnc As Boolean = targetPath.StartsWith(ResourceStrings.aaA())
        Dim driveType As String = ResourceStrings.aaa()
        Dim desktopPath As String = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        Dim documentsPath As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        Dim oneDrivePath As String = Environment.GetEnvironmentVariable(ResourceStrings.aaB())
        Try
            ' UNC paths skip DriveInfo, which needs a drive root, and get a fixed DriveType label
            ' instead.
            If isUnc Then
                driveType = ResourceStrings.aab()
            Else
                Dim rootPath As String = Path.GetPathRoot(targetPath)
                If Not String.IsNullOrWhiteSpace(rootPath) Then
                    ' For a path such as C:\data\book.xlsx the root is C:\ and the result is an
                    ' enum name such as Fixed or Network.
                    driveType = New DriveInfo(rootPath).DriveType.ToString()
                End If
            End If
        Catch ex As Exception
            ' A failed drive lookup is folded into the DriveType text instead of being thrown, so
            ' describing the location never aborts the request.
            driveType = ResourceStrings.aaC() & ex.Message & ResourceStrings.aac()
        End Try

        ' TargetDirectoryExists is sampled once here. SaveToTarget and IsTargetWriteBlocked check
        ' the folder again later rather than trusting this value.
        Return New EnvironmentInfo() With {
            .AppVersion = Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(),
            .WindowsVersion = Environment.OSVersion.VersionString,
            .ProcessBitness = If(Environment.Is64BitProcess, ResourceStrings.aad(), ResourceStrings.aaD()),
            .TargetPath = targetPath,
            .TargetDirectory = targetDirectory,
            .TargetDirectoryExists = Directory.Exists(targetDirectory),
            .DriveType = driveType,
            .IsUncPath = isUnc,
            .IsOneDrivePath = (Not String.IsNullOrWhiteSpace(oneDrivePath) AndAlso targetPath.StartsWith(oneDrivePath, StringComparison.OrdinalIgnoreCase)) OrElse targetPath.IndexOf(ResourceStrings.aaE(), StringComparison.OrdinalIgnoreCase) >= 0,
            .IsDesktopPath = Not String.IsNullOrWhiteSpace(desktopPath) AndAlso targetPath.StartsWith(desktopPath, StringComparison.OrdinalIgnoreCase),
            .IsDocumentsPath = Not String.IsNullOrWhiteSpace(documentsPath) AndAlso targetPath.StartsWith(documentsPath, StringComparison.OrdinalIgnoreCase)
        }
    End Function

    ''' <summary>
    ''' Each COM property read has its own Try, so a failing Version read still lets Build be
    ''' captured. Failures go into report.Exceptions, where GetFailureDetail may later pick one of
    ''' them as the user-facing failure detail.
    ''' </summary>
    Public Sub CaptureExcelEnvironment(report As SaveReport, excelApp As Excel.Application)
        If report Is Nothing OrElse report.Environment Is Nothing OrElse excelApp Is Nothing Then
            Return
        End If

        Try
            report.Environment.ExcelVersion = excelApp.Version
        Catch ex As Exception
            report.Exceptions.Add(ResourceStrings.aae() & ex.Message)
        End Try

        Try
            report.Environment.ExcelBuild = CStr(excelApp.Build)
        Catch ex As Exception
            report.Exceptions.Add(ResourceStrings.aaF() & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The prefix separates snapshots of the same workbook taken at different moments, since all
    ''' notes land in one flat list. Every property is read in its own Try for the same reason as in
    ''' CaptureExcelEnvironment.
    ''' </summary>
    Public Sub CaptureWorkbookState(report As SaveReport, workbook As Excel.Workbook, savePath As String, prefix As String)
        If report Is Nothing OrElse workbook Is Nothing Then
            Return
        End If

        AddNote(report, prefix & ResourceStrings.aaf() & savePath)
        AddNote(report, prefix & ResourceStrings.aaG() & Path.GetExtension(savePath))

        Try
            AddNote(report, prefix & ResourceStrings.aag() & workbook.Name)
        Catch ex As Exception
            report.Exceptions.Add(prefix & ResourceStrings.aaH() & ex.Message)
        End Try

        Try
            AddNote(report, prefix & ResourceStrings.aah() & workbook.FullName)
        Catch ex As Exception
            report.Exceptions.Add(prefix & ResourceStrings.aaI() & ex.Message)
        End Try

        Try
            AddNote(report, prefix & ResourceStrings.aai() & workbook.Path)
        Catch ex As Exception
            report.Exceptions.Add(prefix & ResourceStrings.aaJ() & ex.Message)
        End Try

        Try
            AddNote(report, prefix & ResourceStrings.aaj() & workbook.Saved.ToString())
        Catch ex As Exception
            report.Exceptions.Add(prefix & ResourceStrings.aaK() & ex.Message)
        End Try

        Try
            AddNote(report, prefix & ResourceStrings.aak() & workbook.ReadOnly.ToString())
        Catch ex As Exception
            report.Exceptions.Add(prefix & ResourceStrings.aaL() & ex.Message)
        End Try

        Try
            ' The FileFormat enum is cast to Integer so the note records the numeric format code
            ' rather than an enum name.
            AddNote(report, prefix & ResourceStrings.aal() & (CInt(workbook.FileFormat)).ToString())
        Catch ex As Exception
            report.Exceptions.Add(prefix & ResourceStrings.aaM() & ex.Message)
        End Try

        CaptureWorksheetNames(report, workbook, prefix)
    End Sub

    ''' <summary>
    ''' Adds one note describing a file's size, UTC write time and attributes, or a distinct note
    ''' when the file is absent. An IO failure becomes a labelled exception rather than propagating.
    ''' Blank paths and a null report are ignored silently.
    ''' </summary>
    Public Sub CaptureFileState(report As SaveReport, label As String, filePath As String, Optional includeHash As Boolean = False)
        If report Is Nothing OrElse String.IsNullOrWhiteSpace(filePath) Then
            Return
        End If

        Try
            If File.Exists(filePath) Then
                Dim info As New FileInfo(filePath)
                Dim note As String = label & ResourceStrings.aam() & info.Length.ToString() & ResourceStrings.aaN() & info.LastWriteTimeUtc.ToString(ResourceStrings.aAY()) & ResourceStrings.aan() & info.Attributes.ToString()

                If includeHash Then
                    Dim hash As String = ComputeFileHash(filePath)
                    ' ComputeFileHash swallows errors, so the flag recording whether a non-blank
                    ' hash came back is the only sign that hashing failed.
                    note &= ResourceStrings.aaO() & (Not String.IsNullOrWhiteSpace(hash)).ToString() & ResourceStrings.aao() & hash
                End If

                AddNote(report, note)
            Else
                AddNote(report, label & ResourceStrings.aaP())
            End If
        Catch ex As Exception
            report.Exceptions.Add(label & ResourceStrings.aap() & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Records the Excel application settings that most affect whether a save can complete, each
    ''' under its own Try so one COM failure leaves the others intact.
    ''' </summary>
    Public Sub CaptureApplicationState(report As SaveReport, excelApp As Excel.Application, prefix As String)
        If report Is Nothing OrElse excelApp Is Nothing Then
            Return
        End If

        Try
            AddNote(report, prefix & ResourceStrings.aaQ() & excelApp.DisplayAlerts.ToString())
        Catch ex As Exception
            report.Exceptions.Add(prefix & ResourceStrings.aaq() & ex.Message)
        End Try

        Try
            AddNote(report, prefix & ResourceStrings.aaR() & excelApp.Ready.ToString())
        Catch ex As Exception
            report.Exceptions.Add(prefix & ResourceStrings.aar() & ex.Message)
        End Try

        Try
            AddNote(report, prefix & ResourceStrings.aaS() & excelApp.Interactive.ToString())
        Catch ex As Exception
            report.Exceptions.Add(prefix & ResourceStrings.aas() & ex.Message)
        End Try

        Try
            AddNote(report, prefix & ResourceStrings.aaT() & excelApp.ScreenUpdating.ToString())
        Catch ex As Exception
            report.Exceptions.Add(prefix & ResourceStrings.aat() & ex.Message)
        End Try

        Try
            AddNote(report, prefix & ResourceStrings.aaU() & excelApp.Workbooks.Count.ToString())
        Catch ex As Exception
            report.Exceptions.Add(prefix & ResourceStrings.aau() & ex.Message)
        End Try

        Try
            AddNote(report, prefix & ResourceStrings.aaV() & excelApp.DefaultFilePath)
        Catch ex As Exception
            report.Exceptions.Add(prefix & ResourceStrings.aav() & ex.Message)
        End Try

        Try
            AddNote(report, prefix & ResourceStrings.aaW() & excelApp.StartupPath)
        Catch ex As Exception
            report.Exceptions.Add(prefix & ResourceStrings.aaw() & ex.Message)
        End Try

        Try
            AddNote(report, prefix & ResourceStrings.aaX() & excelApp.AltStartupPath)
        Catch ex As Exception
            report.Exceptions.Add(prefix & ResourceStrings.aax() & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs checks in a fixed order: path given, file exists, non-zero length, openable for read,
    ''' hashable, and different from previousHash. The first failure records a labelled exception
    ''' and returns ResourceStrings.c() in place of a hash. CaptureFileState runs first, so the
    ''' file's state is noted even when validation then fails.
    ''' </summary>
    Public Function ValidateAndHashFile(report As SaveReport, label As String, filePath As String, Optional previousHash As String = "") As String
        CaptureFileState(report, label, filePath, True)
        If String.IsNullOrWhiteSpace(filePath) Then
            If report IsNot Nothing Then
                report.Exceptions.Add(label & ResourceStrings.aaY())
            End If

            Return ResourceStrings.c()
        End If

        If Not File.Exists(filePath) Then
            If report IsNot Nothing Then
                report.Exceptions.Add(label & ResourceStrings.aay() & filePath)
            End If

            Return ResourceStrings.c()
        End If

        Dim info As New FileInfo(filePath)
        If info.Length <= 0 Then
            If report IsNot Nothing Then
                report.Exceptions.Add(label & ResourceStrings.aaZ() & filePath)
            End If

            Return ResourceStrings.c()
        End If

        Try
            ' The stream is opened and closed at once only to prove a read handle can be taken.
            ' FileShare.ReadWrite lets this succeed while another process still has the file open
            ' for writing.
            Using New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            End Using
        Catch ex As Exception
            If report IsNot Nothing Then
                report.Exceptions.Add(label & ResourceStrings.aaz() & ex.Message)
            End If

            Return ResourceStrings.c()
        End Try

        Dim hash As String = ComputeFileHash(filePath)
        If String.IsNullOrWhiteSpace(hash) Then
            If report IsNot Nothing Then
                report.Exceptions.Add(label & ResourceStrings.aBA())
            End If

            Return ResourceStrings.c()
        End If

        ' A hash equal to previousHash counts as a failure. This lets a caller detect that a save
        ' left the file unchanged. The comparison ignores case, so an uppercase HashFile result
        ' matches a lowercase hash from elsewhere.
        If Not String.IsNullOrWhiteSpace(previousHash) AndAlso String.Equals(hash, previousHash, StringComparison.OrdinalIgnoreCase) Then
            If report IsNot Nothing Then
                report.Exceptions.Add(label & ResourceStrings.aBa())
            End If

            Return ResourceStrings.c()
        End If

        Return hash
    End Function

    ''' <summary>
    ''' Main save path. It verifies the stage file, optionally probes the target folder, copies
    ''' stage to target, verifies the target over about 15 seconds, classifies the outcome and
    ''' finalizes. A null report returns an Unknown result without touching disk. A failed stage
    ''' check ends early as StageSaveFailed, and no copy is attempted.
    ''' </summary>
    Public Function SaveToTarget(report As SaveReport, continuationAction As String, probeFirst As Boolean) As SaveResult
        If report Is Nothing Then
            Return New SaveResult() With {
                .ContinuationAction = continuationAction,
                .Outcome = SaveOutcomeEnum.Unknown,
                .OutcomeName = SaveOutcomeEnum.Unknown.ToString(),
                .Succeeded = False,
                .UserMessage = ResourceStrings.aBB()
            }
        End If

        EnsureDirectories()

        AppGlobals.LoggerFor(ResourceStrings.aBb()).Information(ResourceStrings.aBC(), report.CorrelationId, report.TargetPath)

        If Not VerifyStageFile(report) Then
            CaptureStageDiagnostics(report)
            report.Outcome = SaveOutcomeEnum.StageSaveFailed
            ' The recovery copy must be made here, before FinalizeResult deletes the stage file.
            WriteRecoveryCopy(report)
            Return FinalizeResult(report, continuationAction)
        End If

        ' Probing first writes and deletes scratch files in the target folder even on a successful
        ' save. Without probeFirst, probes run only after the copy fails.
        If probeFirst Then
            report.PathProbes = RunPathProbes(report.TargetDirectory, report.BaseFileName, report.CorrelationId)
        End If

        ' Set before the Try so the flag stays True even when the copy throws, recording that a
        ' copy was started.
        report.TargetCopyAttempted = True

        Try
            ' Checked explicitly so the recorded exception names the missing folder rather than
            ' relying on File.Copy's own message.
            If Not Directory.Exists(report.TargetDirectory) Then
                Throw New DirectoryNotFoundException(ResourceStrings.aBc() & report.TargetDirectory)
            End If

            ' The overwrite flag replaces any existing file at the target path.
            File.Copy(report.StageFilePath, report.TargetPath, True)
            UnhideFile(report.TargetPath, report, ResourceStrings.aBD())
            ' Success means the file exists right after the copy, not merely that File.Copy
            ' returned. The checkpoints then test whether it stays.
            report.TargetCopySucceeded = File.Exists(report.TargetPath)
        Catch ex As Exception
            report.TargetCopySucceeded = False
            report.Exceptions.Add(ResourceStrings.aBd() & ex.Message)
            AppGlobals.LoggerFor(ResourceStrings.aBb()).[Error](ex, ResourceStrings.aBE(), report.TargetPath)
        End Try

        ' Probes after a failure explain why the copy failed. They are skipped here when
        ' probeFirst already filled PathProbes, so the folder is not probed twice.
        If Not report.TargetCopySucceeded OrElse Not File.Exists(report.TargetPath) Then
            If Not probeFirst Then
                report.PathProbes = RunPathProbes(report.TargetDirectory, report.BaseFileName, report.CorrelationId)
            End If
        End If

        ' Runs even when the copy failed. A missing target still waits the full checkpoint
        ' schedule and yields checkpoints with Exists False, which ClassifyOutcome relies on.
        VerifyTargetFile(report)
        CollectSameBasenameFiles(report)

        report.Outcome = ClassifyOutcome(report)
        report.OutcomeName = report.Outcome.ToString()
        ' Any outcome other than Success keeps a recovery copy of the stage content, so the user's
        ' data survives a failed or vanishing target.
        If report.Outcome <> SaveOutcomeEnum.Success Then
            WriteRecoveryCopy(report)
        End If

        Return FinalizeResult(report, continuationAction)
    End Function

    ''' <summary>
    ''' Ending used when producing the stage file threw, so SaveToTarget was never reached. With a
    ''' null report it only builds a StageSaveFailed result, and no diagnostics are written.
    ''' Otherwise it logs the failure, gathers stage diagnostics (about 3 seconds of checkpoints),
    ''' keeps a recovery copy if the stage or seed file exists, and finalizes as usual.
    ''' </summary>
    Public Function BuildFailureResult(report As SaveReport, continuationAction As String, failure As Exception) As SaveResult
        If report Is Nothing Then
            Return New SaveResult() With {
                .ContinuationAction = continuationAction,
                .Outcome = SaveOutcomeEnum.StageSaveFailed,
                .OutcomeName = SaveOutcomeEnum.StageSaveFailed.ToString(),
                .Succeeded = False,
                .UserMessage = ResourceStrings.aBe() & If(failure Is Nothing, ResourceStrings.c(), failure.Message)
            }
        End If

        If failure IsNot Nothing Then
            report.Exceptions.Add(ResourceStrings.aBF() & failure.Message)
            AppGlobals.LoggerFor(ResourceStrings.aBf()).[Error](failure, ResourceStrings.aBG(), report.TargetPath)
        End If

        CaptureStageDiagnostics(report)
        report.Outcome = SaveOutcomeEnum.StageSaveFailed
        report.OutcomeName = report.Outcome.ToString()
        WriteRecoveryCopy(report)
        Return FinalizeResult(report, continuationAction)
    End Function

    ''' <summary>
    ''' End-to-end trial of the save path in a chosen folder. It names a target from
    ''' ResourceStrings.aBg(), a fresh run id and ResourceStrings.aq(), seeds the stage file, and
    ''' saves with probing first. A seeding error goes to BuildFailureResult with the same
    ''' continuation action.
    ''' </summary>
    Public Function SaveFileSafely(folderPath As String) As SaveResult
        Dim runId As String = CreateRunId()
        Dim targetPath As String = Path.Combine(Path.GetFullPath(folderPath), ResourceStrings.aBg() & runId & ResourceStrings.aq())
        Dim report As SaveReport = CreateSaveRequest(runId, targetPath)

        Try
            CreateSeedFile(report.StageFilePath)
        Catch ex As Exception
            Return BuildFailureResult(report, ResourceStrings.aBH(), ex)
        End Try

        Return SaveToTarget(report, ResourceStrings.aBH(), True)
    End Function

    ''' <summary>
    ''' Creates a fresh folder named from ResourceStrings.aBh() and a new run id under parentPath,
    ''' with three subfolders. It copies matching files from one application folder and the full
    ''' trees of two others into them, and writes a marker file with the local time. Copy errors are
    ''' not caught, so a locked or unreadable file aborts the call with the folder partly filled.
    ''' </summary>
    Public Function CreateSessionFolder(parentPath As String) As String
        EnsureDirectories()

        Dim sessionPath As String = Path.Combine(Path.GetFullPath(parentPath), ResourceStrings.aBh() & CreateRunId())
        Directory.CreateDirectory(sessionPath)
        Directory.CreateDirectory(Path.Combine(sessionPath, ResourceStrings.aBI()))
        Directory.CreateDirectory(Path.Combine(sessionPath, ResourceStrings.aBi()))
        Directory.CreateDirectory(Path.Combine(sessionPath, ResourceStrings.aBJ()))
        CopyMatchingFiles(Path.Combine(ResourceStrings.By(), ResourceStrings.aBI()), Path.Combine(sessionPath, ResourceStrings.aBI()), ResourceStrings.aBj())
        CopyDirectory(ResourceStrings.aBK(), Path.Combine(sessionPath, ResourceStrings.aBi()))
        CopyDirectory(ResourceStrings.aBk(), Path.Combine(sessionPath, ResourceStrings.aBJ()))
        File.WriteAllText(Path.Combine(sessionPath, ResourceStrings.aBL()), ResourceStrings.aBl() & DateTime.Now.ToString(ResourceStrings.aBM()), Encoding.UTF8)
        Return sessionPath
    End Function

    ''' <summary>
    ''' Deletes files last written before the cutoff in four folder trees, then removes directories
    ''' left empty. Files go first so that folders they emptied are removed in the same call.
    ''' </summary>
    Public Sub PurgeOldFiles(days As Integer)
        EnsureDirectories()

        ' Math.Abs makes days = -7 act like 7, and days = 0 sets the cutoff to now, which removes
        ' every file written earlier. Integer.MinValue makes Math.Abs throw OverflowException.
        Dim cutoffUtc As Date = Date.UtcNow.AddDays(-Math.Abs(days))
        DeleteOldFiles(ResourceStrings.aBK(), cutoffUtc)
        DeleteOldFiles(ResourceStrings.aBk(), cutoffUtc)
        DeleteOldFiles(ResourceStrings.aAZ(), cutoffUtc)
        DeleteOldFiles(ResourceStrings.lp(), cutoffUtc)
        DeleteEmptyDirectories(ResourceStrings.aBK())
        DeleteEmptyDirectories(ResourceStrings.aBk())
        DeleteEmptyDirectories(ResourceStrings.aAZ())
        DeleteEmptyDirectories(ResourceStrings.lp())
    End Sub

    ''' <summary>
    ''' Directory.CreateDirectory does nothing for folders that already exist, so callers run this
    ''' freely before any write. The bundle root from ResourceStrings.lp() is not created here;
    ''' WriteBundle creates it through the bundle folder path.
    ''' </summary>
    Private Sub EnsureDirectories()
        Directory.CreateDirectory(ResourceStrings.By())
        Directory.CreateDirectory(Path.Combine(ResourceStrings.By(), ResourceStrings.aBI()))
        Directory.CreateDirectory(ResourceStrings.aBK())
        Directory.CreateDirectory(ResourceStrings.aAZ())
        Directory.CreateDirectory(ResourceStrings.aBk())
    End Sub

    ''' <summary>
    ''' The stage is accepted only if it exists, is non-empty, can be opened for reading and
    ''' produces a hash. An early return leaves StageHash unset, so ClassifyOutcome can never report
    ''' Success for this report.
    ''' </summary>
    Private Function VerifyStageFile(report As SaveReport) As Boolean
        If String.IsNullOrWhiteSpace(report.StageFilePath) OrElse Not File.Exists(report.StageFilePath) Then
            report.Exceptions.Add(ResourceStrings.aBm() & report.StageFilePath)
            Return False
        End If

        Dim info As New FileInfo(report.StageFilePath)
        If info.Length <= 0 Then
            report.Exceptions.Add(ResourceStrings.aBN() & report.StageFilePath)
            Return False
        End If

        Try
            Using New FileStream(report.StageFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            End Using
        Catch ex As Exception
            report.Exceptions.Add(ResourceStrings.aBn() & ex.Message)
            Return False
        End Try

        report.StageHash = HashFile(report.StageFilePath)
        ' StageVerified comes from the hash alone. The checks above have already returned False
        ' for any other failure.
        report.StageVerified = Not String.IsNullOrWhiteSpace(report.StageHash)
        If Not report.StageVerified Then
            report.Exceptions.Add(ResourceStrings.aBO())
        End If

        Return report.StageVerified
    End Function

    ''' <summary>
    ''' Each of the three diagnostics runs only while its list is still empty. A second call on the
    ''' same report repeats neither the probes nor the roughly 3-second checkpoint wait.
    ''' </summary>
    Private Sub CaptureStageDiagnostics(report As SaveReport)
        If report Is Nothing Then
            Return
        End If

        If Not report.StagePathProbes.Any() Then
            ' Probes the staging folder with names built from the correlation id. This shows
            ' whether the stage failed because that folder refuses writes.
            report.StagePathProbes = RunPathProbes(ResourceStrings.aAZ(), ResourceStrings.aBo() & report.CorrelationId, report.CorrelationId)
        End If

        If Not report.StageVerificationCheckpoints.Any() Then
            report.StageVerificationCheckpoints = CaptureCheckpoints(report.StageFilePath, StageCheckpointDelaysMs)
        End If

        If Not report.StageSameBasenameFiles.Any() Then
            ' Lists files in the staging folder that share the stage file's base name, such as
            ' leftovers from earlier runs with the same id.
            FindSameBasenameFiles(ResourceStrings.aAZ(), Path.GetFileNameWithoutExtension(report.StageFilePath), report.StageSameBasenameFiles, report.Exceptions, ResourceStrings.aBP())
        End If
    End Sub

    ''' <summary>
    ''' Runs four probes that share one base name. Three create and delete files with different
    ''' extensions; the ResourceStrings.Bz() extension matches the stage file and
    ''' ResourceStrings.aq() matches the target that SaveFileSafely names. The fourth probe creates
    ''' and renames. IsExtensionBlocked matches on these probe names, so renaming a probe here means
    ''' changing it there too.
    ''' </summary>
    Private Function RunPathProbes(folderPath As String, baseName As String, suffix As String) As List(Of PathProbe)
        Return New List(Of PathProbe) From {
            ProbeCreateDelete(folderPath, baseName & ResourceStrings.aBp() & suffix, ResourceStrings.eF(), ResourceStrings.aBQ()),
            ProbeCreateDelete(folderPath, baseName & ResourceStrings.aBp() & suffix, ResourceStrings.Bz(), ResourceStrings.aBq()),
            ProbeCreateDelete(folderPath, baseName & ResourceStrings.aBp() & suffix, ResourceStrings.aq(), ResourceStrings.aBR()),
            ProbeCreateRename(folderPath, baseName & ResourceStrings.aBp() & suffix)
        }
    End Function

    ''' <summary>
    ''' Records separately whether creating and deleting a scratch file work. A missing folder
    ''' yields only an error message and no file operations. DeleteSucceeded stays at its default
    ''' when the file was never created.
    ''' </summary>
    Private Function ProbeCreateDelete(folderPath As String, fileBaseName As String, extension As String, probeName As String) As PathProbe
        Dim probePath As String = Path.Combine(folderPath, fileBaseName & extension)
        Dim probe As New PathProbe() With {
            .ProbeName = probeName,
            .SourcePath = probePath
        }

        If String.IsNullOrWhiteSpace(folderPath) OrElse Not Directory.Exists(folderPath) Then
            probe.ErrorMessage = ResourceStrings.aBr()
            Return probe
        End If

        Try
            File.WriteAllText(probePath, ResourceStrings.aBS(), Encoding.UTF8)
            probe.CreateSucceeded = File.Exists(probePath)
        Catch ex As Exception
            probe.ErrorMessage = ex.Message
        End Try

        Try
            If File.Exists(probePath) Then
                File.Delete(probePath)
                probe.DeleteSucceeded = Not File.Exists(probePath)
            End If
        Catch ex As Exception
            ' A delete error is appended to any create error after a separator, so one probe can
            ' report both failures.
            probe.ErrorMessage = If(String.IsNullOrWhiteSpace(probe.ErrorMessage), ResourceStrings.c(), probe.ErrorMessage & ResourceStrings.Ou()) & ResourceStrings.aBs() & ex.Message
        End Try

        Return probe
    End Function

    ''' <summary>
    ''' Tests whether a file can be created under one extension and renamed to another, which tells
    ''' extension-based blocking apart from a folder that refuses all writes.
    ''' </summary>
    Private Function ProbeCreateRename(folderPath As String, fileBaseName As String) As PathProbe
        Dim sourcePath As String = Path.Combine(folderPath, fileBaseName & ResourceStrings.aBT())
        Dim renamedPath As String = Path.Combine(folderPath, fileBaseName & ResourceStrings.aBt())
        Dim probe As New PathProbe() With {
            .ProbeName = ResourceStrings.aBU(),
            .SourcePath = sourcePath,
            .TargetPath = renamedPath
        }

        If String.IsNullOrWhiteSpace(folderPath) OrElse Not Directory.Exists(folderPath) Then
            probe.ErrorMessage = ResourceStrings.aBu()
            Return probe
        End If

        Try
            File.WriteAllText(sourcePath, ResourceStrings.aBV(), Encoding.UTF8)
            probe.CreateSucceeded = File.Exists(sourcePath)

            If probe.CreateSucceeded Then
                ' A stale renamed file from an earlier probe is removed first, because File.Move
                ' throws when the destination already exists.
                If File.Exists(renamedPath) Then
                    File.Delete(renamedPath)
                End If

                File.Move(sourcePath, renamedPath)
                probe.RenameSucceeded = File.Exists(renamedPath)
            End If
        Catch ex As Exception
            probe.ErrorMessage = ex.Message
        End Try

        ' Cleanup runs whether or not the steps above worked. DeleteSucceeded is True only when
        ' neither file is left.
        Try
            If File.Exists(sourcePath) Then
                File.Delete(sourcePath)
            End If

            If File.Exists(renamedPath) Then
                File.Delete(renamedPath)
            End If

            probe.DeleteSucceeded = Not File.Exists(sourcePath) AndAlso Not File.Exists(renamedPath)
        Catch ex As Exception
            probe.ErrorMessage = If(String.IsNullOrWhiteSpace(probe.ErrorMessage), ResourceStrings.c(), probe.ErrorMessage & ResourceStrings.Ou()) & ResourceStrings.aBv() & ex.Message
        End Try

        Return probe
    End Function

    ''' <summary>
    ''' Samples the target on the full schedule. All returns True on an empty list, so the Any guard
    ''' keeps an empty run from counting as present throughout. FinalHash comes from the last
    ''' checkpoint that both saw the file and hashed it. If the file is hashed at 0 ms and gone by
    ''' 5000 ms, FinalHash still holds the 0 ms hash.
    ''' </summary>
    Private Sub VerifyTargetFile(report As SaveReport)
        report.VerificationCheckpoints = CaptureCheckpoints(report.TargetPath, TargetCheckpointDelaysMs)
        report.FinalFilePresentAtAllCheckpoints = report.VerificationCheckpoints.Any() AndAlso report.VerificationCheckpoints.All(Function(checkpoint) checkpoint.Exists)
        Dim lastHashed As VerificationCheckpoint = report.VerificationCheckpoints.LastOrDefault(Function(checkpoint) checkpoint.Exists AndAlso Not String.IsNullOrWhiteSpace(checkpoint.Sha256))
        If lastHashed IsNot Nothing Then
            report.FinalHash = lastHashed.Sha256
        End If
    End Sub

    ''' <summary>
    ''' Treats the delays as offsets from the start and sleeps only the remainder. Time spent
    ''' hashing is not subtracted, so if a check at 250 ms takes 100 ms, the 1000 ms check actually
    ''' happens near 1100 ms. An offset below the previous one gives a non-positive wait, and that
    ''' check runs immediately.
    ''' </summary>
    Private Function CaptureCheckpoints(filePath As String, delaysMs As Integer()) As List(Of VerificationCheckpoint)
        Dim checkpoints As New List(Of VerificationCheckpoint)()
        Dim elapsedMs As Integer = 0

        For Each delayMs As Integer In delaysMs
            Dim waitMs As Integer = delayMs - elapsedMs
            If waitMs > 0 Then
                Threading.Thread.Sleep(waitMs)
            End If

            checkpoints.Add(CaptureCheckpoint(filePath, delayMs))
            elapsedMs = delayMs
        Next

        Return checkpoints
    End Function

    ''' <summary>
    ''' Each step is guarded so one failure still leaves the other fields filled. An open failure
    ''' does not stop the hash attempt, and a hash error is appended to any open error. The outer
    ''' Catch covers a failure reading FileInfo. For an absent file every field except the delay and
    ''' timestamp keeps its default, and Exists stays False.
    ''' </summary>
    Private Function CaptureCheckpoint(filePath As String, delayMs As Integer) As VerificationCheckpoint
        Dim checkpoint As New VerificationCheckpoint() With {
            .DelayMs = delayMs,
            .TimestampUtc = Date.UtcNow.ToString(ResourceStrings.aAY())
        }

        Try
            If File.Exists(filePath) Then
                Dim info As New FileInfo(filePath)
                checkpoint.Exists = True
                checkpoint.LengthBytes = info.Length
                checkpoint.LastWriteUtc = info.LastWriteTimeUtc.ToString(ResourceStrings.aAY())
                checkpoint.Attributes = info.Attributes.ToString()

                Try
                    Using New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        checkpoint.OpenReadSucceeded = True
                    End Using
                Catch ex As Exception
                    checkpoint.OpenReadSucceeded = False
                    checkpoint.ErrorMessage = ex.Message
                End Try

                Try
                    checkpoint.Sha256 = HashFile(filePath)
                Catch ex As Exception
                    checkpoint.ErrorMessage = If(String.IsNullOrWhiteSpace(checkpoint.ErrorMessage), ResourceStrings.c(), checkpoint.ErrorMessage & ResourceStrings.Ou()) & ResourceStrings.aBW() & ex.Message
                End Try
            End If
        Catch ex As Exception
            checkpoint.ErrorMessage = ex.Message
        End Try

        Return checkpoint
    End Function

    ''' <summary>
    ''' Lists files in the target folder whose names start with the target's base name. This can
    ''' show a save that landed under a different extension or name. Nothing happens if the folder
    ''' does not exist.
    ''' </summary>
    Private Sub CollectSameBasenameFiles(report As SaveReport)
        If String.IsNullOrWhiteSpace(report.TargetDirectory) OrElse Not Directory.Exists(report.TargetDirectory) Then
            Return
        End If

        FindSameBasenameFiles(report.TargetDirectory, report.BaseFileName, report.SameBasenameFiles, report.Exceptions, ResourceStrings.aBw())
    End Sub

    ''' <summary>
    ''' Order matters, because the first matching rule wins. Success needs a verified stage,
    ''' presence at all checkpoints and equal stage and final hashes. Otherwise, a file that
    ''' vanished comes before probe-based causes. Example: copy succeeded, file present at 0, 250
    ''' and 1000 ms but missing at 5000 ms, giving CreatedThenMissing. Example: present throughout
    ''' but with a different hash; no rule below matches unless the probes show blocking, so the
    ''' result is Unknown.
    ''' </summary>
    Private Function ClassifyOutcome(report As SaveReport) As SaveOutcomeEnum
        Dim anyPresent As Boolean = report.VerificationCheckpoints.Any(Function(checkpoint) checkpoint.Exists)
        Dim anyMissing As Boolean = report.VerificationCheckpoints.Any(Function(checkpoint) Not checkpoint.Exists)
        Dim hashesMatch As Boolean = Not String.IsNullOrWhiteSpace(report.StageHash) AndAlso String.Equals(report.StageHash, report.FinalHash, StringComparison.OrdinalIgnoreCase)

        If report.StageVerified AndAlso report.FinalFilePresentAtAllCheckpoints AndAlso hashesMatch Then
            Return SaveOutcomeEnum.Success
        End If

        If report.TargetCopySucceeded AndAlso anyMissing Then
            Return SaveOutcomeEnum.CreatedThenMissing
        End If

        ' Catches a file that was seen and then lost even though the copy itself threw and
        ' TargetCopySucceeded is False.
        If anyPresent AndAlso anyMissing Then
            Return SaveOutcomeEnum.CreatedThenMissing
        End If

        ' Both probe-based rules need PathProbes, which are filled only by probing first or after
        ' a failed copy.
        If IsExtensionBlocked(report) Then
            Return SaveOutcomeEnum.ExtensionBlocked
        End If

        If IsTargetWriteBlocked(report) Then
            Return SaveOutcomeEnum.TargetWriteBlocked
        End If

        ' Reached only from BuildFailureResult or other callers that skip SaveToTarget's early
        ' stage check; SaveToTarget itself returns before classifying when the stage fails.
        If Not report.StageVerified Then
            Return SaveOutcomeEnum.StageSaveFailed
        End If

        Return SaveOutcomeEnum.Unknown
    End Function

    ''' <summary>
    ''' True when a scratch file with another extension could be created but the target's extension
    ''' could not. The second half is met when the ResourceStrings.aq() create probe failed, or when
    ''' the rename probe created its file but could not rename it. With no probes both halves are
    ''' False.
    ''' </summary>
    Private Function IsExtensionBlocked(report As SaveReport) As Boolean
        Dim otherExtensionCreated As Boolean = report.PathProbes.Any(Function(probe) (probe.ProbeName = ResourceStrings.aBQ() OrElse probe.ProbeName = ResourceStrings.aBq()) AndAlso probe.CreateSucceeded)
        Dim targetExtensionFailed As Boolean = report.PathProbes.Any(Function(probe) (probe.ProbeName = ResourceStrings.aBR() AndAlso Not probe.CreateSucceeded) OrElse (probe.ProbeName = ResourceStrings.aBU() AndAlso probe.CreateSucceeded AndAlso Not probe.RenameSucceeded))
        Return otherExtensionCreated AndAlso targetExtensionFailed
    End Function

    ''' <summary>
    ''' A missing target folder always counts as blocked. Without probes the verdict rests on the
    ''' copy failing and no target appearing. With probes, every probe must have failed both to
    ''' create and to rename; a single successful create rules it out.
    ''' </summary>
    Private Function IsTargetWriteBlocked(report As SaveReport) As Boolean
        If String.IsNullOrWhiteSpace(report.TargetDirectory) OrElse Not Directory.Exists(report.TargetDirectory) Then
            Return True
        End If

        If Not report.PathProbes.Any() Then
            Return Not report.TargetCopySucceeded AndAlso Not File.Exists(report.TargetPath)
        End If

        ' All returns True on an empty list, but that case is already handled above, so it cannot
        ' turn an unprobed folder into a blocked one.
        Return report.PathProbes.All(Function(probe) Not probe.CreateSucceeded AndAlso Not probe.RenameSucceeded)
    End Function

    ''' <summary>
    ''' Copies the stage file, or the seed file if there is no stage, into the recovery folder as
    ''' base name, separator, correlation id and stage extension. If neither file exists nothing is
    ''' written and RecoveryFilePath stays unset. Errors are recorded, not thrown, so finalizing
    ''' still goes ahead.
    ''' </summary>
    Private Sub WriteRecoveryCopy(report As SaveReport)
        If report Is Nothing Then
            Return
        End If

        Dim sourcePath As String = ResourceStrings.c()

        If Not String.IsNullOrWhiteSpace(report.StageFilePath) AndAlso File.Exists(report.StageFilePath) Then
            sourcePath = report.StageFilePath
        ElseIf Not String.IsNullOrWhiteSpace(report.SeedFilePath) AndAlso File.Exists(report.SeedFilePath) Then
            sourcePath = report.SeedFilePath
        Else
            Return
        End If

        Try
            EnsureDirectories()

            Dim recoveryName As String = report.BaseFileName & ResourceStrings.DK() & report.CorrelationId & ResourceStrings.Bz()
            report.RecoveryFilePath = Path.Combine(ResourceStrings.aBk(), recoveryName)
            File.Copy(sourcePath, report.RecoveryFilePath, True)
            UnhideFile(report.RecoveryFilePath, report, ResourceStrings.aBX())
        Catch ex As Exception
            report.Exceptions.Add(ResourceStrings.aBx() & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Order is required. Diagnostics are written first because WriteBundle copies them into the
    ''' bundle folder. If the bundle fails, diagnostics are written again so the saved files include
    ''' the bundle error. Stage and seed files are deleted only after the recovery copy and the user
    ''' message exist. Delete errors are added after the diagnostics files were written, so they
    ''' appear in report.Exceptions but not in those files.
    ''' </summary>
    Private Function FinalizeResult(report As SaveReport, continuationAction As String) As SaveResult
        report.CompletedUtc = Date.UtcNow.ToString(ResourceStrings.aAY())
        report.OutcomeName = report.Outcome.ToString()
        ' The bundle path is fixed before writing the diagnostics so the JSON and summary already
        ' name it.
        report.AutomaticBundlePath = Path.Combine(ResourceStrings.lp(), ResourceStrings.aBh() & report.CorrelationId)

        Try
            WriteDiagnostics(report)
        Catch ex As Exception
            report.Exceptions.Add(ResourceStrings.aBY() & ex.Message)
            AppGlobals.LoggerFor(ResourceStrings.aBy()).[Error](ex, ResourceStrings.aBZ(), report.TargetPath)
        End Try

        Try
            WriteBundle(report)
            AppGlobals.LoggerFor(ResourceStrings.aBy()).Information(ResourceStrings.aBz(), report.CorrelationId, report.AutomaticBundlePath)
        Catch ex As Exception
            report.Exceptions.Add(ResourceStrings.abA() & ex.Message)
            AppGlobals.LoggerFor(ResourceStrings.aBy()).[Error](ex, ResourceStrings.aba(), report.TargetPath)

            Try
                WriteDiagnostics(report)
            Catch innerEx As Exception
                AppGlobals.LoggerFor(ResourceStrings.aBy()).[Error](innerEx, ResourceStrings.abB(), report.TargetPath)
            End Try
        End Try

        Dim result As New SaveResult() With {
            .ContinuationAction = continuationAction,
            .CorrelationId = report.CorrelationId,
            .Outcome = report.Outcome,
            .OutcomeName = report.OutcomeName,
            .Succeeded = (report.Outcome = SaveOutcomeEnum.Success),
            .TargetPath = report.TargetPath,
            .RecoveryFilePath = report.RecoveryFilePath,
            .DiagnosticsJsonPath = report.DiagnosticsJsonPath,
            .DiagnosticsSummaryPath = report.DiagnosticsSummaryPath,
            .AutomaticBundlePath = report.AutomaticBundlePath,
            .StageHash = report.StageHash,
            .FinalHash = report.FinalHash,
            .FailureDetail = GetFailureDetail(report)
        }

        ' FailureDetail is taken from report.Exceptions at this point, so errors added by the
        ' deletes below are not part of it.
        result.UserMessage = BuildUserMessage(result)

        Try
            If File.Exists(report.StageFilePath) Then
                File.Delete(report.StageFilePath)
            End If
        Catch ex As Exception
            report.Exceptions.Add(ResourceStrings.abb() & ex.Message)
        End Try

        Try
            If Not String.IsNullOrWhiteSpace(report.SeedFilePath) AndAlso File.Exists(report.SeedFilePath) Then
                File.Delete(report.SeedFilePath)
            End If
        Catch ex As Exception
            report.Exceptions.Add(ResourceStrings.abC() & ex.Message)
        End Try

        AppGlobals.LoggerFor(ResourceStrings.aBy()).Information(ResourceStrings.abc(), report.CorrelationId, report.OutcomeName, report.TargetPath)
        Return result
    End Function

    ''' <summary>
    ''' Writes a JSON dump of the whole report and a text summary into a subfolder named after the
    ''' local date. Both file paths are stored on the report before serializing, so the JSON
    ''' contains its own paths. A second call in FinalizeResult overwrites the same two files.
    ''' </summary>
    Private Sub WriteDiagnostics(report As SaveReport)
        EnsureDirectories()

        Dim dayFolder As String = Path.Combine(ResourceStrings.aBK(), Date.Now.ToString(ResourceStrings.abD()))
        Dim basePath As String = Path.Combine(dayFolder, report.CorrelationId)
        Directory.CreateDirectory(dayFolder)
        report.DiagnosticsJsonPath = basePath & ResourceStrings.abd()
        report.DiagnosticsSummaryPath = basePath & ResourceStrings.abE()
        ' The raised limit stops the serializer from rejecting a large report; its default maximum
        ' is 2,097,152 characters.
        Dim serializer As New JavaScriptSerializer() With {
            .MaxJsonLength = Integer.MaxValue
        }

        File.WriteAllText(report.DiagnosticsJsonPath, serializer.Serialize(report), Encoding.UTF8)
        File.WriteAllText(report.DiagnosticsSummaryPath, BuildSummary(report), Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Seed, recovery and bundle lines appear only when their values are set, and each list section
    ''' appears only when the list has entries. TrimEnd removes the final line break that AppendLine
    ''' leaves.
    ''' </summary>
    Private Function BuildSummary(report As SaveReport) As String
        Dim summary As New StringBuilder()
        summary.AppendLine(ResourceStrings.lt())
        summary.AppendLine(ResourceStrings.abe() & report.CorrelationId)
        summary.AppendLine(ResourceStrings.abF() & report.OutcomeName)
        summary.AppendLine(ResourceStrings.abf() & report.TargetPath)
        summary.AppendLine(ResourceStrings.abG() & report.StageFilePath)

        If Not String.IsNullOrWhiteSpace(report.SeedFilePath) Then
            summary.AppendLine(ResourceStrings.abg() & report.SeedFilePath)
        End If

        If Not String.IsNullOrWhiteSpace(report.SeedTemplateHash) Then
            summary.AppendLine(ResourceStrings.abH() & report.SeedTemplateHash)
        End If

        If Not String.IsNullOrWhiteSpace(report.SeedHash) Then
            summary.AppendLine(ResourceStrings.abh() & report.SeedHash)
        End If

        summary.AppendLine(ResourceStrings.abI() & report.StartedUtc)
        summary.AppendLine(ResourceStrings.abi() & report.CompletedUtc)
        summary.AppendLine(ResourceStrings.abJ() & report.StageHash)
        summary.AppendLine(ResourceStrings.abj() & report.FinalHash)
        summary.AppendLine(ResourceStrings.abK() & report.TargetCopySucceeded.ToString())
        summary.AppendLine(ResourceStrings.abk() & report.FinalFilePresentAtAllCheckpoints.ToString())

        If Not String.IsNullOrWhiteSpace(report.RecoveryFilePath) Then
            summary.AppendLine(ResourceStrings.abL() & report.RecoveryFilePath)
        End If

        If Not String.IsNullOrWhiteSpace(report.AutomaticBundlePath) Then
            summary.AppendLine(ResourceStrings.abl() & report.AutomaticBundlePath)
        End If

        If report.Environment IsNot Nothing Then
            summary.AppendLine(ResourceStrings.abM() & report.Environment.WindowsVersion)
            summary.AppendLine(ResourceStrings.abm() & report.Environment.ProcessBitness)
            summary.AppendLine(ResourceStrings.abN() & report.Environment.ExcelVersion)
            summary.AppendLine(ResourceStrings.abn() & report.Environment.ExcelBuild)
            summary.AppendLine(ResourceStrings.abO() & report.Environment.DriveType)
            summary.AppendLine(ResourceStrings.abo() & report.Environment.TargetDirectoryExists.ToString())
            summary.AppendLine(ResourceStrings.abP() & report.Environment.IsUncPath.ToString() & ResourceStrings.abp() & report.Environment.IsOneDrivePath.ToString() & ResourceStrings.abQ() & report.Environment.IsDesktopPath.ToString() & ResourceStrings.abq() & report.Environment.IsDocumentsPath.ToString())
        End If

        If report.PathProbes.Any() Then
            summary.AppendLine(ResourceStrings.abR())
            For Each probe As PathProbe In report.PathProbes
                summary.AppendLine(ResourceStrings.abr() & probe.ProbeName & ResourceStrings.abS() & probe.CreateSucceeded.ToString() & ResourceStrings.abs() & probe.RenameSucceeded.ToString() & ResourceStrings.abT() & probe.DeleteSucceeded.ToString() & ResourceStrings.abt() & probe.ErrorMessage)
            Next
        End If

        If report.StagePathProbes.Any() Then
            summary.AppendLine(ResourceStrings.abU())
            For Each probe As PathProbe In report.StagePathProbes
                summary.AppendLine(ResourceStrings.abr() & probe.ProbeName & ResourceStrings.abS() & probe.CreateSucceeded.ToString() & ResourceStrings.abs() & probe.RenameSucceeded.ToString() & ResourceStrings.abT() & probe.DeleteSucceeded.ToString() & ResourceStrings.abt() & probe.ErrorMessage)
            Next
        End If

        If report.VerificationCheckpoints.Any() Then
            summary.AppendLine(ResourceStrings.abu())
            For Each checkpoint As VerificationCheckpoint In report.VerificationCheckpoints
                summary.AppendLine(ResourceStrings.abr() & checkpoint.DelayMs.ToString() & ResourceStrings.abV() & checkpoint.Exists.ToString() & ResourceStrings.abv() & checkpoint.LengthBytes.ToString() & ResourceStrings.aao() & checkpoint.Sha256)
            Next
        End If

        If report.StageVerificationCheckpoints.Any() Then
            summary.AppendLine(ResourceStrings.abW())
            For Each checkpoint As VerificationCheckpoint In report.StageVerificationCheckpoints
                summary.AppendLine(ResourceStrings.abr() & checkpoint.DelayMs.ToString() & ResourceStrings.abV() & checkpoint.Exists.ToString() & ResourceStrings.abv() & checkpoint.LengthBytes.ToString() & ResourceStrings.aao() & checkpoint.Sha256)
            Next
        End If

        If report.SameBasenameFiles.Any() Then
            summary.AppendLine(ResourceStrings.abw())
            For Each item As String In report.SameBasenameFiles
                summary.AppendLine(ResourceStrings.abr() & item)
            Next
        End If

        If report.StageSameBasenameFiles.Any() Then
            summary.AppendLine(ResourceStrings.abX())
            For Each item As String In report.StageSameBasenameFiles
                summary.AppendLine(ResourceStrings.abr() & item)
            Next
        End If

        If report.Exceptions.Any() Then
            summary.AppendLine(ResourceStrings.abx())
            For Each item As String In report.Exceptions
                summary.AppendLine(ResourceStrings.abr() & item)
            Next
        End If

        If report.Notes.Any() Then
            summary.AppendLine(ResourceStrings.abY())
            For Each item As String In report.Notes
                summary.AppendLine(ResourceStrings.abr() & item)
            Next
        End If

        Return summary.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' The headline depends only on Succeeded. The Select Case adds one hint line per failure
    ''' outcome; Success has no case and gets no hint. Paths are listed only when set, so a result
    ''' built without diagnostics still reads cleanly.
    ''' </summary>
    Private Function BuildUserMessage(result As SaveResult) As String
        Dim message As New StringBuilder()
        If result.Succeeded Then
            message.AppendLine(ResourceStrings.aby())
        Else
            message.AppendLine(ResourceStrings.abZ())
        End If

        message.AppendLine(ResourceStrings.abz() & result.OutcomeName)
        message.AppendLine(ResourceStrings.abe() & result.CorrelationId)
        message.AppendLine(ResourceStrings.abf() & result.TargetPath)

        Select Case result.Outcome
            Case SaveOutcomeEnum.StageSaveFailed
                message.AppendLine(ResourceStrings.aCA())
            Case SaveOutcomeEnum.TargetWriteBlocked
                message.AppendLine(ResourceStrings.aCa())
            Case SaveOutcomeEnum.ExtensionBlocked
                message.AppendLine(ResourceStrings.aCB())
            Case SaveOutcomeEnum.CreatedThenMissing
                message.AppendLine(ResourceStrings.aCb())
            Case SaveOutcomeEnum.Unknown
                message.AppendLine(ResourceStrings.aCC())
        End Select

        If Not String.IsNullOrWhiteSpace(result.FailureDetail) Then
            message.AppendLine(ResourceStrings.aCc() & result.FailureDetail)
        End If

        If Not String.IsNullOrWhiteSpace(result.RecoveryFilePath) Then
            message.AppendLine(ResourceStrings.abL() & result.RecoveryFilePath)
        End If

        If Not String.IsNullOrWhiteSpace(result.DiagnosticsSummaryPath) Then
            message.AppendLine(ResourceStrings.aCD() & result.DiagnosticsSummaryPath)
        End If

        If Not String.IsNullOrWhiteSpace(result.DiagnosticsJsonPath) Then
            message.AppendLine(ResourceStrings.aCd() & result.DiagnosticsJsonPath)
        End If

        If Not String.IsNullOrWhiteSpace(result.AutomaticBundlePath) Then
            message.AppendLine(ResourceStrings.abl() & result.AutomaticBundlePath)
        End If

        Return message.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' An existing stage file is deleted first so content from an earlier run with the same id is
    ''' never mistaken for the new seed. A template shipped beside the application is copied when
    ''' present; otherwise fixed text is written. Errors propagate to SaveFileSafely, which turns
    ''' them into a failure result.
    ''' </summary>
    Private Sub CreateSeedFile(stagePath As String)
        EnsureDirectories()

        If File.Exists(stagePath) Then
            File.Delete(stagePath)
        End If

        Dim templatePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ResourceStrings.aCE(), ResourceStrings.aCe())
        If File.Exists(templatePath) Then
            File.Copy(templatePath, stagePath, True)
            Return
        End If

        File.WriteAllText(stagePath, ResourceStrings.aCF(), Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Public wrapper around HashFile that turns a missing file or any exception into
    ''' ResourceStrings.c(), so callers test for a blank result instead of catching errors.
    ''' </summary>
    Public Function ComputeFileHash(filePath As String) As String
        Try
            If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
                Return ResourceStrings.c()
            End If

            Return HashFile(filePath)
        Catch
            Return ResourceStrings.c()
        End Try
    End Function

    ''' <summary>
    ''' FileShare.ReadWrite lets hashing run while another process has the file open for writing, so
    ''' the hash can reflect a file caught mid-write. BitConverter.ToString renders the 32-byte
    ''' digest as uppercase hex pairs, and the Replace call then adjusts that text; comparisons
    ''' elsewhere ignore case.
    ''' </summary>
    Private Function HashFile(filePath As String) As String
        Using sha As SHA256 = SHA256.Create()
            Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Return BitConverter.ToString(sha.ComputeHash(stream)).Replace(ResourceStrings.Mi(), ResourceStrings.c())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Excel collections are indexed from 1, hence the loop bounds. Each sheet's COM reference is
    ''' released in Finally, even when reading its name fails, and the Sheets collection is released
    ''' the same way, so unreleased references do not keep Excel alive. One bad sheet is recorded
    ''' and the loop moves on to the next.
    ''' </summary>
    Private Sub CaptureWorksheetNames(report As SaveReport, workbook As Excel.Workbook, prefix As String)
        Dim sheets As Excel.Sheets = Nothing

        Try
            sheets = workbook.Worksheets
            Dim sheetCount As Integer = sheets.Count
            AddNote(report, prefix & ResourceStrings.aCf() & sheetCount.ToString())

            Dim names As New List(Of String)()
            For index As Integer = 1 To sheetCount
                Dim sheet As Excel.Worksheet = Nothing

                Try
                    sheet = CType(sheets(index), Excel.Worksheet)
                    names.Add(sheet.Name)
                Catch ex As Exception
                    report.Exceptions.Add(prefix & ResourceStrings.aCG() & ex.Message)
                Finally
                    If sheet IsNot Nothing Then
                        Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
                    End If
                End Try
            Next

            If names.Any() Then
                AddNote(report, prefix & ResourceStrings.aCg() & String.Join(ResourceStrings.Ou(), names))
            End If
        Catch ex As Exception
            report.Exceptions.Add(prefix & ResourceStrings.aCH() & ex.Message)
        Finally
            If sheets IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(sheets)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Blank notes are dropped so probes and captures can pass empty text without cluttering the
    ''' list.
    ''' </summary>
    Private Sub AddNote(report As SaveReport, note As String)
        If report Is Nothing OrElse String.IsNullOrWhiteSpace(note) Then
            Return
        End If

        report.Notes.Add(note)
    End Sub

    ''' <summary>
    ''' Chooses one exception entry to show the user. An entry matching IsOneDriveMessage wins and
    ''' gets a prefix. Next is the first entry containing any of five markers; otherwise the first
    ''' entry is used. Entries keep insertion order, so among equals the earliest recorded step
    ''' wins. An empty list returns ResourceStrings.c().
    ''' </summary>
    Private Function GetFailureDetail(report As SaveReport) As String
        If report Is Nothing OrElse Not report.Exceptions.Any() Then
            Return ResourceStrings.c()
        End If

        Dim oneDriveMessage As String = report.Exceptions.FirstOrDefault(Function(entry) IsOneDriveMessage(entry))
        If Not String.IsNullOrWhiteSpace(oneDriveMessage) Then
            Return ResourceStrings.aCh() & oneDriveMessage
        End If

        For Each message As String In report.Exceptions
            If message.IndexOf(ResourceStrings.aCI(), StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               message.IndexOf(ResourceStrings.aCi(), StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               message.IndexOf(ResourceStrings.aCJ(), StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               message.IndexOf(ResourceStrings.aCj(), StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               message.IndexOf(ResourceStrings.aCK(), StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return message
            End If
        Next

        Return report.Exceptions.FirstOrDefault()
    End Function

    ''' <summary>
    ''' Matches when either of two markers appears on its own, or when two other markers appear
    ''' together; each alone is not enough. All matching ignores case.
    ''' </summary>
    Private Function IsOneDriveMessage(message As String) As Boolean
        If String.IsNullOrWhiteSpace(message) Then
            Return False
        End If

        If message.IndexOf(ResourceStrings.aCk(), StringComparison.OrdinalIgnoreCase) >= 0 OrElse message.IndexOf(ResourceStrings.aCL(), StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        Return message.IndexOf(ResourceStrings.Gf(), StringComparison.OrdinalIgnoreCase) >= 0 AndAlso message.IndexOf(ResourceStrings.aCl(), StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Clears only the Hidden bit and keeps every other attribute. A note is added only when the
    ''' attribute actually changed. A failure is recorded and logged as a warning but not thrown, so
    ''' a copied file still counts as copied.
    ''' </summary>
    Private Sub UnhideFile(filePath As String, report As SaveReport, label As String)
        If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
            Return
        End If

        Try
            Dim attributes As FileAttributes = File.GetAttributes(filePath)
            If (attributes And FileAttributes.Hidden) <> FileAttributes.Hidden Then
                Return
            End If

            File.SetAttributes(filePath, attributes And Not FileAttributes.Hidden)
            If report IsNot Nothing Then
                report.Notes.Add(label & ResourceStrings.aCM() & filePath)
            End If
        Catch ex As Exception
            If report IsNot Nothing Then
                report.Exceptions.Add(label & ResourceStrings.aCm() & ex.Message)
            End If

            AppGlobals.LoggerFor(ResourceStrings.aCN()).Warning(ResourceStrings.aCn(), label, filePath, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Appends to results without clearing it, searching only the top folder. A null results list
    ''' or missing folder makes it a no-op. Search errors are recorded only when an errors list and
    ''' a non-blank label are given.
    ''' </summary>
    Private Sub FindSameBasenameFiles(folderPath As String, baseName As String, results As List(Of String), errors As List(Of String), label As String)
        If String.IsNullOrWhiteSpace(folderPath) OrElse Not Directory.Exists(folderPath) OrElse results Is Nothing Then
            Return
        End If

        Try
            For Each foundPath As String In Directory.GetFiles(folderPath, baseName & ResourceStrings.aCO(), SearchOption.TopDirectoryOnly)
                results.Add(foundPath)
            Next
        Catch ex As Exception
            If errors IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(label) Then
                errors.Add(label & ResourceStrings.Tp() & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' A missing source folder is skipped quietly. Existing files of the same name in the target
    ''' are overwritten, because CopyFileShared opens the target with FileMode.Create.
    ''' </summary>
    Private Sub CopyMatchingFiles(sourceFolder As String, targetFolder As String, pattern As String)
        If Not Directory.Exists(sourceFolder) Then
            Return
        End If

        Directory.CreateDirectory(targetFolder)

        For Each sourcePath As String In Directory.GetFiles(sourceFolder, pattern, SearchOption.TopDirectoryOnly)
            CopyFileShared(sourcePath, Path.Combine(targetFolder, Path.GetFileName(sourcePath)))
        Next
    End Sub

    ''' <summary>
    ''' Recursive copy of the whole tree. The subfolder search is top-level only, and recursion
    ''' supplies the depth. Files are copied through CopyFileShared, so locked but shareable files
    ''' still copy.
    ''' </summary>
    Private Sub CopyDirectory(sourceFolder As String, targetFolder As String)
        If Not Directory.Exists(sourceFolder) Then
            Return
        End If

        Directory.CreateDirectory(targetFolder)
        For Each sourcePath As String In Directory.GetFiles(sourceFolder, ResourceStrings.aCo(), SearchOption.TopDirectoryOnly)
            CopyFileShared(sourcePath, Path.Combine(targetFolder, Path.GetFileName(sourcePath)))
        Next

        For Each subFolder As String In Directory.GetDirectories(sourceFolder, ResourceStrings.aCo(), SearchOption.TopDirectoryOnly)
            CopyDirectory(subFolder, Path.Combine(targetFolder, Path.GetFileName(subFolder)))
        Next
    End Sub

    ''' <summary>
    ''' Gathers the diagnostics JSON, summary and recovery copy into one folder, plus files from an
    ''' application folder, and adds a marker file. Each copy runs only when its source exists;
    ''' File.Exists returns False for a null or blank path, so an unset recovery path is simply
    ''' skipped. Any exception escapes to FinalizeResult, which records it.
    ''' </summary>
    Private Sub WriteBundle(report As SaveReport)
        If report Is Nothing Then
            Throw New ArgumentNullException(ResourceStrings.aCP())
        End If

        Directory.CreateDirectory(report.AutomaticBundlePath)
        Dim diagnosticsFolder As String = Path.Combine(report.AutomaticBundlePath, ResourceStrings.aBi())
        Dim recoveryFolder As String = Path.Combine(report.AutomaticBundlePath, ResourceStrings.aBJ())
        Directory.CreateDirectory(diagnosticsFolder)
        Directory.CreateDirectory(recoveryFolder)

        If File.Exists(report.DiagnosticsJsonPath) Then
            CopyFileShared(report.DiagnosticsJsonPath, Path.Combine(diagnosticsFolder, Path.GetFileName(report.DiagnosticsJsonPath)))
        End If

        If File.Exists(report.DiagnosticsSummaryPath) Then
            CopyFileShared(report.DiagnosticsSummaryPath, Path.Combine(diagnosticsFolder, Path.GetFileName(report.DiagnosticsSummaryPath)))
        End If

        If File.Exists(report.RecoveryFilePath) Then
            CopyFileShared(report.RecoveryFilePath, Path.Combine(recoveryFolder, Path.GetFileName(report.RecoveryFilePath)))
        End If

        CopyMatchingFiles(Path.Combine(ResourceStrings.By(), ResourceStrings.aBI()), Path.Combine(report.AutomaticBundlePath, ResourceStrings.aBI()), ResourceStrings.aBj())
        File.WriteAllText(Path.Combine(report.AutomaticBundlePath, ResourceStrings.aBL()), ResourceStrings.aCp() & DateTime.Now.ToString(ResourceStrings.aBM()) & Environment.NewLine & ResourceStrings.abe() & report.CorrelationId & Environment.NewLine & ResourceStrings.abF() & report.OutcomeName, Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' The source is opened with read, write and delete sharing so files still held open by another
    ''' writer, such as active logs, can be copied. The target is created or truncated and locked
    ''' until the copy ends.
    ''' </summary>
    Private Sub CopyFileShared(sourcePath As String, targetPath As String)
        Using source As New FileStream(sourcePath, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Write Or FileShare.Delete)
            Using target As New FileStream(targetPath, FileMode.Create, FileAccess.Write, FileShare.None)
                source.CopyTo(target)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Searches the whole tree. Per-file errors are swallowed so one locked or vanished file does
    ''' not stop the purge of the rest.
    ''' </summary>
    Private Sub DeleteOldFiles(folderPath As String, cutoffUtc As Date)
        If Not Directory.Exists(folderPath) Then
            Return
        End If

        For Each filePath As String In Directory.GetFiles(folderPath, ResourceStrings.aCo(), SearchOption.AllDirectories)
            Try
                Dim info As New FileInfo(filePath)
                If info.LastWriteTimeUtc < cutoffUtc Then
                    info.Delete()
                End If
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Sorting by descending path length handles deeper folders before their parents. A parent
    ''' emptied by removing its children is therefore deleted in the same pass. The root folder
    ''' itself is never deleted, because GetDirectories returns only subfolders.
    ''' </summary>
    Private Sub DeleteEmptyDirectories(folderPath As String)
        If Not Directory.Exists(folderPath) Then
            Return
        End If

        For Each subFolder As String In Directory.GetDirectories(folderPath, ResourceStrings.aCo(), SearchOption.AllDirectories).OrderByDescending(Function(entry) entry.Length)
            Try
                If Not Directory.EnumerateFileSystemEntries(subFolder).Any() Then
                    ' Non-recursive delete, so a folder that gained an entry since the check
                    ' throws and is skipped instead of losing content.
                    Directory.Delete(subFolder, False)
                End If
            Catch
            End Try
        Next
    End Sub

End Module
End Namespace
