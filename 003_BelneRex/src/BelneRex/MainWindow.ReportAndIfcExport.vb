' Runs two background-worker jobs for the main window, both reading the view model's tower members
' and the shared MemColorList. WriteMemberReport writes a text report to the path passed as the
' work argument: a header, a layer list built from the color map keys, optional layer colors, one
' block per member segment, then a footer. ExportIfcInBackground passes the same members, the
' color map and author details to an IFC exporter. Both log and show any exception instead of
' letting it escape the handler.
Imports AlreTor
Imports Fluent
Imports System.ComponentModel
Imports System.IO
Imports Xbim.Common.Step21
Imports MemberTopology

Namespace BelneRex
Partial Public Class MainWindow
    Inherits RibbonWindow

    Private Sub WriteMemberReport(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Try
            ' Passing False opens the file for overwrite, so an existing report is replaced rather
            ' than appended to.
            Using writer As New StreamWriter(CStr(e.Argument), False)
                Dim layerList = Resources2.ResourceStrings.LayerListPrefix()

                ' Each class name becomes a layer name: the prefix, then the name with the invalid
                ' text replaced, then the list separator.
                For Each className As String In MemColorList.Keys
                    layerList += Resources2.ResourceStrings.LayerNamePrefix() & className.Replace(Resources2.ResourceStrings.LayerNameInvalidText(), Resources2.ResourceStrings.ReplacementText()) & Resources2.ResourceStrings.ListSeparator()
                Next
                writer.WriteLine(Resources2.ResourceStrings.ReportHeader())
                ' Remove drops the last character of the built list, which trims the separator
                ' left after the final layer before the line terminator is added.
                writer.WriteLine(layerList.Remove(layerList.Length - 1) & Resources2.ResourceStrings.LineTerminator())
                ' Layer color lines are written only when colored output is on, in the same key
                ' order as the layer list.
                If AppGlobals.ViewModel.ColoredDwg Then
                    For Each className As String In MemColorList.Keys
                        writer.WriteLine(String.Format(Resources2.ResourceStrings.LayerColorFormat(), MemColorList(className), Resources2.ResourceStrings.LayerNamePrefix() & className.Replace(Resources2.ResourceStrings.LayerNameInvalidText(), Resources2.ResourceStrings.ReplacementText()), Resources2.ResourceStrings.LineTerminator()))
                    Next
                End If
                Dim line = Resources2.ResourceStrings.ReplacementText()

                ' Members are kept only when their segment count exceeds dzc, and each of their
                ' segments gets its own block.
                For Each member As Pat_IFC_Member In From TowerIFCMember In AppGlobals.ViewModel.TowerIFCMembers Where TowerIFCMember.IFCSegments.Count > dzc
                    Dim currentMember = member
                    For Each segment As IFCMemberSegment In member.IFCSegments
                        writer.WriteLine(Resources2.ResourceStrings.SegmentStart())
                        ' The flange outline is written as a single line holding all of its 3D
                        ' points, each formatted with PointFormat.
                        line = Resources2.ResourceStrings.PointListStart()
                        For Each point In segment.Flange3DPoints
                            line += String.Format(Resources2.ResourceStrings.PointFormat(), point.x, point.y, point.z)
                        Next
                        line += Resources2.ResourceStrings.PointListEnd()
                        writer.WriteLine(line)
                        writer.WriteLine(String.Format(Resources2.ResourceStrings.SegmentLayerFormat(), Resources2.ResourceStrings.LayerNamePrefix() & currentMember.MClass.Replace(Resources2.ResourceStrings.LayerNameInvalidText(), Resources2.ResourceStrings.ReplacementText())) & Resources2.ResourceStrings.LineTerminator())
                        ' The line is reset so that this second point list holds only the
                        ' segment's start and end points.
                        line = Resources2.ResourceStrings.PointListStart()
                        line &= String.Format(Resources2.ResourceStrings.PointFormat(), segment.StartP.x, segment.StartP.y, segment.StartP.z)
                        line &= String.Format(Resources2.ResourceStrings.PointFormat(), segment.EndP.x, segment.EndP.y, segment.EndP.z)
                        writer.WriteLine(line)
                        writer.WriteLine(Resources2.ResourceStrings.SegmentEndLine())
                        writer.WriteLine(Resources2.ResourceStrings.SegmentCloseLine())
                    Next
                Next
                writer.WriteLine(Resources2.ResourceStrings.FooterLine1())
                writer.WriteLine(Resources2.ResourceStrings.FooterLine2())
                writer.WriteLine(Resources2.ResourceStrings.FooterLine3())
            End Using
        Catch ex As Exception
            AppGlobals.LoggerFor(Resources2.ResourceStrings.ReportLoggerName()).Error(ex, ex.Message)
            MsgBox(ex.Message, MsgBoxStyle.Critical, Resources2.ResourceStrings.ErrorCaption())
        End Try
    End Sub

    ''' <summary>
    ''' Reads the file name and schema version from positions 0 and 1 of the work argument. e.Result
    ''' is the file name on success and False after a logged failure, so the completion handler can
    ''' tell the two apart.
    ''' </summary>
    Private Sub ExportIfcInBackground(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Try
            Dim fileName As String = CStr(e.Argument(0))
            Dim schema = CType(e.Argument(1), XbimSchemaVersion)
            Dim exporter = New TG_IFCExport With {.Author = UserName, .Organization = CompanyName, .AppVersion = AppGlobals.ViewModel.AppVersion, .IFCSchema = schema, .MemColorList = MemColorList}
            exporter.ExportMembers(fileName, AppGlobals.ViewModel.TowerIFCMembers.ToList())
            e.Result = fileName
        Catch ex As Exception
            AppGlobals.LoggerFor(Resources2.ResourceStrings.IfcExportLoggerName()).Error(ex, ex.Message)
            MsgBox(ex.Message, MsgBoxStyle.Critical, Resources2.ResourceStrings.ErrorCaption())
            e.Result = False
        End Try
    End Sub
End Class
End Namespace
