Namespace My

    ''' <summary>The part's user settings (Settings.settings), saved with My.Settings.Save().</summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property AddOnlySpliceConnectionsInSyleza() As Boolean
            Get
                Return CType(Me("AddOnlySpliceConnectionsInSyleza"), Boolean)
            End Get
            Set
                Me("AddOnlySpliceConnectionsInSyleza") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property AngleBackmarkGroup() As String
            Get
                Return CType(Me("AngleBackmarkGroup"), String)
            End Get
            Set
                Me("AngleBackmarkGroup") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property CheckUpdate() As Boolean
            Get
                Return CType(Me("CheckUpdate"), Boolean)
            End Get
            Set
                Me("CheckUpdate") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property CreateIndividualTowFiles() As Boolean
            Get
                Return CType(Me("CreateIndividualTowFiles"), Boolean)
            End Get
            Set
                Me("CreateIndividualTowFiles") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property DMode() As Boolean
            Get
                Return CType(Me("DMode"), Boolean)
            End Get
            Set
                Me("DMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("C:\AlviRex\BelneRex\Library.xml")>
        Public Property DefLibPath() As String
            Get
                Return CType(Me("DefLibPath"), String)
            End Get
            Set
                Me("DefLibPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("C:\AlviRex\BelneRex\Default_Specs_M.xlsx")>
        Public Property DefSpecsPath() As String
            Get
                Return CType(Me("DefSpecsPath"), String)
            End Get
            Set
                Me("DefSpecsPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False" & vbCrLf & "True" & vbCrLf & "True" & vbCrLf & "True" & vbCrLf & "False" & vbCrLf & "False")>
        Public Property DrawBG() As String
            Get
                Return CType(Me("DrawBG"), String)
            End Get
            Set
                Me("DrawBG") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False" & vbCrLf & "False" & vbCrLf & "False" & vbCrLf & "False" & vbCrLf & "False" & vbCrLf & "False" & vbCrLf & "False" & vbCrLf & "True")>
        Public Property DrawClearance() As String
            Get
                Return CType(Me("DrawClearance"), String)
            End Get
            Set
                Me("DrawClearance") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Dummy() As String
            Get
                Return CType(Me("Dummy"), String)
            End Get
            Set
                Me("Dummy") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property InputsUI() As Boolean
            Get
                Return CType(Me("InputsUI"), Boolean)
            End Get
            Set
                Me("InputsUI") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LicenseDetails() As String
            Get
                Return CType(Me("LicenseDetails"), String)
            End Get
            Set
                Me("LicenseDetails") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property MirilioDiagnosticsEnabled() As Boolean
            Get
                Return CType(Me("MirilioDiagnosticsEnabled"), Boolean)
            End Get
            Set
                Me("MirilioDiagnosticsEnabled") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property MirilioIncrementalCalculationMode() As String
            Get
                Return CType(Me("MirilioIncrementalCalculationMode"), String)
            End Get
            Set
                Me("MirilioIncrementalCalculationMode") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True" & vbCrLf & "False" & vbCrLf & "True" & vbCrLf & "True" & vbCrLf & "False" & vbCrLf & "100" & vbCrLf & "0")>
        Public Property MirilioSettings() As String
            Get
                Return CType(Me("MirilioSettings"), String)
            End Get
            Set
                Me("MirilioSettings") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Default")>
        Public Property ModelColor() As String
            Get
                Return CType(Me("ModelColor"), String)
            End Get
            Set
                Me("ModelColor") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property OpenInputPath() As String
            Get
                Return CType(Me("OpenInputPath"), String)
            End Get
            Set
                Me("OpenInputPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False" & vbCrLf & "False")>
        Public Property Outputs() As String
            Get
                Return CType(Me("Outputs"), String)
            End Get
            Set
                Me("Outputs") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property RunInputPath() As String
            Get
                Return CType(Me("RunInputPath"), String)
            End Get
            Set
                Me("RunInputPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SaveInputPath() As String
            Get
                Return CType(Me("SaveInputPath"), String)
            End Get
            Set
                Me("SaveInputPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property ShowBackmarkLinesByDefault() As Boolean
            Get
                Return CType(Me("ShowBackmarkLinesByDefault"), Boolean)
            End Get
            Set
                Me("ShowBackmarkLinesByDefault") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("dd")>
        Public Property SpecsSelection() As String
            Get
                Return CType(Me("SpecsSelection"), String)
            End Get
            Set
                Me("SpecsSelection") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SylezaJobPath() As String
            Get
                Return CType(Me("SylezaJobPath"), String)
            End Get
            Set
                Me("SylezaJobPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SylezaRunPath() As String
            Get
                Return CType(Me("SylezaRunPath"), String)
            End Get
            Set
                Me("SylezaRunPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("BOOM_ARM_BEND")>
        Public Property TS_Boom_Arm_Bend() As String
            Get
                Return CType(Me("TS_Boom_Arm_Bend"), String)
            End Get
            Set
                Me("TS_Boom_Arm_Bend") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("END")>
        Public Property TS_EndNode_Code() As String
            Get
                Return CType(Me("TS_EndNode_Code"), String)
            End Get
            Set
                Me("TS_EndNode_Code") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("START")>
        Public Property TS_StartNode_Code() As String
            Get
                Return CType(Me("TS_StartNode_Code"), String)
            End Get
            Set
                Me("TS_StartNode_Code") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Boom Arm")>
        Public Property TVS_MClass_Boom_Arm() As String
            Get
                Return CType(Me("TVS_MClass_Boom_Arm"), String)
            End Get
            Set
                Me("TVS_MClass_Boom_Arm") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Brace")>
        Public Property TVS_MClass_Brace() As String
            Get
                Return CType(Me("TVS_MClass_Brace"), String)
            End Get
            Set
                Me("TVS_MClass_Brace") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Ladder")>
        Public Property TVS_MClass_Ladder() As String
            Get
                Return CType(Me("TVS_MClass_Ladder"), String)
            End Get
            Set
                Me("TVS_MClass_Ladder") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Leg")>
        Public Property TVS_MClass_Leg() As String
            Get
                Return CType(Me("TVS_MClass_Leg"), String)
            End Get
            Set
                Me("TVS_MClass_Leg") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Structure")>
        Public Property TVS_MClass_Structure() As String
            Get
                Return CType(Me("TVS_MClass_Structure"), String)
            End Get
            Set
                Me("TVS_MClass_Structure") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("H1")>
        Public Property TVS_MNum_Horizontals_H1() As String
            Get
                Return CType(Me("TVS_MNum_Horizontals_H1"), String)
            End Get
            Set
                Me("TVS_MNum_Horizontals_H1") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("H2")>
        Public Property TVS_MNum_Horizontals_H2() As String
            Get
                Return CType(Me("TVS_MNum_Horizontals_H2"), String)
            End Get
            Set
                Me("TVS_MNum_Horizontals_H2") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("H3")>
        Public Property TVS_MNum_Horizontals_H3() As String
            Get
                Return CType(Me("TVS_MNum_Horizontals_H3"), String)
            End Get
            Set
                Me("TVS_MNum_Horizontals_H3") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("" & vbCrLf & "True")>
        Public Property UpdateLog() As String
            Get
                Return CType(Me("UpdateLog"), String)
            End Get
            Set
                Me("UpdateLog") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False" & vbCrLf & "True")>
        Public Property Validations() As String
            Get
                Return CType(Me("Validations"), String)
            End Get
            Set
                Me("Validations") = value
            End Set
        End Property

    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.My.MySettings
            Get
                Return Global.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
