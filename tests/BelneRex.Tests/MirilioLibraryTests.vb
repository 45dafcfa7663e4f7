Imports BelneRex

' The Mirilio libraries edited in MirilioSettingsWindow: a JSON library the test writes, loaded,
' keyed and written back through MirilioLibraryEditor and the Tglb classes.
Public Class MirilioLibraryTests
    Private Const BoltJson As String =
        "{""libraryType"":""Bolts"",""version"":2,""fields"":[""Name"",""Diameter"",""Geometry Type"",""L""]," &
        """groups"":[{""name"":""M10"",""items"":[" &
        "{""Diameter"":10,""Geometry Type"":""Cylindric"",""L"":50,""Note"":""x""}," &
        "{""Diameter"":12.5,""Geometry Type"":""HexHead""}," &
        "{""Diameter"":16,""Geometry Type"":""Cylindric""}]}]}"

    <Fact>
    Public Sub LibraryLoadsKeysRowsAndWritesBack()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "bolt_test_" & Guid.NewGuid().ToString("N") & ".json")
        File.WriteAllText(path, BoltJson)

        Dim lib1 = MirilioLibraryEditor.LoadFromJson("Bolts", path, File.ReadAllText(path))
        File.Delete(path)

        ' A key found only in a row becomes a field; the Name field is the computed key.
        Assert.Equal({"Name", "Diameter", "Geometry Type", "L", "Note"}, lib1.Fields.ToArray())
        Dim rows = lib1.SelectedGroup.Items
        Assert.Equal("10_50_no_LF", rows(0)("Name"))
        Assert.Equal("12_5_hex_head", rows(1)("Name"))
        ' A cylindric row without L gets no key.
        Assert.Equal(String.Empty, rows(2)("Name"))

        Dim lib2 = MirilioLibraryEditor.LoadFromJson("Bolts", path, MirilioLibraryEditor.Serialize(lib1))
        Assert.Equal(2, lib2.Version)
        Assert.Equal(10D, lib2.SelectedGroup.Items(0)("Diameter"))
        Assert.Equal("10_50_no_LF", lib2.SelectedGroup.Items(0)("Name"))
    End Sub

    <Fact>
    Public Sub RowKeysFillFieldsWhateverTheirCase()
        Dim json = "{""fields"":[""Diameter"",""Pitch""],""groups"":[{""name"":""M12"",""items"":[" &
                   "{""diameter"":12,""Pitch"":1.75},{""DIAMETER"":16,""PITCH"":2}]}]}"

        Dim rows = MirilioLibraryEditor.LoadFromJson("Bolts", "b.json", json).SelectedGroup.Items

        Assert.Equal(12D, rows(0)("Diameter"))
        Assert.Equal(16D, rows(1)("Diameter"))
        Assert.Equal(2D, rows(1)("Pitch"))
    End Sub

    <Fact>
    Public Sub InvalidLibraryIsRejected()
        Assert.Throws(Of InvalidDataException)(Sub() MirilioLibraryEditor.LoadFromJson("X", "x.json", "null"))
    End Sub
End Class
