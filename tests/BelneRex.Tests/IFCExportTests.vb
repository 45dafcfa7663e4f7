Imports BelneRex
Imports Xbim.Common.Step21

' The IFC export (TG_IFCExport) picks its entity classes from the chosen schema. The export of members itself takes
' AlreTor.Pat_IFC_Member, which holds WPF (PresentationCore) types that Mono lacks, so only this part runs here.
Public Class IFCExportTests
    <Fact>
    Public Sub EntityClassesComeFromTheChosenSchema()
        Dim export As New TG_IFCExport With {.IFCSchema = XbimSchemaVersion.Ifc4}
        Dim column = export.ResolveEntityType("Column")
        Assert.Equal("IfcColumn", column.Name)
        Assert.StartsWith("Xbim.Ifc4.", column.Namespace)
        ' A name given with its Ifc prefix is found as well.
        Assert.Equal("IfcRelContainedInSpatialStructure", export.ResolveEntityType("IfcRelContainedInSpatialStructure").Name)

        export.IFCSchema = XbimSchemaVersion.Ifc2X3
        Assert.StartsWith("Xbim.Ifc2x3.", export.ResolveEntityType("Column").Namespace)
        export.IFCSchema = XbimSchemaVersion.Ifc4x3
        Assert.StartsWith("Xbim.Ifc4x3.", export.ResolveEntityType("Column").Namespace)

        export.IFCSchema = XbimSchemaVersion.Ifc4x1
        Assert.Null(export.ResolveEntityType("Column"))
    End Sub
End Class
