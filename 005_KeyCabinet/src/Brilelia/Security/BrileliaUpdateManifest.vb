' Holds the fields of an update manifest as read-only properties: schema version, product, version
' as text and parsed, target file name, size and SHA-256, signer certificate hash and generation
' time. They are set once by a Friend constructor, so only code in the same assembly can build an
' instance, while code elsewhere can only read it.
Namespace Brilelia.Security
    ' Immutable view of a signed BRILELIA application manifest.
    Public NotInheritable Class BrileliaUpdateManifest
        Public ReadOnly Property SchemaVersion As Integer
        Public ReadOnly Property Product As String
        Public ReadOnly Property VersionText As String
        Public ReadOnly Property Version As Version
        Public ReadOnly Property FileName As String
        Public ReadOnly Property Size As Long
        Public ReadOnly Property Sha256 As String
        Public ReadOnly Property SignerCertificateSha256 As String
        Public ReadOnly Property GeneratedAtUtc As DateTimeOffset

        Friend Sub New(schemaVersion As Integer,
                       product As String,
                       versionText As String,
                       parsedVersion As Version,
                       fileName As String,
                       fileSize As Long,
                       fileSha256 As String,
                       signerSha256 As String,
                       generatedAtUtc As DateTimeOffset)
            Me.SchemaVersion = schemaVersion
            Me.Product = product
            Me.VersionText = versionText
            ' The parsed version arrives separately from VersionText, and nothing here checks that
            ' the two agree.
            Me.Version = parsedVersion
            Me.FileName = fileName
            Me.Size = fileSize
            Me.Sha256 = fileSha256
            Me.SignerCertificateSha256 = signerSha256
            Me.GeneratedAtUtc = generatedAtUtc
        End Sub
    End Class
End Namespace
