' Verifies update artifacts before they are used: a CMS-signed manifest, an installer named by
' that manifest, and two fixed binary names. The manifest path decodes the SignedCms and requires
' one SHA-256 signer. That signer's certificate digest must be allowlisted, and its subject
' organization and code-signing usage must match. The embedded eight-line key=value text is then
' parsed into a BrileliaUpdateManifest. The installer and binary paths open the file for shared
' reading, check name, size, hash and the Authenticode signer digest obtained through
' WinVerifyTrust, and return the still-open stream. Binary targets also have their owner and ACLs
' checked, and most routines wrap unexpected exceptions in SecurityException.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Principal
Imports System.Text

Namespace Brilelia.Security
Public NotInheritable Class BrileliaUpdateSecurity

  ''' <summary>
  ''' Private so the class cannot be instantiated; every member is Shared.
  ''' </summary>
  Private Sub New()
  End Sub

  ''' <summary>
  ''' Code-signing EKU OID, compared exactly against each usage in
  ''' CertificateHasCodeSigningEnhancedKeyUsage.
  ''' </summary>
  Private Const OidCodeSigning As String = "1.3.6.1.5.5.7.3.3"
  ''' <summary>
  ''' SHA-256 digest algorithm OID, compared exactly against the manifest signer's DigestAlgorithm.
  ''' </summary>
  Private Const Sha256Oid As String = "2.16.840.1.101.3.4.2.1"
  Private Const ExpectedPublisher As String = "AlviRex"
  Private Const ExpectedProduct As String = "BelneRex"
  Private Const BootstrapperFileName As String = "BelneRexUpdateBootstrapper.exe"
  Private Const UpdaterLibraryFileName As String = "BelneRexUpdater.dll"
  Private Const InstallerComponentPrefix As String = "AlviRex.BelneRexSecureUpdater."
  Private Const PublisherLegalName As String = "ALVIREX PRIVATE LIMITED"
  Private Const ProductFolderName As String = "BelneRex"
  ''' <summary>
  ''' Sole allowlist entry; it is normalized before comparison, so the letter case of stored or
  ''' computed digests does not matter.
  ''' </summary>
  Private Const ExpectedThumbprint As String = "2F0AAFA04C3EFD5280544486EBD6275C23593C7A64750CC3560DF1E042C8D883"
  ''' <summary>
  ''' Upper bound for the whole CMS envelope: 1024 * 1024 = 1,048,576 bytes, also checked on the
  ''' file length before allocating.
  ''' </summary>
  Private Const MaxManifestBytes As Integer = 1024 * 1024
  ''' <summary>
  ''' Upper bound for the signed text inside the envelope: 16 * 1024 = 16,384 bytes.
  ''' </summary>
  Private Const MaxManifestContentBytes As Integer = 16 * 1024
  Private Const TrustedInstallerSid As String = "S-1-5-80-956008885-3418522649-1831038044-1853292631-2271478464"
  ''' <summary>
  ''' Parsed into the action Guid passed to both the verify call and the closing call of
  ''' WinVerifyTrust.
  ''' </summary>
  Private Const WinTrustActionGenericVerifyV2 As String = "00AAC56B-CD44-11D0-8CC2-00C04FC295EE"
  ''' <summary>
  ''' Flag values written into WinTrustData fields; ProvFlags combines two of them with Or, e.g.
  ''' &amp;H2000 Or &amp;H80 = &amp;H2080.
  ''' </summary>
  Private Const WtdChoiceFile As UInteger = &H1
  Private Const WtdDisableMd2Md4 As UInteger = &H2000
  Private Const WtdRevocationCheckChainExcludeRoot As UInteger = &H80
  Private Const WtdRevokeNone As UInteger = &H0
  Private Const WtdUiNone As UInteger = &H2
  Private Const WtdStateActionVerify As UInteger = &H1
  Private Const WtdUiContextInstall As UInteger = &H1
  Private Const WtdStateActionClose As UInteger = &H2

  ''' <summary>
  ''' The System32 search path restricts where wintrust.dll is loaded from; WinTrustData is passed
  ''' ByRef so the native call can write StateData back into the caller's structure.
  ''' </summary>
  <DllImport("wintrust.dll", EntryPoint:="WinVerifyTrust", ExactSpelling:=True, CharSet:=CharSet.Unicode, SetLastError:=True)>
  <DefaultDllImportSearchPaths(DllImportSearchPath.System32)>
  Private Shared Function WinVerifyTrust(_hwnd As IntPtr,
                                         <[In]> ByRef _actionId As Guid,
                                         ByRef _data As WinTrustData) As Integer
  End Function

  ''' <summary>
  ''' Turns the StateData handle left by a verify call into a provider-data pointer, used before the
  ''' Finally block closes that state.
  ''' </summary>
  <DllImport("wintrust.dll", EntryPoint:="WTHelperProvDataFromStateData", ExactSpelling:=True)>
  <DefaultDllImportSearchPaths(DllImportSearchPath.System32)>
  Private Shared Function WTHelperProvDataFromStateData(_stateData As IntPtr) As IntPtr
  End Function

  ''' <summary>
  ''' Indexes 0, 0, 0 request the first signer and no countersigner.
  ''' </summary>
  <DllImport("wintrust.dll", EntryPoint:="WTHelperGetProvSignerFromChain", ExactSpelling:=True)>
  <DefaultDllImportSearchPaths(DllImportSearchPath.System32)>
  Private Shared Function WTHelperGetProvSignerFromChain(_provData As IntPtr,
                                                         _signerIndex As UInteger,
                                                         _isCounterSigner As Integer,
                                                         _counterSignerIndex As UInteger) As IntPtr
  End Function

  ''' <summary>
  ''' Holds SHA-256 digests of whole certificates as produced by GetCertificateSha256, not of public
  ''' keys.
  ''' </summary>
  Private Shared ReadOnly PublicKeyThumbprintAllowlist As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
    ExpectedThumbprint
  }
  ''' <summary>
  ''' One of the principals IsTrustedPrincipal accepts and one of the two
  ''' VerifySafeUpdaterInstallAcl requires.
  ''' </summary>
  Private Shared ReadOnly BuiltinAdministratorsSidValue As New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing)
  ''' <summary>
  ''' Any Allow rule granting one or more of these bits to an untrusted principal fails
  ''' VerifyBinaryAcl; read and execute bits are not included.
  ''' </summary>
  Private Shared ReadOnly WriteCapableInstallerRights As FileSystemRights = FileSystemRights.WriteData Or
          FileSystemRights.AppendData Or
          FileSystemRights.WriteExtendedAttributes Or
          FileSystemRights.DeleteSubdirectoriesAndFiles Or
          FileSystemRights.WriteAttributes Or
          FileSystemRights.Delete Or
          FileSystemRights.ChangePermissions Or
          FileSystemRights.TakeOwnership
  ''' <summary>
  ''' The True argument makes invalid byte sequences throw DecoderFallbackException instead of
  ''' decoding to replacement characters.
  ''' </summary>
  Private Shared ReadOnly StrictUtf8NoBom As New UTF8Encoding(False, True)
  Private Shared ReadOnly LocalSystemSidValue As New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing)
  Private Shared ReadOnly TrustedInstallerSidValue As New SecurityIdentifier(TrustedInstallerSid)

  ''' <summary>
  ''' Uses the built-in allowlist and publisher and passes True, so CheckSignature also validates
  ''' the signer's certificate chain, not only the signature bytes.
  ''' </summary>
  Public Shared Function VerifyManifest(_signedManifestBytes() As Byte) As BrileliaUpdateManifest
    Return VerifyManifestContent(_signedManifestBytes, PublicKeyThumbprintAllowlist, ExpectedPublisher, True)
  End Function

  ''' <summary>
  ''' Runs the locking verification but disposes the stream on leaving Using, so only the parsed
  ''' manifest outlives the call; use VerifyAndLockManifest when the file must stay open.
  ''' </summary>
  Public Shared Function VerifyManifestFile(_manifestPath As String) As BrileliaUpdateManifest
    Dim verifiedManifest As BrileliaUpdateManifest = Nothing

    Using manifestStream = VerifyAndLockManifest(_manifestPath, verifiedManifest)
      Return verifiedManifest
    End Using
  End Function

  ''' <summary>
  ''' Reads the whole file, verifies it through VerifyManifest and on success returns the stream
  ''' rewound to 0, with the parsed manifest in the ByRef argument; the caller owns and must dispose
  ''' the stream. On failure the stream is disposed here before the exception leaves.
  ''' </summary>
  Public Shared Function VerifyAndLockManifest(_manifestPath As String, ByRef _manifest As BrileliaUpdateManifest) As FileStream
    Dim manifestStream As FileStream = Nothing

    Try
      If String.IsNullOrWhiteSpace(_manifestPath) Then
        Throw New SecurityException("Manifest path is empty.")
      End If

      ' Resolves relative paths against the current directory before opening.
      Dim fullManifestPath = Path.GetFullPath(_manifestPath)
      manifestStream = New FileStream(fullManifestPath, FileMode.Open, FileAccess.Read, FileShare.Read)

      ' A zero-length file and anything above MaxManifestBytes are rejected before allocating,
      ' which also keeps the CInt below within Integer range.
      Dim fileLength = manifestStream.Length
      If fileLength <= 0 OrElse fileLength > MaxManifestBytes Then
        Throw New SecurityException("Manifest size is outside allowed bounds.")
      End If

      ' VB array bounds are inclusive, so length - 1 yields exactly fileLength elements, e.g. 2048
      ' bytes gives indexes 0 to 2047.
      Dim manifestBytes(CInt(fileLength) - 1) As Byte
      Dim totalRead = 0
      ' Read may return fewer bytes than requested, so loop until the buffer is full; a 0 return
      ' before then means the stream ended early.
      While totalRead < manifestBytes.Length
        Dim bytesRead = manifestStream.Read(manifestBytes, totalRead, manifestBytes.Length - totalRead)
        If bytesRead = 0 Then
          Throw New SecurityException("Manifest stream ended unexpectedly.")
        End If

        totalRead += bytesRead
      End While

      ' The bytes verified are the ones just read from this open handle, which allows other
      ' readers only.
      _manifest = VerifyManifest(manifestBytes)
      ' Rewind so a caller reading the returned stream starts at the same bytes that were
      ' verified.
      manifestStream.Position = 0
      'Keep the verified manifest stream open with FileShare.Read so the
      'verified file cannot be replaced while the caller holds the stream.
      Return manifestStream
    Catch ex As SecurityException
      ' SecurityException passes through unchanged after releasing the handle; the next handler
      ' wraps every other exception type.
      If manifestStream IsNot Nothing Then
        manifestStream.Dispose()
      End If

      Throw
    Catch ex As Exception
      ' IO or access errors are wrapped so callers of this method need to catch only
      ' SecurityException.
      If manifestStream IsNot Nothing Then
        manifestStream.Dispose()
      End If

      Throw New SecurityException("Signed update manifest could not be verified.", ex)
    End Try
  End Function

  ''' <summary>
  ''' Binds the WinVerifyTrust-based signer lookup; VerifyInstallerFile itself takes the verifier as
  ''' a parameter.
  ''' </summary>
  Public Shared Function VerifyAndLockInstaller(_installerPath As String, _manifest As BrileliaUpdateManifest) As FileStream
    Return VerifyInstallerFile(_installerPath, _manifest, New Func(Of String, IntPtr, String)(AddressOf GetSignerCertificateSha256))
  End Function

  ''' <summary>
  ''' Checks the file's Authenticode signer against the allowlist first, then the owner and ACLs of
  ''' the file and its folders. It returns the open read stream, which the caller must dispose.
  ''' </summary>
  Public Shared Function VerifyAndLockBrileliaBinary(_binaryPath As String) As FileStream
    If String.IsNullOrWhiteSpace(_binaryPath) Then
      Throw New SecurityException("Brilelia update target is empty.")
    End If

    Dim fullBinaryPath = Path.GetFullPath(_binaryPath)
    Dim lockStream = VerifyBinaryFileSignature(
            fullBinaryPath,
            New Func(Of String, IntPtr, String)(AddressOf GetSignerCertificateSha256))

    Try
      'Signature verification happens before the install ACL check. The
      'verified file stream remains open while the permissions are checked.
      VerifyBrileliaInstallFilePermissions(fullBinaryPath)
      Return lockStream
    Catch ex As Exception
      ' The permission check failed, so release the handle before rethrowing; on success the
      ' stream is handed to the caller instead.
      lockStream.Dispose()
      Throw
    End Try
  End Function

  ''' <summary>
  ''' Hashes the certificate's full DER encoding (RawData) and returns 64 uppercase hex characters
  ''' via ToHex; this form is compared against the allowlist and the manifest's
  ''' SignerCertificateSha256.
  ''' </summary>
  Public Shared Function GetCertificateSha256(_certificate As X509Certificate2) As String
    Try
      If _certificate Is Nothing Then
        Throw New SecurityException("Certificate was not provided.")
      End If

      Using sha As SHA256 = SHA256.Create()
        Return ToHex(sha.ComputeHash(_certificate.RawData))
      End Using
    Catch ex As SecurityException
      Throw
    Catch ex As Exception
      Throw New SecurityException("Certificate SHA-256 could not be computed.", ex)
    End Try
  End Function

  ''' <summary>
  ''' Runs size and argument checks, then CMS decoding, embedded content, a single SHA-256 signer
  ''' and the signature itself. It then checks the signer certificate's digest, organization and
  ''' code-signing usage, and finally the content size. Text is parsed only after every signature
  ''' and signer check has passed.
  ''' </summary>
  Friend Shared Function VerifyManifestContent(_signedManifestBytes() As Byte,
                                               _allowedCertificateSha256Values As IEnumerable(Of String),
                                               _expectedPublisher As String,
                                               _requireLifetime As Boolean) As BrileliaUpdateManifest
    Try
      If _signedManifestBytes Is Nothing OrElse _signedManifestBytes.Length = 0 Then
        Throw New SecurityException("Signed manifest was empty.")
      End If

      If _signedManifestBytes.Length > MaxManifestBytes Then
        Throw New SecurityException("Signed manifest exceeded the allowed size.")
      End If

      If _allowedCertificateSha256Values Is Nothing Then
        Throw New SecurityException("Allowed signing certificate digests were not provided.")
      End If

      If String.IsNullOrWhiteSpace(_expectedPublisher) Then
        Throw New SecurityException("Expected updater publisher was not provided.")
      End If

      Dim manifestCms As New SignedCms()
      Try
        manifestCms.Decode(_signedManifestBytes)
      Catch ex As CryptographicException
        Throw New SecurityException("Signed manifest structure was invalid.", ex)
      End Try

      ' The manifest text is read from ContentInfo below, so a detached signature with no embedded
      ' content cannot be used.
      If manifestCms.Detached Then
        Throw New SecurityException("Signed manifest was detached from its content.")
      End If

      ' Exactly one signer lets the single SignerInfo below stand for the whole message; zero or
      ' several signers fail.
      If manifestCms.SignerInfos.Count <> 1 Then
        Throw New SecurityException("Signed manifest must contain exactly one signer.")
      End If

      Dim manifestSigner = manifestCms.SignerInfos.Item(0)
      ' Compares the digest OID exactly, so a signer using SHA-1 or SHA-384 is rejected even if
      ' its signature is otherwise valid.
      If manifestSigner.DigestAlgorithm Is Nothing OrElse
               Not String.Equals(manifestSigner.DigestAlgorithm.Value, Sha256Oid, StringComparison.Ordinal) Then
        Throw New SecurityException("Signed manifest digest algorithm was not SHA-256.")
      End If

      Try
        ' With _requireLifetime True the argument is False, and CheckSignature validates the
        ' certificate chain as well as the signature; with False only the signature is checked.
        manifestCms.CheckSignature(Not _requireLifetime)
      Catch ex As CryptographicException
        Throw New SecurityException("Signed manifest signature verification failed.", ex)
      End Try

      ' Can be Nothing when the message does not carry the signer's certificate.
      Dim signerCertificate = manifestSigner.Certificate
      If signerCertificate Is Nothing Then
        Throw New SecurityException("Signed manifest signer certificate was missing.")
      End If

      ' Membership is by whole-certificate digest, so a reissued certificate with the same key and
      ' subject still fails until its own digest is allowlisted.
      Dim signerCertificateSha256 = GetCertificateSha256(signerCertificate)
      If Not CertificateSha256Allowed(_allowedCertificateSha256Values, signerCertificateSha256) Then
        Throw New SecurityException("Signed manifest signer certificate is not in the updater allowlist.")
      End If

      ' The organization compared comes from the argument, which VerifyManifest sets to
      ' ExpectedPublisher.
      If Not CertificateHasExpectedSubjectOrganization(signerCertificate, _expectedPublisher) Then
        Throw New SecurityException("Signed manifest signer is not the expected updater publisher.")
      End If

      If Not CertificateHasCodeSigningEnhancedKeyUsage(signerCertificate) Then
        Throw New SecurityException("Signed manifest signer certificate is not valid for code signing.")
      End If

      ' The text limit is separate from, and much smaller than, the envelope limit: up to 16,384
      ' bytes of text inside up to 1,048,576 bytes of CMS.
      Dim content = manifestCms.ContentInfo.Content
      If content Is Nothing OrElse content.Length = 0 OrElse content.Length > MaxManifestContentBytes Then
        Throw New SecurityException("Signed manifest content size is invalid.")
      End If

      Return DecodeManifest(content)
    Catch ex As SecurityException
      Throw
    Catch ex As Exception
      ' Other failures, such as reading certificate data, are wrapped so callers see one exception
      ' type.
      Throw New SecurityException("Signed update manifest could not be verified.", ex)
    End Try
  End Function

  ''' <summary>
  ''' Binds an installer on disk to a verified manifest by file name (ignoring case), length,
  ''' streamed SHA-256 and the Authenticode signer's certificate digest. The signer is matched
  ''' against the manifest's SignerCertificateSha256 rather than the allowlist, so trust comes from
  ''' the signed manifest. Returns the open stream rewound to 0.
  ''' </summary>
  Friend Shared Function VerifyInstallerFile(_targetPath As String,
                                             _manifest As BrileliaUpdateManifest,
                                             _signatureVerifier As Func(Of String, IntPtr, String)) As FileStream
    Dim targetStream As FileStream = Nothing

    Try
      If _manifest Is Nothing Then
        Throw New SecurityException("Verified manifest was not provided.")
      End If

      If _signatureVerifier Is Nothing Then
        Throw New SecurityException("Target signature verifier was not provided.")
      End If

      If String.IsNullOrWhiteSpace(_targetPath) Then
        Throw New SecurityException("Target path is empty.")
      End If

      Dim fullTargetPath = Path.GetFullPath(_targetPath)
      ' Only the file name is compared, so the folder may be anywhere; Setup.EXE in any folder
      ' matches a manifest FileName of Setup.exe.
      If Not String.Equals(Path.GetFileName(fullTargetPath), _manifest.FileName, StringComparison.OrdinalIgnoreCase) Then
        Throw New SecurityException("Target filename did not match the verified manifest.")
      End If

      ' Opened before hashing and held through the signature check, so the hashed and the
      ' signature-checked content come from this same open file.
      targetStream = New FileStream(fullTargetPath, FileMode.Open, FileAccess.Read, FileShare.Read)
      ' A length comparison before hashing; DecodeManifest guarantees Size is positive.
      If targetStream.Length <> _manifest.Size Then
        Throw New SecurityException("Target size did not match the verified manifest.")
      End If

      Dim fileSha256 As String
      Using sha As SHA256 = SHA256.Create()
        ' ComputeHash reads from the current position to the end, which is 0 for the freshly
        ' opened stream.
        fileSha256 = ToHex(sha.ComputeHash(targetStream))
      End Using

      If Not String.Equals(fileSha256, _manifest.Sha256, StringComparison.OrdinalIgnoreCase) Then
        Throw New SecurityException("Target SHA-256 did not match the verified manifest.")
      End If

      ' Rewind before the verifier receives both the path and the raw handle of this same stream.
      targetStream.Position = 0
      ' The verifier's result is passed through NormalizeSha256, so a lower-case digest is
      ' uppercased and a malformed one throws before comparison.
      If Not String.Equals(NormalizeSha256(_signatureVerifier(fullTargetPath, targetStream.SafeFileHandle.DangerousGetHandle()),
                                           "Target signer certificate SHA-256 was invalid."),
                           _manifest.SignerCertificateSha256,
                           StringComparison.OrdinalIgnoreCase) Then
        Throw New SecurityException("Target signer did not match the verified manifest.")
      End If

      ' Rewind again because the signature check may have moved the position.
      targetStream.Position = 0
      Return targetStream
    Catch ex As SecurityException
      If targetStream IsNot Nothing Then
        targetStream.Dispose()
      End If

      Throw
    Catch ex As Exception
      If targetStream IsNot Nothing Then
        targetStream.Dispose()
      End If

      Throw New SecurityException("Small-install target could not be verified.", ex)
    End Try
  End Function

  ''' <summary>
  ''' Accepts only the two fixed binary names. It opens the file and requires the Authenticode
  ''' signer digest returned by the supplied verifier to be in PublicKeyThumbprintAllowlist. No
  ''' manifest is involved here, so there is no size or hash check.
  ''' </summary>
  Friend Shared Function VerifyBinaryFileSignature(_targetPath As String,
                                                   _signatureVerifier As Func(Of String, IntPtr, String)) As FileStream
    Dim targetStream As FileStream = Nothing

    Try
      If _signatureVerifier Is Nothing Then
        Throw New SecurityException("Target signature verifier was not provided.")
      End If

      If String.IsNullOrWhiteSpace(_targetPath) Then
        Throw New SecurityException("Brilelia update target is empty.")
      End If

      Dim fullTargetPath = Path.GetFullPath(_targetPath)
      Dim fileNameText = Path.GetFileName(fullTargetPath)
      ' This name match is case-sensitive, unlike the installer check, so alvirex.exe is rejected.
      If Not String.Equals(fileNameText, "AlviRexOutlook.dll", StringComparison.Ordinal) AndAlso
               Not String.Equals(fileNameText, "AlviRex.exe", StringComparison.Ordinal) Then
        Throw New SecurityException("Brilelia update target filename is not recognized.")
      End If

      targetStream = New FileStream(fullTargetPath, FileMode.Open, FileAccess.Read, FileShare.Read)
      Dim signerCertificateSha256 = NormalizeSha256(_signatureVerifier(fullTargetPath, targetStream.SafeFileHandle.DangerousGetHandle()),
                                                    "Brilelia signer certificate SHA-256 was invalid.")

      ' The normalized digest is compared against each allowlist entry, itself normalized inside
      ' CertificateSha256Allowed.
      If Not CertificateSha256Allowed(PublicKeyThumbprintAllowlist, signerCertificateSha256) Then
        Throw New SecurityException("Brilelia signer is not in the trusted certificate allowlist.")
      End If

      ' The verifier may have read through the handle, so rewind before returning the stream.
      targetStream.Position = 0
      Return targetStream
    Catch ex As SecurityException
      If targetStream IsNot Nothing Then
        targetStream.Dispose()
      End If

      Throw
    Catch ex As Exception
      If targetStream IsNot Nothing Then
        targetStream.Dispose()
      End If

      Throw New SecurityException("Brilelia target could not be verified.", ex)
    End Try
  End Function

  ''' <summary>
  ''' Chooses a rule set by exact full path. The two binaries under ProgramFiles\BRILELIA\BelneRex
  ''' get the owner and write-grant check on the file and every folder up to ProgramFiles. Any other
  ''' location must satisfy the stricter ProgramData direct-updater ACL rules.
  ''' </summary>
  Private Shared Sub VerifyBrileliaInstallFilePermissions(_targetPath As String)
    Try
      ' Trailing separators are trimmed so later equality checks against trimmed
      ' DirectoryInfo.FullName values compare like with like.
      Dim programFilesPath = Path.GetFullPath(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)).TrimEnd(Path.DirectorySeparatorChar,
                                                                                                                      Path.AltDirectorySeparatorChar)
      If String.IsNullOrWhiteSpace(programFilesPath) Then
        Throw New SecurityException("Program Files path was not available for Brilelia permission enforcement.")
      End If

      Dim outlookTargetPath = Path.Combine(programFilesPath, "BRILELIA", "BelneRex", "AlviRexOutlook.dll")
      Dim applicationTargetPath = Path.Combine(programFilesPath, "BRILELIA", "BelneRex", "AlviRex.exe")

      ' The target must already be a full path for this comparison; VerifyAndLockBrileliaBinary
      ' supplies one through GetFullPath.
      If String.Equals(_targetPath, outlookTargetPath, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(_targetPath, applicationTargetPath, StringComparison.OrdinalIgnoreCase) Then
        VerifyBinaryFileAndSafeAncestors(_targetPath, programFilesPath)
      Else
        VerifyOptionalDirectUpdaterInstallPermissions(_targetPath)
      End If
    Catch ex As SecurityException
      Throw
    Catch ex As Exception
      Throw New SecurityException("Brilelia target filesystem permissions could not be validated.", ex)
    End Try
  End Sub

  ''' <summary>
  ''' Checks the file, any existing scratch files beside it, then each folder from the file's folder
  ''' upward, returning once the trusted root itself has been checked. For
  ''' root\BRILELIA\BelneRex\AlviRex.exe, the folders BelneRex, BRILELIA and the root are checked,
  ''' three in all.
  ''' </summary>
  Private Shared Sub VerifyBinaryFileAndSafeAncestors(_targetPath As String, _trustedRoot As String)
    VerifyLocalPathOutsideSmbNamespace(_targetPath, "BRILELIA Case filenames are not a valid update payload.")
    VerifyRegularLocalFile(_targetPath)
    ' Scratch files with these suffixes are optional, but if present they must meet the same owner
    ' and ACL rules as the binary.
    VerifyOptionalExistingRegularFile(_targetPath & ".brilelia-update")
    VerifyOptionalExistingRegularFile(_targetPath & ".brilelia-outlook-update")

    Dim currentDirectory = New DirectoryInfo(Path.GetDirectoryName(_targetPath))
    ' Do...Loop While runs the body before testing, so the starting folder is checked whether or
    ' not it lies under the root.
    Do
      VerifyExistingDirectory(currentDirectory)

      ' The root has just been checked, so the walk is complete.
      If String.Equals(currentDirectory.FullName.TrimEnd(Path.DirectorySeparatorChar,
                                                         Path.AltDirectorySeparatorChar),
                       _trustedRoot,
                       StringComparison.OrdinalIgnoreCase) Then
        Return
      End If

      ' The loop continues only while the parent starts with the root plus a separator, so a
      ' sibling such as rootX does not count, or while the parent equals the root.
      currentDirectory = currentDirectory.Parent
    Loop While currentDirectory IsNot Nothing AndAlso
            (currentDirectory.FullName.StartsWith(_trustedRoot & Path.DirectorySeparatorChar,
                                                  StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(currentDirectory.FullName.TrimEnd(Path.DirectorySeparatorChar,
                                                           Path.AltDirectorySeparatorChar),
                          _trustedRoot,
                          StringComparison.OrdinalIgnoreCase))

    ' Reached when the walk leaves the root without meeting it, e.g. when Parent becomes Nothing
    ' above a drive root.
    Throw New SecurityException("Binary target is outside the trusted updater install root.")
  End Sub

  ''' <summary>
  ''' Accepts a binary only at ProgramData\name\file, where the folder name passes
  ''' IsUntrustedConsumerUpdaterInstallName and ProgramData is a real directory. The folder, the
  ''' file and any scratch files must also carry the protected, SYSTEM-owned ACL checked by
  ''' VerifySafeUpdaterInstallAcl.
  ''' </summary>
  Private Shared Sub VerifyOptionalDirectUpdaterInstallPermissions(_targetPath As String)
    Dim targetFileName = Path.GetFileName(_targetPath)
    If Not String.Equals(targetFileName, "AlviRexOutlook.dll", StringComparison.Ordinal) AndAlso
             Not String.Equals(targetFileName, "AlviRex.exe", StringComparison.Ordinal) Then
      Throw New SecurityException("Brilelia update target filename is not recognized.")
    End If

    VerifyLocalPathOutsideSmbNamespace(_targetPath, "Direct update target parent is not a managed updater install folder.")

    Dim programDataPath = Path.GetFullPath(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)).TrimEnd(Path.DirectorySeparatorChar,
                                                                                                                             Path.AltDirectorySeparatorChar)
    If String.IsNullOrWhiteSpace(programDataPath) Then
      Throw New SecurityException("ProgramData path was not available for direct updater permission enforcement.")
    End If

    Dim updaterInstallPath = Path.GetDirectoryName(_targetPath)
    ' The target's folder must be a direct child of ProgramData, as in
    ' ProgramData\<folder>\AlviRex.exe. A deeper nesting fails this check.
    If String.IsNullOrWhiteSpace(updaterInstallPath) OrElse
             Not String.Equals(Path.GetDirectoryName(updaterInstallPath), programDataPath, StringComparison.OrdinalIgnoreCase) Then
      Throw New SecurityException("Direct updater target parent is not a managed ProgramData install folder.")
    End If

    If Not IsUntrustedConsumerUpdaterInstallName(Path.GetFileName(updaterInstallPath)) Then
      Throw New SecurityException("Direct updater target is not under an untrusted consumer install folder.")
    End If

    ' ProgramData is only checked for being a directory that is not a reparse point; its ACL is
    ' not inspected.
    Dim programDataAttributes = File.GetAttributes(programDataPath)
    If (programDataAttributes And FileAttributes.Directory) = 0 OrElse
             (programDataAttributes And FileAttributes.ReparsePoint) <> 0 Then
      Throw New SecurityException("Direct updater install security boundary is invalid.")
    End If

    ' The folder is checked before the file, and scratch files only when they exist.
    VerifySafeUpdaterInstallParent(New DirectoryInfo(updaterInstallPath))
    VerifyBinaryFileLeaves(New FileInfo(_targetPath))
    VerifyOptionalUpdaterScratchFile(_targetPath & ".brilelia-update")
    VerifyOptionalUpdaterScratchFile(_targetPath & ".brilelia-outlook-update")
  End Sub

  ''' <summary>
  ''' Accepts the prefix followed by exactly 32 hex digits in either case. The prefix is 21
  ''' characters, so a valid name is 53 characters long, and a 31-digit or non-hex suffix returns
  ''' False.
  ''' </summary>
  Private Shared Function IsUntrustedConsumerUpdaterInstallName(_updaterFolderName As String
                                                               ) As Boolean
    Const networkPackagePrefix As String = "Local_Record_Package_"
    If String.IsNullOrEmpty(_updaterFolderName) OrElse
             Not _updaterFolderName.StartsWith(networkPackagePrefix, StringComparison.Ordinal) Then
      Return False
    End If

    Dim suffix = _updaterFolderName.Substring(networkPackagePrefix.Length)
    If suffix.Length <> 32 Then
      Return False
    End If

    ' Nested range checks: a character outside 0-9 must fall in a-f, and failing that in A-F.
    For Each suffixCharacter In suffix
      If suffixCharacter < "0"c OrElse suffixCharacter > "9"c Then
        If suffixCharacter < "a"c OrElse suffixCharacter > "f"c Then
          If suffixCharacter < "A"c OrElse suffixCharacter > "F"c Then
            Return False
          End If
        End If
      End If
    Next

    Return True
  End Function

  ''' <summary>
  ''' Rejects paths without a root, roots starting with two backslashes, and any drive whose type is
  ''' not Fixed, such as removable or network-mapped drives, using the caller's message.
  ''' </summary>
  Private Shared Sub VerifyLocalPathOutsideSmbNamespace(_path As String,
                                                        _errorMessage As String
                                                       )
    Dim pathRoot = Path.GetPathRoot(_path)
    If String.IsNullOrWhiteSpace(pathRoot) OrElse
             pathRoot.StartsWith("\\", StringComparison.Ordinal) OrElse
             New DriveInfo(pathRoot).DriveType <> DriveType.Fixed Then
      Throw New SecurityException(_errorMessage)
    End If
  End Sub

  ''' <summary>
  ''' Rejects directories and reparse points such as symbolic links, then checks the owner and write
  ''' grants with VerifyBinaryAcl. GetAttributes throws for a missing file, and the caller's handler
  ''' wraps that exception.
  ''' </summary>
  Private Shared Sub VerifyRegularLocalFile(_path As String
                                           )
    Dim targetAttributes = File.GetAttributes(_path)
    If (targetAttributes And FileAttributes.Directory) <> 0 OrElse
             (targetAttributes And FileAttributes.ReparsePoint) <> 0 Then
      Throw New SecurityException("Update target was not a regular local file.")
    End If

    Dim targetFile As New FileInfo(_path)
    VerifyBinaryAcl(targetFile.GetAccessControl(AccessControlSections.Access Or AccessControlSections.Owner))
  End Sub

  Private Shared Sub VerifyOptionalExistingRegularFile(_path As String
                                                      )
    If File.Exists(_path) Then
      VerifyRegularLocalFile(_path)
    End If
  End Sub

  ''' <summary>
  ''' Nothing and missing folders fail, and so do junctions and other reparse points, before the
  ''' owner and grant check.
  ''' </summary>
  Private Shared Sub VerifyExistingDirectory(_directory As DirectoryInfo
                                            )
    If _directory Is Nothing OrElse Not _directory.Exists Then
      Throw New SecurityException("Updater parent directory was not a local directory.")
    End If

    If (_directory.Attributes And FileAttributes.ReparsePoint) <> 0 Then
      Throw New SecurityException("Updater parent directory contained a reparse point.")
    End If

    VerifyBinaryAcl(_directory.GetAccessControl(AccessControlSections.Access Or AccessControlSections.Owner))
  End Sub

  ''' <summary>
  ''' Permissive rule set: the owner must be SYSTEM, Administrators or the TrustedInstallerSid
  ''' principal. No Allow rule that applies to the object itself may grant any
  ''' WriteCapableInstallerRights bit to another principal. Deny rules, inherit-only rules and
  ''' read-only grants pass, and inherited rules are included by GetAccessRules.
  ''' </summary>
  Private Shared Sub VerifyBinaryAcl(_fileSystemSecurity As FileSystemSecurity
                                    )
    Dim securityDescriptorBytes = _fileSystemSecurity.GetSecurityDescriptorBinaryForm()
    Dim descriptor = New RawSecurityDescriptor(securityDescriptorBytes, 0)

    ' A descriptor without a DACL is rejected rather than treated as having no grants.
    If descriptor.DiscretionaryAcl Is Nothing Then
      Throw New SecurityException("Updater target security descriptor had no discretionary ACL.")
    End If

    If Not IsTrustedPrincipal(CType(_fileSystemSecurity.GetOwner(GetType(SecurityIdentifier)), SecurityIdentifier)) Then
      Throw New SecurityException("Updater target owner was not a trusted local principal.")
    End If

    For Each ruleObject As FileSystemAccessRule In _fileSystemSecurity.GetAccessRules(True,
                                                                                      True,
                                                                                      GetType(SecurityIdentifier))
      ' For example, an Allow for Users with Modify includes WriteData and fails, while an Allow
      ' for Users with ReadAndExecute passes.
      If ruleObject.AccessControlType = AccessControlType.Allow AndAlso
               (ruleObject.PropagationFlags And PropagationFlags.InheritOnly) = 0 AndAlso
               Not IsTrustedPrincipal(CType(ruleObject.IdentityReference, SecurityIdentifier)) AndAlso
               (ruleObject.FileSystemRights And WriteCapableInstallerRights) <> 0 Then
        Throw New SecurityException("Updater target contained an unsafe write grant.")
      End If
    Next
  End Sub

  ''' <summary>
  ''' Nothing is never trusted; otherwise the identity must equal one of three fixed SIDs.
  ''' </summary>
  Private Shared Function IsTrustedPrincipal(_identity As SecurityIdentifier) As Boolean
    Return _identity IsNot Nothing AndAlso
            (_identity.Equals(LocalSystemSidValue) OrElse
             _identity.Equals(BuiltinAdministratorsSidValue) OrElse
             _identity.Equals(TrustedInstallerSidValue))
  End Function

  ''' <summary>
  ''' Folder counterpart of VerifyBinaryFileLeaves: the folder must exist and not be a reparse
  ''' point, then it must carry the strict ACL.
  ''' </summary>
  Private Shared Sub VerifySafeUpdaterInstallParent(_directory As DirectoryInfo)
    If _directory Is Nothing OrElse
             Not _directory.Exists OrElse
             (_directory.Attributes And FileAttributes.ReparsePoint) <> 0 Then
      Throw New SecurityException("Direct updater install parent is not a safe local directory.")
    End If

    VerifySafeUpdaterInstallAcl(_directory.GetAccessControl(AccessControlSections.Access Or
                                                            AccessControlSections.Owner))
  End Sub

  ''' <summary>
  ''' The path must exist and not be a directory or reparse point, then it must carry the same
  ''' strict ACL as its folder.
  ''' </summary>
  Private Shared Sub VerifyBinaryFileLeaves(_filePath As FileInfo)
    If _filePath Is Nothing OrElse
             Not _filePath.Exists OrElse
             (_filePath.Attributes And FileAttributes.Directory) <> 0 OrElse
             (_filePath.Attributes And FileAttributes.ReparsePoint) <> 0 Then
      Throw New SecurityException("Direct updater target is not a regular local file.")
    End If

    VerifySafeUpdaterInstallAcl(_filePath.GetAccessControl(AccessControlSections.Access Or
                                                           AccessControlSections.Owner))
  End Sub

  Private Shared Sub VerifyOptionalUpdaterScratchFile(_filePath As String)
    If File.Exists(_filePath) Then
      VerifyBinaryFileLeaves(New FileInfo(_filePath))
    End If
  End Sub

  ''' <summary>
  ''' Strict rule set: inheritance must be disabled, the owner must be exactly SYSTEM, and every
  ''' rule must be a full-control Allow for SYSTEM or Administrators, with each principal present.
  ''' An extra read entry for Users, or any Deny entry, therefore fails.
  ''' </summary>
  Private Shared Sub VerifySafeUpdaterInstallAcl(_fileSystemSecurity As FileSystemSecurity)
    Dim securityDescriptorBytes = _fileSystemSecurity.GetSecurityDescriptorBinaryForm()
    Dim descriptor = New RawSecurityDescriptor(securityDescriptorBytes, 0)

    If descriptor.DiscretionaryAcl Is Nothing OrElse
             Not _fileSystemSecurity.AreAccessRulesProtected Then
      Throw New SecurityException("Direct updater install boundary did not use a protected custom ACL.")
    End If

    Dim owner = CType(_fileSystemSecurity.GetOwner(GetType(SecurityIdentifier)), SecurityIdentifier)
    If Not LocalSystemSidValue.Equals(owner) Then
      Throw New SecurityException("Direct updater install boundary was not owned by SYSTEM.")
    End If

    Dim administratorsGranted = False
    Dim systemGranted = False

    For Each ruleObject As FileSystemAccessRule In _fileSystemSecurity.GetAccessRules(True,
                                                                                      True,
                                                                                      GetType(SecurityIdentifier))
      If ruleObject.AccessControlType <> AccessControlType.Allow OrElse
               (ruleObject.PropagationFlags And PropagationFlags.InheritOnly) <> 0 OrElse
               (ruleObject.FileSystemRights And FileSystemRights.FullControl) <> FileSystemRights.FullControl Then
        Throw New SecurityException("Direct updater install ACL contained a forbidden or non-exact rule.")
      End If

      Dim identity = CType(ruleObject.IdentityReference, SecurityIdentifier)
      If identity.Equals(BuiltinAdministratorsSidValue) Then
        administratorsGranted = True
      ElseIf identity.Equals(LocalSystemSidValue) Then
        systemGranted = True
      Else
        Throw New SecurityException("Direct updater install ACL contained a non-SYSTEM/Administrator principal.")
      End If
    Next

    ' Both principals must appear at least once; repeated entries for either are accepted.
    If Not administratorsGranted OrElse Not systemGranted Then
      Throw New SecurityException("Direct updater install ACL did not grant both SYSTEM and Administrators.")
    End If
  End Sub

  ''' <summary>
  ''' Parses strictly: strict UTF-8, no NUL, CRLF folded to LF with bare CR rejected, and exactly
  ''' eight key=value lines without surrounding whitespace. Each known key may appear only once, and
  ''' each value is then validated. With eight lines, eight distinct known keys and no duplicates,
  ''' every key is present.
  ''' </summary>
  Private Shared Function DecodeManifest(_manifestContent As Byte()) As BrileliaUpdateManifest
    Dim manifestText As String
    Try
      manifestText = StrictUtf8NoBom.GetString(_manifestContent)
    Catch ex As DecoderFallbackException
      Throw New SecurityException("Verified manifest was not strict UTF-8.", ex)
    End Try

    If manifestText.IndexOf(ChrW(0)) >= 0 Then
      Throw New SecurityException("Verified manifest contained an embedded zero byte.")
    End If

    Dim normalizedText = manifestText.Replace(vbCrLf, vbLf)
    If normalizedText.IndexOf(ChrW(13)) >= 0 Then
      Throw New SecurityException("Verified manifest contained a bare carriage return.")
    End If

    ' Text with seven LFs splits into eight entries; a trailing LF adds a ninth, empty entry,
    ' which changes the count.
    Dim lines = normalizedText.Split(New String() {vbLf}, StringSplitOptions.None)
    If lines.Length <> 8 Then
      Throw New SecurityException("Verified manifest did not contain exactly eight LF-terminated lines.")
    End If

    Dim fields As New Dictionary(Of String, String)(StringComparer.Ordinal)
    For Each lineText In lines
      ' Blank lines fail, and so do lines with leading or trailing whitespace, since they differ
      ' from their trimmed form.
      If String.IsNullOrEmpty(lineText) OrElse
               Not String.Equals(lineText, lineText.Trim(), StringComparison.Ordinal) Then
        Throw New SecurityException("Verified manifest contained a malformed line.")
      End If

      ' The first '=' separates key from value, so a value may itself contain '='; "=x" (empty
      ' key) and "x=" (empty value) fail.
      Dim separatorIndex = lineText.IndexOf("="c)
      If separatorIndex <= 0 OrElse separatorIndex = lineText.Length - 1 Then
        Throw New SecurityException("Verified manifest contained a malformed key/value line.")
      End If

      Dim key = lineText.Substring(0, separatorIndex)
      Dim value = lineText.Substring(separatorIndex + 1)

      If Not IsKnownManifestKey(key) Then
        Throw New SecurityException("Verified manifest contained an unknown key.")
      End If

      If fields.ContainsKey(key) Then
        Throw New SecurityException("Verified manifest contained a duplicate key.")
      End If

      fields.Add(key, value)
    Next

    If Not String.Equals(GetManifestValue(fields, "SchemaVersion"), "1", StringComparison.Ordinal) Then
      Throw New SecurityException("Verified manifest schema version was unsupported.")
    End If

    Dim product = GetManifestValue(fields, "Product")
    If Not String.Equals(product, "BelneRex", StringComparison.Ordinal) Then
      Throw New SecurityException("Verified manifest product is not supported by this updater.")
    End If

    Dim versionText = GetManifestValue(fields, "Version")
    Dim parsedVersion As Version = Nothing
    If Not Version.TryParse(versionText, parsedVersion) OrElse
             parsedVersion.Major < 0 OrElse
             parsedVersion.Minor < 0 Then
      Throw New SecurityException("Verified manifest version was not 2..4 dot-separated uint16 values.")
    End If

    Dim fileName = GetManifestValue(fields, "FileName")
    ValidateManifestFileName(fileName)
    Dim size As Long
    ' NumberStyles.None allows digits only, so "+5", " 5" and "5.0" fail, and zero is rejected by
    ' the size test.
    If Not Long.TryParse(GetManifestValue(fields, "Size"),
                         NumberStyles.None,
                         CultureInfo.InvariantCulture,
                         size) OrElse
             size <= 0 Then
      Throw New SecurityException("Verified manifest size was not a byte count.")
    End If

    Dim payloadSha256 = NormalizeSha256(GetManifestValue(fields, "Sha256"),
                                        "Verified manifest SHA-256 was not 64 hexadecimal characters.")
    Dim signerCertificateSha256 = NormalizeSha256(GetManifestValue(fields, "SignerCertificateSha256"),
                                                  "Verified manifest signer certificate SHA-256 was not 64 hexadecimal characters.")
    Dim publishedAtText = GetManifestValue(fields, "PublishedAt")
    ' Only five or three fractional-second digits are accepted, followed by an optional offset or
    ' Z. AssumeUniversal treats a missing zone as UTC, and AdjustToUniversal returns the value at
    ' offset zero.
    Dim allowedTimestampFormats = New String() {
            "yyyy-MM-dd'T'HH:mm:ss.fffffK",
            "yyyy-MM-dd'T'HH:mm:ss.fffK"
        }
    Dim publishedAt As DateTimeOffset
    If Not DateTimeOffset.TryParseExact(publishedAtText,
                                        allowedTimestampFormats,
                                        CultureInfo.InvariantCulture,
                                        DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal,
                                        publishedAt) Then
      Throw New SecurityException("Verified manifest PublishedAt was not a supported ISO 8601 timestamp.")
    End If

    ' The schema version is passed as the literal 1, which the SchemaVersion check above has
    ' already required.
    Return New BrileliaUpdateManifest(1,
                                  product,
                                  versionText,
                                  parsedVersion,
                                  fileName,
                                  size,
                                  payloadSha256,
                                  signerCertificateSha256,
                                  publishedAt)
  End Function

  ''' <summary>
  ''' A missing key and an empty value are treated alike.
  ''' </summary>
  Private Shared Function GetManifestValue(_fields As IDictionary(Of String, String), _key As String) As String
    Dim value As String = Nothing

    If Not _fields.TryGetValue(_key, value) OrElse String.IsNullOrEmpty(value) Then
      Throw New SecurityException("Verified manifest was missing a required key.")
    End If

    Return value
  End Function

  ''' <summary>
  ''' Requires a bare .exe file name: not rooted, equal to its own GetFileName result (so sub\a.exe
  ''' fails), and free of invalid file name characters. The extension is compared ignoring case, so
  ''' A.EXE passes.
  ''' </summary>
  Private Shared Sub ValidateManifestFileName(_fileName As String)
    If String.IsNullOrWhiteSpace(_fileName) OrElse
             Path.IsPathRooted(_fileName) Then
      Throw New SecurityException("Verified manifest FileName was unsafe.")
    End If

    If Not String.Equals(Path.GetFileName(_fileName), _fileName, StringComparison.Ordinal) Then
      Throw New SecurityException("Verified manifest FileName contained a path separator.")
    End If

    If _fileName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
      Throw New SecurityException("Verified manifest FileName contained invalid filename characters.")
    End If

    If Not String.Equals(Path.GetExtension(_fileName), ".exe", StringComparison.OrdinalIgnoreCase) Then
      Throw New SecurityException("Verified manifest FileName was not an executable name.")
    End If
  End Sub

  Private Shared Function IsKnownManifestKey(_key As String) As Boolean
    Select Case _key
      Case "SchemaVersion", "Product", "Version", "FileName", "Size",
               "Sha256", "SignerCertificateSha256", "PublishedAt"
        Return True
      Case Else
        Return False
    End Select
  End Function

  ''' <summary>
  ''' Requires exactly 64 hex characters in any case and returns them uppercased, e.g. "ab" followed
  ''' by 62 more hex digits becomes "AB" plus the same digits uppercased; 63 or 65 characters throw
  ''' with the caller's message.
  ''' </summary>
  Private Shared Function NormalizeSha256(_value As String, _errorMessage As String) As String
    If String.IsNullOrEmpty(_value) OrElse _value.Length <> 64 Then
      Throw New SecurityException(_errorMessage)
    End If

    For Each hexCharacter In _value
      If hexCharacter < "0"c OrElse hexCharacter > "9"c Then
        If hexCharacter < "A"c OrElse hexCharacter > "F"c Then
          If hexCharacter < "a"c OrElse hexCharacter > "f"c Then
            Throw New SecurityException(_errorMessage)
          End If
        End If
      End If
    Next

    Return _value.ToUpperInvariant()
  End Function

  ''' <summary>
  ''' Each allowlist entry is normalized as it is reached, so a malformed entry before a match
  ''' throws rather than being skipped; an empty list returns False.
  ''' </summary>
  Private Shared Function CertificateSha256Allowed(_allowedValues As IEnumerable(Of String),
                                                   _certificateSha256 As String) As Boolean
    For Each thumbprint In _allowedValues
      If String.Equals(NormalizeSha256(thumbprint, "Allowed signing certificate digest was invalid."),
                       _certificateSha256,
                       StringComparison.OrdinalIgnoreCase) Then
        Return True
      End If
    Next

    Return False
  End Function

  Private Shared Function CertificateHasExpectedSubjectOrganization(_certificate As X509Certificate2,
                                                                   _expectedOrganization As String) As Boolean
    ' Splits Subject on commas and looks for a component equal to O=expected, ignoring case:
    ' "CN=x, O=AlviRex" matches, while "O=AlviRex Ltd" does not.
    Dim subjectParts = _certificate.Subject.Split(","c)
    For Each subjectPart In subjectParts
      If String.Equals(subjectPart.Trim(), "O=" & _expectedOrganization, StringComparison.OrdinalIgnoreCase) Then
        Return True
      End If
    Next

    Return False
  End Function

  ''' <summary>
  ''' Only an explicit EKU extension listing the code-signing OID counts; a certificate with no EKU
  ''' extension returns False.
  ''' </summary>
  Private Shared Function CertificateHasCodeSigningEnhancedKeyUsage(_certificate As X509Certificate2) As Boolean
    For Each extension In _certificate.Extensions
      Dim enhancedKeyUsage = TryCast(extension, X509EnhancedKeyUsageExtension)
      If enhancedKeyUsage Is Nothing Then
        Continue For
      End If

      For Each usage In enhancedKeyUsage.EnhancedKeyUsages
        If String.Equals(usage.Value, OidCodeSigning, StringComparison.Ordinal) Then
          Return True
        End If
      Next
    Next

    Return False
  End Function

  ''' <summary>
  ''' Runs WinVerifyTrust against the path and the already-open handle with no UI. It reads the
  ''' first signer's certificate from the provider state, requires the expected organization and
  ''' code-signing usage, and returns that certificate's SHA-256 in GetCertificateSha256 form.
  ''' </summary>
  Private Shared Function GetSignerCertificateSha256(_targetPath As String, _targetHandle As IntPtr) As String
    Dim fileInfoPointer As IntPtr = IntPtr.Zero
    Dim trustData As New WinTrustData()
    Dim actionId As New Guid(WinTrustActionGenericVerifyV2)

    Try
      Dim fileInfo As New WinTrustFileInfo()
      ' Sizes come from Marshal.SizeOf, so they follow the declared layouts, which differ between
      ' 32- and 64-bit processes because of the IntPtr fields.
      fileInfo.StructSize = CUInt(Marshal.SizeOf(GetType(WinTrustFileInfo)))
      fileInfo.FilePath = _targetPath
      fileInfo.FileHandle = _targetHandle
      fileInfo.KnownSubject = IntPtr.Zero

      ' The file info lives in unmanaged memory because WinTrustData refers to it by pointer;
      ' StructureToPtr also allocates the marshaled FilePath string, released by DestroyStructure
      ' in Finally.
      fileInfoPointer = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(WinTrustFileInfo)))
      Marshal.StructureToPtr(fileInfo, fileInfoPointer, False)

      trustData.StructSize = CUInt(Marshal.SizeOf(GetType(WinTrustData)))
      trustData.PolicyCallbackData = IntPtr.Zero
      trustData.SipClientData = IntPtr.Zero
      trustData.UiChoice = WtdUiNone
      trustData.RevocationChecks = WtdRevokeNone
      trustData.UnionChoice = WtdChoiceFile
      trustData.FileInfoPointer = fileInfoPointer
      ' Verify leaves provider state in StateData for the helper calls below; the Close call in
      ' Finally releases it.
      trustData.StateAction = WtdStateActionVerify
      trustData.StateData = IntPtr.Zero
      trustData.UrlReference = IntPtr.Zero
      trustData.ProvFlags = WtdDisableMd2Md4 Or WtdRevocationCheckChainExcludeRoot
      trustData.UiContext = WtdUiContextInstall
      trustData.SignatureSettings = IntPtr.Zero

      Dim trustStatus = WinVerifyTrust(New IntPtr(-1), actionId, trustData)
      ' Any nonzero status fails, with the code formatted by TrustStatusText.
      If trustStatus <> 0 Then
        Throw New SecurityException("Authenticode verification failed: " & TrustStatusText(trustStatus) & ".")
      End If

      If trustData.StateData = IntPtr.Zero Then
        Throw New SecurityException("Authenticode state data was missing.")
      End If

      Dim provData = WTHelperProvDataFromStateData(trustData.StateData)
      If provData = IntPtr.Zero Then
        Throw New SecurityException("Authenticode provider data was missing.")
      End If

      Dim signerPtr = WTHelperGetProvSignerFromChain(provData, 0, 0, 0)
      If signerPtr = IntPtr.Zero Then
        Throw New SecurityException("Authenticode signer data was missing.")
      End If

      Dim signer = CType(Marshal.PtrToStructure(signerPtr, GetType(CryptProviderData)), CryptProviderData)
      ' Both a zero count and a null array mean no certificate can be read.
      If signer.SignerCount = 0 OrElse signer.SignerArray = IntPtr.Zero Then
        Throw New SecurityException("Authenticode signer certificate was missing.")
      End If

      Dim signerProvider = CType(Marshal.PtrToStructure(signer.SignerArray, GetType(CryptProviderSigner)), CryptProviderSigner)
      If signerProvider.CertificateContext = IntPtr.Zero Then
        Throw New SecurityException("Authenticode signer certificate was missing.")
      End If

      ' The certificate built from the context is disposed on leaving Using, after its digest has
      ' been computed.
      Using signerCertificate = New X509Certificate2(signerProvider.CertificateContext)
        If Not CertificateHasExpectedSubjectOrganization(signerCertificate, ExpectedPublisher) Then
          Throw New SecurityException("Authenticode signer was not AlviRex.")
        End If

        If Not CertificateHasCodeSigningEnhancedKeyUsage(signerCertificate) Then
          Throw New SecurityException("Authenticode signer was not valid for code signing.")
        End If

        Return GetCertificateSha256(signerCertificate)
      End Using
    Catch ex As SecurityException
      Throw
    Catch ex As Exception
      Throw New SecurityException("Target Authenticode/Job Object verification failed.", ex)
    Finally
      ' Closes only when verify produced state, reusing the same trustData and actionId with
      ' StateAction set to Close; this runs on success and on every failure after the verify call.
      If trustData.StateData <> IntPtr.Zero Then
        trustData.StateAction = WtdStateActionClose
        WinVerifyTrust(New IntPtr(-1), actionId, trustData)
        trustData.StateData = IntPtr.Zero
      End If

      If fileInfoPointer <> IntPtr.Zero Then
        ' DestroyStructure frees the string that StructureToPtr allocated for FilePath, so it must
        ' run before the block itself is freed.
        Marshal.DestroyStructure(fileInfoPointer, GetType(WinTrustFileInfo))
        Marshal.FreeHGlobal(fileInfoPointer)
      End If
    End Try
  End Function

  ''' <summary>
  ''' Reinterprets the signed status as unsigned for hex output, e.g. -1 becomes FFFFFFFF.
  ''' </summary>
  Private Shared Function TrustStatusText(_status As Integer) As String
    Return "Win32 status " & BitConverter.ToUInt32(BitConverter.GetBytes(_status), 0).ToString("X8", CultureInfo.InvariantCulture)
  End Function

  ''' <summary>
  ''' Writes two uppercase hex digits per byte, e.g. 10 gives "0A" and 255 gives "FF", so a 32-byte
  ''' SHA-256 becomes the 64 characters NormalizeSha256 expects.
  ''' </summary>
  Private Shared Function ToHex(_bytes() As Byte) As String
    Dim builder As New StringBuilder(_bytes.Length * 2)

    For Each singleByte In _bytes
      builder.Append(singleByte.ToString("X2", CultureInfo.InvariantCulture))
    Next

    Return builder.ToString()
  End Function

  ''' <summary>
  ''' Field order and types are passed to native code as declared, so fields must not be reordered
  ''' or retyped.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
  Private Structure WinTrustFileInfo
    Public StructSize As UInteger
    <MarshalAs(UnmanagedType.LPWStr)>
    Public FilePath As String
    Public FileHandle As IntPtr
    Public KnownSubject As IntPtr
  End Structure

  Private Structure CryptProviderVersionInfo
    Public VersionMajor As UInteger
    Public VersionMinor As UInteger
  End Structure

  ''' <summary>
  ''' Read from native memory with Marshal.PtrToStructure; only CertificateContext is used, and its
  ''' offset depends on the fields declared before it.
  ''' </summary>
  Private Structure CryptProviderSigner
    Public StructSize As UInteger
    Public CertificateContext As IntPtr
    Public ChainIndex As Integer
    Public ErrorCode As Integer
    Public ProviderIndex As Integer
    Public CertCount As Integer
    Public SignerFlags As UInteger
    Public TrustLevel As UInteger
    Public Options As UInteger
    Public ChainHandle As IntPtr
    Public Count As Integer
    Public ExtraHandle As IntPtr
    Public Reserved1 As UInteger
    Public Reserved2 As Integer
    Public Reserved3 As IntPtr
  End Structure

  ''' <summary>
  ''' Passed ByRef to WinVerifyTrust, so StateData written by the verify call is visible afterward
  ''' and reused by the closing call.
  ''' </summary>
  <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
  Private Structure WinTrustData
    Public StructSize As UInteger
    Public PolicyCallbackData As IntPtr
    Public SipClientData As IntPtr
    Public UiChoice As UInteger
    Public RevocationChecks As UInteger
    Public UnionChoice As UInteger
    Public FileInfoPointer As IntPtr
    Public StateAction As UInteger
    Public StateData As IntPtr
    Public UrlReference As IntPtr
    Public ProvFlags As UInteger
    Public UiContext As UInteger
    Public SignatureSettings As IntPtr
  End Structure

  ''' <summary>
  ''' Read from native memory with Marshal.PtrToStructure; only SignerCount and SignerArray are
  ''' used, and their offsets depend on the declared field order.
  ''' </summary>
  Private Structure CryptProviderData
    Public StructSize As UInteger
    Public VersionInfo As CryptProviderVersionInfo
    Public SignerCount As UInteger
    Public SignerArray As IntPtr
    Public CertCount As UInteger
    Public CertArray As IntPtr
    Public ErrorCount As UInteger
    Public Reserved As UInteger
    Public ProviderHandle As IntPtr
    Public ResultHandle As IntPtr
  End Structure
End Class

End Namespace
