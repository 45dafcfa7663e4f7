Imports ClosedXML.Excel
Imports BelneRex_Core

Namespace Global.App

''' <summary>
''' The run options of the output program and the counters and lists that carry from one tower
''' combination to the next.
''' The options that Geometry.Main reads are taken from it; ReadArgs takes those that BelneRex
''' passes after the first thirteen arguments, the rest start off.
''' </summary>
Public NotInheritable Class ExportOptions

    ' ---- Output files requested by BelneRex (arguments 13 to 17) ----
    ''' <summary>Argument 13, the 2D drawing script: the drawing (split) file of GenerateReportFiles.</summary>
    Public Shared FoldSplit As Boolean
    ''' <summary>Argument 14, the 3D script: the member file of GenerateReportFiles.</summary>
    Public Shared FoldStress As Boolean
    ''' <summary>Argument 17: a .tow file for every tower combination, not only the first.</summary>
    Public Shared OV As Boolean

    ' ---- Options of the tower output ----
    Public Shared ReadOnly Property WithoutRed As Boolean
        Get
            Return Geometry.WithoutRed
        End Get
    End Property
    Public Shared OP As Boolean
    Public Shared OS As Boolean
    Public Shared ANGLMODELN As Boolean
    Public Shared ShowKL_R As Boolean
    Public Shared OptMClassKLR As Boolean
    Public Shared SkipExcludedClass As Boolean
    Public Shared ResizeBOM As Boolean
    Public Shared CBProp As Boolean
    Public Shared UseUIClearances As Boolean
    Public Shared ReadOnly Property DrawOptiTowerNodes As Boolean
        Get
            Return Geometry.CreateCommonNode
        End Get
    End Property
    Public Shared show_ExtensionBased_Ang_Grp_Name As Boolean
    Public Shared ReadOnly Property show_Ang_Grp_second_sheet As Boolean
        Get
            Return Geometry.IncludeUniqueAngleGroups
        End Get
    End Property
    Public Shared ReadOnly Property show_reorder_Ang_Grp As Boolean
        Get
            Return Geometry.SortAngleGroups
        End Get
    End Property

    ''' <summary>The number of tower combinations of the run: with one, every run writes its .tow file.</summary>
    Public Shared ReadOnly Property TowerCombCount As Integer
        Get
            Return Geometry.GlobalTowerCombCount
        End Get
    End Property
    ''' <summary>The last combination: it sorts the second angle sheet and rewrites the first .tow's angle groups.</summary>
    Public Shared ReadOnly Property SecondTowerCombID As Integer
        Get
            Return Geometry.GlobalTowerCombCount
        End Get
    End Property
    Public Shared ReadOnly Property AngleInfoWSSecond As IXLWorksheet
        Get
            Return Geometry.TC1_AnglesDB
        End Get
    End Property

    ' ---- Counters and lists shared by the tower combinations of one run ----
    Public Shared OverLappingPanel As Integer
    Public Shared FacePointNodeCount As Integer
    Public Shared PrimAuxNodesCount As Integer
    Public Shared CrossGirderNodeCount As Integer
    Public Shared BodySlopeNodeCount As Integer
    Public Shared UniquePatterns As New List(Of Slope)
    Public Shared ExtnAnglesData As New List(Of Slope)
    Public Shared ExtnPanelsBySlope As New Dictionary(Of String, List(Of Panel))
    Public Shared ExtensionPanels As New Dictionary(Of String, List(Of Panel))
    Public Shared ExtnRegnNewIDTypesDict As New Dictionary(Of String, Integer)
    Public Shared TowerRegionExtnRowNos As New Dictionary(Of String, Integer)
    Public Shared ExtensionMemberCounts As New Dictionary(Of String, Integer)
    Public Shared ExtensionGroupCounts1 As New Dictionary(Of String, Integer)
    Public Shared ExtensionGroupCounts2 As New Dictionary(Of String, Integer)
    Public Shared ExtensionGroupCounts3 As New Dictionary(Of String, Integer)
    Public Shared OI As New Dictionary(Of String, Integer)
    Public Shared dictMatSec As New Dictionary(Of String, String)

    ''' <summary>
    ''' Reads arguments 13 to 17 (2D script, 3D script, 2D DXF, 3D DXF, individual .tow files) where
    ''' they are given. The DXF files (15, 16) are not written by this program.
    ''' </summary>
    Public Shared Sub ReadArgs(ByVal args As String())
        If args.Length > 13 Then FoldSplit = CBool(args(13))
        If args.Length > 14 Then FoldStress = CBool(args(14))
        If args.Length > 17 Then OV = CBool(args(17))
    End Sub
End Class

End Namespace
