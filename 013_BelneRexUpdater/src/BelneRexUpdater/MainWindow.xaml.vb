' Runs a two-stage update. A first launch with three arguments (signed manifest path, MSI path,
' expected updater version) checks the manifest and MSI. It then copies them, together with its
' own binary and the bootstrapper, into a new folder under CommonApplicationData that SYSTEM owns
' and only Administrators and SYSTEM may access, starts the staged bootstrapper with the install
' flag, and exits. The second launch runs from that folder with four arguments: it re-checks the
' folder and its log, waits for the installed programs to close, runs msiexec on a background
' thread and deletes the staged MSI and manifest. Both stages share the paths parsed in the
' constructor, and _SecureLogPath decides whether logging happens at all. Failures in the load
' handler end in one error box and exit code 1, and the window refuses to close until
' ExitApplication allows it.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Text
Imports System.Windows

Namespace BelneRexUpdater
Partial Public Class MainWindow
    Inherits Window

    Private Const _BootstrapperFileName As String = "BelneRexUpdateBootstrapper.exe"
    ''' <summary>
    ''' Its presence as the first of exactly four arguments selects the install stage;
    ''' InstallVerifiedClients passes it to the staged bootstrapper.
    ''' </summary>
    Private Const _InstallStageArgument As String = "--install-verified-update"
    ''' <summary>
    ''' Start of the staging folder name; a 32-digit GUID is appended on each creation attempt.
    ''' </summary>
    Private Const _SecureStagingDirectoryPrefix As String = "AlviRex.BelneRexSecureUpdater"
    ''' <summary>
    ''' Name given to the staged copy of the running assembly, so the second stage's executable
    ''' directory is the staging folder itself.
    ''' </summary>
    Private Const _UpdaterAssemblyFileName As String = "BelneRexUpdater.dll"

    ''' <summary>
    ''' Last-error value AdjustTokenPrivileges reports when it returns success but could not enable
    ''' every requested privilege.
    ''' </summary>
    Private Const _ErrorNotAllAssigned As Integer = 1300
    Private Const _SePrivilegeEnabled As UInteger = 2
    Private Const _SeRestorePrivilegeName As String = "SeRestorePrivilege"
    ''' <summary>
    ''' Token access rights combined when opening the process token: adjusting privileges and
    ''' reading the previous state.
    ''' </summary>
    Private Const _TokenAdjustPrivileges As UInteger = 32
    Private Const _TokenQuery As UInteger = 8

    ''' <summary>
    ''' File names checked against the fixed installation folder under Program Files before the MSI
    ''' runs. Process lookup uses each name without its extension, and the list also covers the
    ''' bootstrapper.
    ''' </summary>
    Private Shared ReadOnly _InstalledBrileliaExecutableNames() As String = {
        "AlviRex.BelneRexEdit.exe",
        "AlviRex.BelneRexExplorer.exe",
        "AlviRex.BelneRexExport.exe",
        "AlviRex.BelneRexUpdater.exe",
        _BootstrapperFileName
    }

    ''' <summary>
    ''' Upper bound on how long the install stage polls for those programs to close before giving
    ''' up.
    ''' </summary>
    Private Shared ReadOnly _InstalledProcessExitTimeout As TimeSpan = TimeSpan.FromMinutes(2)
    ''' <summary>
    ''' Stays False until ExitApplication, so OnClosing cancels every close request raised while
    ''' work is under way.
    ''' </summary>
    Private _AllowClose As Boolean
    Private _SignedManifestPath As String
    Private _MsiPath As String
    Private _CurrentVersion As Version
    Private _BootstrapperPath As String
    Private _ExecutablePath As String
    ''' <summary>
    ''' True only for the four-argument launch. It decides which branch MainWindow_Loaded takes and
    ''' adds the same-directory rule in VerifyManifestBinding.
    ''' </summary>
    Private _IsInstallStage As Boolean
    ''' <summary>
    ''' Null in the first stage until the staging folder's log exists, so WriteSecureLog calls
    ''' before that point write nothing. The install stage sets it in
    ''' FindSecureUpdateStateDirectory.
    ''' </summary>
    Private _SecureLogPath As String
    ''' <summary>
    ''' Any constructor failure is kept here and rethrown in MainWindow_Loaded, so it reaches the
    ''' same error box and exit code as later failures.
    ''' </summary>
    Private _StartupError As Exception

    ''' <summary>
    ''' Parses the command line into full paths and checks the version argument against this
    ''' assembly's version.
    ''' </summary>
    Friend Sub New(ByVal _Arguments() As String)
        MyBase.New()
        InitializeComponent()
        Try
            If _Arguments Is Nothing Then Throw New ArgumentNullException(NameOf(_Arguments))
            _ExecutablePath = Path.GetFullPath(Assembly.GetExecutingAssembly().Location)
            _BootstrapperPath = Path.Combine(Path.GetDirectoryName(_ExecutablePath), _BootstrapperFileName)
            Dim _ValueIndex As Integer
            ' Exactly four arguments with the flag first is the install stage, and exactly three
            ' is the first stage. Four arguments without the flag, or any other count, fall
            ' through to the exception.
            If _Arguments.Length = 4 AndAlso String.Equals(_Arguments(0), _InstallStageArgument, StringComparison.Ordinal) Then
                _IsInstallStage = True
                _ValueIndex = 1
            ElseIf _Arguments.Length = 3 Then
                _IsInstallStage = False
                _ValueIndex = 0
            Else
                Throw New ArgumentException("Az updater indítási argumentumai érvénytelenek.")
            End If
            _SignedManifestPath = Path.GetFullPath(_Arguments(_ValueIndex))
            _MsiPath = Path.GetFullPath(_Arguments(_ValueIndex + 1))
            ' The version text must parse; a malformed value throws here and ends up in
            ' _StartupError.
            Dim _ManifestVersion As New Version(_Arguments(_ValueIndex + 2))
            _CurrentVersion = Assembly.GetExecutingAssembly().GetName().Version
            If CreateComparableVersion(_ManifestVersion) <> CreateComparableVersion(_CurrentVersion) Then Throw New ArgumentException("A frissítési manifest verziója nem egyezik az updater verziójával.")
        Catch ex As Exception
            _StartupError = ex
        End Try
    End Sub

    Protected Overrides Sub OnClosing(ByVal _EventArgs As CancelEventArgs)
        MyBase.OnClosing(_EventArgs)
        ' The base handler runs first, and the cancel flag is forced afterwards, so no Closing
        ' subscriber can let the window close early.
        If Not _AllowClose Then _EventArgs.Cancel = True
    End Sub

    ''' <summary>
    ''' Drives both stages. The updater's own binary and the bootstrapper stay locked for the whole
    ''' method, then the manifest is locked. The install result is captured inside the Using blocks
    ''' and acted on only after all locks are released, so DeleteVerifiedArtifacts can remove the
    ''' files.
    ''' </summary>
    Private Async Sub MainWindow_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim _InstallResult As Integer? = Nothing
        Try
            If _StartupError IsNot Nothing Then Throw _StartupError
            Using _ExecutableLock As FileStream = Brilelia.Security.BrileliaUpdateSecurity.VerifyAndLockBrileliaBinary(_ExecutablePath)
                Using _BootstrapperLock As FileStream = Brilelia.Security.BrileliaUpdateSecurity.VerifyAndLockBrileliaBinary(_BootstrapperPath)
                    ' Must run before the first WriteSecureLog call in the install stage, since it
                    ' is what sets the log path.
                    If _IsInstallStage Then FindSecureUpdateStateDirectory()
                    Dim _Manifest As Brilelia.Security.BrileliaUpdateManifest = Nothing
                    Using _ManifestLock As FileStream = Brilelia.Security.BrileliaUpdateSecurity.VerifyAndLockManifest(_SignedManifestPath, _Manifest)
                        ' Binding checks run on the manifest returned by the lock call before
                        ' anything is shown or installed.
                        VerifyManifestBinding(_Manifest)
                        TxtCurrentVersion.Text = "Telepített verzió: " & CreateComparableVersion(_CurrentVersion).ToString()
                        TxtLatestVersion.Text = "Közzétett verzió: " & _Manifest.VersionText
                        WriteSecureLog("Verifikált frissítési manifest: " & _Manifest.VersionText & ".")

                        ' First stage: the MSI lock is held while everything is copied and the
                        ' bootstrapper is started, then this process exits with 0 without
                        ' installing.
                        If Not _IsInstallStage Then
                            Using _MsiSourceLock As FileStream = Brilelia.Security.BrileliaUpdateSecurity.VerifyAndLockInstaller(_MsiPath, _Manifest)
                                InstallVerifiedClients(_Manifest, _ExecutableLock, _BootstrapperLock, _ManifestLock, _MsiSourceLock)
                            End Using
                            WriteSecureLog("A verifikált manifest és MSI validálása sikeres volt.")
                            ExitApplication(0)
                            Return
                        End If

                        ' Install stage: waits up to two minutes for the installed programs, then
                        ' runs msiexec off the UI thread so the window stays responsive while
                        ' WaitForExit blocks.
                        Await WaitForInstalledClientsToExitAsync()
                        _InstallResult = Await Task.Run(Function() InstallMsi(_Manifest))
                    End Using
                End Using
            End Using

            ' Has a value only in the install stage after an accepted exit code;
            ' CheckInstallerExitCode throws otherwise, which skips this block.
            If _InstallResult.HasValue Then
                DeleteVerifiedArtifacts()
                Dim _Message As String = Localization.StringResources.GetString201()
                ' These two codes pass CheckInstallerExitCode like 0, and they add a second
                ' resource text to the message.
                If _InstallResult.Value = 1641 OrElse _InstallResult.Value = 3010 Then
                    _Message = _Message & Environment.NewLine & Environment.NewLine & Localization.StringResources.GetString202()
                End If
                MessageBox.Show(_Message, "AlviRex BelneRex frissítő", MessageBoxButton.OK, MessageBoxImage.Information)
                ExitApplication(0)
            End If
        Catch ex As Exception
            ' Logging is attempted before the box is shown; it does nothing if the log path was
            ' never set.
            WriteSecureLog("A telepítés indítása sikertelen.", ex)
            MessageBox.Show("A telepítő indítása meghiúsult." & Environment.NewLine & Environment.NewLine & ex.Message, "AlviRex BelneRex frissítő", MessageBoxButton.OK, MessageBoxImage.Error)
            ExitApplication(1)
        End Try
    End Sub

    Private Sub ExitApplication(ByVal _ExitCode As Integer)
        ' The flag must be set before Shutdown, because Shutdown closes this window and OnClosing
        ' would otherwise cancel it.
        _AllowClose = True
        Application.Current.Shutdown(_ExitCode)
    End Sub

    ''' <summary>
    ''' Polls every 500 ms. The running check comes before the deadline check, so one final scan is
    ''' made once the two minutes have passed. If anything is still running, the exception lists
    ''' each remaining name and process id.
    ''' </summary>
    Private Async Function WaitForInstalledClientsToExitAsync() As Task
        Dim _InstallationDirectoryPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "AlviRex", "BelneRexEdit")
        Dim _Deadline As DateTime = DateTime.UtcNow.Add(_InstalledProcessExitTimeout)
        Do
            Dim _RunningProcessNames As List(Of String) = GetRunningInstalledBrileliaProcessNames(_InstallationDirectoryPath)
            If _RunningProcessNames.Count = 0 Then
                WriteSecureLog("Nincs Authenticode-fogadás alatt zárolt, verifikált AlviRex programpéldány.")
                Exit Do
            End If
            If DateTime.UtcNow >= _Deadline Then
                Throw New TimeoutException("A telepítés előtt be kell zárni a AlviRex programokat. Maradó példányok: " & String.Join(", ", _RunningProcessNames))
            End If
            Await Task.Delay(500)
        Loop
    End Function

    ''' <summary>
    ''' Returns a label for each process whose name matches a listed executable and whose main
    ''' module path equals that executable's path in the installation folder. A process whose module
    ''' cannot be read is counted as running too, so the wait errs toward waiting. Each Process
    ''' object is disposed after its check.
    ''' </summary>
    Private Shared Function GetRunningInstalledBrileliaProcessNames(ByVal _InstallationDirectoryPath As String) As List(Of String)
        Dim _RunningProcessNames As New List(Of String)
        For Each _ExecutableName As String In _InstalledBrileliaExecutableNames
            Dim _InstalledExecutablePath As String = Path.GetFullPath(Path.Combine(_InstallationDirectoryPath, _ExecutableName))
            Dim _ProcessName As String = Path.GetFileNameWithoutExtension(_ExecutableName)
            ' GetProcessesByName takes the name without .exe, so the extension is stripped first.
            For Each _Process As Process In Process.GetProcessesByName(_ProcessName)
                Using _Process
                    Try
                        ' Ugyanazon folyamat lezárt végrehajtási képfájljából azonosítjuk az ellenőrzött telepítést.
                        If String.Equals(Path.GetFullPath(_Process.MainModule.FileName), _InstalledExecutablePath, StringComparison.OrdinalIgnoreCase) Then
                            _RunningProcessNames.Add(_ExecutableName & " (PID: " & _Process.Id.ToString() & ")")
                        End If
                    Catch ex As Exception
                        _RunningProcessNames.Add(_ExecutableName & " (PID: " & _Process.Id.ToString() & ", azonosítás nélkül zárt)")
                    End Try
                End Using
            Next _Process
        Next _ExecutableName
        Return _RunningProcessNames
    End Function

    Private Sub VerifyManifestBinding(ByVal _Manifest As Brilelia.Security.BrileliaUpdateManifest)
        If _Manifest Is Nothing OrElse _Manifest.Version Is Nothing OrElse _Manifest.Version <= CreateComparableVersion(_CurrentVersion) Then Throw New InvalidDataException("A közzétett frissítési verzió nem újabb a jelenlegi updaternél.")
        If Not String.Equals(Path.GetFileName(_MsiPath), _Manifest.FileName, StringComparison.Ordinal) Then Throw New InvalidDataException("Az indított MSI fájlneve nem egyezik a manifest fájlnevével.")
        If Not String.Equals(Path.GetDirectoryName(_MsiPath), Path.GetDirectoryName(_SignedManifestPath), StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("Az aláírt manifest nem ugyanabban a szolgáltatott könyvtárban van, mint amelyből az ellenőrzött MSI elindul.")
        If _IsInstallStage AndAlso Not String.Equals(Path.GetDirectoryName(_MsiPath), Path.GetDirectoryName(_ExecutablePath), StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("A védett telepítési szakaszban futó updater nem az ellenőrzött csomagjával indult el.")
    End Sub

    ''' <summary>
    ''' Reduces a version to Major.Minor.Build. A missing build part (-1 in Version) becomes 0, so
    ''' 1.4 yields 1.4.0, and null throws.
    ''' </summary>
    Private Shared Function CreateComparableVersion(ByVal _Version As Version) As Version
        ' Az MSI UInt16 Major.Minor.Build modulisa szerint a réviós mező nem szerepelhet az összehasonlításban.
        If _Version Is Nothing OrElse _Version.Major < 0 OrElse _Version.Minor < 0 Then Throw New InvalidDataException("A verzióazonosítók csak a harmadikig terjedő, negatív értéket nem tartalmazó alakja kezelhető.")
        Return New Version(_Version.Major, _Version.Minor, Math.Max(_Version.Build, 0))
    End Function

    ''' <summary>
    ''' Runs the first stage's hand-off with the restore privilege enabled and restores the previous
    ''' state in Finally. Everything is copied from the already-locked streams rather than reopened
    ''' by path. The staged manifest and MSI are then checked and locked again, and the staged
    ''' bootstrapper starts with the install flag while all four staged locks are held. The
    ''' bootstrapper is not waited for.
    ''' </summary>
    Private Sub InstallVerifiedClients(ByVal _Manifest As Brilelia.Security.BrileliaUpdateManifest, ByVal _ExecutableSource As FileStream,
                                       ByVal _BootstrapperSource As FileStream, ByVal _ManifestSource As FileStream, ByVal _MsiSource As FileStream)
        Dim _StagingDirectoryPath As String = Nothing
        Dim _PrivilegeHandle As IntPtr = IntPtr.Zero
        Dim _PreviousPrivilegeState As New TokenPrivileges
        ' Called outside Try because on failure it closes its own token handle; the Finally then
        ' restores only a handle that was actually opened.
        EnableRestorePrivilege(_PrivilegeHandle, _PreviousPrivilegeState)
        Try
            _StagingDirectoryPath = GetSecureStagingDirectoryPath()
            ' All four files share one folder. The install stage requires the MSI, the manifest
            ' and its own executable in the same directory, and it finds the log next to its
            ' executable.
            Dim _StagedExecutablePath As String = Path.Combine(_StagingDirectoryPath, _UpdaterAssemblyFileName)
            Dim _StagedBootstrapperPath As String = Path.Combine(_StagingDirectoryPath, _BootstrapperFileName)
            Dim _StagedManifestPath As String = Path.Combine(_StagingDirectoryPath, "AlviRexUpdate.signedmanifest")
            ' The MSI keeps the manifest's file name because VerifyManifestBinding compares the
            ' two in the second stage; the manifest itself gets a fixed name.
            Dim _StagedMsiPath As String = Path.Combine(_StagingDirectoryPath, _Manifest.FileName)

            _SecureLogPath = Path.Combine(_StagingDirectoryPath, "secure-update.log")
            ' The log is created first so that every following WriteSecureLog call in this stage
            ' has a target.
            CreateProtectedLogFile(_SecureLogPath)
            CopyLockedStreamToProtectedFile(_ExecutableSource, _StagedExecutablePath)
            CopyLockedStreamToProtectedFile(_BootstrapperSource, _StagedBootstrapperPath)
            CopyLockedStreamToProtectedFile(_ManifestSource, _StagedManifestPath)
            CopyLockedStreamToProtectedFile(_MsiSource, _StagedMsiPath)
            ' Re-checks the folder after the copies, in case its owner or rules changed while
            ' files were written.
            VerifyProtectedDirectory(_StagingDirectoryPath)
            WriteSecureLog("Az ellenőrzött MSI, manifest és újboót példány védett helyi, csak rendszergazdai véget vezérelt könyvtárba került.")

            Dim _CopiedManifest As Brilelia.Security.BrileliaUpdateManifest = Nothing
            ' The staged manifest is parsed again and compared field by field with the one checked
            ' first, and the staged MSI is checked against the copy's data.
            Using _ProtectedManifest As FileStream = Brilelia.Security.BrileliaUpdateSecurity.VerifyAndLockManifest(_StagedManifestPath, _CopiedManifest)
                VerifyManifestCopy(_Manifest, _CopiedManifest)
                Using _ProtectedMsi As FileStream = Brilelia.Security.BrileliaUpdateSecurity.VerifyAndLockInstaller(_StagedMsiPath, _CopiedManifest)
                    Using _StagedExecutableLock As FileStream = Brilelia.Security.BrileliaUpdateSecurity.VerifyAndLockBrileliaBinary(_StagedExecutablePath)
                        Using _StagedBootstrapperLock As FileStream = Brilelia.Security.BrileliaUpdateSecurity.VerifyAndLockBrileliaBinary(_StagedBootstrapperPath)
                            ' Staged paths are quoted because they start with the
                            ' CommonApplicationData path, which can contain spaces.
                            Dim _InstallArguments As String = String.Join(" ", New String() {_InstallStageArgument, QuoteProcessArgument(_StagedManifestPath),
                                                                          QuoteProcessArgument(_StagedMsiPath), QuoteProcessArgument(_CurrentVersion.ToString())})

                            If Process.Start(New ProcessStartInfo() With {.FileName = _StagedBootstrapperPath, .Arguments = _InstallArguments,
                                                                         .UseShellExecute = False, .WorkingDirectory = _StagingDirectoryPath}) Is Nothing Then
                                Throw New InvalidOperationException("A védett, rendszergazdai kontextusú telepítés elindítása sikertelen volt.")
                            End If
                        End Using
                    End Using
                End Using
            End Using
        Finally
            ' Runs on success and on any exception after the privilege was enabled.
            RestoreTokenPrivilege(_PrivilegeHandle, _PreviousPrivilegeState)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new, uniquely named folder under CommonApplicationData, with the protected
    ''' descriptor applied by CreateDirectoryW itself, so the folder never exists with default
    ''' permissions. The base path must be on a fixed local drive, must not be a UNC path, and must
    ''' be a real directory rather than a reparse point.
    ''' </summary>
    Private Shared Function GetSecureStagingDirectoryPath() As String
        Dim _CommonApplicationDataPath As String = Path.GetFullPath(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        If String.IsNullOrWhiteSpace(_CommonApplicationDataPath) Then Throw New InvalidOperationException("Nem sikerült meghatározni az rendszer-specifikus alkalmazásadat-könyvtárat.")
        Dim _VolumeRootPath As String = Path.GetPathRoot(_CommonApplicationDataPath)
        If String.IsNullOrWhiteSpace(_VolumeRootPath) OrElse _VolumeRootPath.StartsWith("\\", StringComparison.Ordinal) OrElse New DriveInfo(_VolumeRootPath).DriveType <> DriveType.Fixed Then Throw New SecurityException("A titkosított helyi telepítési másolat offline adathordozón vagy hálózati útvonalon nem biztosítható.")
        ' Masking with Directory and ReparsePoint and requiring exactly Directory rejects both
        ' plain files and links or junctions.
        If (File.GetAttributes(_CommonApplicationDataPath) And (FileAttributes.Directory Or FileAttributes.ReparsePoint)) <> FileAttributes.Directory Then Throw New SecurityException("Az rendszer-specifikus alkalmazásadat-útvonal nem megbízható helyi hozzáférési pont.")

        Dim _SecurityDescriptor() As Byte = CreateProtectedDirectorySecurity().GetSecurityDescriptorBinaryForm()
        ' The binary descriptor is copied to unmanaged memory for the native call; Finally frees
        ' it on every exit, including the return inside the loop.
        Dim _SecurityDescriptorPointer As IntPtr = Marshal.AllocHGlobal(_SecurityDescriptor.Length)
        Try
            Marshal.Copy(_SecurityDescriptor, 0, _SecurityDescriptorPointer, _SecurityDescriptor.Length)
            Dim _SecurityAttributes As New SecurityAttributes() With {.Length = Marshal.SizeOf(GetType(SecurityAttributes)), .SecurityDescriptor = _SecurityDescriptorPointer, .InheritHandle = 0}
            ' Up to ten random names are tried. Error 183 moves on to the next name, any other
            ' error throws at once, and ten failures end in the IOException below.
            For _Attempt As Integer = 1 To 10
                Dim _DirectoryPath As String = Path.Combine(_CommonApplicationDataPath, _SecureStagingDirectoryPrefix & Guid.NewGuid().ToString("N"))
                If CreateDirectory(_DirectoryPath, _SecurityAttributes) Then
                    ' Even after a successful creation, the folder's actual owner and rules are
                    ' checked.
                    VerifyProtectedDirectory(_DirectoryPath)
                    Return _DirectoryPath
                End If
                Dim _ErrorCode As Integer = Marshal.GetLastWin32Error()
                If _ErrorCode <> 183 Then Throw New Win32Exception(_ErrorCode, "A védett Windows API szerinti telepítési könyvtár létrehozása meghiúsult.")
            Next _Attempt
        Finally
            Marshal.FreeHGlobal(_SecurityDescriptorPointer)
        End Try
        Throw New IOException("Nem sikerült egyedi védett telepítési helyi könyvtárat létrehozni.")
    End Function

    ''' <summary>
    ''' Descriptor for the staging folder: SYSTEM as owner, inheritance from the parent blocked with
    ''' inherited rules discarded, and full control for Administrators and SYSTEM that children
    ''' inherit. This is exactly the shape VerifyProtectedFileSecurity accepts.
    ''' </summary>
    Private Shared Function CreateProtectedDirectorySecurity() As DirectorySecurity
        Dim _AdministratorsSid As New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing)
        Dim _LocalSystemSid As New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing)
        Dim _InheritanceFlags As InheritanceFlags = InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit
        Dim _DirectorySecurity As New DirectorySecurity()
        _DirectorySecurity.SetAccessRuleProtection(True, False)
        ' Windows accepts SYSTEM as an owner set by another account only while the restore
        ' privilege is enabled, which InstallVerifiedClients does before any of these objects is
        ' created.
        _DirectorySecurity.SetOwner(_LocalSystemSid)
        _DirectorySecurity.AddAccessRule(New FileSystemAccessRule(_AdministratorsSid, FileSystemRights.FullControl, _InheritanceFlags, PropagationFlags.None, AccessControlType.Allow))
        _DirectorySecurity.AddAccessRule(New FileSystemAccessRule(_LocalSystemSid, FileSystemRights.FullControl, _InheritanceFlags, PropagationFlags.None, AccessControlType.Allow))
        Return _DirectorySecurity
    End Function

    ''' <summary>
    ''' Same rules for single files, without inheritance flags, which apply only to containers.
    ''' </summary>
    Private Shared Function CreateProtectedFileSecurity() As FileSecurity
        Dim _AdministratorsSid As New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing)
        Dim _LocalSystemSid As New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing)
        Dim _FileSecurity As New FileSecurity()
        _FileSecurity.SetAccessRuleProtection(True, False)
        _FileSecurity.SetOwner(_LocalSystemSid)
        _FileSecurity.AddAccessRule(New FileSystemAccessRule(_AdministratorsSid, FileSystemRights.FullControl, AccessControlType.Allow))
        _FileSecurity.AddAccessRule(New FileSystemAccessRule(_LocalSystemSid, FileSystemRights.FullControl, AccessControlType.Allow))
        Return _FileSecurity
    End Function

    Private Shared Sub CreateProtectedLogFile(ByVal _Path As String)
        ' CreateNew fails if the file already exists, so an existing file is never reused. The
        ' empty file is flushed to disk, and its security is checked after closing.
        Using _LogFile As New FileStream(_Path, FileMode.CreateNew, FileSystemRights.FullControl, FileShare.Read, 4096, FileOptions.WriteThrough, CreateProtectedFileSecurity())
            _LogFile.Flush(True)
        End Using
        VerifyProtectedFile(_Path)
    End Sub

    ''' <summary>
    ''' Copies from the caller's locked handle instead of reopening the path, so the bytes come from
    ''' the file that was checked. The source is rewound before copying and again afterwards, so
    ''' later readers of the same stream start at zero. The destination is created new, unshared and
    ''' written through to disk, then checked.
    ''' </summary>
    Private Shared Sub CopyLockedStreamToProtectedFile(ByVal _Source As FileStream, ByVal _DestinationPath As String)
        If _Source Is Nothing OrElse Not _Source.CanRead Then Throw New InvalidDataException("Az ellenőrzött MSI/manifest forrásfájl nem másolható.")
        _Source.Position = 0
        Using _Destination As New FileStream(_DestinationPath, FileMode.CreateNew, FileSystemRights.FullControl, FileShare.None, 81920, FileOptions.WriteThrough, CreateProtectedFileSecurity())
            _Source.CopyTo(_Destination)
            _Destination.Flush(True)
        End Using
        _Source.Position = 0
        VerifyProtectedFile(_DestinationPath)
    End Sub

    Private Shared Sub VerifyManifestCopy(ByVal _VerifiedManifest As Brilelia.Security.BrileliaUpdateManifest, ByVal _CopiedManifest As Brilelia.Security.BrileliaUpdateManifest)
        ' Fails on any null manifest or any differing field; strings are compared ordinally and
        ' the timestamp with Equals.
        If _VerifiedManifest Is Nothing OrElse _CopiedManifest Is Nothing OrElse
           _VerifiedManifest.SchemaVersion <> _CopiedManifest.SchemaVersion OrElse
           Not String.Equals(_VerifiedManifest.Product, _CopiedManifest.Product, StringComparison.Ordinal) OrElse
           Not String.Equals(_VerifiedManifest.VersionText, _CopiedManifest.VersionText, StringComparison.Ordinal) OrElse
           Not String.Equals(_VerifiedManifest.FileName, _CopiedManifest.FileName, StringComparison.Ordinal) OrElse
           _VerifiedManifest.Size <> _CopiedManifest.Size OrElse
           Not String.Equals(_VerifiedManifest.Sha256, _CopiedManifest.Sha256, StringComparison.Ordinal) OrElse
           Not String.Equals(_VerifiedManifest.SignerCertificateSha256, _CopiedManifest.SignerCertificateSha256, StringComparison.Ordinal) OrElse
           Not _VerifiedManifest.GeneratedAtUtc.Equals(_CopiedManifest.GeneratedAtUtc) Then
            Throw New SecurityException("Az ellenőrzött manifest tartalma a védett telepítési másolat előállításakor módosult.")
        End If
    End Sub

    Private Shared Sub VerifyProtectedDirectory(ByVal _DirectoryPath As String)
        ' Rejects non-directories and reparse points, then applies the owner and rule checks.
        If (File.GetAttributes(_DirectoryPath) And (FileAttributes.Directory Or FileAttributes.ReparsePoint)) <> FileAttributes.Directory Then Throw New SecurityException("A védett telepítési könyvtár nem megbízható helyi hozzáférési pont.")
        VerifyProtectedFileSecurity(New DirectoryInfo(_DirectoryPath).GetAccessControl(AccessControlSections.Access Or AccessControlSections.Owner))
    End Sub

    Private Shared Sub VerifyProtectedFile(ByVal _Path As String)
        ' For files the mask must be zero, so directories and reparse points are both refused.
        If (File.GetAttributes(_Path) And (FileAttributes.Directory Or FileAttributes.ReparsePoint)) <> 0 Then Throw New SecurityException("A védett telepítési másolat nem egy szabályos fájl.")
        VerifyProtectedFileSecurity(New FileInfo(_Path).GetAccessControl(AccessControlSections.Access Or AccessControlSections.Owner))
    End Sub

    ''' <summary>
    ''' Accepts only SYSTEM as owner, protected rules, and rules that are all Allow with full
    ''' control for Administrators or SYSTEM; both identities must appear at least once. Inherited
    ''' rules are read too, so any extra or weaker entry throws, while repeated entries for either
    ''' identity pass.
    ''' </summary>
    Private Shared Sub VerifyProtectedFileSecurity(ByVal _FileSystemSecurity As FileSystemSecurity)
        Dim _AdministratorsSid As New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing)
        Dim _LocalSystemSid As New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing)
        If Not CType(_FileSystemSecurity.GetOwner(GetType(SecurityIdentifier)), SecurityIdentifier).Equals(_LocalSystemSid) Then Throw New SecurityException("A védett telepítési másolat tulajdonosa nem a SYSTEM.")
        If Not _FileSystemSecurity.AreAccessRulesProtected Then Throw New SecurityException("A védett telepítési másolat öröklöttjogosultság-bejegyzéseket tartalmaz.")
        Dim _HasAdministratorsAccess As Boolean = False
        Dim _HasSystemAccess As Boolean = False
        For Each _AccessRule As FileSystemAccessRule In _FileSystemSecurity.GetAccessRules(True, True, GetType(SecurityIdentifier))
            Dim _Identity As SecurityIdentifier = CType(_AccessRule.IdentityReference, SecurityIdentifier)
            ' The mask test accepts rules granting full control plus extra bits and refuses any
            ' Deny rule.
            If _AccessRule.AccessControlType <> AccessControlType.Allow OrElse (_AccessRule.FileSystemRights And FileSystemRights.FullControl) <> FileSystemRights.FullControl Then Throw New SecurityException("A védett telepítési másolat jogosultsága módosult.")
            If _Identity.Equals(_AdministratorsSid) Then
                _HasAdministratorsAccess = True
            ElseIf _Identity.Equals(_LocalSystemSid) Then
                _HasSystemAccess = True
            Else
                Throw New SecurityException("A védett telepítési másolatra felhasználó szintű bejegyzés került.")
            End If
        Next _AccessRule
        If Not _HasAdministratorsAccess OrElse Not _HasSystemAccess Then Throw New SecurityException("A védett telepítési másolat hiányzó rendszergazdai vagy SYSTEM hozzáférést tartalmaz.")
    End Sub

    ''' <summary>
    ''' Install-stage start-up check: the executable's own folder must have the protected shape and
    ''' already contain the log created in the first stage. Only then is logging switched on.
    ''' </summary>
    Private Sub FindSecureUpdateStateDirectory()
        Dim _ExecutableDirectoryPath As String = Path.GetDirectoryName(_ExecutablePath)
        VerifyProtectedDirectory(_ExecutableDirectoryPath)
        Dim _LogPath As String = Path.Combine(_ExecutableDirectoryPath, "secure-update.log")
        If Not File.Exists(_LogPath) Then Throw New SecurityException("Az ellenőrzött telepítési folyamat naplója hiányzik.")
        VerifyProtectedFile(_LogPath)
        _SecureLogPath = _LogPath
    End Sub

    ''' <summary>
    ''' Opens the process token, looks up the restore privilege and enables it, storing the earlier
    ''' state in _PreviousPrivilege for RestoreTokenPrivilege. On any failure the token handle is
    ''' closed and zeroed through ByRef, leaving the caller nothing to release.
    ''' </summary>
    Private Shared Sub EnableRestorePrivilege(ByRef _PrivilegeHandle As IntPtr, ByRef _PreviousPrivilege As TokenPrivileges)
        Using _Process As Process = Process.GetCurrentProcess()
            If Not OpenProcessToken(_Process.Handle, _TokenAdjustPrivileges Or _TokenQuery, _PrivilegeHandle) Then
                Throw New Win32Exception(Marshal.GetLastWin32Error(), "A rendszerszintű jogosultságok beállításához szükséges folyamattoken megnyitása meghiúsult.")
            End If
        End Using
        Dim _Luid As Luid
        Try
            If Not LookupPrivilegeValue(Nothing, _SeRestorePrivilegeName, _Luid) Then
                Throw New Win32Exception(Marshal.GetLastWin32Error(), "A rendszerszintű jogosultság azonosítójának meghatározása meghiúsult.")
            End If
            Dim _NewPrivilege As New TokenPrivileges() With {.PrivilegeCount = 1, .Luid = _Luid, .Attributes = _SePrivilegeEnabled}
            Dim _ReturnLength As UInteger = 0
            ' The buffer length passed is the size of the one-entry structure that receives the
            ' previous state.
            If Not AdjustTokenPrivileges(_PrivilegeHandle, False, _NewPrivilege, CUInt(Marshal.SizeOf(GetType(TokenPrivileges))), _PreviousPrivilege, _ReturnLength) Then
                Throw New Win32Exception(Marshal.GetLastWin32Error(), "A helyi mentési jogosultság engedélyezése meghiúsult.")
            End If
            ' AdjustTokenPrivileges can return success without enabling the privilege, so the last
            ' error is read after a True result. The not-all-assigned value means the token does
            ' not hold the privilege.
            Dim _AdjustError As Integer = Marshal.GetLastWin32Error()
            If _AdjustError = _ErrorNotAllAssigned Then Throw New SecurityException("A backup jogosultság engedélyezése csak rendszergazdaként hajtható végre.")
            If _AdjustError <> 0 Then Throw New Win32Exception(_AdjustError, "A helyi mentési jogosultság ellenőrzése sikertelen.")
        Catch
            CloseHandle(_PrivilegeHandle)
            _PrivilegeHandle = IntPtr.Zero
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Skips a zero handle. Otherwise it re-applies the saved state through the overload that needs
    ''' no previous-state buffer, and it always closes the handle; the result of the restore call is
    ''' not checked.
    ''' </summary>
    Private Shared Sub RestoreTokenPrivilege(ByVal _PrivilegeHandle As IntPtr, ByRef _PreviousPrivilege As TokenPrivileges)
        If _PrivilegeHandle = IntPtr.Zero Then Return
        Try
            AdjustTokenPrivileges(_PrivilegeHandle, False, _PreviousPrivilege, 0, IntPtr.Zero, IntPtr.Zero)
        Finally
            CloseHandle(_PrivilegeHandle)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. The MSI is locked again by path for the length of the msiexec
    ''' run, and a rejected exit code throws before the result is logged or returned.
    ''' </summary>
    Private Function InstallMsi(ByVal _Manifest As Brilelia.Security.BrileliaUpdateManifest) As Integer
        Using _InstallerLock As IDisposable = Brilelia.Security.BrileliaUpdateSecurity.VerifyAndLockInstaller(_MsiPath, _Manifest)
            WriteSecureLog("Az ellenőrzött MSI fogadottjogosultság-bejegyzése az eljárás alacsonyabbá válik tartott MSI példány elkészítése dátumában.")
            ' /passive shows progress without prompts, and /norestart leaves any restart to the
            ' user.
            Dim _Result As Integer = ExecuteInstallerAsSystem("/i " & QuoteProcessArgument(_MsiPath) & " /passive /norestart")
            CheckInstallerExitCode(_Result)
            WriteSecureLog("Az inkluzió minden esetét kizárjuk ellenőrzjük. MSI kilépési kódja: " & _Result.ToString() & ".")
            Return _Result
        End Using
    End Function

    ''' <summary>
    ''' Starts msiexec from the system folder by full path rather than a search, hides its window,
    ''' blocks until it exits and returns its exit code.
    ''' </summary>
    Private Shared Function ExecuteInstallerAsSystem(ByVal _Command As String) As Integer
        Dim _InstallerPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "msiexec.exe")
        Dim _StartInfo As New ProcessStartInfo()
        _StartInfo.FileName = _InstallerPath
        _StartInfo.Arguments = _Command
        _StartInfo.UseShellExecute = False
        _StartInfo.CreateNoWindow = True
        _StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        Using _Process As Process = Process.Start(_StartInfo)
            If _Process Is Nothing Then Throw New InvalidOperationException("Az MSI telepítő indítása sikertelen volt.")
            _Process.WaitForExit()
            Return _Process.ExitCode
        End Using
    End Function

    Private Shared Sub CheckInstallerExitCode(ByVal _ExitCode As Integer)
        ' Zero and the two codes also handled in MainWindow_Loaded count as success; anything else
        ' throws with the code in the message.
        Select Case _ExitCode
            Case 0, 1641, 3010
            Case Else
                Throw New InvalidOperationException("Az MSI telepítés nem sikerült. Kilépési kód: " & _ExitCode.ToString() & ".")
        End Select
    End Sub

    ''' <summary>
    ''' Install stage only: deletes the staged MSI and manifest after checking that they lie in this
    ''' executable's protected folder and are protected regular files themselves. Failures are
    ''' logged and swallowed, so a failed cleanup never replaces the success message.
    ''' </summary>
    Private Sub DeleteVerifiedArtifacts()
        Try
            If Not _IsInstallStage Then Return
            Dim _ExecutableDirectoryPath As String = Path.GetDirectoryName(_ExecutablePath)
            If Not String.Equals(Path.GetDirectoryName(_MsiPath), _ExecutableDirectoryPath, StringComparison.OrdinalIgnoreCase) OrElse
               Not String.Equals(Path.GetDirectoryName(_SignedManifestPath), _ExecutableDirectoryPath, StringComparison.OrdinalIgnoreCase) Then
                Throw New SecurityException("A védett telepítési rutinjában futó updater csak saját védett, ellenőrzött staging könyvtárából törölhet.")
            End If
            VerifyProtectedDirectory(_ExecutableDirectoryPath)
            If File.Exists(_MsiPath) Then
                VerifyProtectedFile(_MsiPath)
                File.Delete(_MsiPath)
            End If
            If File.Exists(_SignedManifestPath) Then
                VerifyProtectedFile(_SignedManifestPath)
                File.Delete(_SignedManifestPath)
            End If
            WriteSecureLog("Az ellenőrzött, rejtett telepítési ideiglenes példányok az csak saját védett helyi könyvtárból eltüntetve levelezhetők.")
        Catch ex As Exception
            WriteSecureLog("Az ellenőrzött telepítési ideiglenes példányok törlése sikertelen.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one Windows command-line argument that the usual argv parsing splits back into the
    ''' same string. Null becomes an empty quoted pair, NUL, CR and LF are refused, and non-empty
    ''' values without space, tab or quote pass unchanged.
    ''' </summary>
    Private Shared Function QuoteProcessArgument(ByVal _Value As String) As String
        If _Value Is Nothing Then Return """"""
        If _Value.IndexOf(ChrW(0)) >= 0 OrElse _Value.IndexOf(ControlChars.Cr) >= 0 OrElse _Value.IndexOf(ControlChars.Lf) >= 0 Then Throw New ArgumentException("Az indítási argumentumok nem tartalmazhatnak vezérlőkarakterceket.", NameOf(_Value))
        If _Value.Length > 0 AndAlso _Value.IndexOfAny(New Char() {" "c, ControlChars.Tab, """"c}) = -1 Then Return _Value
        Dim _BuilderObject As New StringBuilder()
        _BuilderObject.Append(""""c)
        Dim _Backslashes As Integer = 0
        For Each _Character As Char In _Value
            ' Backslashes are only counted here, and they are written once the next character
            ' shows whether they precede a quote.
            If _Character = "\"c Then
                _Backslashes += 1
            ElseIf _Character = """"c Then
                ' Before a quote, each pending backslash is doubled and one more escapes the
                ' quote, so a"b becomes "a\"b".
                _BuilderObject.Append("\"c, _Backslashes * 2 + 1)
                _BuilderObject.Append(_Character)
                _Backslashes = 0
            Else
                _BuilderObject.Append("\"c, _Backslashes)
                _BuilderObject.Append(_Character)
                _Backslashes = 0
            End If
        Next _Character
        ' Trailing backslashes are doubled so the closing quote stays a delimiter, so C:\a b\
        ' becomes "C:\a b\\".
        _BuilderObject.Append("\"c, _Backslashes * 2)
        _BuilderObject.Append(""""c)
        Return _BuilderObject.ToString()
    End Function

    ''' <summary>
    ''' Appends one UTF-8 line without a byte-order mark, timestamped in round-trip UTC format,
    ''' after confirming that the log file still has the protected owner and rules. It does nothing
    ''' without a log path and swallows every error, so logging cannot stop the update.
    ''' </summary>
    Private Sub WriteSecureLog(ByVal _Message As String, Optional ByVal _Exception As Exception = Nothing)
        Try
            If String.IsNullOrWhiteSpace(_SecureLogPath) Then Return
            VerifyProtectedFile(_SecureLogPath)
            Dim _Detail As String = If(_Exception Is Nothing, "", " Msg=" & _Exception.GetType().Name & ". Definíció: " & _Exception.Message)
            File.AppendAllText(_SecureLogPath, DateTimeOffset.UtcNow.ToString("O") & " Msg=" & _Message & _Detail & Environment.NewLine, New UTF8Encoding(False))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' CreateDirectoryW is called natively because it applies the security attributes at creation
    ''' time; DLL lookup is restricted to System32 here and in the other imports.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="CreateDirectoryW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    <DefaultDllImportSearchPaths(DllImportSearchPath.System32)>
    Private Shared Function CreateDirectory(ByVal _Path As String, ByRef _SecurityAttributes As SecurityAttributes) As Boolean
    End Function

    <DllImport("advapi32.dll", EntryPoint:="OpenProcessToken", ExactSpelling:=True, SetLastError:=True)>
    <DefaultDllImportSearchPaths(DllImportSearchPath.System32)>
    Private Shared Function OpenProcessToken(ByVal _ProcessHandle As IntPtr, ByVal _DesiredAccess As UInteger, ByRef _TokenHandle As IntPtr) As Boolean
    End Function

    <DllImport("advapi32.dll", EntryPoint:="LookupPrivilegeValueW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    <DefaultDllImportSearchPaths(DllImportSearchPath.System32)>
    Private Shared Function LookupPrivilegeValue(ByVal _SystemName As String, ByVal _Name As String, ByRef _Value As Luid) As Boolean
    End Function

    <DllImport("advapi32.dll", EntryPoint:="AdjustTokenPrivileges", ExactSpelling:=True, SetLastError:=True)>
    <DefaultDllImportSearchPaths(DllImportSearchPath.System32)>
    Private Shared Function AdjustTokenPrivileges(ByVal _TokenHandle As IntPtr, ByVal _DisableAllPrivileges As Boolean,
                                                  ByRef _NewState As TokenPrivileges, ByVal _BufferLength As UInteger,
                                                  ByRef _PreviousState As TokenPrivileges, ByRef _ReturnLength As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Second binding of the same function with pointer parameters, so RestoreTokenPrivilege can
    ''' pass zero for the previous-state buffer and its length.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="AdjustTokenPrivileges", SetLastError:=True)>
    <DefaultDllImportSearchPaths(DllImportSearchPath.System32)>
    Private Shared Function AdjustTokenPrivileges(ByVal _TokenHandle As IntPtr, ByVal _DisableAllPrivileges As Boolean, ByRef _NewState As TokenPrivileges, ByVal _BufferLength As UInteger, ByVal _PreviousState As IntPtr, ByVal _ReturnLength As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="CloseHandle", ExactSpelling:=True, SetLastError:=True)>
    <DefaultDllImportSearchPaths(DllImportSearchPath.System32)>
    Private Shared Function CloseHandle(ByVal _Handle As IntPtr) As Boolean
    End Function

    <StructLayout(LayoutKind.Sequential)>
    Private Structure Luid
        Public LowPart As UInteger
        Public HighPart As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure SecurityAttributes
        Public Length As Integer
        Public SecurityDescriptor As IntPtr
        Public InheritHandle As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure TokenPrivileges
        Public PrivilegeCount As UInteger
        Public Luid As Luid
        Public Attributes As UInteger
    End Structure
End Class
End Namespace
