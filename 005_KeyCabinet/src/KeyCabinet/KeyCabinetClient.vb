' Talks to a license server over HTTP and manages installer updates for a desktop app.
' ValidateLicense reads the encrypted local license file, re-checks it with the server through the
' LicenseClient and falls back to an offline result. ActivateLicense first runs ValidateEmailId,
' which posts a locally generated challenge and compares it with the code the user types into an
' OTP dialog, then posts the license and writes the server's answer to the license file. The
' nested UpdateManager fetches and verifies a signed release manifest, then streams the installer
' into a per-download temp folder with size checks. AutoUpdateAsync drives that download through
' prompts, hands the files to an external updater and shuts the application down.
Imports System.Windows

Imports System.Management
Imports System.Text
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.NetworkInformation
Imports System.IO
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Diagnostics
Imports Newtonsoft.Json.Linq
Imports Serilog
Imports App.Hashing
Imports Brilelia.Security

Namespace KeyCabinet
''' <summary>
''' Most fields are set in the constructor; _OtpOwner changes on each ActivateLicense call, and the
''' shared HttpClient's default headers change when ActivateLicense or ValidateEmailId first adds
''' the API key.
''' </summary>
Public Class KeyCabinetClient

    ''' <summary>
    ''' Created once from baseUri and shared by ActivateLicense, ValidateEmailId,
    ''' ValidateActivationConnectivity and the LicenseClient; because the API key goes into its
    ''' DefaultRequestHeaders, every later request on it carries that header too.
    ''' </summary>
    Private ReadOnly _httpClient As HttpClient
    ''' <summary>
    ''' LicenseClient built over the same HttpClient with the raw apiKey, a 10-second TimeSpan and a
    ''' Task.Delay-based delay function; ValidateLicense sends its server validation through it.
    ''' </summary>
    Private ReadOnly _retryPolicy As LicenseClient
    ''' <summary>
    ''' UTF-8 bytes of ApiConstants.RetryKeyString, passed to Cipher both to decrypt the license
    ''' file in ValidateLicense and to encrypt what ValidateLicense and ActivateLicense write back,
    ''' so reading and writing use the same key.
    ''' </summary>
    Private ReadOnly _RetryKey As Byte()
    Private Const _API_KEY_HEADER = "X-API-KEY"
    Private Const _ActivationAttemptHeader = "X-ACTIVATION-ATTEMPT-ID"
    ''' <summary>
    ''' Value of the API key header; stays at ApiConstants.Empty unless the constructor receives an
    ''' apiKey that differs from it.
    ''' </summary>
    Private ReadOnly _API_KEY As String
    ''' <summary>
    ''' Read by ValidateLicense through TLICManager and overwritten after a successful validation or
    ''' activation.
    ''' </summary>
    Private ReadOnly _TlicFilePath As String
    ''' <summary>
    ''' May be Nothing: IsUpdateAvailable then throws, and ValidateLicense and the update launch
    ''' cannot stamp a version.
    ''' </summary>
    Public ReadOnly CurrentVersion As System.Version
    ''' <summary>
    ''' Seconds the OTP dialog stays open; DisplayOtpForm replaces zero or negative values with 120.
    ''' </summary>
    Private ReadOnly _OtpTimeoutSeconds As Integer
    ''' <summary>
    ''' Set by every ActivateLicense call and read by DisplayOtpForm as the dialog owner, so a
    ''' direct ValidateEmailId call uses the window from the last activation, or none.
    ''' </summary>
    Private _OtpOwner As Object ' Object, not Window, so the client loads where WPF is missing (LicenseTool under Mono).
    Dim _ApplicationName As String 'The name of the application for which you want to get the latest version
    Dim _ReleaseManifestUrl As String 'The url from where we will be able to download the latest version file

    ''' <summary>
    ''' Built in the constructor from the same version, name and manifest URL; AutoUpdateAsync and
    ''' the private DownloadMsiAsync both use this instance, so the manifest state it caches carries
    ''' from the update check to the download.
    ''' </summary>
    Public UManager As UpdateManager



    ''' <summary>
    ''' Fields are first set to ApiConstants.Empty, then overwritten from the arguments; the
    ''' UpdateManager is created last so it receives the final version, name and URL. A blank
    ''' baseUri leaves the HttpClient without a BaseAddress, which the relative endpoint paths used
    ''' by the license calls rely on.
    ''' </summary>
    Public Sub New(baseUri As String, apiKey As String, _tlicPath As String, Optional _AppName As String = "", Optional _Version As Version = Nothing, Optional _ReleaseFileURL As String = "", Optional _OtpTimeOut As Integer = 120)
        _RetryKey = Encoding.UTF8.GetBytes(ApiConstants.RetryKeyString)
        _API_KEY = ApiConstants.Empty
        _TlicFilePath = ApiConstants.Empty
        _ApplicationName = ApiConstants.Empty
        _ReleaseManifestUrl = ApiConstants.Empty
        _httpClient = CreateHttpClient(baseUri)
        _retryPolicy = New LicenseClient(_httpClient, apiKey, TimeSpan.FromSeconds(10), Function(delay) Task.Delay(delay))

        ' Only replaces the default when apiKey differs from ApiConstants.Empty; the LicenseClient
        ' above already received apiKey unchanged.
        If apiKey <> ApiConstants.Empty Then
            _API_KEY = apiKey
        End If

        _TlicFilePath = _tlicPath
        CurrentVersion = _Version
        _ApplicationName = _AppName
        _ReleaseManifestUrl = _ReleaseFileURL
        _OtpTimeoutSeconds = _OtpTimeOut
        UManager = New UpdateManager(CurrentVersion, _ApplicationName, _ReleaseManifestUrl)

    End Sub
    ''' <summary>
    ''' Handler that goes through the system proxy, authenticating to it with the current user's
    ''' default credentials; used both for the license client and for the update download client.
    ''' </summary>
    Friend Shared Function CreateHandler() As HttpClientHandler
        Return New HttpClientHandler() With {
            .UseProxy = True,
            .DefaultProxyCredentials = CredentialCache.DefaultCredentials
        }
    End Function

    ''' <summary>
    ''' BaseAddress is set only for a non-blank string; new Uri throws UriFormatException for
    ''' non-blank text that is not an absolute URI, so a bad baseUri makes the KeyCabinetClient
    ''' constructor fail.
    ''' </summary>
    Friend Shared Function CreateHttpClient(Optional baseAddress As String = "") As HttpClient
        Dim _Handler = CreateHandler()
        Dim client As New System.Net.Http.HttpClient(_Handler)

        If Not String.IsNullOrWhiteSpace(baseAddress) Then
            client.BaseAddress = New Uri(baseAddress)
        End If

        Return client
    End Function

    ''' <summary>
    ''' Quotes one argument so the standard Windows argv parsing yields it back unchanged.
    ''' Backslashes only matter before a quote: a run of n backslashes followed by a quote becomes
    ''' 2n+1 backslashes and the quote, and a run at the end is doubled so it cannot escape the
    ''' closing quote. Example: a\"b becomes "a\\\"b", and C:\My Dir\ becomes "C:\My Dir\\".
    ''' </summary>
    Private Shared Function QuoteCommandLineArgument(argument As String) As String
        If argument Is Nothing Then
            Return ApiConstants.EmptyQuotedArgument
        End If

        ' NUL, CR and LF cannot be carried inside a single command-line argument, so they are
        ' rejected instead of being passed on altered.
        If argument.IndexOf(ControlChars.NullChar) >= 0 OrElse argument.IndexOf(ControlChars.Cr) >= 0 OrElse argument.IndexOf(ControlChars.Lf) >= 0 Then
            Throw New ArgumentException(ApiConstants.ErrorCommandLineControlCharacters, NameOf(argument))
        End If

        ' Non-empty text with no space, tab or quote is passed bare; an empty string falls through
        ' and comes out as a pair of quotes so it still counts as one argument.
        If argument.Length > 0 AndAlso argument.IndexOfAny({" "c, ControlChars.Tab, """"c}) = -1 Then
            Return argument
        End If

        Dim builder As New StringBuilder()
        builder.Append(""""c)
        Dim pendingBackslashes = 0

        For Each ch As Char In argument
            If ch = "\"c Then
                pendingBackslashes += 1
            ElseIf ch = """"c Then
                ' The doubled backslashes stay literal and the extra one escapes the quote; for
                ' example two pending backslashes before a quote give five.
                builder.Append("\"c, pendingBackslashes * 2 + 1)
                builder.Append(ch)
                pendingBackslashes = 0
            Else
                builder.Append("\"c, pendingBackslashes)
                builder.Append(ch)
                pendingBackslashes = 0
            End If
        Next

        builder.Append("\"c, pendingBackslashes * 2)
        builder.Append(""""c)

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Members inside this class should be ideally called by the Client Application. Not the members of its parent class - KeyCabinetClient
    ''' </summary>
    ''' <remarks> The reason behind writing an inner class UpdateManager instead of separate class is because if this class is called by the client app and if we want to show the available update info in the prompt then, 
    ''' only inner class holds the access of parent class. Only then the information will be seemless.</remarks>
    Public Class UpdateManager
        ''' <summary>
        ''' Upper bound of 1 MiB (1,048,576 bytes) for the signed manifest download, enforced by
        ''' ReadResponseBytesAsync both against Content-Length and while reading.
        ''' </summary>
        Private Const MaxManifestSizeBytes As Integer = 1024 * 1024
        Private ReadOnly _AppName As String
        Private ReadOnly _ReleaseFileURL As String
        Private ReadOnly _CurrentVersion As System.Version
        ''' <summary>
        ''' Cached results of GetLatestVersion: the installer URI resolved next to the manifest, the
        ''' verified manifest and its raw signed bytes; GetLatestVersion clears them first, so a
        ''' failed check leaves nothing from an earlier one.
        ''' </summary>
        Private _LatestVersionSignedManifestUri As Uri
        Private _LatestVersionInfo As BrileliaUpdateManifest
        Private _LatestVersionSignedManifestBytes As Byte()
        ''' <summary>
        ''' Per-download folder made by LoadLatestVersionInfo; DownloadMsiAsync writes the partial
        ''' and final installer there, beside the signed manifest copy.
        ''' </summary>
        Private _AppsTempDirectory As String
        Private _LatestVersionSignedManifestPath As String

        ''' <summary>
        ''' Set by IsUpdateAvailable; AutoUpdateAsync reads it for prompts and progress text, so it
        ''' only holds a value after that call.
        ''' </summary>
        Public LatestVersion As System.Version

        ''' <summary>
        ''' Copies the client's name, manifest URL and version at construction; later changes on the
        ''' client do not reach this instance.
        ''' </summary>
        Public Sub New(_KeycabinetClient As KeyCabinetClient)
            _AppName = _KeycabinetClient._ApplicationName 'The name of the application for which you want to get the latest version
            _ReleaseFileURL = _KeycabinetClient._ReleaseManifestUrl 'The url from where we will be able to download the latest version file
            _CurrentVersion = _KeycabinetClient.CurrentVersion
        End Sub

        Public Sub New(_CurrentVersionValue As System.Version, _AppNameValue As String, _ReleaseFileUrlValue As String)
            ' Parameterized constructor
            _AppName = _AppNameValue 'The name of the application for which you want to get the latest version
            _ReleaseFileURL = _ReleaseFileUrlValue 'The url from where we will be able to download the latest version file
            _CurrentVersion = _CurrentVersionValue
        End Sub

        ''' <summary>
        ''' Path of the signed manifest copy written by LoadLatestVersionInfo; Nothing until a
        ''' download prepares it, and reset by each GetLatestVersion.
        ''' </summary>
        Public ReadOnly Property SignedManifestPath As String
            Get
                Return _LatestVersionSignedManifestPath
            End Get
        End Property

        ''' <summary>
        ''' Must run before DownloadMsiAsync, which needs the manifest and installer URI cached
        ''' here. System.Version compares part by part: 1.9.0 &lt; 1.10.0 is True and equal versions
        ''' give False; a version with fewer parts ranks lower, so 1.2 &lt; 1.2.0 is also True.
        ''' </summary>
        Public Async Function IsUpdateAvailable(LicensePlan As String) As Task(Of Boolean)
            If _CurrentVersion Is Nothing Then
                Throw New InvalidOperationException(ApiConstants.ErrorCurrentVersionRequired)
            End If

            LatestVersion = Await GetLatestVersion(LicensePlan)

            Return _CurrentVersion < LatestVersion

        End Function

        ''' <summary>
        ''' Blocking wrapper that waits on DownloadMsiAsync; GetResult rethrows the original
        ''' exception rather than an AggregateException.
        ''' </summary>
        Public Function DownloadMSI(ByRef Tlog As Serilog.ILogger) As String
            Return DownloadMsiAsync(Tlog).GetAwaiter().GetResult()
        End Function

        ''' <summary>
        ''' Requires a prior IsUpdateAvailable. Streams the installer into a partial file named by a
        ''' GUID, checks its length against the manifest Size, renames it to the manifest FileName
        ''' and verifies it with BrileliaUpdateSecurity, then returns the final path. Any failure
        ''' deletes both files and rethrows.
        ''' </summary>
        Public Async Function DownloadMsiAsync(Tlog As Serilog.ILogger) As Task(Of String)
            If _LatestVersionInfo Is Nothing OrElse _LatestVersionSignedManifestUri Is Nothing Then
                Throw New InvalidOperationException(ApiConstants.ErrorLatestVersionRequired)
            End If

            ' A new temp folder and manifest copy are made unless the copy from an earlier call is
            ' still on disk and its folder holds no installer yet.
            If String.IsNullOrWhiteSpace(_LatestVersionSignedManifestPath) OrElse Not File.Exists(_LatestVersionSignedManifestPath) OrElse File.Exists(Path.Combine(_AppsTempDirectory, _LatestVersionInfo.FileName)) Then
                ' A fresh folder matters because File.Move below throws when a file with the
                ' installer's name already exists at the destination.
                Await LoadLatestVersionInfo()
            End If

            ' Guards against the folder disappearing between the check above and the download.
            If String.IsNullOrWhiteSpace(_AppsTempDirectory) OrElse Not Directory.Exists(_AppsTempDirectory) Then
                Throw New DirectoryNotFoundException(ApiConstants.ErrorUpdateDirectoryUnavailable)
            End If

            Dim DownloadDirectory = _AppsTempDirectory
            ' The random name with IncompleteDownloadExtension keeps an unfinished download apart
            ' from the final installer name, so an interrupted transfer never sits under the name
            ' the updater is given.
            Dim partialInstallerPath = Path.Combine(DownloadDirectory, Guid.NewGuid().ToString(ApiConstants.GuidFormat) & ApiConstants.IncompleteDownloadExtension)
            Dim installerPath = Path.Combine(_AppsTempDirectory, _LatestVersionInfo.FileName)

            Try
                If Tlog IsNot Nothing Then
                    Tlog.Debug(ApiConstants.LogStartingMsiDownload, _LatestVersionSignedManifestUri.AbsoluteUri)
                End If

                ' Create an HttpClient for downloading the installer file
                Using downloadClient = CreateSecureDownloadClient()

                    ' Send the request to download the file
                    Using response As HttpResponseMessage = Await downloadClient.GetAsync(_LatestVersionSignedManifestUri, HttpCompletionOption.ResponseHeadersRead)

                        response.EnsureSuccessStatusCode()
                        ' Auto-redirect is off in CreateSecureDownloadClient, so a 3xx answer
                        ' already fails EnsureSuccessStatusCode; this check then requires the
                        ' request URI to keep HTTPS and the manifest's host and port.
                        ValidateRedirectDestination(_LatestVersionSignedManifestUri, response.RequestMessage.RequestUri)
                        Dim expectedLength = response.Content.Headers.ContentLength

                        ' Content-Length, when sent, must equal the manifest Size before any byte
                        ' is written; a server that omits it is still held to Size by the loop
                        ' below.
                        If expectedLength.HasValue AndAlso expectedLength.Value <> _LatestVersionInfo.Size Then
                            Throw New InvalidDataException(ApiConstants.ErrorMsiSizeMismatch)
                        End If

                        ' Download the response content to a temporary part file before final verification.
                        Using contentStream As Stream = Await response.Content.ReadAsStreamAsync()
                            ' CreateNew throws if the GUID name already exists; WriteThrough
                            ' together with Flush(True) below pushes the bytes to disk before the
                            ' file is renamed and verified.
                            Using fileStream As New FileStream(partialInstallerPath, FileMode.CreateNew, FileAccess.Write, FileShare.None, 81920, FileOptions.WriteThrough Or FileOptions.Asynchronous)
                                Dim buffer(81919) As Byte
                                Dim bytesRead As Integer
                                Dim totalDownloaded As Long = 0

                                Do
                                    bytesRead = Await contentStream.ReadAsync(buffer, 0, buffer.Length)

                                    If bytesRead = 0 Then
                                        Exit Do
                                    End If

                                    totalDownloaded += bytesRead
                                    ' Stops as soon as the running total passes Size: with Size
                                    ' 1,000,000, the read that brings the total to 1,000,001
                                    ' throws before that chunk is written.
                                    If totalDownloaded > _LatestVersionInfo.Size Then
                                        Throw New InvalidDataException(ApiConstants.ErrorMsiExceedsManifestSize)
                                    End If

                                    Await fileStream.WriteAsync(buffer, 0, bytesRead)
                                Loop

                                fileStream.Flush(True)

                                ' Catches a stream that ends early: fewer bytes than Size throw
                                ' here, and the Catch below deletes the partial file.
                                If totalDownloaded <> _LatestVersionInfo.Size Then
                                    Throw New InvalidDataException(ApiConstants.ErrorMsiIncomplete)
                                End If
                            End Using
                        End Using
                    End Using
                End Using

                ' The rename happens only after the byte count matches; verification then runs on
                ' the final path.
                File.Move(partialInstallerPath, installerPath)
                ' The returned lock is disposed straight away, so only what VerifyAndLockInstaller
                ' checks during the call counts; an exception from it reaches the Catch, which
                ' removes the installer.
                Using lockedInstaller = BrileliaUpdateSecurity.VerifyAndLockInstaller(installerPath, _LatestVersionInfo)
                End Using

                If Tlog IsNot Nothing Then
                    Tlog.Information(ApiConstants.LogVerifiedMsiDownload, installerPath, _LatestVersionInfo.Sha256)
                End If

                Return installerPath
            Catch
                ' Both paths are removed because the failure may come before or after the rename;
                ' installerPath cannot be an earlier download, since the folder is fresh whenever
                ' an installer of that name was already there.
                DeleteCorruptFile(partialInstallerPath, Tlog)
                DeleteCorruptFile(installerPath, Tlog)
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Downloads the signed manifest from the HTTPS release URL, verifies it with
        ''' BrileliaUpdateSecurity and requires its Product to equal ApiConstants.ProductName
        ''' exactly (ordinal). The installer URI is built from the manifest URI and FileName: a
        ''' manifest at .../rel/manifest.json with FileName setup.msi resolves to .../rel/setup.msi.
        ''' </summary>
        Private Async Function GetLatestVersion(LicensePlan As String) As Task(Of Version)
            Dim signedManifestUri = EnsureTrustedHttpsUri(_ReleaseFileURL)
            ' Cached state is cleared before the network call, so a failure anywhere below makes
            ' DownloadMsiAsync refuse to run instead of using an older manifest.
            _LatestVersionInfo = Nothing
            _LatestVersionSignedManifestUri = Nothing
            _LatestVersionSignedManifestBytes = Nothing
            _LatestVersionSignedManifestPath = Nothing

            Using client = CreateSecureDownloadClient()
                Using response As HttpResponseMessage = Await client.GetAsync(signedManifestUri, HttpCompletionOption.ResponseHeadersRead)

                    response.EnsureSuccessStatusCode()
                    ValidateRedirectDestination(signedManifestUri, response.RequestMessage.RequestUri)
                    ' Bytes are kept exactly as received because LoadLatestVersionInfo later
                    ' writes this same signed copy to disk and verifies it again.
                    _LatestVersionSignedManifestBytes = Await ReadResponseBytesAsync(response.Content, MaxManifestSizeBytes)

                End Using
            End Using

            _LatestVersionInfo = BrileliaUpdateSecurity.VerifyManifest(_LatestVersionSignedManifestBytes)

            If _LatestVersionInfo Is Nothing OrElse _LatestVersionInfo.Version Is Nothing Then
                Throw New InvalidDataException(ApiConstants.ErrorLatestVersionMissing)
            End If

            If Not String.Equals(_LatestVersionInfo.Product, ApiConstants.ProductName, StringComparison.Ordinal) Then
                Throw New InvalidDataException(ApiConstants.ErrorManifestProductMismatch)
            End If

            ' The second overload rejects a FileName with path parts and resolves it against the
            ' manifest URI on the same host and port.
            _LatestVersionSignedManifestUri = EnsureTrustedHttpsUri(signedManifestUri, _LatestVersionInfo.FileName)

            Return _LatestVersionInfo.Version

        End Function

        ''' <summary>
        ''' Writes the already verified signed manifest bytes to disk and then verifies the written
        ''' file with BrileliaUpdateSecurity. On a write or verification failure the file is deleted
        ''' and the exception rethrown, while the folder stays.
        ''' </summary>
        Private Async Function LoadLatestVersionInfo() As Task
            If _LatestVersionSignedManifestBytes Is Nothing OrElse _LatestVersionSignedManifestBytes.Length = 0 Then
                Throw New InvalidDataException(ApiConstants.ErrorVerifiedManifestMissing)
            End If

            ' A new GUID each time gives every download its own folder under the temp path, so
            ' earlier downloads are never overwritten.
            _AppsTempDirectory = Path.Combine(Path.GetTempPath(), ApiConstants.AppsTempDirectory, ApiConstants.IndividualTempDirectory, Guid.NewGuid().ToString(ApiConstants.GuidFormat))
            Directory.CreateDirectory(_AppsTempDirectory)
            _LatestVersionSignedManifestPath = Path.Combine(_AppsTempDirectory, ApiConstants.ManifestFileName)

            Try
                Using manifestStream As New FileStream(_LatestVersionSignedManifestPath, FileMode.CreateNew, FileAccess.Write, FileShare.None, 4096, FileOptions.WriteThrough Or FileOptions.Asynchronous)
                    Await manifestStream.WriteAsync(_LatestVersionSignedManifestBytes, 0, _LatestVersionSignedManifestBytes.Length)
                    manifestStream.Flush(True)
                End Using

                BrileliaUpdateSecurity.VerifyManifestFile(_LatestVersionSignedManifestPath)
            Catch
                DeleteCorruptFile(_LatestVersionSignedManifestPath, Nothing)
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Reads a response body fully into memory with a hard limit. A Content-Length of zero,
        ''' below zero or above maxBytes fails before reading; otherwise 16 KiB chunks are appended
        ''' until the stream ends. With maxBytes 1,048,576, 64 full chunks reach exactly the limit
        ''' and pass, while one more byte throws. An empty body also throws, whether or not
        ''' Content-Length was sent.
        ''' </summary>
        Private Shared Async Function ReadResponseBytesAsync(content As HttpContent, maxBytes As Integer) As Task(Of Byte())
            If content Is Nothing Then
                Throw New InvalidDataException(ApiConstants.ErrorEmptyDownloadResponse)
            End If

            Dim expectedLength = content.Headers.ContentLength

            If expectedLength.HasValue AndAlso (expectedLength.Value <= 0 OrElse expectedLength.Value > maxBytes) Then
                Throw New InvalidDataException(ApiConstants.ErrorManifestSizeInvalid)
            End If

            Using responseStream As Stream = Await content.ReadAsStreamAsync()
                Using buffer As New MemoryStream()
                    Dim temp(16383) As Byte
                    Dim bytesRead As Integer

                    Do
                        bytesRead = Await responseStream.ReadAsync(temp, 0, temp.Length)

                        If bytesRead = 0 Then
                            Exit Do
                        End If

                        ' Checked before writing so the buffer never holds more than maxBytes,
                        ' which also covers servers that send no Content-Length.
                        If buffer.Length + bytesRead > maxBytes Then
                            Throw New InvalidDataException(ApiConstants.ErrorManifestMaximumSize)
                        End If

                        Await buffer.WriteAsync(temp, 0, bytesRead)
                    Loop

                    If buffer.Length = 0 Then
                        Throw New InvalidDataException(ApiConstants.ErrorEmptyDownloadResponse)
                    End If

                    Return buffer.ToArray()
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Download client for manifest and installer: redirects are not followed, so every
        ''' response must come from the requested URI; the 30-minute timeout leaves room for large
        ''' installers; no-cache and no-store ask intermediaries for a fresh copy. Callers dispose
        ''' it, which also disposes the handler.
        ''' </summary>
        Private Shared Function CreateSecureDownloadClient() As HttpClient
            Dim handler = CreateHandler()
            handler.AllowAutoRedirect = False

            Dim downloadClient As New HttpClient(handler) With {
                .Timeout = TimeSpan.FromMinutes(30)
            }
            downloadClient.DefaultRequestHeaders.CacheControl = New CacheControlHeaderValue() With {
                .NoCache = True,
                .NoStore = True
            }

            Return downloadClient
        End Function

        ''' <summary>
        ''' Accepts only an absolute https URI, with the scheme compared case-insensitively;
        ''' relative text, http or an unparsable value throws InvalidDataException.
        ''' </summary>
        Private Shared Function EnsureTrustedHttpsUri(uriValue As String) As Uri
            Dim uri As Uri = Nothing

            If Not Uri.TryCreate(uriValue, UriKind.Absolute, uri) OrElse Not String.Equals(uri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException(ApiConstants.ErrorHttpsDownloadRequired)
            End If

            Return uri
        End Function

        ''' <summary>
        ''' FileName must be a bare file name. It is rejected if blank, if Path.GetFileName would
        ''' strip anything (for example ..\setup.msi or sub/setup.msi), or if it holds /, \ or :.
        ''' EscapeDataString then percent-encodes characters such as spaces, so the name stays one
        ''' relative segment that replaces the last segment of baseUri.
        ''' </summary>
        Private Shared Function EnsureTrustedHttpsUri(baseUri As Uri, assetName As String) As Uri
            If String.IsNullOrWhiteSpace(assetName) OrElse Not String.Equals(assetName, Path.GetFileName(assetName), StringComparison.Ordinal) OrElse assetName.IndexOfAny({"/"c, "\"c, ":"c}) >= 0 Then
                Throw New InvalidDataException(ApiConstants.ErrorManifestAssetNameInvalid)
            End If

            Dim resolvedUri As New Uri(baseUri, Uri.EscapeDataString(assetName))
            ValidateRedirectDestination(baseUri, resolvedUri)
            Return resolvedUri
        End Function

        ''' <summary>
        ''' Throws unless both URIs exist, the destination is https, the hosts match by IdnHost
        ''' ignoring case, and the ports are equal; a URI without an explicit port reports its
        ''' scheme default, so 443 and an omitted https port match.
        ''' </summary>
        Private Shared Sub ValidateRedirectDestination(sourceUri As Uri, destinationUri As Uri)
            If sourceUri Is Nothing OrElse destinationUri Is Nothing OrElse Not String.Equals(destinationUri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) OrElse
               Not String.Equals(sourceUri.IdnHost, destinationUri.IdnHost, StringComparison.OrdinalIgnoreCase) OrElse
               sourceUri.Port <> destinationUri.Port Then
                Throw New InvalidDataException(ApiConstants.ErrorDownloadRedirectMismatch)
            End If
        End Sub

        ''' <summary>
        ''' Best-effort delete for failure paths: a blank or missing path is ignored and a failed
        ''' delete is only logged, so the exception the caller rethrows is not replaced.
        ''' </summary>
        Private Shared Sub DeleteCorruptFile(filePath As String, Tlog As Serilog.ILogger)
            If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
                Return
            End If

            Try
                File.Delete(filePath)
            Catch ex As Exception
                If Tlog IsNot Nothing Then
                    Tlog.Warning(ex, ApiConstants.LogCorruptFileCleanupFailed, filePath)
                End If
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Callback used by AutoUpdateAsync to show progress: a message, a percentage (10, 25, 40, 70
    ''' and 95 in this class), a visibility flag and the latest version text.
    ''' </summary>
    Public Delegate Sub ProgressReporter(message As String, progressValue As Integer, Isvisible As Boolean, _LatestVersStr As String)

    ''' <summary>
    ''' Checks for an update and, once the user agrees or AllowUpdateFlag is passed True, downloads
    ''' the installer, runs the external updater and shuts the WPF application down. Tlog must not
    ''' be Nothing, since it is called without a check, also inside the Catch. Returns False after a
    ''' handoff, a cancel or any exception; True when the user keeps the download directory;
    ''' otherwise the incoming AllowUpdateFlag, which is False when an offered update is declined.
    ''' </summary>
    Public Async Function AutoUpdateAsync(ReportProgress As ProgressReporter,
                                       DisplayPrompt As Boolean, LicensePlan As String, Tlog As Serilog.ILogger, Optional IsSaveChanges As Boolean = True, Optional AllowUpdateFlag As Boolean = False) As Task(Of Boolean)

        Try

            Tlog.Debug(ApiConstants.LogInstallerUpdateCheckStarted)

            If Await UManager.IsUpdateAvailable(LicensePlan) Then
                Dim Result As MessageBoxResult
                ' Without a progress callback the user is only told about the update; Result is
                ' set to No, so the install goes ahead only when the caller passed AllowUpdateFlag
                ' True.
                If ReportProgress Is Nothing Then
                    MessageBox.Show(ApiConstants.Latest & UManager.LatestVersion.ToString & ApiConstants.UpdateAvailable, ApiConstants.AppUpdate, MessageBoxButton.OK, MessageBoxImage.Information)
                    Result = MessageBoxResult.No
                Else
                    Result = MessageBox.Show(ApiConstants.Latest & UManager.LatestVersion.ToString & ApiConstants.UpdateAccept, ApiConstants.AppUpdate, MessageBoxButton.YesNo, MessageBoxImage.Question)
                End If

                If AllowUpdateFlag OrElse Result = MessageBoxResult.Yes Then
                    AllowUpdateFlag = True  'This is required if user has clicked yes and we have already engaged the last phase of updating - i.e. installing the msi. 
                    'Now one way to cancel this last phase of updating is to close the application. 
                    ' Hence in that case user does not respond around that. But we need to continue. 
                    ' Without this statement still - allowupdateflag will be false. 
                    ReportProgress?.Invoke(ApiConstants.Preparing, 10, True, UManager.LatestVersion.ToString) 'Use actual version
                    Await Task.Delay(300) ' Short pause for UI feedback

                    Tlog.Debug(ApiConstants.LogAskingForDownloadDir)
                    Dim DownloadDirectoryResult As MessageBoxResult
                    ' This prompt appears only when IsSaveChanges is False: Yes returns True
                    ' without downloading, Cancel returns False, and No continues to the download.
                    If Not IsSaveChanges Then
                        DownloadDirectoryResult = MessageBox.Show(ApiConstants.KeepDownloadDirectoryQuestion, ApiConstants.AppUpdate, MessageBoxButton.YesNoCancel, MessageBoxImage.Question, MessageBoxResult.Yes, MessageBoxOptions.DefaultDesktopOnly)
                        If DownloadDirectoryResult = MessageBoxResult.Yes Then
                            Tlog.Debug(ApiConstants.LogKeepingDownloadDir)
                            Return AllowUpdateFlag
                        ElseIf DownloadDirectoryResult = MessageBoxResult.Cancel Then
                            Tlog.Debug(ApiConstants.LogCancelledByUser)
                            Return False
                        Else
                            Tlog.Debug(ApiConstants.LogDeletingDownloadDir)
                        End If
                    End If

                    ReportProgress?.Invoke(ApiConstants.GettingSetup, 25, True, UManager.LatestVersion.ToString) 'Use actual version
                    Await Task.Delay(300) ' Pause for UI feedback

                    Tlog.Debug(ApiConstants.LogStartingMsiDownloadPhase)
                    ReportProgress?.Invoke(ApiConstants.Downloading, 40, True, UManager.LatestVersion.ToString) 'Use actual version
                    Await Task.Delay(300) ' Pause for UI feedback

                    ' Runs the updater and waits for it to exit; a missing file, a failed
                    ' verification or a non-zero exit code throws and lands in the Catch, which
                    ' makes the method return False.
                    Await Me.DownloadMsiAsync(ReportProgress, Tlog) ' Download msi file and start the installation process and exit application

                    AllowUpdateFlag = False 'This is required not for user to install now. The reason is even before this function exits, the windows setup will come.
                    'So if user continued now to install then we will come out of the application.
                    Tlog.Debug(ApiConstants.LogInstallerHandoff)
                    ReportProgress?.Invoke(ApiConstants.Installing, 95, True, UManager.LatestVersion.ToString) 'Use actual version

                    ' Application.Current is Nothing outside a WPF application, in which case this
                    ' throws and the Catch returns False.
                    Application.Current.Shutdown()
                End If

            Else
                Tlog.Debug(ApiConstants.LogUpdateNotRequired)
                If DisplayPrompt Then
                    MessageBox.Show(ApiConstants.LogUpdateNotRequired, ApiConstants.AppUpdate, MessageBoxButton.OK, MessageBoxImage.Information)
                End If
            End If
        Catch ex As Exception
            ' Any failure, including one after the user agreed, resets the flag so the method
            ' returns False.
            AllowUpdateFlag = False
            Tlog.Error(ex, ApiConstants.LogUpdateFailed & ex.Message)
            If DisplayPrompt Then
                MessageBox.Show(String.Format(ApiConstants.UpdateFailedUser, ex.Message), ApiConstants.AppUpdate, MessageBoxButton.OK, MessageBoxImage.Error)
            End If

        End Try
        Return AllowUpdateFlag
    End Function

    ''' <summary>
    ''' Both updater executables must sit beside the running process's main module. After UManager
    ''' downloads and verifies the installer, the updater starts with three quoted arguments: the
    ''' signed manifest path, the installer path and the current version. Both binaries are verified
    ''' and locked only while Process.Start runs; the method then waits for the updater to exit and
    ''' throws on any non-zero code.
    ''' </summary>
    Private Async Function DownloadMsiAsync(ReportProgress As ProgressReporter, Tlog As Serilog.ILogger) As Task
        Dim MsiPath As String
        Dim StartingInstallerProcess As Process = Nothing
        Try
            ' MainModule gives the path of the host executable, so the updater files are looked up
            ' next to it rather than in the working directory.
            Dim CurrentDirectory As String = Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName)
            Dim BrileliaUpdateLauncherPath As String = Path.Combine(CurrentDirectory, ApiConstants.BrileliaUpdateLauncherFileName)
            Dim BrileliaUpdaterPath As String = Path.Combine(CurrentDirectory, ApiConstants.BrileliaUpdaterFileName)

            If Not File.Exists(BrileliaUpdateLauncherPath) Then
                Throw New FileNotFoundException(ApiConstants.ErrorBrileliaUpdateLauncherMissing, BrileliaUpdateLauncherPath)
            End If

            If Not File.Exists(BrileliaUpdaterPath) Then
                Throw New FileNotFoundException(ApiConstants.ErrorBrileliaUpdaterMissing, BrileliaUpdaterPath)
            End If

            Tlog.Debug(ApiConstants.LogBrileliaUpdateLauncherFound, BrileliaUpdateLauncherPath)
            Tlog.Debug(ApiConstants.LogBrileliaUpdaterFound, BrileliaUpdaterPath)

            ' Download the MSI file
            MsiPath = Await UManager.DownloadMsiAsync(Tlog)

            ' Verify MSI file
            Dim manifestPath As String = UManager.SignedManifestPath

            ' DownloadMsiAsync leaves the manifest copy in the download folder; the updater
            ' receives its path, so it must still exist here.
            If String.IsNullOrWhiteSpace(manifestPath) OrElse Not File.Exists(manifestPath) Then
                Throw New InvalidDataException(ApiConstants.ErrorSignedManifestMissing)
            End If

            ReportProgress?.Invoke(ApiConstants.StartingInstaller, 70, True, UManager.LatestVersion.ToString) 'Use actual version

            Dim psi As ProcessStartInfo
            ' QuoteCommandLineArgument keeps paths with spaces or quotes intact as single
            ' arguments; CurrentVersion must be set here, which IsUpdateAvailable already
            ' required.
            Dim Arguments = String.Join(ApiConstants.ArgumentSeparator, {
                QuoteCommandLineArgument(manifestPath),
                QuoteCommandLineArgument(MsiPath),
                QuoteCommandLineArgument(CurrentVersion.ToString())
                })
            ' UseShellExecute must be True for the Verb to apply; the working directory is the
            ' application folder.
            psi = New ProcessStartInfo() With {
                .FileName = BrileliaUpdaterPath,
                .Arguments = Arguments,
                .UseShellExecute = True,
                .WorkingDirectory = CurrentDirectory,
                .Verb = ApiConstants.ExecuteVerb
                }

            ' Start the updater as a new process
            Using brileliaUpdaterLock = BrileliaUpdateSecurity.VerifyAndLockBrileliaBinary(BrileliaUpdaterPath)
                Using brileliaUpdateLauncherLock = BrileliaUpdateSecurity.VerifyAndLockBrileliaBinary(BrileliaUpdateLauncherPath)
                    ' Started inside both Using blocks so the binaries stay locked from
                    ' verification until the process is created; the locks are released right
                    ' after.
                    StartingInstallerProcess = Process.Start(psi)
                End Using
            End Using

            If StartingInstallerProcess Is Nothing Then
                Throw New InvalidOperationException(ApiConstants.ErrorInstallerStartupFailed)
            End If

            Using setupProcess = StartingInstallerProcess
                Tlog.Debug(ApiConstants.LogStartedBrileliaUpdate, StartingInstallerProcess.Id)
                ' WaitForExit blocks, so it runs on a thread-pool thread and the caller's thread,
                ' the UI in AutoUpdateAsync, stays free.
                Await Task.Run(Sub() StartingInstallerProcess.WaitForExit())

                Dim exitCode = StartingInstallerProcess.ExitCode

                ' Zero counts as success; any other code becomes an exception that names it.
                If exitCode <> 0 Then
                    Throw New InvalidOperationException(ApiConstants.ErrorBrileliaUpdateExitCode + exitCode.ToString() + ApiConstants.ExitCodeSuffix)
                End If

                Tlog.Debug(ApiConstants.LogBrileliaUpdateCompleted)
            End Using

        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Re-validates this machine's license with the server. If the license file holds content, it
    ''' is decrypted and must belong to this machine's code; otherwise a bare license with only the
    ''' machine codes is sent. An authoritative success writes the server's Message to the file, an
    ''' authoritative refusal is returned as is, and anything else gives the offline result for an
    ''' existing file or a connectivity failure for a new one.
    ''' </summary>
    Public Async Function ValidateLicense() As Task(Of LicenseResult)
        Dim Tlog As Serilog.ILogger = Log.ForContext(ApiConstants.Tag, ApiConstants.MlogTag, False)
        Dim _ValidationRequired As Boolean
        Dim _SystemCode As String
        Dim _ActivationId As String
        Dim _LicResult = New LicenseResult(False, ApiConstants.Empty, ApiConstants.Empty, ApiConstants.Empty, Nothing)

        Try
            ' Read the activation status from a file
            Dim _TLicInfo As String = TLICManager.ReadFromTlicFile(_TlicFilePath)
            ' Validation from the file is needed only when it has content that does not split into
            ' exactly three parts on TlicSeparator; content that splits into three is handled like
            ' having no file, so the bare license path is taken.
            _ValidationRequired = _TLicInfo <> ApiConstants.Empty AndAlso Not (Split(_TLicInfo, ApiConstants.TlicSeparator).Length = 3)
            _SystemCode = ComputerIdentifier.Get() ' Call function to get system code
            Dim decryptedLicense As BelneRexLicense
            If _ValidationRequired Then
                ' Decrypt the contents
                Dim decryptedContents As String = Cipher.Decrypt(_TLicInfo, _RetryKey)
                ' Deserialize the JSON into an object
                decryptedLicense = JsonConvert.DeserializeObject(Of BelneRexLicense)(decryptedContents)
                If decryptedLicense Is Nothing Then
                    Throw New JsonSerializationException(ApiConstants.ErrorLicenseDataMissing)
                End If
                ' The version sent is the running one, replacing whatever the file recorded.
                If CurrentVersion IsNot Nothing Then
                    decryptedLicense.Version = CurrentVersion.ToString
                End If

                ' A license file taken from another machine stops here with its own status, before
                ' any server call.
                If decryptedLicense.RequestCode <> _SystemCode Then
                    _LicResult.Status = False
                    _LicResult.DetailedStatus = LicenseStatus.LICENSE_FILE_DOES_NOT_BELONG_TO_THIS_MACHINE
                    _LicResult.Message = ApiConstants.LicenseFileNotForMachine
                    Return _LicResult
                End If
            Else
                ' No usable file: only the two machine codes and the version are filled in, and
                ' the server's answer decides the rest.
                decryptedLicense = New BelneRexLicense()
                decryptedLicense.RequestCode = _SystemCode
                decryptedLicense.DecryptedSystemCode = ComputerIdentifier.GetDecryptedSystemCode()
                If CurrentVersion IsNot Nothing Then
                    decryptedLicense.Version = CurrentVersion.ToString
                End If
            End If

            Dim serializedLicense = JsonConvert.SerializeObject(decryptedLicense)
            ' A new attempt ID for each call ties this validation's log lines together.
            _ActivationId = Guid.NewGuid().ToString(ApiConstants.GuidFormat)
            Dim _LicValRes = Await _retryPolicy.ValidateAsync(serializedLicense, _ActivationId) 'This function validates the license with the server
            If _LicValRes.HasAuthoritativeResult Then
                If _LicValRes.Result.Status Then
                    ' A positive answer is accepted only when its payload names this machine's
                    ' code; otherwise it is downgraded to a non-authoritative InvalidResponse and
                    ' handled like a communication failure below.
                    If _LicValRes.LicensePayload IsNot Nothing AndAlso _LicValRes.LicensePayload.RequestCode = _SystemCode Then
                        _LicResult = _LicValRes.Result
                        UpdateResultFiedsFromLicense(_LicResult, _LicValRes.LicensePayload)
                        ' The next ValidateLicense decrypts this text and deserializes it as
                        ' BelneRexLicense, so the Message stored here must hold that JSON for
                        ' later runs to succeed.
                        Dim _tmpVal As String = Cipher.Encrypt(_LicResult.Message, _RetryKey) 'Encrypt content before writing to the file
                        TLICManager.WriteToTlicFile(_TlicFilePath, _tmpVal)
                        Tlog.Information(ApiConstants.LogLicensedEmailValid, _ActivationId, _LicResult.DetailedStatus.ToString)
                        Return _LicResult
                    Else
                        _LicValRes.HasAuthoritativeResult = False
                        _LicValRes.FailureKind = LicenseServiceFailureKind.InvalidResponse
                        _LicValRes.DiagnosticCode = ApiConstants.LicenseServiceInvalidResponseDiagnostic
                        Tlog.Warning(ApiConstants.LogLicenseValidationResponseInvalid, _ActivationId)
                    End If
                Else
                    ' An authoritative refusal goes back untouched and leaves the license file as
                    ' it was.
                    Return _LicValRes.Result
                End If
            End If
            Dim _networkAvailable = NetworkInterface.GetIsNetworkAvailable()
            ' -1 stands for no HTTP status, for example when no response arrived.
            Dim _httpStatusCode = If(_LicValRes.HttpStatusCode.HasValue, CInt(_LicValRes.HttpStatusCode.Value), -1)
            Tlog.Warning(ApiConstants.LogLicenseValidationAuthoritativeFailure, _ActivationId, _LicValRes.FailureKind.ToString(), _LicValRes.DiagnosticCode, _httpStatusCode, _ValidationRequired, _networkAvailable)

            If _ValidationRequired Then
                ' With an existing license file the decision goes to OfflineLicenseBuilder, using
                ' the local clock, the network state and the diagnostic code.
                Return OfflineLicenseBuilder.BuildOfflineResult(decryptedLicense, DateTime.Now, _networkAvailable, _LicValRes.DiagnosticCode)
            End If

            ' Connectivity code 2 means a network interface is up but the server gave no usable
            ' answer, 1 means no network at all; the code is formatted into the message together
            ' with TlicSeparator.
            Dim _Connectivity = If(_networkAvailable, 2, 1)
            _LicResult.Status = False
            _LicResult.DetailedStatus = LicenseStatus.LICENSE_CONNECTIVITY_FAILED
            _LicResult.Message = String.Format(ApiConstants.LicenseServerConnectivityFailure, _Connectivity, ApiConstants.TlicSeparator)
            _LicResult.ConnectivityDiagnostic = _LicValRes.DiagnosticCode

        Catch ex As System.ArgumentException
            ' ArgumentException is caught first: the specific Base64 error message from decryption
            ' becomes LicenseFileInvalidMessage, other ArgumentExceptions pass their own message
            ' through, and nothing is logged.
            _LicResult.Status = False
            _LicResult.Message = If(ex.Message = ApiConstants.ErrorLicenseFileInvalidBase64,
                                    ApiConstants.LicenseFileInvalidMessage,
                                    ex.Message)
            _LicResult.LicenseEndDate = ApiConstants.Empty
            Return _LicResult

        Catch ex As Exception
            ' Everything else, including the JsonSerializationException for empty license data, is
            ' logged and reported with a message that names the application when _ApplicationName
            ' is set.
            Tlog.Error(ex, ApiConstants.LogLicenseValidationException)
            _LicResult.Status = False
            _LicResult.Message = String.Format(ApiConstants.LicenseValidationFailedTemplate, If(_ApplicationName <> ApiConstants.Empty, String.Format(ApiConstants.CheckFileTemplate, _ApplicationName), ApiConstants.Empty), ApiConstants.TlicSeparator, ApiConstants.TlicSeparator, ex.Message)
            _LicResult.LicenseEndDate = ApiConstants.Empty
            Return _LicResult
        End Try

        Return _LicResult
    End Function

    ''' <summary>
    ''' Copies the user and plan fields of the server's payload onto the result; the end date comes
    ''' from EndTime.ToString in the current culture.
    ''' </summary>
    Private Shared Sub UpdateResultFiedsFromLicense(LicRes As LicenseResult, Lic As BelneRexLicense)
        LicRes.UserName = Lic.UserName
        LicRes.CompanyName = Lic.CompanyName
        LicRes.EmailID = Lic.Email
        LicRes.Location = Lic.Location
        LicRes.LicensePlan = Lic.LicensePlan
        LicRes.LicenseEndDate = Lic.EndTime.ToString
    End Sub

    ''' <summary>
    ''' True only for a successful result whose DetailedStatus is LICENSE_TRANSFER_REQUEST_PLACED.
    ''' On such a result a blank or OK-status message is replaced with the transfer text so callers
    ''' have something to show; any other message is kept.
    ''' </summary>
    Friend Shared Function IsTransferRequestAccepted(result As LicenseResult) As Boolean
        If result Is Nothing OrElse Not result.Status OrElse result.DetailedStatus <> LicenseStatus.LICENSE_TRANSFER_REQUEST_PLACED Then
            Return False
        End If

        Dim message = If(result.Message, ApiConstants.Empty)

        If String.IsNullOrWhiteSpace(message) OrElse String.Equals(message.Trim(), ApiConstants.OkStatusString, StringComparison.OrdinalIgnoreCase) Then
            result.Message = ApiConstants.TransferRequestPlacedMessage
        End If

        Return True
    End Function

    ''' <summary>
    ''' Activates a license in two server calls that share one attempt ID: ValidateEmailId, whose
    ''' OTP dialog is owned by _WindowObj, then a POST of the license. A successful answer must
    ''' carry in Message a JSON object whose status maps to a FULL_* state, and only then is Message
    ''' encrypted into the license file. Failures come back as a LicenseResult with Status False
    ''' rather than as exceptions.
    ''' </summary>
    Public Async Function ActivateLicense(_License As BelneRexLicense, _WindowObj As Window, Optional _ActivationAttemptId As String = "") As Task(Of LicenseResult)
        Dim Tlog As Serilog.ILogger = Log.ForContext(ApiConstants.Tag, ApiConstants.MlogTag, False)

        If String.IsNullOrWhiteSpace(_ActivationAttemptId) Then
            _ActivationAttemptId = Guid.NewGuid().ToString(ApiConstants.GuidFormat)
        End If

        ' Stored before anything else so DisplayOtpForm, called inside ValidateEmailId, can parent
        ' the dialog to this window.
        _OtpOwner = _WindowObj

        Dim FinalResult = New LicenseResult(False, ApiConstants.Empty, ApiConstants.Empty, ApiConstants.Empty, Nothing)
        Dim requestStopwatch As Stopwatch = Nothing

        Try
            If _License Is Nothing Then
                FinalResult.Status = False
                FinalResult.DetailedStatus = LicenseStatus.LICENSE_ACTIVATION_FAILED
                FinalResult.Message = ApiConstants.EmailOrLicenseMissing
                Tlog.Debug(ApiConstants.LogRequestNotSent, _ActivationAttemptId)
                Return FinalResult
            End If

            Tlog.Debug(ApiConstants.LogRequestInitiating, _ActivationAttemptId, If(_License.Email IsNot Nothing, _License.Email.Length, 0), _License.Type.ToString(), _License.Version, _WindowObj IsNot Nothing)
            LogLicensePayloadMetadata(Tlog, _ActivationAttemptId, _License, _TlicFilePath)

            ' Step 1: Validate Email ID
            ' It will first check if the email and license are correct and it will also be able to match that license against given email id
            Dim _ValidateEmail = Await ValidateEmailId(_License, _ActivationAttemptId)
            Tlog.Debug(ApiConstants.LogEmailValidationResult, _ActivationAttemptId, _ValidateEmail.Status, _ValidateEmail.DetailedStatus.ToString(), If(_ValidateEmail.Message IsNot Nothing, _ValidateEmail.Message.Length, 0))
            If Not _ValidateEmail.Status Then
                Return _ValidateEmail
            End If

            ' Set RequestCode (system code) if not already set
            If _License.RequestCode = ApiConstants.Empty Then
                _License.RequestCode = ComputerIdentifier.Get()
                _License.DecryptedSystemCode = ComputerIdentifier.GetDecryptedSystemCode()
                Tlog.Debug(ApiConstants.LogRequestCodeAcquired, _ActivationAttemptId, If(_License.RequestCode IsNot Nothing, _License.RequestCode.Length, 0), GetTextFingerprint(_License.RequestCode), If(_License.DecryptedSystemCode IsNot Nothing, _License.DecryptedSystemCode.Length, 0), GetTextFingerprint(_License.DecryptedSystemCode))
            End If


            ' Serialize the _License object to JSON
            Dim jsonPayload As String = JsonConvert.SerializeObject(_License)
            Tlog.Debug(ApiConstants.LogSerializedRequestGenerated, _ActivationAttemptId, jsonPayload.Length)
            LogLicensePayloadRawSummary(Tlog, ApiConstants.LogSerializedRequestBody, _ActivationAttemptId, jsonPayload)

            ' Step 2: Make the API call to activate the license
            If Not (_httpClient.DefaultRequestHeaders.Contains(ApiConstants.ApiKeyHeaderName)) Then
                _httpClient.DefaultRequestHeaders.Add(ApiConstants.ApiKeyHeaderName, _API_KEY)
                Tlog.Debug(ApiConstants.LogActivationHeaderAdded, _ActivationAttemptId)
            End If

            ' Step 3: Send the POST request
            requestStopwatch = Stopwatch.StartNew()
            Dim _Response As HttpResponseMessage = Nothing
            Dim request As New HttpRequestMessage(HttpMethod.Post, ApiConstants.ActivateLicenseEndpoint)
            Using request
                request.Content = New StringContent(jsonPayload, Encoding.UTF8, ApiConstants.JsonMediaType)
                ' ConnectionClose asks for a fresh connection per request; the attempt ID header
                ' carries the same ID as the email step.
                request.Headers.ConnectionClose = True
                request.Headers.Add(ApiConstants.ActivationAttemptHeaderName, _ActivationAttemptId)
                Tlog.Debug(ApiConstants.LogSendingActivationRequest, _ActivationAttemptId, True, _httpClient.Timeout.TotalSeconds, _httpClient.BaseAddress)
                _Response = Await _httpClient.SendAsync(request) ' Use request here
            End Using
            requestStopwatch.Stop()

            ' Read the JSON content
            Dim jsonResponse As String = Await _Response.Content.ReadAsStringAsync()
            Dim responseContentType As String = If(_Response.Content.Headers.ContentType IsNot Nothing, _Response.Content.Headers.ContentType.MediaType, ApiConstants.Empty)
            Dim responseContentLength As Long = If(_Response.Content.Headers.ContentLength.HasValue, _Response.Content.Headers.ContentLength.Value, -1L)
            Tlog.Debug(ApiConstants.LogActivationResponseReceived, _ActivationAttemptId, CInt(_Response.StatusCode), _Response.ReasonPhrase, If(jsonResponse IsNot Nothing, jsonResponse.Length, 0), responseContentLength, responseContentType, requestStopwatch.ElapsedMilliseconds)
            LogLicensePayloadRawSummary(Tlog, ApiConstants.LogResponseBodySummary, _ActivationAttemptId, jsonResponse)

            If _Response.IsSuccessStatusCode Then
                ' Deserialize the response content
                FinalResult = JsonConvert.DeserializeObject(Of LicenseResult)(jsonResponse)

                ' JSON null or an empty body deserializes to Nothing, which is reported as an
                ' invalid response.
                If FinalResult Is Nothing Then
                    FinalResult = New LicenseResult(False, "Invalid response from license server.", ApiConstants.Empty, ApiConstants.Empty, LicenseStatus.LICENSE_ACTIVATION_FAILED)
                    Tlog.Debug(ApiConstants.LogActivationParseFailure, _ActivationAttemptId)
                    Return FinalResult
                End If
                LogValidateEmailResult(Tlog, ApiConstants.LogResponseBodySummary, _ActivationAttemptId, FinalResult)

                'Below Function checks whether a transfer request was placed
                Dim originalStatus = FinalResult.Status
                ' A placed transfer request is a final answer and skips the status parsing below.
                If KeyCabinetClient.IsTransferRequestAccepted(FinalResult) Then
                    Tlog.Debug(ApiConstants.LogTransferRequestAcknowledged, _ActivationAttemptId, originalStatus)
                    Return FinalResult
                End If
                Dim responseMessage = If(FinalResult.Message, ApiConstants.Empty)

                'Below code block updates the DetailedStatus field
                If String.IsNullOrWhiteSpace(responseMessage) OrElse String.Equals(responseMessage.Trim(), ApiConstants.OkStatusString, StringComparison.OrdinalIgnoreCase) Then
                    Dim originalSuccessStatus = FinalResult.Status
                    FinalResult.Status = False
                    FinalResult.DetailedStatus = LicenseStatus.LICENSE_ACTIVATION_FAILED
                    FinalResult.Message = ApiConstants.LicenseActivationFailedMessage
                    Tlog.Debug(ApiConstants.LogResponseStatusInvalid, _ActivationAttemptId, originalSuccessStatus, responseMessage.Length)
                    Return FinalResult
                Else
                    Try
                        ' Message must itself be a JSON object with the status property; a missing
                        ' property makes ToString run on Nothing and lands in the Catch below, as
                        ' does text that is not JSON.
                        Dim statusObject As JObject = JObject.Parse(FinalResult.Message)
                        Dim statusValue As String = statusObject(ApiConstants.StatusJsonProperty).ToString()
                        ' Known status strings map to FULL_* states; anything else becomes
                        ' INVALID_STATUS and then an activation failure.
                        If statusValue = ApiConstants.CLAIMED_Status Then
                            FinalResult.DetailedStatus = LicenseStatus.FULL_CLAIMED
                        ElseIf statusValue = ApiConstants.ACTIVE_STATUS Then
                            FinalResult.DetailedStatus = LicenseStatus.FULL_ACTIVE
                        ElseIf statusValue = ApiConstants.PAUSED_STATUS Then
                            FinalResult.DetailedStatus = LicenseStatus.FULL_PAUSED
                        ElseIf statusValue = ApiConstants.TERMINATED_STATUS Then
                            FinalResult.DetailedStatus = LicenseStatus.FULL_TERMINATED
                        ElseIf statusValue = ApiConstants.EXPIRED_STATUS Then
                            FinalResult.DetailedStatus = LicenseStatus.FULL_EXPIRED
                        Else
                            FinalResult.DetailedStatus = LicenseStatus.INVALID_STATUS
                        End If
                        Tlog.Debug(ApiConstants.LogLicenseStatusParsed, _ActivationAttemptId, statusValue, FinalResult.DetailedStatus.ToString())
                        If FinalResult.DetailedStatus = LicenseStatus.INVALID_STATUS Then
                            FinalResult.Status = False
                            FinalResult.DetailedStatus = LicenseStatus.LICENSE_ACTIVATION_FAILED
                            FinalResult.Message = ApiConstants.LicenseServerUnmappedStatus
                            Tlog.Debug(ApiConstants.LogResponseUnknownStatus, _ActivationAttemptId, If(statusValue IsNot Nothing, statusValue.Length, 0))
                            Return FinalResult
                        End If
                    Catch ex As Exception
                        ' An unparsable Message on a reported success is a format error; on a
                        ' reported failure the server's own text is kept as the message and only
                        ' DetailedStatus is set.
                        If FinalResult.Status Then
                            Tlog.Error(ex, ApiConstants.LogActivationParseException, _ActivationAttemptId, If(FinalResult.Message IsNot Nothing, FinalResult.Message.Length, 0))
                            FinalResult.Status = False
                            FinalResult.DetailedStatus = LicenseStatus.LICENSE_ACTIVATION_FAILED
                            FinalResult.Message = ApiConstants.ServerResponseFormatInvalid
                            Return FinalResult
                        Else
                            Tlog.Debug(ApiConstants.LogResponseAlreadyFailed, _ActivationAttemptId, If(FinalResult.Message IsNot Nothing, FinalResult.Message.Length, 0))
                            FinalResult.DetailedStatus = LicenseStatus.LICENSE_ACTIVATION_FAILED
                        End If
                    End Try
                End If


                'Below code blocks updates the Status field of response
                If FinalResult.Status Then
                    ' Only a parsed success reaches here; its Message, the server's status JSON,
                    ' is encrypted with _RetryKey into the license file that ValidateLicense reads
                    ' later.
                    Dim _tmpVal As String = Cipher.Encrypt(FinalResult.Message, _RetryKey) 'Encrypt content before writing to the file
                    TLICManager.WriteToTlicFile(_TlicFilePath, _tmpVal)
                    ' File existence and size are read back only for the log line.
                    Dim tlicExists = IO.File.Exists(_TlicFilePath)
                    Dim tlicLength = If(tlicExists, New IO.FileInfo(_TlicFilePath).Length, -1L)
                    Tlog.Debug(ApiConstants.LogTransferRequestPlacedResult, _ActivationAttemptId, _TlicFilePath, tlicExists, tlicLength)

                    ' Adding custom messages.
                    If FinalResult.DetailedStatus = LicenseStatus.NONE Then
                        FinalResult.Message = ApiConstants.LicenseActivated
                    ElseIf FinalResult.DetailedStatus = LicenseStatus.INVALID_STATUS Then
                        FinalResult.Message = ApiConstants.LicenseStatusIsNow
                    End If
                Else
                    ' A failed answer with no text gets a help message so the caller never shows
                    ' an empty failure.
                    If String.IsNullOrWhiteSpace(FinalResult.Message) Then
                        FinalResult.Message = ApiConstants.LicenseActivationFailedHelpText
                        Tlog.Debug(ApiConstants.LogResultMessageReplaced, _ActivationAttemptId)
                    End If
                End If
            Else
                ' Failed API call due to unsuccessful status code
                FinalResult.Status = False
                FinalResult.DetailedStatus = LicenseStatus.LICENSE_ACTIVATION_FAILED
                ' Non-2xx answers report the numeric code and the reason phrase; the body was
                ' already logged above.
                FinalResult.Message = String.Format(ApiConstants.ServerRespondedWithHttpError, CInt(_Response.StatusCode), _Response.ReasonPhrase)
            End If

            ' Handle timeout exceptions
        Catch TimeoutEx As TaskCanceledException
            ' HttpClient reports its own timeout as TaskCanceledException, so it is reported here
            ' as a connectivity timeout.
            Tlog.Error(TimeoutEx, ApiConstants.LogActivationTimeout, _ActivationAttemptId, _httpClient.Timeout.TotalSeconds, If(requestStopwatch IsNot Nothing, requestStopwatch.ElapsedMilliseconds, -1L))
            FinalResult.Status = False
            FinalResult.DetailedStatus = LicenseStatus.LICENSE_ACTIVATION_FAILED
            FinalResult.Message = ApiConstants.ConnectivityTimeoutMessage
            Return FinalResult

            ' Handle HTTP request exceptions
        Catch HttpEx As System.Net.Http.HttpRequestException
            Dim innerTypeName = If(HttpEx.InnerException IsNot Nothing, HttpEx.InnerException.[GetType]().FullName, ApiConstants.Empty)
            ' The outer and inner exception type names are logged together with the elapsed time.
            Tlog.Error(HttpEx, ApiConstants.LogActivationHttpFailure, _ActivationAttemptId, HttpEx.[GetType]().FullName, innerTypeName, If(requestStopwatch IsNot Nothing, requestStopwatch.ElapsedMilliseconds, -1L))
            FinalResult.Status = False
            FinalResult.DetailedStatus = LicenseStatus.LICENSE_ACTIVATION_FAILED
            FinalResult.Message = ApiConstants.APICallFailedHelpText
            Return FinalResult

            ' Handle general exceptions during preparation
        Catch PreparationEx As Exception
            ' Any other error, for example in serialization before the request, gets a message
            ' with the exception text; an elapsed time of -1 marks that the request was never
            ' started.
            Tlog.Error(PreparationEx, ApiConstants.LogActivationPreparationFailure, _ActivationAttemptId, PreparationEx.[GetType]().FullName, If(requestStopwatch IsNot Nothing, requestStopwatch.ElapsedMilliseconds, -1L))
            FinalResult.Status = False
            FinalResult.DetailedStatus = LicenseStatus.LICENSE_ACTIVATION_FAILED
            FinalResult.Message = String.Format(ApiConstants.ActivationFailedTemplate, ApiConstants.TlicSeparator, ApiConstants.TlicSeparator, PreparationEx.Message)
            Return FinalResult
        End Try

        Tlog.Debug(ApiConstants.LogFinalResult, _ActivationAttemptId, FinalResult.Status, FinalResult.DetailedStatus.ToString(), If(FinalResult.Message IsNot Nothing, FinalResult.Message.Length, 0))
        Return FinalResult
    End Function

    ''' <summary>
    ''' Preflight for activation: checks the local network state, logs proxy and DNS diagnostics,
    ''' then sends a GET to the status endpoint. Any 2xx answer counts as reachable; other codes,
    ''' timeouts and exceptions become a LICENSE_ACTIVATION_FAILED result. The API key header is
    ''' sent only if an earlier ValidateEmailId or ActivateLicense call put it on the shared client.
    ''' </summary>
    Public Async Function ValidateActivationConnectivity(Optional _ActivationAttemptId As String = "") As Task(Of LicenseResult)
        Dim Tlog As Serilog.ILogger = Log.ForContext(ApiConstants.Tag, ApiConstants.MlogTag, False)

        If String.IsNullOrWhiteSpace(_ActivationAttemptId) Then
            _ActivationAttemptId = Guid.NewGuid().ToString(ApiConstants.GuidFormat)
        End If

        Dim FinalResult = New LicenseResult(False, ApiConstants.Empty, ApiConstants.Empty, ApiConstants.Empty, LicenseStatus.LICENSE_ACTIVATION_FAILED)
        Dim requestStopwatch As Stopwatch = Stopwatch.StartNew()
        Dim networkAvailable As Boolean = NetworkInterface.GetIsNetworkAvailable()

        Tlog.Debug(ApiConstants.LogActivationConnectivityPreflight, _ActivationAttemptId, networkAvailable, _httpClient.BaseAddress, _httpClient.Timeout.TotalSeconds)
        LogSecurityPostureSnapshot(Tlog, _ActivationAttemptId)
        ' With no network interface up, the server is not tried at all, which saves waiting for an
        ' HttpClient timeout.
        If Not networkAvailable Then
            requestStopwatch.Stop()
            FinalResult.Status = False
            FinalResult.DetailedStatus = LicenseStatus.LICENSE_ACTIVATION_FAILED
            FinalResult.Message = ApiConstants.ConnectivityOfflineMessage
            Tlog.Debug(ApiConstants.LogConnectivityOffline, _ActivationAttemptId, requestStopwatch.ElapsedMilliseconds)
            Return FinalResult
        End If

        Try
            Dim _Response As HttpResponseMessage = Nothing
            Dim request As New HttpRequestMessage(HttpMethod.Get, ApiConstants.LicenseStatusEndpoint)
            Using request
                request.Headers.ConnectionClose = True
                request.Headers.Add(ApiConstants.ActivationAttemptHeaderName, _ActivationAttemptId)
                _Response = Await _httpClient.SendAsync(request)
            End Using
            requestStopwatch.Stop()
            Tlog.Debug(ApiConstants.LogConnectivityResponseReceived, _ActivationAttemptId, CInt(_Response.StatusCode), _Response.ReasonPhrase, requestStopwatch.ElapsedMilliseconds)

            ' The body is not read; only the status code decides.
            If _Response.IsSuccessStatusCode Then
                FinalResult.Status = True
                FinalResult.DetailedStatus = LicenseStatus.NONE
                FinalResult.Message = ApiConstants.LicenseServerConnectivityVerified
            Else
                FinalResult.Status = False
                FinalResult.DetailedStatus = LicenseStatus.LICENSE_ACTIVATION_FAILED
                FinalResult.Message = String.Format(ApiConstants.ServerReturnedHttpStatus, CInt(_Response.StatusCode), _Response.ReasonPhrase)
            End If

        Catch TimeoutEx As TaskCanceledException
            requestStopwatch.Stop()
            Tlog.Error(TimeoutEx, ApiConstants.LogConnectivityTimeout, _ActivationAttemptId, _httpClient.Timeout.TotalSeconds, requestStopwatch.ElapsedMilliseconds)
            FinalResult.Status = False
            FinalResult.DetailedStatus = LicenseStatus.LICENSE_ACTIVATION_FAILED
            FinalResult.Message = ApiConstants.ConnectivityTimeoutRetry

        Catch HttpEx As System.Net.Http.HttpRequestException
            requestStopwatch.Stop()
            Dim innerTypeName = If(HttpEx.InnerException IsNot Nothing, HttpEx.InnerException.[GetType]().FullName, ApiConstants.Empty)
            Tlog.Error(HttpEx, ApiConstants.LogConnectivityHttpFailure, _ActivationAttemptId, HttpEx.[GetType]().FullName, innerTypeName, requestStopwatch.ElapsedMilliseconds)
            FinalResult.Status = False
            FinalResult.DetailedStatus = LicenseStatus.LICENSE_ACTIVATION_FAILED
            FinalResult.Message = ApiConstants.ConnectivityApiFailureMessage

        Catch ex As Exception
            requestStopwatch.Stop()
            Tlog.Error(ex, ApiConstants.LogConnectivityUnexpectedFailure, _ActivationAttemptId, ex.[GetType]().FullName, requestStopwatch.ElapsedMilliseconds)
            FinalResult.Status = False
            FinalResult.DetailedStatus = LicenseStatus.LICENSE_ACTIVATION_FAILED
            FinalResult.Message = String.Format(ApiConstants.ConnectivityUnexpectedText, ApiConstants.TlicSeparator, ApiConstants.TlicSeparator, ex.Message)
        End Try

        Return FinalResult
    End Function

    ''' <summary>
    ''' Posts the license together with a locally generated six-digit challenge, then, on a 2xx
    ''' answer, opens the OTP dialog and compares the entered code with that challenge exactly.
    ''' Returns Status True with DetailedStatus NONE only on a match; every other outcome keeps
    ''' EMAILID_VERIFICATION_FAILED with a message naming the cause.
    ''' </summary>
    Public Async Function ValidateEmailId(_License As BelneRexLicense, Optional _ActivationAttemptId As String = "") As Task(Of LicenseResult)
        Dim Tlog As Serilog.ILogger = Log.ForContext(ApiConstants.Tag, ApiConstants.MlogTag, False)

        If String.IsNullOrWhiteSpace(_ActivationAttemptId) Then
            _ActivationAttemptId = Guid.NewGuid().ToString(ApiConstants.GuidFormat)
        End If

        Dim FinalResult = New LicenseResult(False, ApiConstants.Empty, ApiConstants.Empty, ApiConstants.Empty, LicenseStatus.EMAILID_VERIFICATION_FAILED)
        Dim requestStopwatch As Stopwatch = Nothing
        ' Generated before the request so it can travel inside the LicensePayloadPair and be
        ' compared with the user's entry afterwards; only its length is logged.
        Dim IdChallenge As String = GenerateOTP(6, _ActivationAttemptId)

        Tlog.Debug(ApiConstants.LogEmailValidationInitiating, _ActivationAttemptId, If(_License IsNot Nothing AndAlso _License.Email IsNot Nothing, _License.Email.Length, 0), IdChallenge.Length)
        Dim _ActValidationRequest As New LicensePayloadPair(Of BelneRexLicense, String)(_License, IdChallenge)

        Try
            ' Checked after the pair is built, which is why the log line above guards against a
            ' Nothing license.
            If _License Is Nothing Then
                FinalResult.Message = ApiConstants.EmailValidationLicenseMissing
                Tlog.Debug(ApiConstants.LogEmailValidationNotSent, _ActivationAttemptId)
                Return FinalResult
            End If

            ' Serialize the validation request to JSON
            Dim jsonPayload As String = JsonConvert.SerializeObject(_ActValidationRequest)
            Tlog.Debug(ApiConstants.LogSerializedEmailValidationGenerated, _ActivationAttemptId, jsonPayload.Length)
            LogLicensePayloadRawSummary(Tlog, ApiConstants.LogSerializedEmailValidationBody, _ActivationAttemptId, jsonPayload)

            ' Step 1: Make sure the API key header is present
            If Not (_httpClient.DefaultRequestHeaders.Contains(ApiConstants.ApiKeyHeaderName)) Then
                _httpClient.DefaultRequestHeaders.Add(ApiConstants.ApiKeyHeaderName, _API_KEY)
                Tlog.Debug(ApiConstants.LogValidationHeaderAdded, _ActivationAttemptId)
            End If

            ' Step 2: Send the POST request
            requestStopwatch = Stopwatch.StartNew()
            Dim _Response As HttpResponseMessage = Nothing
            Dim request As New HttpRequestMessage(HttpMethod.Post, ApiConstants.ValidateEmailEndpoint)
            Using request
                request.Content = New StringContent(jsonPayload, Encoding.UTF8, ApiConstants.JsonMediaType)
                request.Headers.ConnectionClose = True
                request.Headers.Add(ApiConstants.ActivationAttemptHeaderName, _ActivationAttemptId)
                Tlog.Debug(ApiConstants.LogSendingEmailValidationRequest, _ActivationAttemptId, True, _httpClient.Timeout.TotalSeconds, _httpClient.BaseAddress)
                _Response = Await _httpClient.SendAsync(request) ' Use request here
            End Using
            requestStopwatch.Stop()

            ' Read the JSON content
            Dim jsonResponse As String = Await _Response.Content.ReadAsStringAsync()
            Dim responseContentType As String = If(_Response.Content.Headers.ContentType IsNot Nothing, _Response.Content.Headers.ContentType.MediaType, ApiConstants.Empty)
            Dim responseContentLength As Long = If(_Response.Content.Headers.ContentLength.HasValue, _Response.Content.Headers.ContentLength.Value, -1L)
            Tlog.Debug(ApiConstants.LogEmailValidationResponseReceived, _ActivationAttemptId, CInt(_Response.StatusCode), _Response.ReasonPhrase, If(jsonResponse IsNot Nothing, jsonResponse.Length, 0), responseContentLength, responseContentType, requestStopwatch.ElapsedMilliseconds)
            LogLicensePayloadRawSummary(Tlog, ApiConstants.LogEmailValidationResponseBody, _ActivationAttemptId, jsonResponse)

            If Not _Response.IsSuccessStatusCode Then
                FinalResult.Message = String.Format(ApiConstants.EmailServerRespondedWithHttpError, CInt(_Response.StatusCode), _Response.ReasonPhrase)
                Return FinalResult
            End If

            ' Ask the user for the OTP sent to the email ID
            Dim serverOTP = DisplayOtpForm(_OtpTimeoutSeconds, _ActivationAttemptId)

            ' A closed, cancelled or failed dialog returns an empty string, reported as no OTP; a
            ' wrong code gets its own message.
            If String.IsNullOrWhiteSpace(serverOTP) Then
                FinalResult.Message = ApiConstants.EmailServerDidNotReturnOtp
                Tlog.Debug(ApiConstants.LogEmailValidationMissingOtp, _ActivationAttemptId)
                Return FinalResult
            ElseIf serverOTP <> IdChallenge Then
                FinalResult.Message = ApiConstants.EmailServerOtpMismatch
                Tlog.Debug(ApiConstants.LogEmailValidationOtpMismatch, _ActivationAttemptId, serverOTP.Length, IdChallenge.Length)
                Return FinalResult
            Else
                FinalResult.Status = True
                FinalResult.DetailedStatus = LicenseStatus.NONE
                FinalResult.Message = ApiConstants.EmailIdMatched
                Tlog.Debug(ApiConstants.LogEmailValidationSuccess, _ActivationAttemptId)
            End If

            ' Handle timeout exceptions
        Catch TimeoutEx As TaskCanceledException
            Tlog.Error(TimeoutEx, ApiConstants.LogEmailValidationTimeout, _ActivationAttemptId, _httpClient.Timeout.TotalSeconds, If(requestStopwatch IsNot Nothing, requestStopwatch.ElapsedMilliseconds, -1L))
            FinalResult.Status = False
            FinalResult.DetailedStatus = LicenseStatus.EMAILID_VERIFICATION_FAILED
            FinalResult.Message = ApiConstants.EmailValidationTimeout

            ' Handle HTTP request exceptions
        Catch HttpEx As System.Net.Http.HttpRequestException
            Dim innerTypeName = If(HttpEx.InnerException IsNot Nothing, HttpEx.InnerException.[GetType]().FullName, ApiConstants.Empty)
            Tlog.Error(HttpEx, ApiConstants.LogEmailValidationHttpFailure, _ActivationAttemptId, HttpEx.[GetType]().FullName, innerTypeName, If(requestStopwatch IsNot Nothing, requestStopwatch.ElapsedMilliseconds, -1L))
            FinalResult.Status = False
            FinalResult.DetailedStatus = LicenseStatus.EMAILID_VERIFICATION_FAILED
            FinalResult.Message = ApiConstants.EmailValidationHttpFailure 'Request creation failed

            ' Handle general exceptions during preparation
        Catch PreparationEx As Exception
            Tlog.Error(PreparationEx, ApiConstants.LogEmailValidationPreparationFailure, _ActivationAttemptId, PreparationEx.[GetType]().FullName, If(requestStopwatch IsNot Nothing, requestStopwatch.ElapsedMilliseconds, -1L))
            FinalResult.Status = False
            FinalResult.DetailedStatus = LicenseStatus.EMAILID_VERIFICATION_FAILED
            FinalResult.Message = String.Format(ApiConstants.EmailValidationPreparationFailed, ApiConstants.TlicSeparator, ApiConstants.TlicSeparator, PreparationEx.Message)
        End Try

        Return FinalResult
    End Function

    ''' <summary>
    ''' Builds each digit from one byte of a cryptographic random generator. Bytes 250 to 255 are
    ''' drawn again, so the 250 accepted values give every digit exactly 25 chances: 137 gives 7,
    ''' while 252 is redrawn. Leading zeros stay because the result is a string; a length of zero or
    ''' less falls back to 6.
    ''' </summary>
    Private Shared Function GenerateOTP(Optional length As Integer = 6, Optional _ActivationAttemptId As String = "") As String
        Dim Tlog As Serilog.ILogger = Log.ForContext(ApiConstants.Tag, ApiConstants.MlogTag, False)
        If length <= 0 Then
            Tlog.Debug(ApiConstants.LogOtpLengthInvalid, length, _ActivationAttemptId)
            length = 6 ' Default to 6 if invalid length is provided
        End If

        Dim otp As String = ApiConstants.Empty
        Dim randomByte(0) As Byte

        Using generator = RandomNumberGenerator.Create()
            For i As Integer = 0 To length - 1
                Do
                    generator.GetBytes(randomByte)
                Loop While randomByte(0) >= 250
                otp &= (randomByte(0) Mod 10).ToString() ' Append a random digit (0-9)
            Next
        End Using

        Tlog.Debug(ApiConstants.LogOtpGenerated, _ActivationAttemptId, otp.Length)
        Return otp
    End Function

    ''' <summary>
    ''' Shows the modal OtpDialog and returns the entered code only when ShowDialog returns True;
    ''' False or no result gives an empty string, as does any exception, which is logged. A timeout
    ''' of 0 or -5 becomes 120 seconds, while 45 is kept.
    ''' </summary>
    Private Function DisplayOtpForm(_ActivationTimeout As Integer, Optional _ActivationAttemptId As String = "") As String
        Dim Tlog As Serilog.ILogger = Log.ForContext(ApiConstants.Tag, ApiConstants.MlogTag, False)
        Try
            Dim _RegTimeOut As Integer = If(_ActivationTimeout > 0, _ActivationTimeout, 120)
            If _RegTimeOut <> _ActivationTimeout Then
                Tlog.Debug(ApiConstants.LogOtpTimeoutAdjusted, _ActivationTimeout, _RegTimeOut, _ActivationAttemptId)
            End If
            Dim otpWindow As New OtpDialog(_RegTimeOut, _ActivationAttemptId)

            If _OtpOwner IsNot Nothing Then
                ' _OtpOwner is typed Object, so it is converted to the window type at run time
                ' here; the dialog then stays on top of the activating window.
                otpWindow.Owner = _OtpOwner
            End If
            Tlog.Debug(ApiConstants.LogOtpDialogShowing, _ActivationAttemptId, _RegTimeOut, _OtpOwner IsNot Nothing)

            Dim result = otpWindow.ShowDialog()
            ' Get the OTP entered by the user
            Dim _OTPVal As String = If(result.HasValue AndAlso result.Value, otpWindow.EnteredOtp, ApiConstants.Empty)
            Tlog.Debug(ApiConstants.LogOtpDialogResult, _ActivationAttemptId, If(result.HasValue, result.Value.ToString(), ApiConstants.Unknown), If(_OTPVal IsNot Nothing, _OTPVal.Length, 0))

            Return If(_OTPVal IsNot Nothing, _OTPVal, ApiConstants.Empty)
        Catch ex As Exception
            Tlog.Error(ex, ApiConstants.LogOtpDialogFailure, _ActivationAttemptId)
        End Try
        Return ApiConstants.Empty
    End Function

    ''' <summary>
    ''' True for any text that parses as a JSON token after trimming, including plain numbers or
    ''' quoted strings, not only objects; blank input gives False, and only JsonReaderException is
    ''' turned into False.
    ''' </summary>
    Public Function IsJson(input As String) As Boolean
        If String.IsNullOrWhiteSpace(input) Then
            Return False
        End If

        input = input.Trim()

        Try
            JToken.Parse(input)
            Return True
        Catch ex As JsonReaderException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Logs the shape of a license request without its values: field lengths, SHA-256 fingerprints
    ''' of email, codes and file path, plus whether the license file and its folder exist and the
    ''' file size (-1 when absent). A Nothing payload logs nothing.
    ''' </summary>
    Private Shared Sub LogLicensePayloadMetadata(Tlog As Serilog.ILogger, actionId As String, payload As BelneRexLicense, tlicPath As String)
        If payload Is Nothing Then
            Return
        End If

        Dim emailText = If(payload.Email, ApiConstants.Empty)
        Dim tlicExists = Not String.IsNullOrWhiteSpace(tlicPath) AndAlso IO.File.Exists(tlicPath)
        Dim tlicLength = If(tlicExists, New IO.FileInfo(tlicPath).Length, -1L)
        Dim directoryPath = If(String.IsNullOrWhiteSpace(tlicPath), ApiConstants.Empty, IO.Path.GetDirectoryName(tlicPath))
        Dim tlicDirectoryExists = Not String.IsNullOrWhiteSpace(directoryPath) AndAlso IO.Directory.Exists(directoryPath)

        Tlog.Debug(
            ApiConstants.LogRequestPayloadSummary,
            actionId,
            payload.Type.ToString(),
            payload.LicensePeriod,
            payload.Version,
            If(payload.CompanyName IsNot Nothing, payload.CompanyName.Length, 0),
            If(payload.CompanyId IsNot Nothing, payload.CompanyId.Length, 0),
            If(payload.Location IsNot Nothing, payload.Location.Length, 0),
            If(payload.UserName IsNot Nothing, payload.UserName.Length, 0),
            If(payload.Email IsNot Nothing, payload.Email.Length, 0),
            emailText.Length,
            GetTextFingerprint(emailText),
            If(payload.RequestCode IsNot Nothing, payload.RequestCode.Length, 0),
            GetTextFingerprint(payload.RequestCode),
            If(payload.DecryptedSystemCode IsNot Nothing, payload.DecryptedSystemCode.Length, 0),
            GetTextFingerprint(payload.DecryptedSystemCode),
            tlicExists,
            tlicLength,
            tlicDirectoryExists,
            GetTextFingerprint(tlicPath)
        )
    End Sub

    ''' <summary>
    ''' Logs a LicenseResult as status fields, lengths and a message fingerprint; safeMessageOnly
    ''' records whether the message was just the OK status text. A Nothing result gets its own log
    ''' line.
    ''' </summary>
    Private Shared Sub LogValidateEmailResult(Tlog As Serilog.ILogger, stageLabel As String, actionId As String, result As LicenseResult)
        If result Is Nothing Then
            Tlog.Debug(ApiConstants.LogValidateEmailResultNull, stageLabel, actionId)
            Return
        End If

        Dim resultMessage = If(result.Message, ApiConstants.Empty)
        Dim safeMessageOnly = String.Equals(resultMessage.Trim(), ApiConstants.OkStatusString, StringComparison.OrdinalIgnoreCase)

        Tlog.Debug(
            ApiConstants.LogValidateEmailResultSummary,
            stageLabel,
            actionId,
            result.Status,
            result.DetailedStatus.ToString(),
            result.Message Is Nothing,
            safeMessageOnly,
            resultMessage.Length,
            GetTextFingerprint(resultMessage),
            If(result.UserName IsNot Nothing, result.UserName.Length, 0),
            If(result.CompanyName IsNot Nothing, result.CompanyName.Length, 0),
            If(result.EmailID IsNot Nothing, result.EmailID.Length, 0),
            If(result.Location IsNot Nothing, result.Location.Length, 0),
            If(result.LicensePlan IsNot Nothing, result.LicensePlan.Length, 0),
            If(result.LicenseEndDate IsNot Nothing, result.LicenseEndDate.Length, 0)
        )
    End Sub

    ''' <summary>
    ''' Diagnostic log for connectivity checks: the TLS protocol setting, the system proxy choice
    ''' for the base address, and the address families and fingerprints DNS returns for its host.
    ''' Wrapped in its own Try so a diagnostic failure is logged at Debug and does not affect the
    ''' caller.
    ''' </summary>
    Private Sub LogSecurityPostureSnapshot(Tlog As Serilog.ILogger, actionId As String)
        Try
            Dim baseUri As Uri = _httpClient.BaseAddress
            Dim securityProtocol = ServicePointManager.SecurityProtocol.ToString()
            Dim proxyAvailable = WebRequest.DefaultWebProxy IsNot Nothing
            Dim proxySelected = False
            Dim proxyBypassed = False
            Dim proxyScheme = ApiConstants.Empty
            Dim proxyHostLength = 0
            Dim proxyHostFingerprint = ApiConstants.Empty
            Dim proxyPort = -1
            Dim proxyMatchesBase = False

            If proxyAvailable AndAlso baseUri IsNot Nothing Then
                Dim proxyUri As Uri = WebRequest.DefaultWebProxy.GetProxy(baseUri)
                ' proxySelected only records that the proxy was consulted; proxyBypassed tells
                ' whether the base address skips it.
                proxySelected = True
                proxyBypassed = WebRequest.DefaultWebProxy.IsBypassed(baseUri)

                If proxyUri IsNot Nothing Then
                    proxyScheme = proxyUri.Scheme
                    proxyHostLength = If(proxyUri.Host IsNot Nothing, proxyUri.Host.Length, 0)
                    proxyHostFingerprint = GetTextFingerprint(proxyUri.Host)
                    proxyPort = proxyUri.Port
                    proxyMatchesBase = String.Equals(proxyUri.AbsoluteUri, baseUri.AbsoluteUri, StringComparison.OrdinalIgnoreCase)
                End If
            End If

            Dim dnsQueried = False
            Dim resolvedIpCount = 0
            Dim resolvedIpFamilies = ApiConstants.Empty
            Dim resolvedIpFingerprints = ApiConstants.Empty

            If baseUri IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(baseUri.Host) Then
                Try
                    ' A DNS failure is logged and the snapshot goes on with dnsQueried False and
                    ' no addresses.
                    Dim resolvedIpAddresses = Dns.GetHostAddresses(baseUri.Host)
                    dnsQueried = True
                    resolvedIpCount = resolvedIpAddresses.Length
                    resolvedIpFamilies = String.Join(ApiConstants.GeolocationSeparator, resolvedIpAddresses.Select(Function(address) address.AddressFamily.ToString()).Distinct().OrderBy(Function(value) value))
                    ' Fingerprints are sorted so the same set of addresses logs identically
                    ' whatever order DNS returns them in.
                    resolvedIpFingerprints = String.Join(ApiConstants.GeolocationSeparator, resolvedIpAddresses.Select(Function(address) GetTextFingerprint(address.ToString())).OrderBy(Function(value) value))
                Catch dnsEx As Exception
                    Tlog.Debug(dnsEx, ApiConstants.LogSecurityDnsResolveFailed, actionId, If(baseUri.Host IsNot Nothing, baseUri.Host.Length, 0))
                End Try
            End If

            Tlog.Debug(
                ApiConstants.LogSecurityPostureSnapshot,
                actionId,
                securityProtocol,
                proxyAvailable,
                proxySelected,
                proxyBypassed,
                proxyScheme,
                proxyHostLength,
                proxyHostFingerprint,
                proxyPort,
                proxyMatchesBase,
                dnsQueried,
                resolvedIpCount,
                resolvedIpFamilies,
                resolvedIpFingerprints
            )
        Catch ex As Exception
            Tlog.Debug(ex, ApiConstants.LogSecurityPostureFailure, actionId)
        End Try
    End Sub

    ''' <summary>
    ''' Summarises a JSON request or response for the log without its content: token type, sorted
    ''' top-level property names, the status value when it is a string or integer, and the length
    ''' and fingerprint of the message property. When message is a string holding JSON, that nested
    ''' object's property names and status are captured too. Blank input logs only length and
    ''' fingerprint; top-level text that is not JSON switches to LogPayloadInvalidJson.
    ''' </summary>
    Private Shared Sub LogLicensePayloadRawSummary(Tlog As Serilog.ILogger, messageTemplate As String, actionId As String, rawPayload As String)
        Dim payloadText = If(rawPayload, ApiConstants.Empty)
        Dim payloadFingerprint = GetTextFingerprint(payloadText)

        If String.IsNullOrWhiteSpace(payloadText) Then
            Tlog.Debug(messageTemplate, actionId, payloadText.Length, payloadFingerprint)
            Return
        End If

        Try
            Dim parsedToken = JToken.Parse(payloadText)
            Dim tokenType = parsedToken.Type.ToString()
            Dim propertyNames = ApiConstants.Empty
            Dim statusTokenType = ApiConstants.Empty
            Dim statusValueText = ApiConstants.Empty
            Dim statusValueLength = -1
            Dim statusValueFingerprint = ApiConstants.Empty
            Dim nestedTokenType = ApiConstants.Empty
            Dim nestedPropertyNames = ApiConstants.Empty
            Dim nestedStatusTokenType = ApiConstants.Empty
            Dim nestedStatusValueText = ApiConstants.Empty

            If TypeOf parsedToken Is JObject Then
                Dim objectToken As JObject = DirectCast(parsedToken, JObject)
                propertyNames = String.Join(ApiConstants.PropertyNameSeparator, objectToken.Properties().Select(Function(prop) prop.Name).OrderBy(Function(value) value))

                Dim statusToken = objectToken.GetValue(ApiConstants.StatusJsonProperty, StringComparison.OrdinalIgnoreCase)
                If statusToken IsNot Nothing Then
                    statusTokenType = statusToken.Type.ToString()
                    ' Only scalar status values are logged as text; objects or arrays record just
                    ' their type.
                    If statusToken.Type = JTokenType.String OrElse statusToken.Type = JTokenType.Integer Then
                        statusValueText = statusToken.ToString(Formatting.None)
                    End If
                End If

                Dim messageToken = objectToken.GetValue(ApiConstants.MessageJsonProperty, StringComparison.OrdinalIgnoreCase)
                If messageToken IsNot Nothing Then
                    statusTokenType = messageToken.Type.ToString()
                    If messageToken.Type = JTokenType.String Then
                        Dim messageText = messageToken.Value(Of String)()
                        statusValueLength = If(messageText IsNot Nothing, messageText.Length, 0)
                        statusValueFingerprint = GetTextFingerprint(messageText)

                        If Not String.IsNullOrWhiteSpace(messageText) Then
                            Try
                                Dim nestedToken = JToken.Parse(messageText)
                                nestedTokenType = nestedToken.Type.ToString()

                                If TypeOf nestedToken Is JObject Then
                                    Dim nestedObject As JObject = DirectCast(nestedToken, JObject)
                                    nestedPropertyNames = String.Join(ApiConstants.PropertyNameSeparator, nestedObject.Properties().Select(Function(prop) prop.Name).OrderBy(Function(value) value))

                                    Dim nestedStatusToken = nestedObject.GetValue(ApiConstants.StatusJsonProperty, StringComparison.OrdinalIgnoreCase)
                                    If nestedStatusToken IsNot Nothing Then
                                        nestedStatusTokenType = nestedStatusToken.Type.ToString()

                                        If nestedStatusToken.Type = JTokenType.String OrElse nestedStatusToken.Type = JTokenType.Integer Then
                                            nestedStatusValueText = nestedStatusToken.ToString(Formatting.None)
                                        End If
                                    End If
                                End If
                            Catch nestedEx As JsonReaderException
                                ' A message that is plain text rather than JSON is marked
                                ' InvalidJson without failing the outer summary.
                                nestedTokenType = ApiConstants.InvalidJson
                            End Try
                        End If
                    ElseIf messageToken.Type = JTokenType.Null Then
                        statusValueLength = 0
                        statusValueFingerprint = GetTextFingerprint(ApiConstants.Empty)
                    Else
                        Dim messageText = messageToken.ToString(Formatting.None)
                        statusValueLength = messageText.Length
                        statusValueFingerprint = GetTextFingerprint(messageText)
                    End If
                End If
            End If

            Tlog.Debug(messageTemplate, actionId, payloadText.Length, True, tokenType, propertyNames, statusTokenType, statusValueText, statusValueLength, statusValueFingerprint, nestedTokenType, nestedPropertyNames, nestedStatusTokenType, nestedStatusValueText)
        Catch ex As JsonReaderException
            Tlog.Debug(ApiConstants.LogPayloadInvalidJson, actionId, payloadText.Length, False, ex.GetType().FullName)
        End Try
    End Sub

    Private Shared Function GetEmailDomainFingerprint(email As String) As String
        If String.IsNullOrWhiteSpace(email) Then
            Return ApiConstants.Empty
        End If

        Dim atIndex = email.LastIndexOf("@"c)

        If atIndex < 0 OrElse atIndex >= email.Length - 1 Then
            Return ApiConstants.Empty
        End If

        Return email.Substring(atIndex + 1).Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Short SHA-256 fingerprint of UTF-8 text for logs: Nothing is hashed like ApiConstants.Empty,
    ''' the digest is written as hex with HexSeparator removed and cut to its first 16 characters,
    ''' so equal inputs can be matched across log lines without recording them.
    ''' </summary>
    Private Shared Function GetTextFingerprint(value As String) As String
        Dim sourceText = If(value, ApiConstants.Empty)

        Using hashAlgorithm = SHA256.Create()
            Dim digestBytes = hashAlgorithm.ComputeHash(Encoding.UTF8.GetBytes(sourceText))
            Dim digest = BitConverter.ToString(digestBytes).Replace(ApiConstants.HexSeparator, ApiConstants.Empty)

            Return digest.Substring(0, Math.Min(16, digest.Length))
        End Using
    End Function

    ''' <summary>
    ''' Maps a license status text to the license state.
    ''' </summary>
    ''' <param name="_id">The license status ID.</param>
    ''' <returns>The LicenseState value.</returns>
    Public Shared Function GetLicenseStatus(_id As String) As LicenseState
        ' Any other text, including Nothing, maps to Invalid.
        Select Case _id
            Case "CLAIMED"
                Return LicenseState.Claimed
            Case "ACTIVE"
                Return LicenseState.Active
            Case "PAUSED"
                Return LicenseState.Paused
            Case "TERMINATED"
                Return LicenseState.Terminated
            Case "EXPIRED"
                Return LicenseState.Expired
            Case Else
                Return LicenseState.Invalid
        End Select
    End Function


End Class
End Namespace
