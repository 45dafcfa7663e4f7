Namespace BelneRex
Partial Public Class GeneralSettingsWindow
    ''' <summary>The folder MainWindow writes its temporary workbook and spec files to (MainWindow's TempBaseDir).</summary>
    Private Shared ReadOnly bDir As String = IO.Path.GetTempPath()
    ''' <summary>Path prefix of those temporary files (MainWindow's TempSpecsFilePrefix in bDir); the clean-up button deletes the files that start with it.</summary>
    Private Shared ReadOnly OrderExportFileName As String = IO.Path.Combine(bDir, "BelneRex_")
End Class
End Namespace
