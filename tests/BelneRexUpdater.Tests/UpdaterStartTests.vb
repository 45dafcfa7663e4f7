Imports System.Reflection
Imports BelneRexUpdater

Public Class UpdaterStartTests
    ''' <summary>UpdaterEntryPoint's own payload decoder, which Run calls first.</summary>
    Private Shared Function Decode(payload As String) As String()
        Dim method = GetType(UpdaterEntryPoint).GetMethod("DecodePayload", BindingFlags.NonPublic Or BindingFlags.Static)
        Try
            Return DirectCast(method.Invoke(Nothing, New Object() {payload}), String())
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    <Fact>
    Public Sub TheClientsThreeArgumentsReachTheUpdaterUnchanged()
        Dim args = {"C:\Temp\Alvi Rex\AlviRexUpdate.signedmanifest", "C:\Temp\Alvi Rex\Setup|1:2.exe", "2.1.0.0"}

        Assert.Equal(args, Decode(UpdaterStart.EncodePayload(args)))
    End Sub

    <Fact>
    Public Sub TextAfterTheLastArgumentIsRefused()
        Dim payload = UpdaterStart.EncodePayload({"a", "b", "c"}) & "x"

        Assert.Throws(Of ArgumentException)(Function() Decode(payload))
    End Sub

    <Fact>
    Public Sub TwoArgumentsAreRefused()
        Assert.Throws(Of ArgumentException)(Function() Decode(UpdaterStart.EncodePayload({"a", "b"})))
    End Sub
End Class
