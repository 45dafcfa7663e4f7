Imports System.Windows.Input
Imports MemberTopology

Namespace BelneRex
''' <summary>
''' Members of MainWindow that its callers use and no piece of the first commit defines (written
''' for this build from the callers and the code beside them).
''' </summary>
Partial Public Class MainWindow

    ''' <summary>
    ''' The binding object of MainWindow.xaml's clearance rows ({x:Static Helper:MainWindow.BO}):
    ''' the central view model, which holds the insulator node lists they show.
    ''' </summary>
    Public Shared ReadOnly Property BO As MainViewModel
        Get
            Return AppGlobals.ViewModel
        End Get
    End Property

    ''' <summary>The sheet cursor LoadCircuitsAndClearances moves over the clearance sheet.</summary>
    Partial Friend NotInheritable Class ExcelDataLoader
        Public FirstRow As Integer
        Public FirstColumn As Integer
    End Class

    ''' <summary>
    ''' Owner of the TowerPanelFilter predicates: they read the panel heights of its window.
    ''' </summary>
    Friend NotInheritable Class NodeZRangeFilter
        Public OwnerWindow As MainWindow
    End Class

    ''' <summary>
    ''' Asks to save unsaved changes before a command that drops the current input. Yes saves and
    ''' waits for the save to finish, No goes on without saving, Cancel stops (False).
    ''' </summary>
    Private Async Function HandleUnsavedChanges() As Task(Of Boolean)
        If AppGlobals.ViewModel Is Nothing OrElse AppGlobals.ViewModel.IsSaveChanges Then Return True
        Select Case MsgBox(M.SaveMSG, MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question, AppGlobals.Title)
            Case MsgBoxResult.Cancel
                Return False
            Case MsgBoxResult.Yes
                ApplicationCommands.Save.Execute(Nothing, Me)
                While SaveProgress.IsBusy
                    Await Task.Delay(100)
                End While
                Return AppGlobals.ViewModel.IsSaveChanges
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Browse: picks an input file, starting in the last folder used, and opens it through the
    ''' Open command (a path as parameter skips the Open dialog).
    ''' </summary>
    Private Sub BrowseForInputFile()
        Dim Dialog As New Microsoft.Win32.OpenFileDialog() With {
            .Title = M.DataSourceSelect,
            .InitialDirectory = If(IO.Directory.Exists(My.Settings.OpenInputPath), My.Settings.OpenInputPath, M.None),
            .Filter = M.InputDBPath_Filter,
            .Multiselect = False,
            .RestoreDirectory = True
        }
        If Dialog.ShowDialog(Me) = True Then ApplicationCommands.Open.Execute(Dialog.FileName, Me)
    End Sub

    ''' <summary>
    ''' Update: runs the updater through its command (CmdFileUpdate_Executed), which saves first
    ''' when the update is allowed.
    ''' </summary>
    Private Sub UpdatesManager(interactive As Boolean)
        RibbonCommands.CmdFileUpdate.Execute(interactive, Me)
    End Sub

    ''' <summary>
    ''' Text of a readable message key (menu headers, prompts): the string resource of that name,
    ''' else the key itself.
    ''' </summary>
    Private Shared Function GetMsg(key As String) As String
        Dim text As String = My.Resources.ResourceManager.GetString(key, My.Resources.Culture)
        Return If(text, key)
    End Function

    ''' <summary>The value a readable placeholder key stands for: the key itself ("NONE").</summary>
    Private Overloads Function GetValue(key As String) As String
        Return key
    End Function

End Class
End Namespace
