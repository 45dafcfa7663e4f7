Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>The project's string resources (My Project/Resources.resx).</summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("PatGen.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Friend Function GetString(name As String) As String
            Return ResourceManager.GetString(name, Culture)
        End Function

        Friend ReadOnly Property ERRORstring() As String
            Get
                Return GetString("ERRORstring")
            End Get
        End Property

        Friend ReadOnly Property NoErrors() As String
            Get
                Return GetString("NoErrors")
            End Get
        End Property

        Friend ReadOnly Property NoWarnings() As String
            Get
                Return GetString("NoWarnings")
            End Get
        End Property

        Friend ReadOnly Property mWarning() As String
            Get
                Return GetString("mWarning")
            End Get
        End Property

        Friend ReadOnly Property PLIBFilter() As String
            Get
                Return GetString("PLIBFilter")
            End Get
        End Property

        Friend ReadOnly Property PLIBPanelType() As String
            Get
                Return GetString("PLIBPanelType")
            End Get
        End Property

        Friend ReadOnly Property PLIBPanelName() As String
            Get
                Return GetString("PLIBPanelName")
            End Get
        End Property

        Friend ReadOnly Property PLIBComment() As String
            Get
                Return GetString("PLIBComment")
            End Get
        End Property

        Friend ReadOnly Property PLIBEnd() As String
            Get
                Return GetString("PLIBEnd")
            End Get
        End Property

        Friend ReadOnly Property PLIBLoadedOpen1() As String
            Get
                Return GetString("PLIBLoadedOpen1")
            End Get
        End Property

        Friend ReadOnly Property PLIBLoadedOpen2() As String
            Get
                Return GetString("PLIBLoadedOpen2")
            End Get
        End Property

        Friend ReadOnly Property PLIBLoadedSave2() As String
            Get
                Return GetString("PLIBLoadedSave2")
            End Get
        End Property

        Friend ReadOnly Property SaveEmptyName() As String
            Get
                Return GetString("SaveEmptyName")
            End Get
        End Property

        Friend ReadOnly Property SaveInvalidName() As String
            Get
                Return GetString("SaveInvalidName")
            End Get
        End Property

        Friend ReadOnly Property StrCaption() As String
            Get
                Return GetString("StrCaption")
            End Get
        End Property

        Friend ReadOnly Property StrGroup() As String
            Get
                Return GetString("StrGroup")
            End Get
        End Property

        Friend ReadOnly Property StrGroupAlreadySetWarning() As String
            Get
                Return GetString("StrGroupAlreadySetWarning")
            End Get
        End Property

        Friend ReadOnly Property StrTrimPanel() As String
            Get
                Return GetString("StrTrimPanel")
            End Get
        End Property

        Friend ReadOnly Property StrBracketPanel() As String
            Get
                Return GetString("StrBracketPanel")
            End Get
        End Property

        Friend ReadOnly Property StrCurveSIPanel() As String
            Get
                Return GetString("StrCurveSIPanel")
            End Get
        End Property

        Friend ReadOnly Property StrCurvedPanel() As String
            Get
                Return GetString("StrCurvedPanel")
            End Get
        End Property

        Friend ReadOnly Property StrDomePanel() As String
            Get
                Return GetString("StrDomePanel")
            End Get
        End Property

        Friend ReadOnly Property StrSimpleSagTen() As String
            Get
                Return GetString("StrSimpleSagTen")
            End Get
        End Property

        Friend ReadOnly Property StrOpenLapPanel() As String
            Get
                Return GetString("StrOpenLapPanel")
            End Get
        End Property

        Friend ReadOnly Property StrStripPanel() As String
            Get
                Return GetString("StrStripPanel")
            End Get
        End Property

        Friend ReadOnly Property StrFacade() As String
            Get
                Return GetString("StrFacade")
            End Get
        End Property

        Friend ReadOnly Property StrTruss_System() As String
            Get
                Return GetString("StrTruss_System")
            End Get
        End Property

        Friend ReadOnly Property StrCableNetGrid() As String
            Get
                Return GetString("StrCableNetGrid")
            End Get
        End Property

        Friend ReadOnly Property StrOutsideAxisFace() As String
            Get
                Return GetString("StrOutsideAxisFace")
            End Get
        End Property

        Friend ReadOnly Property StrInsideAxisFace() As String
            Get
                Return GetString("StrInsideAxisFace")
            End Get
        End Property

        Friend ReadOnly Property StrFlatDesignType() As String
            Get
                Return GetString("StrFlatDesignType")
            End Get
        End Property

        Friend ReadOnly Property StrTrimPostClass() As String
            Get
                Return GetString("StrTrimPostClass")
            End Get
        End Property

        Friend ReadOnly Property StrHipClass() As String
            Get
                Return GetString("StrHipClass")
            End Get
        End Property

        Friend ReadOnly Property StrLapClass() As String
            Get
                Return GetString("StrLapClass")
            End Get
        End Property

        Friend ReadOnly Property StrLapVertClass() As String
            Get
                Return GetString("StrLapVertClass")
            End Get
        End Property

        Friend ReadOnly Property StrSloatClass() As String
            Get
                Return GetString("StrSloatClass")
            End Get
        End Property

        Friend ReadOnly Property StrTubeClass() As String
            Get
                Return GetString("StrTubeClass")
            End Get
        End Property

        Friend ReadOnly Property StrCutTubeClass() As String
            Get
                Return GetString("StrCutTubeClass")
            End Get
        End Property

        Friend ReadOnly Property StrPurlClass() As String
            Get
                Return GetString("StrPurlClass")
            End Get
        End Property

        Friend ReadOnly Property StrFabricClass() As String
            Get
                Return GetString("StrFabricClass")
            End Get
        End Property

        Friend ReadOnly Property StrRingClass() As String
            Get
                Return GetString("StrRingClass")
            End Get
        End Property

        Friend ReadOnly Property StrSIGridItem() As String
            Get
                Return GetString("StrSIGridItem")
            End Get
        End Property

        Friend ReadOnly Property StrEndFittingClass() As String
            Get
                Return GetString("StrEndFittingClass")
            End Get
        End Property

        Friend ReadOnly Property StrRodTie() As String
            Get
                Return GetString("StrRodTie")
            End Get
        End Property

        Friend ReadOnly Property StrTurnBackEndfitting() As String
            Get
                Return GetString("StrTurnBackEndfitting")
            End Get
        End Property

        Friend ReadOnly Property StrAsymmetricSymm() As String
            Get
                Return GetString("StrAsymmetricSymm")
            End Get
        End Property

        Friend ReadOnly Property StrSymmetricAboutMidThickness() As String
            Get
                Return GetString("StrSymmetricAboutMidThickness")
            End Get
        End Property

        Friend ReadOnly Property StrSymmetricAboutCentralAxis() As String
            Get
                Return GetString("StrSymmetricAboutCentralAxis")
            End Get
        End Property

        Friend ReadOnly Property StrSymmOutAxis() As String
            Get
                Return GetString("StrSymmOutAxis")
            End Get
        End Property

        Friend ReadOnly Property StrSymmInAxis() As String
            Get
                Return GetString("StrSymmInAxis")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_SummaryNoChanges() As String
            Get
                Return GetString("Str_CheckMember_SummaryNoChanges")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_SummaryHeader() As String
            Get
                Return GetString("Str_CheckMember_SummaryHeader")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_SummaryChangePrefix() As String
            Get
                Return GetString("Str_CheckMember_SummaryChangePrefix")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_ValidateInputMissing() As String
            Get
                Return GetString("Str_CheckMember_ValidateInputMissing")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_ValidateDivisionIndexInvalidFormat() As String
            Get
                Return GetString("Str_CheckMember_ValidateDivisionIndexInvalidFormat")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_ValidateDivisionCountInvalidFormat() As String
            Get
                Return GetString("Str_CheckMember_ValidateDivisionCountInvalidFormat")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_ValidateDuplicateMemberIdFormat() As String
            Get
                Return GetString("Str_CheckMember_ValidateDuplicateMemberIdFormat")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_ValidateCrossDivideUnsupportedFormat() As String
            Get
                Return GetString("Str_CheckMember_ValidateCrossDivideUnsupportedFormat")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_ValidateMemberEmpty() As String
            Get
                Return GetString("Str_CheckMember_ValidateMemberEmpty")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_ValidateFieldCountInvalid() As String
            Get
                Return GetString("Str_CheckMember_ValidateFieldCountInvalid")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_ValidateMemberIdEmpty() As String
            Get
                Return GetString("Str_CheckMember_ValidateMemberIdEmpty")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_ValidateMemberIdInvalidFormat() As String
            Get
                Return GetString("Str_CheckMember_ValidateMemberIdInvalidFormat")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_ValidateMemberDivideInvalidFormat() As String
            Get
                Return GetString("Str_CheckMember_ValidateMemberDivideInvalidFormat")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_ValidateMemberLeafCountMismatchFormat() As String
            Get
                Return GetString("Str_CheckMember_ValidateMemberLeafCountMismatchFormat")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_MemberJoinToken() As String
            Get
                Return GetString("Str_CheckMember_MemberJoinToken")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_FieldJoinToken() As String
            Get
                Return GetString("Str_CheckMember_FieldJoinToken")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_DivideSingle() As String
            Get
                Return GetString("Str_CheckMember_DivideSingle")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_DivideMulti() As String
            Get
                Return GetString("Str_CheckMember_DivideMulti")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_DivideNone() As String
            Get
                Return GetString("Str_CheckMember_DivideNone")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_FaceDouble() As String
            Get
                Return GetString("Str_CheckMember_FaceDouble")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_NewLengthTextFormat() As String
            Get
                Return GetString("Str_CheckMember_NewLengthTextFormat")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_StatusNone() As String
            Get
                Return GetString("Str_CheckMember_StatusNone")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_EffectiveLengthPrefix() As String
            Get
                Return GetString("Str_CheckMember_EffectiveLengthPrefix")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_EffectiveSizePrefix() As String
            Get
                Return GetString("Str_CheckMember_EffectiveSizePrefix")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_EffectiveSizeSkip() As String
            Get
                Return GetString("Str_CheckMember_EffectiveSizeSkip")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_EffectiveSizeApplyPrefix() As String
            Get
                Return GetString("Str_CheckMember_EffectiveSizeApplyPrefix")
            End Get
        End Property

        Friend ReadOnly Property Str_CheckMember_StatusFormat() As String
            Get
                Return GetString("Str_CheckMember_StatusFormat")
            End Get
        End Property

        Friend ReadOnly Property Str_CommandField_Join() As String
            Get
                Return GetString("Str_CommandField_Join")
            End Get
        End Property

        Friend ReadOnly Property Str_CommandManager_MenuNumberFormat() As String
            Get
                Return GetString("Str_CommandManager_MenuNumberFormat")
            End Get
        End Property

        Friend ReadOnly Property Str_CommandManager_MenuToolTipFormat() As String
            Get
                Return GetString("Str_CommandManager_MenuToolTipFormat")
            End Get
        End Property

        Friend ReadOnly Property Str_CommandManager_SummaryUpcomingFormat() As String
            Get
                Return GetString("Str_CommandManager_SummaryUpcomingFormat")
            End Get
        End Property

        Friend ReadOnly Property Str_CommandManager_HistoryDelete() As String
            Get
                Return GetString("Str_CommandManager_HistoryDelete")
            End Get
        End Property

        Friend ReadOnly Property Str_CommandManager_HistoryNew() As String
            Get
                Return GetString("Str_CommandManager_HistoryNew")
            End Get
        End Property

        Friend ReadOnly Property Str_CommandManager_HistoryCustom() As String
            Get
                Return GetString("Str_CommandManager_HistoryCustom")
            End Get
        End Property

        Friend ReadOnly Property Str_CommandManager_HistoryDetailFormat() As String
            Get
                Return GetString("Str_CommandManager_HistoryDetailFormat")
            End Get
        End Property

        Friend ReadOnly Property Str_CommandManager_HistoryDetailJoinToken() As String
            Get
                Return GetString("Str_CommandManager_HistoryDetailJoinToken")
            End Get
        End Property

        Friend ReadOnly Property Str_CommandManager_HistoryCountFormat() As String
            Get
                Return GetString("Str_CommandManager_HistoryCountFormat")
            End Get
        End Property

        Friend ReadOnly Property Str_CommandManager_HistoryMoreFormat() As String
            Get
                Return GetString("Str_CommandManager_HistoryMoreFormat")
            End Get
        End Property
    End Module

    ''' <summary>ShortForms strings, kept in Resources.resx under the ShortForms_ prefix.</summary>
    Public NotInheritable Class ShortForms
        Public Shared ReadOnly Property StatusBarText() As String
            Get
                Return Resources.GetString("ShortForms_StatusBarText")
            End Get
        End Property
    End Class

    ''' <summary>Provis strings, kept in Resources.resx under the Provis_ prefix.</summary>
    Public NotInheritable Class Provis
        Public Shared ReadOnly Property divide_nodes() As String
            Get
                Return Resources.GetString("Provis_divide_nodes")
            End Get
        End Property
        Public Shared ReadOnly Property Equal_Parts() As String
            Get
                Return Resources.GetString("Provis_Equal_Parts")
            End Get
        End Property
        Public Shared ReadOnly Property Unequal_Parts() As String
            Get
                Return Resources.GetString("Provis_Unequal_Parts")
            End Get
        End Property
        Public Shared ReadOnly Property btnok_lbl() As String
            Get
                Return Resources.GetString("Provis_btnok_lbl")
            End Get
        End Property
        Public Shared ReadOnly Property Division_lbl() As String
            Get
                Return Resources.GetString("Provis_Division_lbl")
            End Get
        End Property
        Public Shared ReadOnly Property PFromTo_lbl() As String
            Get
                Return Resources.GetString("Provis_PFromTo_lbl")
            End Get
        End Property
        Public Shared ReadOnly Property Nulla() As String
            Get
                Return Resources.GetString("Provis_Nulla")
            End Get
        End Property
        Public Shared ReadOnly Property Nulapsp() As String
            Get
                Return Resources.GetString("Provis_Nulapsp")
            End Get
        End Property
        Public Shared ReadOnly Property Slash() As String
            Get
                Return Resources.GetString("Provis_Slash")
            End Get
        End Property
        Public Shared ReadOnly Property Quadro_select() As String
            Get
                Return Resources.GetString("Provis_Quadro_select")
            End Get
        End Property
        Public Shared ReadOnly Property panel_Config_Quadro() As String
            Get
                Return Resources.GetString("Provis_panel_Config_Quadro")
            End Get
        End Property
        Public Shared ReadOnly Property Panel_select() As String
            Get
                Return Resources.GetString("Provis_Panel_select")
            End Get
        End Property
        Public Shared ReadOnly Property PanelMesh_select() As String
            Get
                Return Resources.GetString("Provis_PanelMesh_select")
            End Get
        End Property
        Public Shared ReadOnly Property Plane_select() As String
            Get
                Return Resources.GetString("Provis_Plane_select")
            End Get
        End Property
        Public Shared ReadOnly Property SolidMesh_select() As String
            Get
                Return Resources.GetString("Provis_SolidMesh_select")
            End Get
        End Property
        Public Shared ReadOnly Property CentMesh_select() As String
            Get
                Return Resources.GetString("Provis_CentMesh_select")
            End Get
        End Property
        Public Shared ReadOnly Property Brick() As String
            Get
                Return Resources.GetString("Provis_Brick")
            End Get
        End Property
        Public Shared ReadOnly Property Side_lbl() As String
            Get
                Return Resources.GetString("Provis_Side_lbl")
            End Get
        End Property
        Public Shared ReadOnly Property Top_lbl() As String
            Get
                Return Resources.GetString("Provis_Top_lbl")
            End Get
        End Property
        Public Shared ReadOnly Property Nul_lbl() As String
            Get
                Return Resources.GetString("Provis_Nul_lbl")
            End Get
        End Property
        Public Shared ReadOnly Property Both_EW_SN_Symm() As String
            Get
                Return Resources.GetString("Provis_Both_EW_SN_Symm")
            End Get
        End Property
        Public Shared ReadOnly Property Both_RD_LU_Symm() As String
            Get
                Return Resources.GetString("Provis_Both_RD_LU_Symm")
            End Get
        End Property
        Public Shared ReadOnly Property SDouble_2_4_lbl() As String
            Get
                Return Resources.GetString("Provis_SDouble_2_4_lbl")
            End Get
        End Property
        Public Shared ReadOnly Property info_label() As String
            Get
                Return Resources.GetString("Provis_info_label")
            End Get
        End Property
        Public Shared ReadOnly Property donot_html() As String
            Get
                Return Resources.GetString("Provis_donot_html")
            End Get
        End Property
        Public Shared ReadOnly Property donotPPPPPPPP_html() As String
            Get
                Return Resources.GetString("Provis_donotPPPPPPPP_html")
            End Get
        End Property
        Public Shared ReadOnly Property donotPPPPPPPPPPP_html() As String
            Get
                Return Resources.GetString("Provis_donotPPPPPPPPPPP_html")
            End Get
        End Property
        Public Shared ReadOnly Property donotPP_html() As String
            Get
                Return Resources.GetString("Provis_donotPP_html")
            End Get
        End Property
        Public Shared ReadOnly Property donotP_html() As String
            Get
                Return Resources.GetString("Provis_donotP_html")
            End Get
        End Property
        Public Shared ReadOnly Property dannnnnnn_html() As String
            Get
                Return Resources.GetString("Provis_dannnnnnn_html")
            End Get
        End Property
        Public Shared ReadOnly Property donottttt_html() As String
            Get
                Return Resources.GetString("Provis_donottttt_html")
            End Get
        End Property
        Public Shared ReadOnly Property dodtt_html() As String
            Get
                Return Resources.GetString("Provis_dodtt_html")
            End Get
        End Property
    End Class
End Namespace
