Namespace BelneRexUpdater
''' <summary>
''' The updater's start. KeyCabinetClient starts it with three plain arguments (manifest, installer,
''' version), the install stage with four; they are packed into the payload UpdaterEntryPoint.Run
''' decodes: its prefix, the count and "|", then each argument as its length, ":" and the text.
''' </summary>
Friend Module UpdaterStart
    <STAThread>
    Friend Function Main(_Args As String()) As Integer
        Return UpdaterEntryPoint.Run(EncodePayload(_Args))
    End Function

    Friend Function EncodePayload(_Args As String()) As String
        Dim Payload As New Text.StringBuilder(Localization.StringResources.GetString71())
        Payload.Append(_Args.Length).Append("|"c)
        For Each Argument In _Args
            Payload.Append(Argument.Length).Append(":"c).Append(Argument)
        Next
        Return Payload.ToString()
    End Function
End Module
End Namespace
