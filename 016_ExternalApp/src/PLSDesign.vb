' The readable constants of the PLS files that CreatePLS writes and reads back.

''' <summary>Text pieces of the tower (.tow) file, the LCG/LCA files and the member records.</summary>
Public NotInheritable Class PLSDesign
    Public Const EmptyString As String = ""
    Public Const EmptyIntString As String = "0"
    Public Const WhiteSpace As String = " "
    Public Const SingleQuote As String = "'"
    Public Const EndString As String = "=END"
    Public Const FirstTitle As String = "1"
    ''' <summary>Follows the record count of a member block.</summary>
    Public Const TitleSetEndString As String = " =MEMBERS"
    ''' <summary>Closes the quoted label fields of a group row.</summary>
    Public Const GroupTitleSetEndString As String = "' "
    Public Const LoadingCaseHeader As String = "=LOADING CASE"
    Public Const LoadingCaseEndString As String = "=END LOADING CASE"
    ''' <summary>Angle-member status (column 28) of the members of the common diaphragm.</summary>
    Public Const MemberStatusDiaphragm As String = "Diaphragm"
    ''' <summary>Third line of an LCG file written in a layout with version: "Version v4".</summary>
    Public Const VersionNote As String = "Version"
    ' Node symmetry codes and the suffixes of the mirrored node names.
    Public Const NodeSymm_LeftA As String = "A"
    Public Const NodeSymm_LeftL As String = "L"
    Public Const NodeSymm_LeftAL As String = "AL"
    Public Const NodeLabel As String = "X"
    Public Const NodeLabelLR As String = "Y"
    Public Const NodeLabelNoteLabel As String = "XY"
    ' Names of the common nodes of levels 0 to 3.
    Public Const NodeLabel0 As String = "C0"
    Public Const NodeLabel1 As String = "C1"
    Public Const NodeLabel2 As String = "C2"
    Public Const NodeLabel3 As String = "C3"
    ' Defaults of the three tension/shear fields of a group row.
    Public Const TSNilString As String = "0"
    Public Const TS45String As String = "0"
    Public Const TS90String As String = "0"
    ' The LCG file written when none exists beside the output.
    Public Const NoTower_LCTitle As String = "=LOAD CASE GROUPS"
    Public Const NoTower_LCTitleNote As String = "{0} {1} {2} {3} {4} {5}"
    Public Const NoTower_LCTitleNote2 As String = "{0} {1}"
    Public Const NoTower_LCTitleNote3 As String = "0"
    Public Const NoTower_LCTitleNote4 As String = "=END"
    ' The LCA file written when there is no loading-combination file to copy.
    Public Const NoLoadingCombinations As String = "=LOADING COMBINATIONS"
    Public Const NoLoadingCombinationsHeader As String = "0 loading combinations"
    Public Const NoLoadingCombinationsEnd As String = "=END LOADING COMBINATIONS"
    Public Const NoLoadingCombinationsPLSGin As String = "=PLS GIN"
    Public Const NoLoadingCombinationsPLSGin1 As String = "0"
    Public Const NoLoadingCombinationsPLSGin2 As String = "=END PLS GIN"

    ''' <summary>Topology line of a member: label, start node, end node, bolt type.</summary>
    Public NotInheritable Class Member_GTOP
        Public Const AngleGTOP As String = "{0} {1} {2} {3} {4} {5} {6}"
    End Class
    ''' <summary>Group and section line: both quoted, one space apart.</summary>
    Public NotInheritable Class Member_GID
        Public Const AngleGID As String = "'{0}' '{1}'"
    End Class
    ''' <summary>Symmetry, eccentricity, restraint, RLX, RLY, RLZ.</summary>
    Public NotInheritable Class Member_GWPDC
        Public Const AngleGWPDC As String = "{0} {1} {2} {3} {4} {5}"
        ''' <summary>Symmetry written when the member row has none.</summary>
        Public Const LSymm As String = "N"
    End Class
    ''' <summary>Bolt count, hole count, shear planes, connected leg.</summary>
    Public NotInheritable Class Member_GCCL
        Public Const AngleGCLL As String = "{0} {1} {2} {3}"
        ''' <summary>Connected leg written when the member row has none.</summary>
        Public Const LConnLeg As String = "L"
    End Class
    ''' <summary>Closing line of a member record.</summary>
    Public NotInheritable Class Member_GEnd
        Public Const End1 As String = "=END MEMBER"
    End Class
End Class

''' <summary>File names, extensions and folders of the PLS export.</summary>
Friend Module modPLSConstants
    Public Const CommonTowName As String = "Tower_Legs.tow"
    Public Const CommonTowPath As String = "Tower_Legs"
    Public Const RedundantCheckMethod As String = ""
    Public Const RedundantConnectedForce As String = ""
    Public Const Dir_User As String = "User"
    Public Const Dir_Revit As String = "Revit"
    Public Const Dir_Underscore As String = "_"
    Public Const LegsFile_Extn As String = "_Legs.tow"
    Public Const TowFile_Extn As String = ".tow"
    Public Const LcgFile_Extn As String = ".lcg"
    Public Const LcaFile_Extn As String = ".lca"
    Public Const AngFile_Extn As String = ".ang"
    Public Const PostProcFile_Extn As String = ".pst"
    Public Const SmpFile_Extn As String = ".smp"
    Public Const BltFile_Extn As String = ".blt"
    Public Const CabFile_Extn As String = ".cab"
    Public Const InlFile_Extn As String = ".inl"
    Public Const EqpFile_Extn As String = ".eqp"
    Public Const CanFile_Extn As String = ".can"
End Module
