Imports System.Windows.Input

Namespace BelneRex
''' <summary>
''' The ribbon's routed commands.
''' MainWindow.xaml binds each to its Executed/CanExecute handlers and to its ribbon button.
''' </summary>
Public NotInheritable Class RibbonCommands
    Private Sub New()
    End Sub

    Private Shared Function Cmd(name As String, Optional gesture As KeyGesture = Nothing) As RoutedUICommand
        Dim gestures As New InputGestureCollection()
        If gesture IsNot Nothing Then gestures.Add(gesture)
        Return New RoutedUICommand(name, name, GetType(RibbonCommands), gestures)
    End Function

    Public Shared ReadOnly CmdFileNew As RoutedUICommand = Cmd("CmdFileNew")
    Public Shared ReadOnly CmdFileUpdate As RoutedUICommand = Cmd("CmdFileUpdate")
    Public Shared ReadOnly CmdFileBrowse As RoutedUICommand = Cmd("CmdFileBrowse")
    Public Shared ReadOnly CmdRefresh As RoutedUICommand = Cmd("CmdRefresh", New KeyGesture(Key.F5))
    Public Shared ReadOnly CmdSlopes As RoutedUICommand = Cmd("CmdSlopes")
    Public Shared ReadOnly CmdPanels As RoutedUICommand = Cmd("CmdPanels")
    Public Shared ReadOnly CmdExtensions As RoutedUICommand = Cmd("CmdExtensions")
    Public Shared ReadOnly CmdClearance As RoutedUICommand = Cmd("CmdClearance")
    Public Shared ReadOnly CmdClearanceDwg As RoutedUICommand = Cmd("CmdClearanceDwg")
    Public Shared ReadOnly CmdValidate As RoutedUICommand = Cmd("CmdValidate")
    Public Shared ReadOnly CmdRun As RoutedUICommand = Cmd("CmdRun")
    Public Shared ReadOnly CmdConsole As RoutedUICommand = Cmd("CmdConsole")
    Public Shared ReadOnly CmdUploadExcel As RoutedUICommand = Cmd("CmdUploadExcel")
    Public Shared ReadOnly CmdDefaultColor As RoutedUICommand = Cmd("CmdDefaultColor")
    Public Shared ReadOnly CmdBandedColor As RoutedUICommand = Cmd("CmdBandedColor")
    Public Shared ReadOnly CmdBmTrColor As RoutedUICommand = Cmd("CmdBmTrColor")
    Public Shared ReadOnly CmdPatGenColor As RoutedUICommand = Cmd("CmdPatGenColor")
    Public Shared ReadOnly CmdTranLong As RoutedUICommand = Cmd("CmdTranLong")
    Public Shared ReadOnly CmdHighlightPanel As RoutedUICommand = Cmd("CmdHighlightPanel")
    Public Shared ReadOnly ZoomExtents As RoutedUICommand = Cmd("ZoomExtents")
    Public Shared ReadOnly CmdAbout As RoutedUICommand = Cmd("CmdAbout")
    Public Shared ReadOnly CmdCheckUpdate As RoutedUICommand = Cmd("CmdCheckUpdate")
    Public Shared ReadOnly CmdUpdateLog As RoutedUICommand = Cmd("CmdUpdateLog")
    Public Shared ReadOnly CmdBrowse As RoutedUICommand = Cmd("CmdBrowse")
    Public Shared ReadOnly CmdGeneral As RoutedUICommand = Cmd("CmdGeneral")
    Public Shared ReadOnly CmdPatGen As RoutedUICommand = Cmd("CmdPatGen")
    Public Shared ReadOnly CmdExportTowerLibrary As RoutedUICommand = Cmd("CmdExportTowerLibrary")
    Public Shared ReadOnly CmdOpenInputFolder As RoutedUICommand = Cmd("CmdOpenInputFolder")
    Public Shared ReadOnly CmdMirilioSettings As RoutedUICommand = Cmd("CmdMirilioSettings")
    Public Shared ReadOnly CmdIFCViewer As RoutedUICommand = Cmd("CmdIFCViewer")
    Public Shared ReadOnly CmdExportDWG As RoutedUICommand = Cmd("CmdExportDWG")
    Public Shared ReadOnly CmdExportIFC2x3 As RoutedUICommand = Cmd("CmdExportIFC2x3")
    Public Shared ReadOnly CmdExportIFC4 As RoutedUICommand = Cmd("CmdExportIFC4")
    Public Shared ReadOnly CmdExportIFC4x3 As RoutedUICommand = Cmd("CmdExportIFC4x3")
    Public Shared ReadOnly CmdRefreshTekla As RoutedUICommand = Cmd("CmdRefreshTekla")
    Public Shared ReadOnly CmdUpdateTekla As RoutedUICommand = Cmd("CmdUpdateTekla")
    Public Shared ReadOnly CmdCreateGADrawings As RoutedUICommand = Cmd("CmdCreateGADrawings")
    Public Shared ReadOnly CmdAutoMarking As RoutedUICommand = Cmd("CmdAutoMarking")
    Public Shared ReadOnly CmdRefreshSyleza As RoutedUICommand = Cmd("CmdRefreshSyleza")
    Public Shared ReadOnly CmdCloseSylezaJob As RoutedUICommand = Cmd("CmdCloseSylezaJob")
    Public Shared ReadOnly CmdUpdateSyleza As RoutedUICommand = Cmd("CmdUpdateSyleza")
    Public Shared ReadOnly CmdTowCombInsert As RoutedUICommand = Cmd("CmdTowCombInsert")
    ' The IFC viewer's commands (IFCViewerWindow.xaml).
    Public Shared ReadOnly IFCSaveMirilioInputs As RoutedUICommand = Cmd("IFCSaveMirilioInputs")
    Public Shared ReadOnly IFCCalculateDefaultMirilioArrangement As RoutedUICommand = Cmd("IFCCalculateDefaultMirilioArrangement")
    Public Shared ReadOnly IFCZoomExtents As RoutedUICommand = Cmd("IFCZoomExtents")
    Public Shared ReadOnly IFCValidate As RoutedUICommand = Cmd("IFCValidate")
    Public Shared ReadOnly IFCUnhideAll As RoutedUICommand = Cmd("IFCUnhideAll")
    Public Shared ReadOnly IFCSearchMember As RoutedUICommand = Cmd("IFCSearchMember")
    Public Shared ReadOnly IFCMirilioSettings As RoutedUICommand = Cmd("IFCMirilioSettings")
    Public Shared ReadOnly IFCDetailingRules As RoutedUICommand = Cmd("IFCDetailingRules")
    Public Shared ReadOnly IFCCloseViewer As RoutedUICommand = Cmd("IFCCloseViewer")
    Public Shared ReadOnly IFCOpenInputFolder As RoutedUICommand = Cmd("IFCOpenInputFolder")
    Public Shared ReadOnly IFCSelectAll As RoutedUICommand = Cmd("IFCSelectAll")
End Class
End Namespace
