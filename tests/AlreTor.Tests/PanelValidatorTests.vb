' Panel geometry validation rules (Pat_PanelValidator). A Pat_Panel holds members whose fields are
' WPF Media3D types, which Mono cannot load, so only the rules that need no panel run here.
Public Class PanelValidatorTests

    <Fact>
    Public Sub IsSymmetryCompatible_AcceptsMismatchOnlyWhereBothSymmetriesAgree()
        Assert.True(PatGenPanelValidator.IsSymmetryCompatible(Pat_Common.SymmetryY, Pat_Common.SymmetryX, 0D, 5D))
        Assert.False(PatGenPanelValidator.IsSymmetryCompatible(Pat_Common.SymmetryY, Pat_Common.SymmetryX, 1D, 5D))
        Assert.True(PatGenPanelValidator.IsSymmetryCompatible(Pat_Common.SymmetryXY, Pat_Common.SymmetryNone, 1D, 1D))
        Assert.False(PatGenPanelValidator.IsSymmetryCompatible(Pat_Common.SymmetryX, Pat_Common.SymmetryNone, 1D, 1D))
        Assert.True(PatGenPanelValidator.IsSymmetryCompatible(Pat_Common.SymmetryFull, Pat_Common.SymmetryXY, 0D, 0D))
        Assert.False(PatGenPanelValidator.IsSymmetryCompatible(Pat_Common.SymmetryFull, Pat_Common.SymmetryXY, 0D, 1D))
    End Sub

    <Fact>
    Public Sub GetBaseNodeSymmetry_WithoutPanelUsesTheNodeAndNeverNothing()
        Assert.Equal("", PatGenPanelValidator.GetBaseNodeSymmetry(Nothing, Nothing))
        Dim node As New Pat_Node(1D, 2D, 3D) With {.Symmetry = Pat_Common.SymmetryY}
        Assert.Equal(Pat_Common.SymmetryY, PatGenPanelValidator.GetBaseNodeSymmetry(Nothing, node))
        node.Symmetry = Nothing
        Assert.Equal("", PatGenPanelValidator.GetBaseNodeSymmetry(Nothing, node))
    End Sub

    <Fact>
    Public Sub Validate_WithoutPanelThrows()
        Assert.Throws(Of ArgumentNullException)(Function() PatGenPanelValidator.Validate(Nothing))
        Assert.Throws(Of ArgumentNullException)(Function() PatGenPanelValidator.ValidateMemberSurfaces(Nothing))
    End Sub
End Class
