' The readable text modules that the windows read by name. Their values are plain text.
Namespace PatGen.Properties
''' <summary>Captions and labels of the member details and member dialogs (also read by XAML x:Static).</summary>
Public NotInheritable Class TextInfo
    Public Const Common_ApplyReorder As String = "Apply order"
    Public Const Common_AutoArrange As String = "Auto arrange"
    Public Const Common_CancelReorder As String = "Cancel"
    Public Const Common_Class As String = "Class"
    Public Const Common_Close As String = "Close"
    Public Const Common_DesignType As String = "Design type"
    Public Const Common_Error As String = "Error"
    Public Const Common_Group As String = "Group"
    Public Const Common_Member As String = "Member"
    Public Const Common_ReorderGroups As String = "Reorder groups"
    Public Const Common_Symmetry As String = "Symmetry"
    Public Const CreateMembers_Node1 As String = "Node 1"
    Public Const CreateMembers_Node2 As String = "Node 2"
    Public Const CreateMembers_UtilityNode1 As String = "Utility node 1"
    Public Const CreateMembers_UtilityNode2 As String = "Utility node 2"
    Public Const InputTable_ElementEffectiveLength As String = "Effective length"
    Public Const InputTable_Surface As String = "Surface"
    Public Const MemberAllocation_Lfac As String = "L factor"
    Public Const MemberAllocation_Rmin As String = "Rmin"
    Public Const MemberAllocation_XAxis As String = "X axis"
    Public Const MemberAllocation_ZAxis As String = "Z axis"
    Public Const SuggestWelding_SuggestWeldWin_Method As String = "Method"
    Public Const N_A As String = "n/a"
    Public Const VisibleMembers_VisibleState As String = "Visible"
    Public Const VisibleMembers_HiddenState As String = "Hidden"
    Public Const WinMemberDetails_Title As String = "Member details - "
End Class
End Namespace

Namespace PatGen
''' <summary>Names and tags of the selection overlay models in the 3D view.</summary>
Friend Module HelperTexts
    ''' <summary>The one-character table entry that starts the names of the member models (MainPWindow).</summary>
    Public ReadOnly MemberPrefix As String = App.Text.StringTable.GetString440()
    Public Const NodeFPrefix As String = "F"
    Public Const GhostNodePrefix As String = "GhostNode_"
    Public Const GhostNodeTag As String = "GhostNode"
    Public Const SelectedNodePrefix As String = "SelNode_"
    Public Const SelectedNodeTag As String = "SelectedNode"
    ''' <summary>The one-character table entry that starts the names of the node models (MainPWindow).</summary>
    Public ReadOnly SelectedGhostNodePrefix As String = App.Text.StringTable.GetString437()
    Public Const SelectedGhostNodeTag As String = "SelectedGhostNode"
    Public Const SelectedMemberPrefix As String = "SelMember_"
    Public Const SelectedMemberTag As String = "SelectedMember"
    Public Const SelectedMemNamePrefix As String = "SelMember_"
    Public Const SelectedGhostMemberNamePrefix As String = "SelGhostMember_"
    Public Const SelectedGhostMemberTag As String = "SelectedGhostMember"
    Public Const StartShearSuffix As String = "_SS"
    Public Const EndShearSuffix As String = "_ES"
    Public Const EndTorsionSuffix As String = "_ET"
End Module

''' <summary>Headers, key tips and icon resource keys of the Create Nodes split button.</summary>
Friend NotInheritable Class ResourceHeaders
    Friend NotInheritable Class CreateNode
        Public Shared ReadOnly CreateIntermediate As String = App.Text.StringTable.GetString591()
        Public Shared ReadOnly CreateCross As String = App.Text.StringTable.GetString588()
        Public Shared ReadOnly CreateXRef As String = App.Text.StringTable.GetString600()
        Public Const CreatedIntermediate As String = "Create intermediate node"
        Public Const CreatedCross As String = "Create cross node"
        Public Const CreatedXref As String = "Create X reference node"
        Public Const CreateIntermediateIcon As String = "IconCreateIntermediate"
        Public Const CreateCrossIcon As String = "IconCreateCross"
        Public Const CreateXRefIcon As String = "IconCreateXRef"
        Public Const IntermediateKeyTip As String = "I"
        Public Const CrossKeyTip As String = "C"
        Public Const XRefKeyTip As String = "X"
    End Class
End Class

Friend Module ErrorTexts
    Public Const ErrorSelectingObjectByMouse As String = "Error while selecting an object with the mouse: "
    Public Const ErrorCancelingObjectSelection As String = "Error while cancelling the object selection: "
End Module

Friend NotInheritable Class General_Data
    Public Const MessageTitleCaption As String = "PatGen"
    ''' <summary>The design type that the by-class colouring shows in green.</summary>
    Public Const Design As String = "Design"
    Friend NotInheritable Class ModelColoring
        Public Shared ReadOnly ByClass As String = App.Text.StringTable.GetString418()
    End Class
End Class

Friend Module AppMessage
    Public Const MsgTitle As String = "Dimensions"
    Public Const MandatoryValues As String = "Please fill in all mandatory values."
    Public Const BodySlopeNodeError As String = "The body slope node is not valid."
    Public Const BodySlopeNodeGhostError As String = "The body slope node must not be a ghost node."
    Public Const InvalidDimensions As String = "The dimensions are not valid. Do you want to correct them?"
End Module

''' <summary>The effective-length dialog's texts, looked up by key.</summary>
Friend NotInheritable Class UcLanguage
    Private Shared ReadOnly Texts As New Dictionary(Of String, String) From {
        {"CMN_EmptyString", ""},
        {"CMN_Rx", "Rx"},
        {"CMN_Ry", "Ry"},
        {"CMN_Rmin", "Rmin"},
        {"CMN_sIndividual", "Individual"},
        {"EPP_sFCTRDef", "Default factors"},
        {"EPP_sFCTRDef20", "Default factors 2.0"},
        {"EPP_sHlpAskWE", "Factors"},
        {"EPP_sHlpTextWE", "Enter the effective length factors Rx, Ry and Rmin."},
        {"EPP_sHlpAskLen", "Lengths"},
        {"EPP_sHlpTextLen", "Enter the effective lengths Rx, Ry and Rmin."},
        {"EPP_sPreDefHlpAsk", "Predefined"},
        {"EPP_sPreDefHlpText", "Choose one of the predefined effective length settings."},
        {"EPP_sPreDefError", "Please choose a predefined setting."},
        {"EPP_sLenOverlap", " overlaps another length."},
        {"MDL_tDiv", "Member "},
        {"MDL_cBendQrSt", "Bending (cross-section steel)"},
        {"MDL_cBendDyn", "Bending (dynamic)"},
        {"MDL_cLenDef", "Default length"},
        {"MDL_cLenLt8", "Length < 8"},
        {"MDL_cBendSt52", "Bending (St52)"},
        {"MDL_sBendQrStFactor", "0.9"},
        {"MDL_sBendDynFactor", "0.8"}
    }

    ''' <summary>The text for the key; an unknown key gives the key itself.</summary>
    Friend Shared Function GetString(key As String) As String
        Dim text As String = Nothing
        Return If(Texts.TryGetValue(key, text), text, key)
    End Function
End Class
End Namespace
