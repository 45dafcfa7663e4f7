' Builds a Tekla general-arrangement drawing with up to two elevation views, one for each plan
' axis, from a list of members. It then saves the drawing, can print it to PDF, and closes it.
' CreateDrawing filters the members for each view and gathers their beam identifiers plus their
' connection identifiers. It inserts each view at the first selected member at base elevation and
' clips it to the elevation range. DrawingHandler must be assigned before CreateDrawing runs,
' since activation, saving, printing and closing all go through it. The helper functions collect
' model-object identifiers from components, assemblies and nested tasks.
Imports PatGen
Imports AlreTor
Imports Tekla.Structures.Model
Imports Tekla.Structures
Imports Ookii.Dialogs.Wpf
Imports System.IO
Imports KeyCabinet
Imports CommonUI
Imports Tekla.Structures.Drawing
Imports Tekla.Structures.Geometry3d
Imports System.Text.Json

Namespace BoltExport
Module DrawingExporter

    ''' <summary>
    ''' Shared handler for every drawing operation below; nothing in this module assigns it, so a
    ''' caller must set it first.
    ''' </summary>
    Public DrawingHandler As DrawingHandler

    Public Sub CreateDrawing(drawingName As String, printToPdf As Boolean, outputFolder As String, baseElevation As Decimal, topElevation As Decimal, members As List(Of Pat_IFC_Member))
        Dim ToSheetCreate As New GADrawing(drawingName, Resources2.ResourceStrings.GaDrawingAttribute)
        ToSheetCreate.Insert()

        ' The new drawing has to be active before views are added and before SaveActiveDrawing and
        ' CloseActiveDrawing act on it.
        DrawingHandler.SetActiveDrawing(ToSheetCreate, True)

        Dim xView, yView As View


        ' Keeps members whose direction text lacks the Y marker, are not MergeContinuos, and have
        ' StartY and EndY both at or below zero. A member from Y=0 to Y=0 qualifies; one ending at
        ' Y=500 does not. The query is deferred, so it runs again at each use.
        Dim xMembers = (From member In members
                        Where InStr(member.MemDirection, Resources2.ResourceStrings.DirectionY) = 0 And Not member.MergeContinuos And member.StartY <= 0 And member.EndY <= 0)
        If xMembers.Any Then
            ' Beam identifiers come first, then connection identifiers are appended only if
            ' absent, so each identifier appears once.
            Dim xIdentifiers = New ArrayList(xMembers.Select(Function(item) item.TeklaBeamObj.Identifier).ToArray)
            For Each xMember In xMembers
                For Each connectionId In xMember.ConnectionIdentifiers
                    If Not xIdentifiers.Contains(connectionId) Then
                        xIdentifiers.Add(connectionId)
                    End If
                Next
            Next

            ' The view normal comes from the first member of the whole list, not from the filtered
            ' list.
            Dim xNormal = New Tekla.Structures.Geometry3d.Vector(members(0).T_OrthoVector.X, members(0).T_OrthoVector.Y, members(0).T_OrthoVector.Z)
            Dim xCoordSys = New CoordinateSystem With {.Origin = New Tekla.Structures.Geometry3d.Point(CDbl(xMembers(0).StartX), CDbl(xMembers(0).StartY), CDbl(baseElevation)), .AxisX = New Tekla.Structures.Geometry3d.Vector(1, 0, 0)}
            ' Crossing the global X axis with the normal gives the view's vertical axis, so the
            ' view plane contains global X.
            xCoordSys.AxisY = xCoordSys.AxisX.Cross(xNormal)
            Dim xViewCoordSys = xCoordSys
            ' The same coordinate system serves as both the view and the display coordinate
            ' system.
            xView = New View(ToSheetCreate.GetSheet(), xViewCoordSys, xViewCoordSys, xIdentifiers)
            xView.Name = Resources2.ResourceStrings.XViewNamePrefix & drawingName

            If xView.Insert Then
                ' View Y runs vertically from baseElevation, so the box spans 0 to top minus base.
                ' With base 1000 and top 4500, a 3500 band is kept. This runs only when Insert
                ' succeeded.
                xView.RestrictionBox.MinPoint.Y = 0
                xView.RestrictionBox.MaxPoint.Y = CDbl(topElevation - baseElevation)
                xView.Modify()
            End If
        End If

        ' Mirrors the X-view filter with the axes swapped: excludes the X marker and requires
        ' StartX and EndX at or below zero.
        Dim yMembers = (From member In members
                        Where InStr(member.MemDirection, Resources2.ResourceStrings.DirectionX) = 0 And Not member.MergeContinuos And member.StartX <= 0 And member.EndX <= 0)
        If yMembers.Any Then
            Dim yIdentifiers = New ArrayList(yMembers.Select(Function(item) item.TeklaBeamObj.Identifier).ToArray)
            For Each yMember In yMembers
                For Each connectionId As Object In yMember.ConnectionIdentifiers
                    If Not yIdentifiers.Contains(connectionId) Then
                        yIdentifiers.Add(connectionId)
                    End If
                Next
            Next

            Dim yNormal = New Tekla.Structures.Geometry3d.Vector(members(0).L_OrthoVector.X, members(0).L_OrthoVector.Y, members(0).L_OrthoVector.Z)
            Dim yCoordSys = New CoordinateSystem With {.Origin = New Tekla.Structures.Geometry3d.Point(CDbl(yMembers(0).StartX), CDbl(yMembers(0).StartY), CDbl(baseElevation)), .AxisX = New Tekla.Structures.Geometry3d.Vector(0, 1, 0)}
            ' The cross product is negated, which flips this view's vertical axis relative to how
            ' the X view builds its own.
            yCoordSys.AxisY = yCoordSys.AxisX.Cross(yNormal) * -1
            Dim yViewCoordSys = yCoordSys
            yView = New View(ToSheetCreate.GetSheet(), yViewCoordSys, yViewCoordSys, yIdentifiers)
            yView.Name = Resources2.ResourceStrings.YViewNamePrefix & drawingName
            If yView.Insert Then
                yView.RestrictionBox.MinPoint.Y = 0
                yView.RestrictionBox.MaxPoint.Y = CDbl(topElevation - baseElevation)
                yView.Modify()
            End If
        End If

        ' Arranges whichever views were inserted; if both filters matched nothing, the sheet has
        ' no views.
        ToSheetCreate.PlaceViews()
        DrawingHandler.SaveActiveDrawing()
        ' Printing comes after saving and before closing, while the drawing is still open.
        If printToPdf = True Then
            ExportToPdf(ToSheetCreate, outputFolder)
        End If

        DrawingHandler.CloseActiveDrawing(True)
    End Sub
    ''' <summary>
    ''' Writes to the output folder, named after the drawing plus the PDF extension; CreateDrawing
    ''' ignores the returned result.
    ''' </summary>
    Private Function ExportToPdf(drawing As Tekla.Structures.Drawing.Drawing, outputFolder As String) As Boolean
        Dim ToOutput_Setting As New Tekla.Structures.Drawing.DPMPrinterAttributes()
        ToOutput_Setting.ColorMode = 0
        ToOutput_Setting.NumberOfCopies = 1
        ToOutput_Setting.OpenFileWhenFinished = False
        ToOutput_Setting.Orientation = 0
        ToOutput_Setting.OutputFileName = Path.Combine(outputFolder, drawing.Name + Resources2.ResourceStrings.PdfExtension)
        ToOutput_Setting.OutputType = 2
        ToOutput_Setting.PaperSize = 0
        ToOutput_Setting.PrintToMultipleSheet = 0
        ToOutput_Setting.ScalingMethod = 0

        Return DrawingHandler.PrintDrawing(drawing, ToOutput_Setting)
    End Function
    ''' <summary>
    ''' Collects only the component's direct children; nested children are not visited.
    ''' </summary>
    Public Function GetChildIdentifiers(component As BaseComponent) As ArrayList
        Dim identifiers As New ArrayList
        Dim children As ModelObjectEnumerator = component.GetChildren
        While children.MoveNext
            identifiers.Add(DirectCast(children.Current, Tekla.Structures.Model.ModelObject).Identifier)
        End While
        Return identifiers
    End Function

    ''' <summary>
    ''' The main part's identifier is added first, followed by each secondary part.
    ''' </summary>
    Private Function GetAssemblyIdentifiers(assembly As Assembly) As ArrayList
        Dim identifiers As New ArrayList
        Dim secondaries As IEnumerator = assembly.GetSecondaries.GetEnumerator
        identifiers.Add(assembly.GetMainPart.Identifier)
        While secondaries.MoveNext
            identifiers.Add(DirectCast(secondaries.Current, Tekla.Structures.Model.ModelObject).Identifier)
        End While
        Return identifiers
    End Function

    ''' <summary>
    ''' Recurses into subtasks and keeps only Part identifiers; children of any other type are
    ''' skipped.
    ''' </summary>
    Private Function GetTaskPartIdentifiers(task As Tekla.Structures.Model.Task) As ArrayList
        Dim AssyIdList As New ArrayList
        Dim ModelObjectEnum As ModelObjectEnumerator = task.GetChildren
        While ModelObjectEnum.MoveNext

            If TypeOf ModelObjectEnum.Current Is Tekla.Structures.Model.Task Then
                AssyIdList.AddRange(GetTaskPartIdentifiers(DirectCast(ModelObjectEnum.Current, Tekla.Structures.Model.Task)))
            ElseIf TypeOf ModelObjectEnum.Current Is Tekla.Structures.Model.Part Then
                AssyIdList.Add(DirectCast(ModelObjectEnum.Current, Tekla.Structures.Model.Part).Identifier)
            End If
        End While

        Return AssyIdList
    End Function

End Module

End Namespace
