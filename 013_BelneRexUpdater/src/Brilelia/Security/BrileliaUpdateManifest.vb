' Holds the fields of an update manifest as values fixed at construction. The Friend constructor
' stores them without any checks, and the read-only properties return them unchanged, so any
' validation must happen before a manifest is built.
Namespace Brilelia.Security
    Public NotInheritable Class BrileliaUpdateManifest
        Private m_SchemaVersion As Integer
        Private m_Product As String
        Private m_VersionText As String
        ''' <summary>
        ''' Stored next to VersionText, with no check that the two agree.
        ''' </summary>
        Private m_Version As System.Version
        Private m_FileName As String
        ''' <summary>
        ''' Held as Long so values beyond the Integer range fit.
        ''' </summary>
        Private m_Size As Long
        ''' <summary>
        ''' Kept as the text it was given; its format and letter case are not checked here, so
        ''' comparisons against it must allow for that.
        ''' </summary>
        Private m_Sha256 As String
        Private m_SignerCertificateSha256 As String
        ''' <summary>
        ''' Stored with whatever offset the caller supplies; no conversion to UTC happens here.
        ''' </summary>
        Private m_GeneratedAtUtc As System.DateTimeOffset

        ''' <summary>
        ''' Only code in the same assembly can create a manifest, and every argument, including
        ''' Nothing strings or version, is stored as given.
        ''' </summary>
        Friend Sub New(_SchemaVersion As Integer, _Product As String, _VersionText As String, _Version As System.Version, _FileName As String, _Size As Long, _Sha256 As String, _SignerCertificateSha256 As String, _GeneratedAtUtc As System.DateTimeOffset)
            m_SchemaVersion = _SchemaVersion
            m_Product = _Product
            m_VersionText = _VersionText
            m_Version = _Version
            m_FileName = _FileName
            m_Size = _Size
            m_Sha256 = _Sha256
            m_SignerCertificateSha256 = _SignerCertificateSha256
            m_GeneratedAtUtc = _GeneratedAtUtc
        End Sub

        Public ReadOnly Property SchemaVersion As Integer
            Get
                Return m_SchemaVersion
            End Get
        End Property

        Public ReadOnly Property Product As String
            Get
                Return m_Product
            End Get
        End Property

        Public ReadOnly Property VersionText As String
            Get
                Return m_VersionText
            End Get
        End Property

        Public ReadOnly Property Version As System.Version
            Get
                Return m_Version
            End Get
        End Property

        Public ReadOnly Property FileName As String
            Get
                Return m_FileName
            End Get
        End Property

        Public ReadOnly Property Size As Long
            Get
                Return m_Size
            End Get
        End Property

        Public ReadOnly Property Sha256 As String
            Get
                Return m_Sha256
            End Get
        End Property

        Public ReadOnly Property SignerCertificateSha256 As String
            Get
                Return m_SignerCertificateSha256
            End Get
        End Property

        Public ReadOnly Property GeneratedAtUtc As System.DateTimeOffset
            Get
                Return m_GeneratedAtUtc
            End Get
        End Property
    End Class
End Namespace
