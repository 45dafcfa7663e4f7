Namespace BelneRex
''' <summary>
''' Readable texts that MainWindow reads under the short names M, A and Ttr
''' (values follow each name and its caller).
''' </summary>
Friend NotInheritable Class M
    Private Sub New()
    End Sub
    Public Const None As String = ""
    Public Const SaveMSG As String = "Do you want to save the changes to the current tower?"
    Public Const MainTitleStart As String = "BelneRex - "
    Public Const MainTitleDev As String = " [Dev]"
    Public Const DataSourceSelect As String = "Select the tower input file"
    Public Const InputDBPath_Filter As String = "Excel files (*.xlsx;*.xlsm)|*.xlsx;*.xlsm|All files (*.*)|*.*"
    ''' <summary>Log template; the caller passes the initial folder.</summary>
    Public Const OpenInputDB As String = "Open input file, initial folder {InputDBPath}"
    Public Const OpenTower As String = "Open: the current tower has unsaved changes"
    Public Const DefaultInputExcel As String = "Untitled"
    Public Const Title As String = "Temporary files deleted"
    Public Const vbLogShutDown As String = "BelneRex shut down"
    ''' <summary>The XML copy of the user settings written when the main window closes and read back by its constructor.</summary>
    Public Shared ReadOnly AppSettingsLocation As String = MainWindow.XML_App_Options
End Class

''' <summary>The parameters the Save command gets before New, Open and Close; they lead the progress text.</summary>
Friend NotInheritable Class A
    Private Sub New()
    End Sub
    Public Const NFTC As String = "Before a new file: "
    Public Const OFTC As String = "Before opening a file: "
    Public Const FC As String = "Before closing: "
End Class

Friend NotInheritable Class Ttr
    Private Sub New()
    End Sub
    Public Const ChgAppBG As String = "The background colour of the 3D view changes."
    Public Const XmlJsonOutput As String = "Only .xml or .json files can be dropped on the 3D view."
End Class
End Namespace
