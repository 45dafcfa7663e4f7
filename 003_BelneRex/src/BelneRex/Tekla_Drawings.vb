' Builds a Tekla general arrangement drawing from a list of IFC members with up to two views, one
' transverse and one longitudinal. It then saves the drawing, optionally prints it to PDF, and
' closes it. CreateGADrawings activates, saves, prints and closes the drawing through the shared
' CurrentDrawingHandler, so that handler must be assigned first. Each view shows its members'
' beams plus their connection identifiers, with each identifier added once. The remaining helpers
' gather part identifiers from a component's children, an assembly's main and secondary parts, or
' a task tree.
Imports AlreTor
Imports Tekla.Structures
Imports Tekla.Structures.Drawing
Imports Tekla.Structures.Drawing.UI
Imports Tekla.Structures.Geometry3d
Imports Tekla.Structures.Model

Namespace BelneRex
Module Tekla_Drawings
    ''' <summary>
    ''' Shared by every routine here; if it is Nothing, CreateGADrawings fails with a
    ''' NullReferenceException at SetActiveDrawing.
    ''' </summary>
    Public CurrentDrawingHandler As DrawingHandler

    Public Sub CreateGADrawings(DrawingName As String, _AutoExportPDF As Boolean, FolderPath As String, MinZ As Decimal, MaxZ As Decimal, IFCMembers As List(Of Pat_IFC_Member))
        Dim _GADrawing As New GADrawing(DrawingName, "standard")
        Dim tranView As View
        Dim longView As View
        _GADrawing.Insert()
        CurrentDrawingHandler.SetActiveDrawing(_GADrawing, True)

        'Trans
        Dim tran_Ifcmembers = IFCMembers.Where(Function(x) InStr(x.MemDirection, "Long") = 0 _
                                                       And Not x.MergeContinuos _
                                                       And x.StartY <= 0 _
                                                       And x.EndY <= 0)

        ' The transverse filter keeps members whose MemDirection does not contain "Long" (InStr
        ' returns 0), that are not merged, and whose StartY and EndY are both at most 0. A member
        ' from Y 0 to Y -500 qualifies, but one starting at Y 100 does not. Where is deferred, so
        ' the filter runs again on each enumeration.
        If tran_Ifcmembers.Any Then
            ' Seeds the list with beam identifiers, then appends only connection identifiers that
            ' ArrayList.Contains does not already find.
            Dim tran_parts = New ArrayList(tran_Ifcmembers.Select(Function(x) x.TeklaBeamObj.Identifier).ToArray())
            For Each mbr In tran_Ifcmembers
                For Each con In mbr.ConnectionIdentifiers
                    If Not tran_parts.Contains(con) Then tran_parts.Add(con)
                Next
            Next
            ' The height vector comes from the first member of the whole list, not the filtered
            ' set. The list cannot be empty here because the filtered set has members.
            Dim HeightVector = New Vector(IFCMembers(0).T_OrthoVector.X, IFCMembers(0).T_OrthoVector.Y, IFCMembers(0).T_OrthoVector.Z)
            Dim tran_cs = New CoordinateSystem With {.Origin = New Point(tran_Ifcmembers(0).StartX, tran_Ifcmembers(0).StartY, MinZ), .AxisX = New Vector(1.0, 0.0, 0.0)}
            ' With T_OrthoVector (0,0,1), (1,0,0) × (0,0,1) gives an AxisY of (0,-1,0).
            tran_cs.AxisY = tran_cs.AxisX.Cross(HeightVector)
            Dim viewcs = tran_cs
            ' The same coordinate system serves as both the view and the display system.
            tranView = New View(_GADrawing.GetSheet, viewcs, viewcs, tran_parts)
            tranView.Name = "Tran " & DrawingName
            If tranView.Insert Then
                ' Limits depth to the height band measured from the MinZ origin. For MinZ 1000 and
                ' MaxZ 4500 the range is 0 to 3500. This runs only after a successful Insert, and
                ' Modify commits it.
                tranView.RestrictionBox.MinPoint.Y = 0.0
                tranView.RestrictionBox.MaxPoint.Y = MaxZ - MinZ
                tranView.Modify()
            End If
        End If

        'Long
        Dim long_Ifcmembers = IFCMembers.Where(Function(x) InStr(x.MemDirection, "Tran") = 0 _
                                                       And Not x.MergeContinuos _
                                                       And x.StartX <= 0 _
                                                       And x.EndX <= 0)
        ' Mirrors the transverse case, excluding "Tran" members and requiring StartX and EndX to
        ' be at most 0.
        If long_Ifcmembers.Any Then
            Dim longsparts = New ArrayList(long_Ifcmembers.Select(Function(y) y.TeklaBeamObj.Identifier).ToArray())
            For Each lmbr In long_Ifcmembers
                For Each con In lmbr.ConnectionIdentifiers
                    If Not longsparts.Contains(con) Then longsparts.Add(con)
                Next
            Next

            Dim HeightVector = New Vector(IFCMembers(0).L_OrthoVector.X, IFCMembers(0).L_OrthoVector.Y, IFCMembers(0).L_OrthoVector.Z)
            Dim long_cs = New CoordinateSystem With {.Origin = New Point(long_Ifcmembers(0).StartX, long_Ifcmembers(0).StartY, MinZ), .AxisX = New Vector(0.0, 1.0, 0.0)}
            ' The cross product is negated. With L_OrthoVector (0,0,1), (0,1,0) × (0,0,1) =
            ' (1,0,0), which becomes (-1,0,0).
            long_cs.AxisY = long_cs.AxisX.Cross(HeightVector) * -1
            Dim viewcs = long_cs
            longView = New View(_GADrawing.GetSheet, viewcs, viewcs, longsparts)
            longView.Name = "Long " & DrawingName
            If longView.Insert Then
                longView.RestrictionBox.MinPoint.Y = 0.0
                longView.RestrictionBox.MaxPoint.Y = MaxZ - MinZ
                longView.Modify()
            End If
        End If
        ' Views are placed and the drawing saved before printing, so the PDF reflects the final
        ' layout.
        _GADrawing.PlaceViews()
        CurrentDrawingHandler.SaveActiveDrawing()
        If _AutoExportPDF Then
            PrintActiveDrawing(_GADrawing, FolderPath)
        End If

        CurrentDrawingHandler.CloseActiveDrawing(True)
    End Sub

    Private Function PrintActiveDrawing(_ActiveDrawing As Tekla.Structures.Drawing.Drawing, FolderPath As String) As Boolean
        ' The output file is FolderPath joined with the drawing name plus ".pdf", so "Out" and
        ' "GA1" give Out\GA1.pdf.
        Dim PrintAttr = New DPMPrinterAttributes() With {.ColorMode = CType(0, DotPrintColor),
            .NumberOfCopies = 1,
            .OpenFileWhenFinished = False,
            .Orientation = CType(0, DotPrintOrientationType),
            .OutputFileName = System.IO.Path.Combine(FolderPath, _ActiveDrawing.Name & ".pdf"),
            .OutputType = CType(2, DotPrintOutputType),
            .PaperSize = CType(0, DotPrintPaperSize),
            .PrintToMultipleSheet = CType(0, DotPrintToMultipleSheet),
            .ScalingMethod = CType(0, DotPrintScalingType)}
        Return CurrentDrawingHandler.PrintDrawing(_ActiveDrawing, PrintAttr)
    End Function

    Public Function GetComponentPartIdentifiers(ByVal component As BaseComponent) As ArrayList
        Dim identifiers As New ArrayList

        Dim componentObjectEnum As ModelObjectEnumerator = component.GetChildren()
        While componentObjectEnum.MoveNext()
            ' Each child is cast to ModelObject and its Identifier is collected.
            Dim obj As Object = CType(componentObjectEnum.Current(), Tekla.Structures.Model.ModelObject)
            identifiers.Add(CType(obj, Tekla.Structures.Model.Object).Identifier)
        End While

        Return identifiers
    End Function

    Private Function GetAssemblyParts(ByVal assembly As Assembly) As ArrayList
        Dim identifiers As New ArrayList
        Dim secondaries As ArrayList = assembly.GetSecondaries()
        Dim assemblyObjectEnum As IEnumerator = secondaries.GetEnumerator()
        Dim main As Tekla.Structures.Model.ModelObject = assembly.GetMainPart()
        ' The main part's identifier always comes first, followed by the secondaries in order.
        identifiers.Add(CType(main, Tekla.Structures.Model.Object).Identifier)
        While assemblyObjectEnum.MoveNext()
            Dim obj As Object = CType(assemblyObjectEnum.Current(), Tekla.Structures.Model.ModelObject)
            identifiers.Add(CType(obj, Tekla.Structures.Model.Object).Identifier)
        End While
        Return identifiers
    End Function

    Private Function GetTaskParts(ByVal task As Tekla.Structures.Model.Task) As ArrayList
        Dim identifiers As New ArrayList

        Dim taskObjectEnum As ModelObjectEnumerator = task.GetChildren()
        While taskObjectEnum.MoveNext()
            Dim obj As Object = taskObjectEnum.Current
            ' Recurses into nested tasks to flatten the tree into one list. Children that are
            ' neither tasks nor parts are skipped.
            If TypeOf obj Is Tekla.Structures.Model.Task Then
                identifiers.AddRange(GetTaskParts(CType(obj, Tekla.Structures.Model.Task)))
            ElseIf TypeOf obj Is Tekla.Structures.Model.Part Then
                identifiers.Add(CType(obj, Tekla.Structures.Model.Object).Identifier)
            End If
        End While

        Return identifiers
    End Function


End Module
End Namespace
