' Named constant classes and small helpers that the model's files reach by name.
' Values are worked out from the names and from what the callers do with them.
Imports System.Windows.Media.Media3D

''' <summary>
''' Labels, formats and words used to fill connection records and to pick member families for the
''' Syleza host.
''' </summary>
Public NotInheritable Class SylezaHelper
    Public Const LBL_DASH As String = ""
    Public Const LBL_SEPARATOR As String = ";"
    Public Const LBL_ONE_C As String = "1"
    Public Const LBL_TWO_C As String = "2"
    Public Const LBL_EIGHT_C As String = "8"
    Public Const LBL_SEE As String = "See"
    Public Const LBL_5mm As String = "5mm"
    Public Const LBL_5mm_QU As String = "5mm"
    Public Const LBL_CLAMP As String = "Clamp"
    Public Const LBL_NOT_AVAIL As String = "N/A"
    Public Const LBL_NUMBER_NUMBER As String = "#"
    Public Const LBL_UNI_MKGSL As String = "UNI"
    Public Const FORMAT_DECIMAL_SIMPLE As String = "0.##"
    Public Const FORMAT_INT_1 As String = "{0:0}"
    Public Const LANG_LMT2_1 As String = "L{0:0.##}x{1:0.##}"
    Public Const LANG_LMT2_2 As String = "L{0:0.##}x{1:0.##}x{2:0.##}"
    Public Const PROP_SYLEZA_MARK_NO As String = "SylezaMarkNo"
    Public Const WORDS_TO_DETECT_BRACE As String = "Brace"
    Public Const WORDS_TO_DETECT_BRACEGUSSET As String = "BraceGusset"
    Public Const WORDS_TO_DETECT_SPLICE As String = "Splice"
    Public Const WORDS_TO_ASSIGN_BOLT_DIAMETER As String = "M"
    Public Const WORDS_TO_ASSIGN_BOLT_GAUGE As String = "0"
    Public Const WORDS_TO_ASSIGN_GENERAL As String = "0"
    Public Const WORDS_TO_ASSIGN_BEAM As String = "Beam"
    Public Const WORDS_TO_ASSIGN_RECTANGULAR_PLATE As String = "0"
    Public Const PRE_TO_GDM_BRACEGUSSET As String = "0"
    Public Const INNER_BRACE As String = "IB"
    Public Const MIDDLE_BRACE As String = "MB"
    Public Const OUTER_BRACE As String = "OB"
    Public Const SIDE_BRACE As String = "SB"
    Public Const FACADE_BRACE As String = "FB"
    Public Const CHEVRON_BRACE As String = "CB"
    Public Const CW_BRACE_CONTAINED As String = "CW"
    Public Const CLAMP As String = "CL"
    Public Const BEAM As String = "BM"
    Public Const I_PROFILE_56 As String = "I56"
    Public Const DIRECTION_HORIZONTAL As String = "H"
    Public Const DIRECTION_VERTICAL As String = "V"
    Public Const EN_140 As String = "4"
    Public Const EN_160 As String = "6"
    Public Const EN_100250_175CT As String = "2"
    Public Const EN_200430_350CT As String = "1"
    Public Const EN_OTHERS As String = "9"
End Class

''' <summary>
''' Names and directions of specialised panels, and the empty name of a node that has none.
''' </summary>
Public NotInheritable Class SpecializedPanels
    Public Const NotAvailable As String = ""
    Public Const name As String = "Name"
    Public Const BodyDirection As String = "XY"
    Public Const LegDirection As String = "L"
    Public Const FrameColumn As String = "FC"
    Public Const TowerColumn As String = "TC"
    Public Const TopBarName As String = "TB"
    Public Const BottomBarName As String = "BB"
End Class

''' <summary>
''' One-letter symmetry markers that end the PLS names of mirrored nodes.
''' </summary>
Public NotInheritable Class Pat_Symmetry
    Public Const LeftRightSym As String = "L"
    Public Const TopBottomSym As String = "T"
    Public Const FrontBackSym As String = "F"
    Public Const OverallSym As String = "O"
End Class

''' <summary>
''' Parts of node names and the messages of node name parsing.
''' </summary>
Public NotInheritable Class Nodes
    Public Const GhostPrefix As String = "G"
    Public Const ToeSuffix As String = "T"
    Public Const AntiSlipSuffix As String = "A"
    Public Const HipSuffix As String = "H"
    Public Const CenterSuffix As String = "C"
    Public Const FrameworkSuffix As String = "F"
    Public Const PrismSuffix As String = "P"
    Public Const NodeIdParameterName As String = "NodeId"
    Public Const NodeSuffixParameterName As String = "NodeSuffix"
    Public Const NodeNameParameterName As String = "NodeName"
    Public Const NodeSuffixInvalidMessage As String = "The node suffix is not valid."
    Public Const NodeNameRequiredMessage As String = "A node name is required."
    Public Const NodeNameNotOrdinaryMessage As String = "Node name {0} is not an ordinary node name."
End Class

''' <summary>
''' Name a point has when it belongs to no node.
''' </summary>
Public NotInheritable Class ProNode1
    Public Const NoName As String = ""
End Class

''' <summary>
''' Point name and member class names of the geometry parameters.
''' </summary>
Public NotInheritable Class Params
    Public Const Delimiter As String = ""
    Public Const Diagonal_Name As String = "D"
    Public Const Leg_Name As String = "L"
End Class

''' <summary>
''' Member number and class markers read while shaping members.
''' </summary>
Public NotInheritable Class Members
    Public Const CoordinateSystem As String = ""
    Public Const arm As String = "ARM"
    Public Const Width As String = "Width"
    Public Const D As String = ""
    Public Const ef As String = ""
    Public Const s As String = ""
End Class

Public NotInheritable Class MainClass
    Public Const MB As String = "MB"
    Public Const HB As String = "HB"
End Class

Public NotInheritable Class Pat_Member_MemberClass
    Public Const MemberClass_Arm As String = "ARM"
    Public Const MemberClass_Brace As String = "B"
End Class

Public NotInheritable Class Pat_PanelsType
    Public Const Body As String = "Body"
    Public Const Roof As String = "Roof"
End Class

Public NotInheritable Class BLL_Constru_No
    Public Const No_Surface As String = ""
End Class

Public NotInheritable Class IFCModelSurfaceType
    Public Const Flange As String = "Flange"
End Class

''' <summary>
''' Surface, direction and panel markers that decide how a member is oriented.
''' </summary>
Public NotInheritable Class Pat_IFC_Member_MemOrientation
    Public Const Transverse As String = "Transverse"
    Public Const Broken As String = "Broken"
    Public Const Horizontal As String = "H"
    Public Const Diagonal As String = "D"
    Public Const Drag As String = "Drag"
    Public Const LocalPoint As String = ""
End Class

''' <summary>
''' Side of a member that its flange symmetry refers to.
''' </summary>
Public NotInheritable Class MemberSymmetrySide
    Public Const Left As String = "Left"
    Public Const Right As String = "Right"
    Public Const Top As String = "Top"
    Public Const Bottom As String = "Bottom"
End Class

Public Enum IFCMemberEnd
    MStart
    MEnd
End Enum

Public NotInheritable Class BuildingBlock_Operations
    Public NotInheritable Class BuildingType
        Public Const LegMember As String = "L"
    End Class
End Class

''' <summary>
''' Node names that a view's three points map to, in order.
''' </summary>
Public NotInheritable Class NodeMapping
    Public ReadOnly Property NodeNames As IReadOnlyList(Of String)

    Private Sub New(ByVal names As String())
        NodeNames = Array.AsReadOnly(If(names, New String() {}))
    End Sub

    Public Shared Function Create(ByVal ParamArray names As String()) As NodeMapping
        Return New NodeMapping(names)
    End Function
End Class

Partial Public Class Pat_View
    Public Property Point1Mapping As NodeMapping
    Public Property Point2Mapping As NodeMapping
    Public Property Point3Mapping As NodeMapping

    Public Sub SetMapping(ByVal _Point1 As NodeMapping, ByVal _Point2 As NodeMapping, ByVal _Point3 As NodeMapping)
        Point1Mapping = _Point1
        Point2Mapping = _Point2
        Point3Mapping = _Point3
    End Sub

    ''' <summary>
    ''' Plane coefficients a, b, c and d (a*x + b*y + c*z = d) of the view.
    ''' </summary>
    Public ReadOnly Property Point1X As Decimal
        Get
            CalculateConstants()
            Return CDec(a)
        End Get
    End Property
    Public ReadOnly Property Point1Y As Decimal
        Get
            CalculateConstants()
            Return CDec(b)
        End Get
    End Property
    Public ReadOnly Property Point1Z As Decimal
        Get
            CalculateConstants()
            Return CDec(c)
        End Get
    End Property
    Public ReadOnly Property Point1B As Decimal
        Get
            CalculateConstants()
            Return CDec(d)
        End Get
    End Property
End Class

''' <summary>
''' Command line markers of the Syleza start: the application folder follows cPath, the language
''' follows cNewJob.
''' </summary>
Public Module SylezaStartArguments
    Public Const cPath As String = "-path"
    Public Const cNewJob As String = "-newjob"
End Module
