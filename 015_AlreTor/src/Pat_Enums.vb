''' <summary>
''' Gathers the enumerations shared across the program, the unit-label lookup GetUnit and the
''' Decimal conversion factors. GetUnit lower-cases a measure keyword, picks the metric or imperial
''' label for it from UnitStrings, and can wrap the label with UnitStrings.BracketFormat. Enum
''' members without a value take the previous value plus one. Inserting a member mid-list therefore
''' shifts every later value, which matters to any code that stores or compares the numbers.
''' </summary>
Public Module Pat_Enums
    ''' <summary>
    ''' Starts at 1, so the default value 0 is not a named member. isConductor and isManual follow
    ''' Ystring as 4 and 5.
    ''' </summary>
    Public Enum ClearanceTypeEnum
        Istring = 1
        Vstring = 2
        Ystring = 3
        ' Clearances to the conductor itself / entered by hand, with no insulator node (003 MainWindow.CrossArmsUI).
        isConductor
        isManual
    End Enum
    Public Enum UnitSystemEnum
        Metric = 1
        Imperial
    End Enum
    ''' <summary>
    ''' Starts at 0, so DefaultName is also the default value. AB, CD, C and F take 3 to 6.
    ''' </summary>
    Public Enum NodeNameEnum
        DefaultName
        OriginalName
        PLSName
        ' Node names PatGen takes by the member name (EnumExtensions.GetDescription).
        AB
        CD
        C
        F
    End Enum
    ''' <summary>
    ''' Default is 1 and the later members run on from it, so Left is 4 and Counterclockwise is 9.
    ''' </summary>
    Public Enum DeviationEnum
        [Default] = 1
        Inside
        Outside
        ' Directions the BelneRex main window tests (003 windows).
        Left
        Up
        Down
        Both
        Clockwise
        Counterclockwise
    End Enum
    ''' <summary>
    ''' NoPos is 0 and every other member is implicit. The positions run from LIP at 1 to Horz at
    ''' 11, the phase filters from PhaseOnly at 12 to Single_NeutralOn_PhaseOnly at 16, and the
    ''' conductor positions from ShieldWire at 17 to UnderBuild at 26.
    ''' </summary>
    Public Enum PanelPositionEnum
        NoPos = 0
        LIP
        LCA
        LCAIP
        RIP
        RCA
        RCAIP
        BCA
        BCAIP
        FCA
        FCAIP
        Horz
        ' Phase filters of the panel clearance check (003 ConductorPanelClearanceHelper).
        PhaseOnly
        NeutralOff_PhaseOnly
        NeutralOn_PhaseOnly
        Single_AllPhase
        Single_NeutralOn_PhaseOnly
        ' Conductor positions whose clearance BelneRex recalculates one by one (003 MainWindow.CrossArmsUI).
        ShieldWire
        UpperPhase
        PhaseLevel
        LeftPhase
        RightPhase
        LowerPhase
        Pilot
        UpperPilot
        LowerPilot
        UnderBuild
    End Enum
    ''' <summary>
    ''' Begins at 10, so BodyPanel through AuxCAInclinedPeak take 10 to 15 and none is 0.
    ''' </summary>
    Public Enum WindLoadEnum
        BodyPanel = 10
        BodyInclinedPeak
        CrossArm
        CAInclinedPeak
        AuxCrossArm
        AuxCAInclinedPeak
    End Enum

    ''' <summary>
    ''' MeasureStr must not be Nothing, because ToLower is called on it directly. Any unit system
    ''' other than Metric, including an unset 0, gets the imperial label.
    ''' </summary>
    Public Function GetUnit(ByVal MeasureStr As String, ByVal _USystem As Pat_Enums.UnitSystemEnum, Optional _AddBrackets As Boolean = False) As String
        Dim sResult As String = ""
        Dim _tmpString As String = ""

        ' Matching ignores case, so "Width" and "WIDTH" both reach the first case. No trimming is
        ' done, so " width" or any unlisted keyword falls through to NoUnit.
        Select Case MeasureStr.ToLower
            ' These six width-like keywords share one label pair.
            Case "width", "kerb width", "kerb height", "bottom width", "inner width", "outer width"
                If _USystem = UnitSystemEnum.Metric Then
                    _tmpString = UnitStrings.WidthMetric
                Else
                    _tmpString = UnitStrings.WidthImperial
                End If
            Case "widthb"
                If _USystem = UnitSystemEnum.Metric Then
                    _tmpString = UnitStrings.WidthBracketMetric
                Else
                    _tmpString = UnitStrings.WidthBracketImperial
                End If
            Case "areas"
                If _USystem = UnitSystemEnum.Metric Then
                    _tmpString = UnitStrings.AreaMetric
                Else
                    _tmpString = UnitStrings.AreaImperial
                End If
            Case "areasb"
                If _USystem = UnitSystemEnum.Metric Then
                    _tmpString = UnitStrings.AreaBracketMetric
                Else
                    _tmpString = UnitStrings.AreaBracketImperial
                End If
            Case "weights"
                If _USystem = UnitSystemEnum.Metric Then
                    _tmpString = UnitStrings.WeightMetric
                Else
                    _tmpString = UnitStrings.WeightImperial
                End If
            Case "load"
                If _USystem = UnitSystemEnum.Metric Then
                    _tmpString = UnitStrings.LoadMetric
                Else
                    _tmpString = UnitStrings.WeightImperial
                End If
            Case "distance"
                If _USystem = UnitSystemEnum.Metric Then
                    _tmpString = UnitStrings.DistanceMetric
                Else
                    _tmpString = UnitStrings.DistanceImperial
                End If
            Case "dist"
                If _USystem = UnitSystemEnum.Metric Then
                    _tmpString = UnitStrings.DistMetric
                Else
                    _tmpString = UnitStrings.DistImperial
                End If
            Case "girderss"
                If _USystem = UnitSystemEnum.Metric Then
                    _tmpString = UnitStrings.GirderMetric
                Else
                    _tmpString = UnitStrings.DistImperial
                End If
            Case "weightb"
                If _USystem = UnitSystemEnum.Metric Then
                    _tmpString = UnitStrings.WeightBracketMetric
                Else
                    _tmpString = UnitStrings.WeightBracketImperial
                End If
            Case Else
                _tmpString = UnitStrings.NoUnit
        End Select
        ' With _AddBrackets, the chosen label, NoUnit included, is passed as the single argument
        ' to BracketFormat. Otherwise it is returned as it is.
        If _AddBrackets Then
            sResult = String.Format(UnitStrings.BracketFormat, _tmpString)
        Else
            sResult = _tmpString
        End If
        Return sResult
    End Function

    ''' <summary>
    ''' These factors are Decimal, like the measures in these files, so products stay in Decimal
    ''' arithmetic without passing through Double.
    ''' </summary>
    Public Const LenConversion As Decimal = 3.280839895D
    Public Const AreaConversion As Decimal = 10.76391D
    Public Const WgtConversion As Decimal = 2.20462D 'lb/kg
    Public Const ForceConversion As Decimal = 0.224809D

End Module
