' Builds a MainViewModel in a fixed order. Backing fields and empty collections come first, then
' the 3D scene: effects manager, view cube texture, materials and two orthographic cameras. Next
' come options restored from My.Settings, then SetDefaultValues, then the combo-box choices and
' name lists. Most stored option groups are one newline-separated string read by position, so each
' index has a fixed meaning. Leading entries are read without a length check, while trailing
' entries that are absent fall back to literal defaults. Developer mode is settled early because
' the title and the Mirilio panel's visibility depend on it.
Imports System.Collections.ObjectModel
Imports System.Xml.Serialization
Imports System.Windows.Media.Media3D
Imports HelixToolkit.Wpf.SharpDX
Imports AlreTor
Imports SharpDX
Imports PatGen
Imports BelneRex

Namespace BelneRex
Partial Public Class MainViewModel
    Inherits BaseViewModel

    Public Sub New()
        ' Backing fields are set directly here, before any property setter below runs. Full is
        ' also the fallback used later when the stored incremental mode cannot be parsed.
        _mirilioIncrementalCalculationMode = IFCIncrementalCalculationMode.Full
        _mirilioApplyCalculationSummary = ""
        _isOptionEnabled = True
        ' _clearanceGap starts at 1 as a Decimal. FlangeClearanceGap also defaults to 1 when
        ' MirilioSettings has no index 20.
        _clearanceGap = 1D
        _memberFamilyNames = New ObservableCollectionFast(Of String)()
        _selectedMemberFamilyAssignment = ""
        ' The leading empty entry matches the "" default of _selectedMemberFamilyAssignment. It
        ' also matches the "" fallback for MemberFamilyAssignmentType when MirilioSettings is
        ' short.
        _memberFamilyAssignmentTypes = New ObservableCollectionFast(Of String)() From {"", Resources2.ResourceStrings.MemberFamilyAssignmentAlternate}
        TeklaSteelList = New List(Of Tekla.Structures.Catalogs.MaterialItem)()
        TeklaProfileList = New List(Of Tekla.Structures.Catalogs.ProfileItem)()
        StubLegsList = New List(Of Pat_IFC_Member)()
        _selectedProfileName = ""
        _profileNames = New ObservableCollectionFast(Of String)()
        _selectedMaterialName = ""
        SelectedFlangeMesh = Nothing
        SlopesList = New ObservableCollection(Of SlopeGrid)()
        ExtnSlopesList = New ObservableCollection(Of SlopeGrid)()
        ExtnPanelsList = New ObservableCollection(Of PanelGrid)()
        LegCombsList = New ObservableCollection(Of LegCombGrid)()
        ' These PanelsInfo lists are separate from the plain String name lists created at the end
        ' of the constructor.
        FullBodyPanelNamesList = New ObservableCollectionFast(Of PanelsInfo)()
        FullCrossarmsNamesList = New ObservableCollectionFast(Of PanelsInfo)()
        FullNonDiaPanelNames = New ObservableCollectionFast(Of PanelsInfo)()
        FullInclinedPeakNamesList = New ObservableCollectionFast(Of PanelsInfo)()
        FullExtensionsNamesList = New ObservableCollectionFast(Of PanelsInfo)()
        FullBeamPanelsNamesList = New ObservableCollectionFast(Of PanelsInfo)()
        _flatRules = New ObservableCollection(Of RuleCatalog.FlatRule)()
        _selectedFlatRuleName = ""
        _ruleStatusText = ""
        _ruleFilterText = ""
        _boltLibraryPath = ""
        ' The bolt library starts with an empty path and a new BoltParameterLibrary, and its item
        ' collection starts empty.
        _boltLibrary = New BoltParameterLibrary()
        _boltLibraryItems = New ObservableCollection(Of TglbLibrary)()
        _dependencyGraphStatus = Resources2.ResourceStrings.DependencyGraphDefaultStatus

        ' Developer availability depends only on the license plan matching the DevLicensePlan
        ' resource string. The stored DMode setting counts only when that check passes, so any
        ' other plan always gives IsDevConfig False.
        IsDevAvailable = (MemberTopology.AppGlobals.LICENSEPLAN = Resources2.ResourceStrings.DevLicensePlan)
        IsDevConfig = If(IsDevAvailable, My.Settings.DMode, False)

        ' The effects manager must exist before the view cube texture is built, because
        ' CreateViewBoxTexture takes it as its first argument.
        MyBase.EffectsManager = New DefaultEffectsManager()
        MyBase.Title = ""
        ' The DevTitleSuffix resource is appended only when developer config is on; otherwise an
        ' empty string is appended.
        MainTitle = Resources2.ResourceStrings.AppTitle & If(IsDevConfig, Resources2.ResourceStrings.DevTitleSuffix, "")
        ' Opposite faces share a colour: front and back green, left and right red, top and bottom
        ' blue. The six labels are white, in ViewCubeFont at size 64 on faces of size 100.
        MyBase.ViewCubeTexture = BitmapExtensions.CreateViewBoxTexture(MyBase.EffectsManager,
            Resources2.ResourceStrings.ViewCubeFront, Resources2.ResourceStrings.ViewCubeBack,
            Resources2.ResourceStrings.ViewCubeLeft, Resources2.ResourceStrings.ViewCubeRight,
            Resources2.ResourceStrings.ViewCubeTop, Resources2.ResourceStrings.ViewCubeBottom,
            New Color4(0F, 0.6F, 0F, 1F), New Color4(0F, 0.6F, 0F, 1F),
            New Color4(0.7F, 0F, 0F, 1F), New Color4(0.7F, 0F, 0F, 1F),
            New Color4(0F, 0F, 0.7F, 1F), New Color4(0F, 0F, 0.7F, 1F),
            New Color4(1F, 1F, 1F, 1F), New Color4(1F, 1F, 1F, 1F),
            New Color4(1F, 1F, 1F, 1F), New Color4(1F, 1F, 1F, 1F),
            New Color4(1F, 1F, 1F, 1F), New Color4(1F, 1F, 1F, 1F),
            Resources2.ResourceStrings.ViewCubeFont,
            Global.SharpDX.DirectWrite.FontWeight.SemiBold,
            Global.SharpDX.DirectWrite.FontStyle.Normal,
            64, 100)

        AmbientLightColor = System.Windows.Media.Colors.White
        LineMaterial = New HelixToolkit.Wpf.SharpDX.LineMaterial() With {.Color = System.Windows.Media.Colors.LightGray}
        GrayMaterial = PhongMaterials.LightGray
        ' An alpha of 0.15 makes the gray, emerald and ruby materials mostly transparent.
        ' RedMaterial uses 0.5 and ChromeMaterial 0.8, so those look more solid.
        GrayMaterial.DiffuseColor = New Color4(0.9F, 0.9F, 0.9F, 0.15F)
        ' FullEmeraldMaterial and FullRubyMaterial come from the stock presets with no diffuse
        ' change here.
        FullEmeraldMaterial = PhongMaterials.Emerald
        EmeraldMaterial = PhongMaterials.Emerald
        EmeraldMaterial.DiffuseColor = New Color4(0F, 1F, 0F, 0.15F)
        FullRubyMaterial = PhongMaterials.Ruby
        RubyMaterial = PhongMaterials.Ruby
        RubyMaterial.DiffuseColor = New Color4(1F, 0F, 0F, 0.15F)
        ChromeMaterial = PhongMaterials.Chrome
        ChromeMaterial.DiffuseColor = New Color4(0.6666667F, 0.6666667F, 0.6666667F, 0.8F)
        CopperMaterial = PhongMaterials.PolishedCopper
        RedMaterial = PhongMaterials.Ruby
        RedMaterial.DiffuseColor = New Color4(1F, 0F, 0F, 0.5F)

        TranAnglesText = New BillboardText3D()
        LongAnglesText = New BillboardText3D()
        TextBaseWidthX = New BillboardText3D()
        TextBaseWidthY = New BillboardText3D()
        JointErrorCircles = New BillboardText3D()
        ShowTranAngle = True
        ShowLongAngle = False

        ' The camera starts 100 units along negative Y, looking along +Y with Z up, which gives a
        ' front elevation. The infinite far plane means nothing is clipped by distance.
        MyBase.Camera = New HelixToolkit.Wpf.SharpDX.OrthographicCamera() With {
            .Position = New System.Windows.Media.Media3D.Point3D(0, -100, 0),
            .LookDirection = New Vector3D(0, 100, 0),
            .UpDirection = New Vector3D(0, 0, 1),
            .NearPlaneDistance = 0.1,
            .FarPlaneDistance = Double.PositiveInfinity
        }
        ' This is the same front view as the main camera, but the near plane is -100000. That way
        ' the orthographic projection still draws geometry lying behind the camera position.
        IFCCamera = New HelixToolkit.Wpf.SharpDX.OrthographicCamera() With {
            .Position = New System.Windows.Media.Media3D.Point3D(0, -100, 0),
            .LookDirection = New Vector3D(0, 100, 0),
            .UpDirection = New Vector3D(0, 0, 1),
            .NearPlaneDistance = -100000,
            .FarPlaneDistance = Double.PositiveInfinity
        }

        ModelColor = My.Settings.ModelColor

        'DRAWING OPTIONS
        BGBLack = CBool(Split(My.Settings.DrawBG, vbNewLine)(0))
        ' DrawBG is split on vbNewLine (CR LF), and indexes 0 to 3 are read with no length check,
        ' so it needs at least four lines. Each entry must convert with CBool, for example True or
        ' False.
        ShowAxes = CBool(Split(My.Settings.DrawBG, vbNewLine)(1))
        ShowText = CBool(Split(My.Settings.DrawBG, vbNewLine)(2))
        ShowViewCube = CBool(Split(My.Settings.DrawBG, vbNewLine)(3))
        ' Indexes 4 and 5 are optional. A four-line DrawBG such as True, False, True, True has
        ' Length 4, so ShowAngles and ShowBaseWidthText both fall back to False.
        ShowAngles = CBool(If(Split(My.Settings.DrawBG, vbNewLine).Length <= 4, False, Split(My.Settings.DrawBG, vbNewLine)(4)))
        ShowBaseWidthText = CBool(If(Split(My.Settings.DrawBG, vbNewLine).Length <= 5, False, Split(My.Settings.DrawBG, vbNewLine)(5)))
        HighlightPanelMode = False

        'UI OPTIONS
        AskOutputFolder = False
        ' Index 0 of Outputs is not read, because AskOutputFolder is fixed at False above. Index 1
        ' is read with no length check, so Outputs needs at least two lines.
        OpenOutputFolder = CBool(Split(My.Settings.Outputs, vbNewLine)(1))
        IncludeDescription = CBool(If(Split(My.Settings.Outputs, vbNewLine).Length <= 2, False, Split(My.Settings.Outputs, vbNewLine)(2)))
        UseCustomDimensions = CBool(If(Split(My.Settings.Outputs, vbNewLine).Length <= 3, True, Split(My.Settings.Outputs, vbNewLine)(3)))
        ColoredDwg = CBool(If(Split(My.Settings.Outputs, vbNewLine).Length <= 4, True, Split(My.Settings.Outputs, vbNewLine)(4)))
        ' Each later index is guarded by Length <= index. For example, a six-line Outputs supplies
        ' ViewColumns from index 5, and indexes 6 onward take their defaults: True for
        ' AutoCloseConsole and both SCR outputs, False for both DXF outputs.
        ViewColumns = CInt(If(Split(My.Settings.Outputs, vbNewLine).Length <= 5, 3, Split(My.Settings.Outputs, vbNewLine)(5)))
        IncludeUniqueAngleGroups = CBool(If(Split(My.Settings.Outputs, vbNewLine).Length <= 6, False, Split(My.Settings.Outputs, vbNewLine)(6)))
        CreateCommonNode = CBool(If(Split(My.Settings.Outputs, vbNewLine).Length <= 7, False, Split(My.Settings.Outputs, vbNewLine)(7)))
        SortAngleGroups = CBool(If(Split(My.Settings.Outputs, vbNewLine).Length <= 8, False, Split(My.Settings.Outputs, vbNewLine)(8)))
        DesignMembers = CBool(If(Split(My.Settings.Outputs, vbNewLine).Length <= 9, False, Split(My.Settings.Outputs, vbNewLine)(9)))
        AutoCloseConsole = CBool(If(Split(My.Settings.Outputs, vbNewLine).Length <= 10, True, Split(My.Settings.Outputs, vbNewLine)(10)))
        EnableSaveDiagnostics = CBool(If(Split(My.Settings.Outputs, vbNewLine).Length <= 11, False, Split(My.Settings.Outputs, vbNewLine)(11)))
        SaveDiagnosticsDisplayAlerts = CBool(If(Split(My.Settings.Outputs, vbNewLine).Length <= 12, False, Split(My.Settings.Outputs, vbNewLine)(12)))
        Create2DScr = CBool(If(Split(My.Settings.Outputs, vbNewLine).Length <= 13, True, Split(My.Settings.Outputs, vbNewLine)(13)))
        Create3DScr = CBool(If(Split(My.Settings.Outputs, vbNewLine).Length <= 14, True, Split(My.Settings.Outputs, vbNewLine)(14)))
        Create2DDxf = CBool(If(Split(My.Settings.Outputs, vbNewLine).Length <= 15, False, Split(My.Settings.Outputs, vbNewLine)(15)))
        Create3DDxf = CBool(If(Split(My.Settings.Outputs, vbNewLine).Length <= 16, False, Split(My.Settings.Outputs, vbNewLine)(16)))

        CreateIndividualTowFiles = My.Settings.CreateIndividualTowFiles

        ElevAngle3D = CBool(Split(My.Settings.Validations, vbNewLine)(0))
        ' InStr returning 0 means Validations has no line break at all, so a single-line value
        ' gives AddNewLegComb True. If there is any break, index 1 is read and converted.
        AddNewLegComb = CBool(If(InStr(My.Settings.Validations, vbNewLine) = 0, True, Split(My.Settings.Validations, vbNewLine)(1)))

        'CUSTOM UNITS
        PreferImperialUnits = CBool(My.Settings.InputsUI)

        'CHECK FOR UPDATES
        CheckForUpdates = My.Settings.CheckUpdate

        'PREV UPDATES SEEN
        LastSeenVersion = Split(My.Settings.UpdateLog, vbNewLine)(0)
        ' UpdateLog must hold at least two lines. The first is kept as text for LastSeenVersion,
        ' and the second converts to the change-log flag.
        ShowChangeLogOnUpdate = CBool(Split(My.Settings.UpdateLog, vbNewLine)(1))

        'Mirilio Properties
        IsOptiTower = False
        IsOptiTowerOffline = False
        ' The Mirilio panel is shown only when developer mode is active.
        IsMirilioVisible = IsDevConfig
        UpdatedDesignOutputFileName = ""
        SylezaModelName = ""
        TeklaModelName = ""

        'Toggle Mirilio Properties
        Dim MirilioSettings() As String = Split(My.Settings.MirilioSettings, vbNewLine)
        ' Indexes 0 to 6 are read with no length check, so MirilioSettings needs at least seven
        ' lines. Index 4 is skipped. Indexes 7 to 20 take defaults when absent, such as 100 for
        ' PeakPlateWidth, 1001 for FirstSylezaMarkNo and 300/12 for the thickness-offset rule.
        IFC_ConnectionsMode = CBool(MirilioSettings(0))
        RemoveTeklaObjects = CBool(MirilioSettings(1))
        RefreshTeklaView = CBool(MirilioSettings(2))
        DisplayTeklaConfirm = CBool(MirilioSettings(3))
        ArmTipPlateWidth = CDec(MirilioSettings(5))
        ArmTipBendLength = CStr(MirilioSettings(6))
        ' Each optional entry is converted only when present, so a missing index never reaches
        ' CBool, CDec or CInt.
        OpenIFCFile = If(MirilioSettings.Length <= 7, False, CBool(MirilioSettings(7)))
        AutoUploadDesignExcelFile = If(MirilioSettings.Length <= 8, False, CBool(MirilioSettings(8)))
        PeakPlateWidth = If(MirilioSettings.Length <= 9, 100, CDec(MirilioSettings(9)))
        AutoCreateGADrawings = If(MirilioSettings.Length <= 10, False, CBool(MirilioSettings(10)))
        AutoExportPDF = If(MirilioSettings.Length <= 11, False, CBool(MirilioSettings(11)))
        AutoConnectSyleza = If(MirilioSettings.Length <= 12, False, CBool(MirilioSettings(12)))
        SaveSylezaRefPoints = If(MirilioSettings.Length <= 13, False, CBool(MirilioSettings(13)))
        FirstSylezaMarkNo = If(MirilioSettings.Length <= 14, 1001, CInt(MirilioSettings(14)))
        ThicknessOffsetDifferenceRuleLength = If(MirilioSettings.Length <= 15, 300, CDec(MirilioSettings(15)))
        ThicknessOffsetDifferenceRuleOffset = If(MirilioSettings.Length <= 16, 12, CDec(MirilioSettings(16)))
        CheckSymmetryMemberLengthDifference = If(MirilioSettings.Length <= 17, True, CBool(MirilioSettings(17)))
        CheckNonRedundantSymmetryMemberLengthDifference = If(MirilioSettings.Length <= 18, False, CBool(MirilioSettings(18)))
        MemberFamilyAssignmentType = If(MirilioSettings.Length <= 19, "", MirilioSettings(19))
        FlangeClearanceGap = If(MirilioSettings.Length <= 20, 1, CDec(MirilioSettings(20)))
        ' These values come straight from typed settings, with no splitting or positional reading.
        AngleBackmarkGroup = My.Settings.AngleBackmarkGroup
        ShowBackmarkLinesByDefault = My.Settings.ShowBackmarkLinesByDefault

        Dim mode As IFCIncrementalCalculationMode
        ' Parsing ignores case, so a stored value such as full matches Full. An empty or
        ' unrecognised name makes TryParse return False, and the mode falls back to Full.
        MirilioIncrementalCalculationMode = If(
            [Enum].TryParse(My.Settings.MirilioIncrementalCalculationMode, True, mode),
            mode,
            IFCIncrementalCalculationMode.Full
        )

        MirilioDiagnosticsEnabled = My.Settings.MirilioDiagnosticsEnabled
        AddOnlySpliceConnectionsInSyleza = My.Settings.AddOnlySpliceConnectionsInSyleza
        ' These viewer toggles start at fixed values rather than stored ones.
        IsFlangeMeshEnabled = True
        IsWireframeEnabled = True
        ShowBoltHoleMarkers = True
        ' vbNullString is Nothing rather than an empty string, so BackmarkSideMode starts as null.
        BackmarkSideMode = vbNullString
        ShowBackmarkLinesForAllMembers = False
        HideRedundantsInIFCViewer = False
        ' DrawClearance needs at least seven lines because indexes 0 to 6 are read without a
        ' check. Only index 7, the strain plate lines flag, defaults to True when absent.
        Dim clearanceSettings = Split(My.Settings.DrawClearance, vbNewLine)
        ClearanceCheck = CBool(clearanceSettings(0))
        ShowClearanceModel = CBool(clearanceSettings(1))
        ShowHangarLines = CBool(clearanceSettings(2))
        ShowInsulatorLines = CBool(clearanceSettings(3))
        ShowConductorGeometry = CBool(clearanceSettings(4))
        ShowSwingSpheres = CBool(clearanceSettings(5))
        ShowOffsetPlanes = CBool(clearanceSettings(6))
        ShowStrainPlateLines = If(clearanceSettings.Length <= 7, True, CBool(clearanceSettings(7)))

        ' SetDefaultValues runs after every stored option has been applied, so any property it
        ' assigns replaces the value restored above.
        SetDefaultValues()

        CmbWindCorners = New ObservableCollection(Of String)() From {Resources2.ResourceStrings.WindCornerA, Resources2.ResourceStrings.WindCornerB, Resources2.ResourceStrings.WindCornerC, Resources2.ResourceStrings.WindCornerD}
        CmbShapeValues = New ObservableCollection(Of String)() From {Resources2.ResourceStrings.ShapeOptionA, Resources2.ResourceStrings.ShapeOptionB}
        CmbDimensionValues = New ObservableCollection(Of String)() From {Resources2.ResourceStrings.DimensionOptionA, Resources2.ResourceStrings.DimensionOptionB}
        ' The wind load choices start with an empty entry, giving a blank option ahead of the two
        ' load options.
        CmbWindLoad = New ObservableCollection(Of String)() From {"", Resources2.ResourceStrings.WindLoadOptionA, Resources2.ResourceStrings.WindLoadOptionB}
        UI_CmbVUpliftLoadList = New ObservableCollection(Of String)() From {Resources2.ResourceStrings.MinUpliftOptionA, Resources2.ResourceStrings.MinUpliftOptionB}
        ' These are seven bundle conductor choices, in resource-string order.
        CmbBundleConductorList = New ObservableCollection(Of String)() From {Resources2.ResourceStrings.BundleConductor1, Resources2.ResourceStrings.BundleConductor2, Resources2.ResourceStrings.BundleConductor3, Resources2.ResourceStrings.BundleConductor4, Resources2.ResourceStrings.BundleConductor5, Resources2.ResourceStrings.BundleConductor6, Resources2.ResourceStrings.BundleConductor7}

        ' These name and code lists are created after SetDefaultValues has run, and they start
        ' empty.
        ExtnSlopeNamesList = New ObservableCollection(Of String)()
        TowCombsList = New ObservableCollection(Of TowCombGrid)()
        BodyPanelNamesList = New ObservableCollectionFast(Of String)()
        NonDiaPanelNames = New ObservableCollectionFast(Of String)()
        CrossarmsNamesList = New ObservableCollectionFast(Of String)()
        InclinedPeakNamesList = New ObservableCollectionFast(Of String)()
        ExtensionsNamesList = New ObservableCollectionFast(Of String)()
        LegExtensionsCodesList = New ObservableCollection(Of String)()
        AllExtnCodesList = New ObservableCollection(Of String)()
        BeamPanelsNamesList = New ObservableCollectionFast(Of String)()

        'VM Checker
        IsSaveChanges = True
    End Sub

End Class
End Namespace
