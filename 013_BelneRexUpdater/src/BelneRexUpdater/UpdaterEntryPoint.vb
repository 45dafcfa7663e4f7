' Decodes one encoded string into three or four arguments and runs a WPF application whose main
' window receives them, returning its exit code. Decoding comes first, so a malformed payload
' fails before the thread and application checks. The decoder shares one offset that each number
' read advances by reference, so the fields must be read in order.
Imports System.Reflection
Imports System.Threading
Imports System.Windows

Namespace BelneRexUpdater
Public NotInheritable Class UpdaterEntryPoint
    Private Const _PayloadPrefix As String = "DGU1|"
    ''' <summary>
    ''' Payloads that are empty or longer than this are rejected before parsing.
    ''' </summary>
    Private Const _MaximumPayloadLength As Integer = 32767

    Private Sub New()
    End Sub


    Public Shared Function Run(_Payload As String) As Integer
        Dim Arguments As String() = DecodePayload(_Payload)
        ' WPF windows must be created on a single-threaded apartment thread.
        If System.Threading.Thread.CurrentThread.GetApartmentState() <> System.Threading.ApartmentState.STA Then Throw New System.InvalidOperationException(Localization.StringResources.GetString66())
        ' WPF permits one Application per application domain, so Run refuses to start if one
        ' already exists.
        If System.Windows.Application.Current IsNot Nothing Then Throw New System.InvalidOperationException(Localization.StringResources.GetString67())

        Dim CurrentAssembly As Reflection.Assembly = GetType(UpdaterEntryPoint).Assembly
        ' ResourceAssembly can be assigned only once; this code claims it for this assembly, or
        ' requires that it already holds this assembly.
        If System.Windows.Application.ResourceAssembly Is Nothing Then
            System.Windows.Application.ResourceAssembly = CurrentAssembly
        ElseIf System.Windows.Application.ResourceAssembly IsNot CurrentAssembly Then
            Throw New System.InvalidOperationException(Localization.StringResources.GetString68())
        End If

        ' Closing the main window alone does not end Run; shutdown must be requested explicitly.
        Dim Application As New System.Windows.Application With {.ShutdownMode = ShutdownMode.OnExplicitShutdown}
        Dim MainWindow As New MainWindow(Arguments)
        Return Application.Run(MainWindow)
    End Function

    ''' <summary>
    ''' Expects the prefix, then a parameter count and '|', then for each parameter a decimal
    ''' length, ':' and that many characters. For example, after the prefix, "3|2:ab1:c0:" yields
    ''' "ab", "c" and an empty string.
    ''' </summary>
    Private Shared Function DecodePayload(_Payload As String) As String()
        If _Payload Is Nothing OrElse _Payload.Length = 0 OrElse _Payload.Length > _MaximumPayloadLength Then Throw New System.ArgumentException(Localization.StringResources.GetString69(), Localization.StringResources.GetString70())
        If Not _Payload.StartsWith(Localization.StringResources.GetString71(), System.StringComparison.Ordinal) Then Throw New System.ArgumentException(Localization.StringResources.GetString72(), Localization.StringResources.GetString70())

        Dim Offset As Integer = Nothing
        Offset = Localization.StringResources.GetString71().Length
        Dim ParameterCount As Integer = ReadCanonicalUnsignedInteger(_Payload, Offset, "|"c, Localization.StringResources.GetString73())
        If ParameterCount <> 3 AndAlso ParameterCount <> 4 Then Throw New System.ArgumentException(Localization.StringResources.GetString74(), Localization.StringResources.GetString70())

        Dim Arguments(ParameterCount - 1) As String
        For I As Integer = 0 To Arguments.Length - 1
            Dim Length As Integer = ReadCanonicalUnsignedInteger(_Payload, Offset, ":"c, Localization.StringResources.GetString75())
            ' An overstated length is reported as a payload error instead of reaching Substring.
            If Length > _Payload.Length - Offset Then Throw New System.ArgumentException(Localization.StringResources.GetString76(), Localization.StringResources.GetString70())

            Arguments(I) = _Payload.Substring(Offset, Length)
            Offset += Length
        Next

        If Offset <> _Payload.Length Then Throw New System.ArgumentException(Localization.StringResources.GetString77(), Localization.StringResources.GetString70())

        Return Arguments
    End Function

    ''' <summary>
    ''' Requires at least one digit directly followed by the delimiter, and rejects leading zeros
    ''' such as "05" while allowing "0". It leaves the offset just past the delimiter.
    ''' </summary>
    Private Shared Function ReadCanonicalUnsignedInteger(_Payload As String, ByRef _Offset As Integer, _Delimiter As Char, _FieldName As String) As Integer
        Dim Start As Integer = Nothing
        Dim Value As Integer = Nothing

        Start = _Offset
        Value = 0

        While _Offset < _Payload.Length AndAlso _Payload(_Offset) >= "0"c AndAlso _Payload(_Offset) <= "9"c
            Dim Digit As Integer = AscW(_Payload(_Offset)) - 48
            ' The check happens before multiplying. With Value 214748364, digit 8 gives
            ' (2147483647 - 8) \ 10 = 214748363, so it throws, while digit 7 gives 214748364 and
            ' reaches Integer.MaxValue.
            If Value > (Integer.MaxValue - Digit) \ 10 Then Throw New System.ArgumentException(Localization.StringResources.GetString78() & _FieldName & Localization.StringResources.GetString79(), Localization.StringResources.GetString70())

            Value = Value * 10 + Digit
            _Offset += 1
        End While

        If _Offset = Start OrElse _Offset >= _Payload.Length OrElse _Payload(_Offset) <> _Delimiter Then Throw New System.ArgumentException(Localization.StringResources.GetString78() & _FieldName & Localization.StringResources.GetString80(), Localization.StringResources.GetString70())
        If _Offset - Start > 1 AndAlso _Payload(Start) = "0"c Then Throw New System.ArgumentException(Localization.StringResources.GetString78() & _FieldName & Localization.StringResources.GetString81(), Localization.StringResources.GetString70())

        _Offset += 1
        Return Value
    End Function
End Class
End Namespace
