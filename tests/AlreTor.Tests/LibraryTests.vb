' Panel library file, bolt and splice libraries, profiles and design groups.
Public Class LibraryTests

    Private Shared Function WriteTempFile(ByVal text As String, Optional ByVal ext As String = ".txt") As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "alretor_" & Guid.NewGuid().ToString("N") & ext)
        File.WriteAllText(path, text)
        Return path
    End Function

    <Fact>
    Public Sub PanelLibraryCache_ReadsEachPanelOfTheLibraryFile()
        ' Each panel starts after a section marker line; the next line is its name, then shape and type.
        Dim path As String = WriteTempFile(String.Join(vbLf, {"", "P1", "BODY", "TYPE1", "data 1", "", "P2", "ARM", "TYPE2"}))
        Try
            PanelLibraryCache.Reload(path)
            Dim headers = PanelLibraryCache.GetAllPanelHeaders(path)
            Assert.Equal(2, headers.Count)
            Assert.Equal({"P1", "BODY", "TYPE1", "data 1"}, PanelLibraryCache.GetPanel(path, "p1"))
            Dim panel As String() = Nothing
            Assert.True(PanelLibraryCache.TryGetPanel(path, "P2", panel))
            Assert.Equal("TYPE2", panel(2))
        Finally
            PanelLibraryCache.Clear(path)
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub PanelLibraryCache_UnknownPanelAndMissingFileAreErrors()
        Dim path As String = WriteTempFile(vbLf & "P1" & vbLf & "BODY" & vbLf & "T")
        Try
            PanelLibraryCache.Reload(path)
            Dim panel As String() = Nothing
            Assert.False(PanelLibraryCache.TryGetPanel(path, "NOPE", panel))
            Assert.ThrowsAny(Of Exception)(Function() PanelLibraryCache.GetPanel(path, "NOPE"))
            PanelLibraryCache.Clear(path)
            Assert.Throws(Of InvalidOperationException)(Function() PanelLibraryCache.GetPanel(path, "P1"))
        Finally
            File.Delete(path)
        End Try
        Assert.Throws(Of FileNotFoundException)(Sub() PanelLibraryCache.Reload(path))
    End Sub

    Private Const BoltJson As String = "{""Version"":1,""ColumnOrder"":[""Label"",""Diameter"",""HoleDiameter"",""RolledEdgeDistance"",""ShearEdgeDistance"",""Pitch"",""OperationalDistance""]," &
        """Entries"":[{""Label"":""Generic_M04"",""Cells"":[{""Label"":""M16"",""Diameter"":16,""HoleDiameter"":17.5,""RolledEdgeDistance"":22,""ShearEdgeDistance"":25,""Pitch"":50,""OperationalDistance"":30}]}]}"

    <Fact>
    Public Sub BoltParameterLibrary_ResolvesLoadedRowsAndFallsBack()
        Dim library As New BoltParameterLibrary()
        library.LoadFromJson(BoltJson)
        Dim row = library.Resolve(16D)
        Assert.True(row.IsDefined)
        Assert.Equal(50D, row.Pitch)
        Dim fallback = library.Resolve(20D)
        Assert.False(fallback.IsDefined)
        Assert.Equal("Generic_M20", fallback.Label)
        Assert.Equal(50D, fallback.Pitch)
    End Sub

    <Fact>
    Public Sub BoltParameterLibrary_RejectsCatalogWithoutFallbackLabelAndKeepsOldRows()
        Dim library As New BoltParameterLibrary()
        library.LoadFromJson(BoltJson)
        Assert.Throws(Of InvalidDataException)(Sub() library.LoadFromJson(BoltJson.Replace("Generic_M04", "Other")))
        Assert.Throws(Of InvalidDataException)(Sub() library.LoadFromJson(BoltJson.Replace("""Version"":1", """Version"":2")))
        Assert.True(library.Resolve(16D).IsDefined)
    End Sub

    <Fact>
    Public Sub SpliceConnectionLibrary_LooksUpValuesAndRanges()
        Dim path As String = WriteTempFile("{""fields"":[""Parameter"",""MinValue"",""MaxValue"",""Value""],""groups"":[{""PrimaryKey"":""G1"",""values"":[" &
            "{""Parameter"":""Gap"",""Value"":6},{""Parameter"":""Width"",""MinValue"":0,""MaxValue"":100,""Value"":60}]}]}", ".json")
        Try
            Dim library As New SpliceConnectionLibrary()
            library.LoadFromFile(path)
            Dim value As Decimal
            Assert.True(library.TryGetValue("g1", "Gap", value))
            Assert.Equal(6D, value)
            Assert.True(library.TryGetRangeValue("G1", "Width", 99D, value))
            Assert.Equal(60D, value)
            Assert.False(library.TryGetRangeValue("G1", "Width", 100D, value))
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub SpliceConnectionLibrary_RejectsDuplicateParameter()
        Dim path As String = WriteTempFile("{""fields"":[""Parameter"",""Value""],""groups"":[{""PrimaryKey"":""G1"",""values"":[{""Parameter"":""Gap""},{""Parameter"":""gap""}]}]}", ".json")
        Try
            Assert.Throws(Of InvalidDataException)(Sub() Call New SpliceConnectionLibrary().LoadFromFile(path))
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub AnglesDB_TakesFirstPositiveBackmarkAndSwapsProfileWidths()
        Dim angle As New AnglesDB("L", Pat_Common.BL_LS, "L100x80x8", 100D, 80D, 8D, New List(Of Decimal) From {25D, 20D, 45D, 0D, 0D, 0D})
        Assert.Equal(20D, angle.FirstBM)
        Assert.IsType(Of LShapedProfile)(angle.IFCProfile)
        Assert.Equal(80D, CDec(angle.IFCProfile.WidthA))
        Dim copy = angle.Clone()
        Assert.NotSame(angle.IFCProfile, copy.IFCProfile)
        Assert.Equal(100D, CDec(copy.IFCProfile.WidthB))
    End Sub

    <Fact>
    Public Sub DesignGroup_ConvertsBoltDiameterAndUsesMatchingBoltParametersOnly()
        Dim group As New DesignGroup("G1", "S355", Nothing, 2, 1.75D)
        Assert.Equal(16D, group.BoltDia)
        Assert.False(group.BoltParameters.IsDefined)
        group.BoltParameters = New BoltParameters("M16", 16D, 17.5D, 22D, 25D, 50D, 30D)
        Assert.True(group.BoltParameters.IsDefined)
        group.BoltParameters = New BoltParameters("M20", 20D, 21.5D, 22D, 25D, 50D, 30D)
        Assert.False(group.BoltParameters.IsDefined)
    End Sub
End Class
