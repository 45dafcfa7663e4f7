Imports BelneRex

' Rules and error paths of the Mirilio library editing (MirilioLibraryEditor, TglbRow) that the settings window relies on.
Public Class MirilioLibraryRulesTests

    <Fact>
    Public Sub BoltStyleKeyNeedsAllThreePartsAndTextFieldStaysText()
        Dim library As New TglbLibrary With {.Fields = New List(Of String) From {"Name", "Standard type", "Diameter", "Kmax", "TextField"}}
        Dim group As New TglbGroup()
        Dim row = MirilioLibraryEditor.CreateRow(library, group)
        row("Standard type") = "ISO 4014"
        row("Diameter") = 16
        row("TextField") = "007"

        Assert.Equal(String.Empty, MirilioLibraryEditor.BuildRowKey(library, group, row))
        row("Kmax") = "10.5"
        Assert.Equal("iso_4014_16_10_5", MirilioLibraryEditor.BuildRowKey(library, group, row))

        group.Items.Add(row)
        library.Groups.Add(group)
        Dim reloaded = MirilioLibraryEditor.LoadFromJson("Bolts", "b.json", MirilioLibraryEditor.Serialize(library))
        ' Numeric-looking text is saved as a number, except in TextField.
        Assert.Equal(10.5D, reloaded.Groups(0).Items(0)("Kmax"))
        Assert.Equal("007", reloaded.Groups(0).Items(0)("TextField"))
    End Sub

    <Fact>
    Public Sub CancelledRowEditRestoresValuesAndDropsAddedFields()
        Dim row As New TglbRow()
        row("Pitch") = 40
        row.BeginEdit()
        row("pitch") = 55
        row("Gauge") = 30
        row.BeginEdit()
        row.CancelEdit()

        Assert.Equal(40, row("PITCH"))
        Dim value As Object = Nothing
        Assert.False(row.TryGetValue("Gauge", value))
    End Sub

    <Fact>
    Public Sub OnlyTheBoltParameterFileIsCheckedAsABoltTable()
        Dim boltFile As New TglbLibrary With {.FilePath = IO.Path.Combine("lib", "bolt_parameters.json")}
        Assert.Throws(Of InvalidDataException)(Sub() MirilioLibraryEditor.ValidateBoltParameters(boltFile, "{""Version"":2}"))
        MirilioLibraryEditor.ValidateBoltParameters(New TglbLibrary With {.FilePath = "angles.json"}, "{""Version"":2}")
    End Sub
End Class
