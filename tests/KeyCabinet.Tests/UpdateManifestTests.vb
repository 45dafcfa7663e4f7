Imports System.Reflection
Imports System.Security
Imports Brilelia.Security

Public Class UpdateManifestTests
    Private Shared ReadOnly Lines As String() = {
        "SchemaVersion=1",
        "Product=BelneRex",
        "Version=2.1.0",
        "FileName=BelneRexSetup.exe",
        "Size=1024",
        "Sha256=" & New String("a"c, 64),
        "SignerCertificateSha256=" & New String("B"c, 64),
        "PublishedAt=2026-01-02T03:04:05.123Z"}

    ''' <summary>The parse of a verified manifest's content (the step after the signature check).</summary>
    Private Shared Function Decode(text As String) As BrileliaUpdateManifest
        Dim method = GetType(BrileliaUpdateSecurity).GetMethod("DecodeManifest", BindingFlags.NonPublic Or BindingFlags.Static)
        Try
            Return DirectCast(method.Invoke(Nothing, New Object() {Encoding.UTF8.GetBytes(text)}), BrileliaUpdateManifest)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    <Fact>
    Public Sub EightKeyValueLinesGiveTheManifest()
        Dim manifest = Decode(String.Join(vbLf, Lines))

        Assert.Equal(New Version(2, 1, 0), manifest.Version)
        Assert.Equal("BelneRexSetup.exe", manifest.FileName)
        Assert.Equal(1024L, manifest.Size)
        Assert.Equal(New String("A"c, 64), manifest.Sha256)
        Assert.Equal(New DateTimeOffset(2026, 1, 2, 3, 4, 5, 123, TimeSpan.Zero), manifest.GeneratedAtUtc)
    End Sub

    <Theory>
    <InlineData(4, "Size=1024 ")>
    <InlineData(4, "Color=red")>
    <InlineData(4, "Product=BelneRex")>
    <InlineData(3, "FileName=BelneRexSetup.msi")>
    <InlineData(3, "FileName=..\BelneRexSetup.exe")>
    <InlineData(4, "Size=+1024")>
    <InlineData(7, "PublishedAt=2026-01-02T03:04:05")>
    Public Sub BadLineIsRefused(index As Integer, line As String)
        Dim changed = CType(Lines.Clone(), String())
        changed(index) = line
        Assert.Throws(Of SecurityException)(Function() Decode(String.Join(vbLf, changed)))
    End Sub

    <Fact>
    Public Sub TrailingLineBreakIsRefused()
        Assert.Throws(Of SecurityException)(Function() Decode(String.Join(vbLf, Lines) & vbLf))
    End Sub

    <Fact>
    Public Sub UnsignedManifestIsRefused()
        Assert.Throws(Of SecurityException)(Function() BrileliaUpdateSecurity.VerifyManifest(Encoding.UTF8.GetBytes(String.Join(vbLf, Lines))))
    End Sub
End Class
