' Models one tower member for both geometry and the UI: it extends Pat_Member and raises
' PropertyChanged so bound views follow changes to coordinates, flange settings, offsets and the
' design group. The detailed constructor copies the base member and fills the flange-direction
' choices. It then takes slope reference vectors from the outer structure, mirrored for some
' member numbers and directions, and decides IsReverseFlange from the order of the endpoints. That
' flag chooses which endpoint becomes the slope change point that UpdateLegMemberDirVector
' measures from. ApplyHipOffsets finds the connected segment at each end, projects and resolves
' both endpoints, and writes them back before SyncMemberFromEndpoints runs.
Imports System.Windows.Media.Media3D
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices
Imports AlreTor.hd
Imports AlreTor.Pat_Math
Partial Public Class Pat_IFC_Member
    Inherits Pat_Member
    Implements IDisposable, INotifyPropertyChanged

    ''' <summary>
    ''' Raised by OnPropertyChanged; every notifying setter in this class goes through it.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public OrientationV As Vector3D
    Public MergeContinuos As Boolean
    Public IsAuxilaryArm As Boolean
    ''' <summary>
    ''' Set by the constructor from endpoint order; when True the slope change point is the start
    ''' and the leg direction is measured from it towards the end.
    ''' </summary>
    Public IsReverseFlange As Boolean = False
    Public OffsetMem As Pat_IFC_Member
    Public CommonArmBotMem As Pat_IFC_Member
    ''' <summary>
    ''' The constructor clears this for members of class _DO.
    ''' </summary>
    Public CanReAssignSlopeAngle As Boolean = True
    Public DefaultFlangeDirection As Flange
    Public DefaultBoltDia As String, DefaultBoltCount As Integer
    Public AppliedThicknessOffset, AppliedStartThicknessOffset, AppliedEndThicknessOffset As Decimal
    Public AppliedStartVerticalOffset, AppliedEndVerticalOffset As Decimal
    Public IsStartSideBend, IsEndSideBend As Boolean
    Public PanelID As String
    Public Material As String
    Public FlangeSymmetrySide As Object = _A
    ''' <summary>
    ''' Filled by the constructor with the start coordinates when IsReverseFlange is True, otherwise
    ''' with the end coordinates; read by UpdateLegMemberDirVector.
    ''' </summary>
    Public SlopeChangeX, SlopeChangeY, SlopeChangeZ As Double
    Public IsLegSlopeChange As Boolean = False
    Public IFCSegments As New List(Of IFCMemberSegment)
    Public MergeContMemNum As String
    Public CrossMemNum As String
    ''' <summary>
    ''' Copied from the outer structure in the constructor. L vectors are mirrored in Y for "C"
    ''' members in the ZY directions, and T vectors in X for "B" members along _Global_Z.
    ''' </summary>
    Public T_OrthoVector, T_PlaneVector, L_OrthoVector As Vector3D
    Public L_PlaneVector, SlopeRefPoint, SurfacePlaneNormal, Slope_PlaneVector As Vector3D

    ' ── Pat_IFC_Member private backing fields ─────────────────────────────────
    Private ASV As New List(Of Vector3D)
    Private ASV2 As New List(Of Vector3D)
    Private ASL1L2L3ComputationAllowed As Boolean
    ''' <summary>
    ''' When not Nothing, ApplyHipOffsets starts from this point instead of the current
    ''' StartX/StartY/StartZ; AS_EndPoint plays the same role for the end.
    ''' </summary>
    Private AS_StartPoint As Point3
    Private AS_EndPoint As Point3
    Private AFC As List(Of Integer)
    Private IFCSegmentsCopyWires As List(Of IFCMemberSegment)
    Private AFD As List(Of Integer)
    Private IFCSegmentsCopyMem As List(Of IFCMemberSegment)
    Private SegmentsPoint As List(Of Point3)
    Private OffsetMemberParent As Pat_IFC_Member
    Private OffsetMemberValue As Decimal
    Private CommonArmBotMemberValue As Decimal
    Private CommonArmBotMemberParent As Pat_IFC_Member
    Private LinkedMemberParent As Pat_IFC_Member

    Public PG_StartNode As Pat_Node
    Public PG_EndNode As Pat_Node
    Public ASX As Decimal, ASY As Decimal, ASZ As Decimal, AEX As Decimal, AEY As Decimal, AEZ As Decimal
    ''' <summary>
    ''' Backing field of FlangeDirection.
    ''' </summary>
    Private ASF As Pat_IFC_Member.Flange
    Private _DesignGroupData As DesignGroup
    Public PrimStartConnBeamID As IFCMemConnect
    Public PrimEndConnBeamID As IFCMemConnect
    Public SecStartConnBeamIDs As List(Of IFCMemConnect)
    Public SecEndConnBeamIDs As List(Of IFCMemConnect)
    Public Already_Start_CommonPoint_Offset_Included As Boolean
    Public Already_End_CommonPoint_Offset_Included As Boolean
    Public Already_Start_Used_In_2BraceConnection As Boolean
    Public Already_End_Used_In_2BraceConnection As Boolean
    Private _StartBraceOffsetApplied, _EndBraceOffsetApplied As Boolean
    Private _StartBraceWorkingPoint As Point3
    Private _EndBraceWorkingPoint As Point3
    Private _StartBraceOffset As Decimal
    Private _EndBraceOffset As Decimal
    Public StartBraceCommonWorkingPoint As Point3
    Public EndBraceCommonWorkingPoint As Point3
    Public Already_Used_In_TipConnection As Boolean
    Public TeklaBeamObj As Tekla.Structures.Model.Part
    Public TeklaFlangePosition As Tekla.Structures.Model.Position
    Public IsColumn As Boolean
    Public ConnectionIdentifiers As New ArrayList
    ''' <summary>
    ''' Backing field of Member_DirVector; its setter also keeps Member_Dir_UnitVector in step.
    ''' </summary>
    Private _Member_DirVector As Vector3D
    Public Member_Dir_UnitVector As Vector3D
    ''' <summary>
    ''' The four connected-flange values are reset at the start of ApplyHipOffsets and then replaced
    ''' by the resolved flange angle and name of each end.
    ''' </summary>
    Public StartConnectedFlangeAngle_UDA As Decimal = -1
    Public EndConnectedFlangeAngle_UDA As Decimal = -1
    Public StartConnectedFlangeName_UDA As Object = _A
    Public EndConnectedFlangeName_UDA As Object = _A
    Private _Name As String
    Private _MClass As String
    Private _MemberNum As String
    Private _UI_FlangeDirection As String
    Private _UI_AngleSection As String
    Private _UI_StartThicknessOffset As Decimal
    Private _UI_EndThicknessOffset As Decimal
    Private _UI_AxisStartOffset As Decimal
    Private _UI_AxisEndOffset As Decimal
    ''' <summary>
    ''' All four auto flags start True, so the constructor's assignments of True to the aggregate
    ''' properties raise no per-side notifications.
    ''' </summary>
    Private _IsAutoStartThicknessOffsetEnabled As Boolean = True
    Private _IsAutoEndThicknessOffsetEnabled As Boolean = True
    Private _IsAutoAxisStartOffsetEnabled As Boolean = True
    Private _IsAutoAxisEndOffsetEnabled As Boolean = True
    Private _IsBackmarkEnabled As Boolean
    Private _IsFlangeABSwapped As Boolean
    Private _IsHorizontalFlangeDown As Boolean
    Private _IsHiddenInViewer As Boolean
    Private _StartX As Decimal
    Private _StartY As Decimal
    Private _StartZ As Decimal
    Private _EndZ As Decimal
    Private _EndY As Decimal
    Private _EndX As Decimal
    Private _IsHorizontalFlangeDownUserDefined As Boolean
    Private Const GeometryTolerance As Double = 0.001
    Private Const ZeroTolerance As Double = 0.000000000001
    Private Const MaxTraversalNodes As Integer = 257
    Private Const MaxTraversalDepth As Integer = 64
    Private _TraversalCounter As Integer
    Private _TraversalKey As String = _A

#Region "Predecessor State"

    Public IFCOrderedPath As New List(Of IFCMemberSegmentTraversal)
    Public IFCConnectionAnchors As New List(Of IFCMemberConnectionAnchor)
    Public TopologyNodeID As String
    Public TopologySymmetryGroupID As String
    Public TopologySymmetryLane As String
    Public TopologySourceMemberIDs As New List(Of String)
    Public HasUserTopologyPath As Boolean

    Private _State As A.a
    Private _EndStartDowncomerCommonConnection As IFCMemConnect
    Private _EndEndDowncomerCommonConnection As IFCMemConnect
    Private _AdditionalStartMemberOffset As Nullable(Of Decimal)
    Private _AdditionalEndMemberOffset As Nullable(Of Decimal)
    Private _PlanOutOfPlaneAngle As Pat_IFC_Member.VerticalAngleSense
    Private _HipAnchorOutOfPlaneAngle As Pat_IFC_Member.VerticalAngleSense
    Private _UpdateId As String = _A
    Private _HiddenMemberNum As New HashSet(Of Pat_IFC_Member)
    Private _MembersToSelectAfterAddition As New HashSet(Of Pat_IFC_Member)

    ''' <summary>
    ''' Ranks member class keys with decimals: the column key gets 1D, the rest 3.1D to 7D. The
    ''' three entries at 3.1, 3.2 and 3.3 sort between each other and before the 4D entry.
    ''' </summary>
    Public Shared ReadOnly _MClassConnectionOrder As New Dictionary(Of String, Decimal) From {
        {_MClassTypeKey_Column, 1D},
        {hd.ij.at(), 3.1D},
        {_DO, 3.2D},
        {hd.ij.aS(), 3.3D},
        {_AR, 4D},
        {hd.ij.ax(), 5D},
        {hd.ij.Ei(), 6D},
        {hd.ij.BA(), 7D}}

    Private Const MaxOffsetLimit As Decimal = 50D
#End Region

    ''' <summary>
    ''' CallerMemberName fills the name when it is omitted, but the setters pass NameOf explicitly
    ''' so one setter can also notify a dependent property.
    ''' </summary>
    Private Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' The only call is GC.SuppressFinalize; nothing is released here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

#Region "Member Matrix UI Properties INotifyPropertyChanged"

    ''' <summary>
    ''' Like the other five coordinate properties, this notifies on every set, even when the value
    ''' is unchanged.
    ''' </summary>
    Public Property StartX As Decimal
        Get
            Return _StartX
        End Get
        Set(value As Decimal)
            _StartX = value
            OnPropertyChanged(NameOf(StartX))
        End Set
    End Property

    Public Property StartY As Decimal
        Get
            Return _StartY
        End Get
        Set(value As Decimal)
            _StartY = value
            OnPropertyChanged(NameOf(StartY))
        End Set
    End Property

    Public Property StartZ As Decimal
        Get
            Return _StartZ
        End Get
        Set(value As Decimal)
            _StartZ = value
            OnPropertyChanged(NameOf(StartZ))
        End Set
    End Property

    Public Property EndX As Decimal
        Get
            Return _EndX
        End Get
        Set(value As Decimal)
            _EndX = value
            OnPropertyChanged(NameOf(EndX))
        End Set
    End Property

    Public Property EndY As Decimal
        Get
            Return _EndY
        End Get
        Set(value As Decimal)
            _EndY = value
            OnPropertyChanged(NameOf(EndY))
        End Set
    End Property

    Public Property EndZ As Decimal
        Get
            Return _EndZ
        End Get
        Set(value As Decimal)
            _EndZ = value
            OnPropertyChanged(NameOf(EndZ))
        End Set
    End Property

    ''' <summary>
    ''' The enum name is also mirrored into UI_FlangeDirection, so one assignment raises two
    ''' notifications and keeps the display text in step.
    ''' </summary>
    Public Property FlangeDirection As Flange
        Get
            Return ASF
        End Get
        Set(value As Flange)
            ASF = value
            UI_FlangeDirection = FlangeDirection.ToString
            OnPropertyChanged(NameOf(FlangeDirection))
        End Set
    End Property

    Public Property DesignGroupData As DesignGroup
        Get
            Return _DesignGroupData
        End Get
        Set(value As DesignGroup)
            _DesignGroupData = value
            ' The angle text falls back to _A when either the design group or its TGProfile is
            ' Nothing.
            UI_AngleSection = If(_DesignGroupData IsNot Nothing AndAlso _DesignGroupData.TGProfile IsNot Nothing, _DesignGroupData.TGProfile.AngleSize, _A)
            OnPropertyChanged(NameOf(DesignGroupData))
            ' UI_Bolts is computed from the design group, so it has to be notified here as well.
            OnPropertyChanged(NameOf(UI_Bolts))
        End Set
    End Property

    ''' <summary>
    ''' Setting this always refreshes the unit vector. A zero-length vector gives NaN components,
    ''' because Vector3D.Normalize divides by the length.
    ''' </summary>
    Public Property Member_DirVector As Vector3D
        Get
            Return _Member_DirVector
        End Get
        Set(value As Vector3D)
            _Member_DirVector = value
            ' Vector3D is a structure, so the assignment copies and the Normalize on the next line
            ' leaves _Member_DirVector unscaled.
            Member_Dir_UnitVector = _Member_DirVector
            Member_Dir_UnitVector.Normalize()
        End Set
    End Property

    Public Overrides Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
            OnPropertyChanged(NameOf(Name))
        End Set
    End Property

    Public Overrides Property MClass As String
        Get
            Return _MClass
        End Get
        Set(value As String)
            _MClass = value
            OnPropertyChanged(NameOf(MClass))
        End Set
    End Property

    Public Overrides Property MemberNum As String
        Get
            Return _MemberNum
        End Get
        Set(value As String)
            _MemberNum = value
            OnPropertyChanged(NameOf(MemberNum))
        End Set
    End Property

    ''' <summary>
    ''' Read-only view of the PanelID field; assigning PanelID raises no notification for it.
    ''' </summary>
    Public ReadOnly Property UI_PanelID As String
        Get
            Return PanelID
        End Get
    End Property

    ''' <summary>
    ''' Does nothing when there is no design group, because the parameters are stored on that group.
    ''' </summary>
    Public Sub ApplyBoltParameters(_Parameters As BoltParameters)
        If DesignGroupData IsNot Nothing Then
            DesignGroupData.BoltParameters = _Parameters
            OnPropertyChanged(NameOf(UI_Bolts))
        End If
    End Sub

    ''' <summary>
    ''' Joins the bolt label and the bolt count with _EG, leaving out each part whose value is not
    ''' positive. For example, BoltDia 0 with BoltCount 4 yields only the count text followed by
    ''' _GG.
    ''' </summary>
    Public ReadOnly Property UI_Bolts As String
        Get
            If DesignGroupData Is Nothing Then Return _A
            Dim parts As New List(Of String)
            If DesignGroupData.BoltDia > 0 Then parts.Add(DesignGroupData.BoltParameters.Label)
            If DesignGroupData.BoltCount > 0 Then parts.Add(DesignGroupData.BoltCount.ToString & _GG)
            Return String.Join(_EG, parts)
        End Get
    End Property

    Public Property UI_FlangeDirectionList As ObservableCollection(Of String)

    Public Property UI_FlangeDirection As String
        Get
            Return _UI_FlangeDirection
        End Get
        Set(value As String)
            _UI_FlangeDirection = value
            OnPropertyChanged(NameOf(UI_FlangeDirection))
        End Set
    End Property

    Public Property UI_AngleSection As String
        Get
            Return _UI_AngleSection
        End Get
        Set(value As String)
            _UI_AngleSection = value
            OnPropertyChanged(NameOf(UI_AngleSection))
        End Set
    End Property

    ''' <summary>
    ''' True only when both the start and end flags are True. The setter writes both flags, notifies
    ''' only the side that actually changed, then the aggregate. For example, start True and end
    ''' False, set to True: only the end notification and the aggregate fire.
    ''' </summary>
    Public Property IsAutoThicknessOffsetEnabled As Boolean
        Get
            Return _IsAutoStartThicknessOffsetEnabled AndAlso _IsAutoEndThicknessOffsetEnabled
        End Get
        Set(value As Boolean)
            ' Despite its name, bothChanged tracks only the start flag; thisChanged tracks the end
            ' flag.
            Dim bothChanged = (_IsAutoStartThicknessOffsetEnabled <> value)
            Dim thisChanged = (_IsAutoEndThicknessOffsetEnabled <> value)
            If bothChanged OrElse thisChanged Then
                _IsAutoStartThicknessOffsetEnabled = value
                _IsAutoEndThicknessOffsetEnabled = value
                If bothChanged Then OnPropertyChanged(NameOf(IsAutoStartThicknessOffsetEnabled))
                If thisChanged Then OnPropertyChanged(NameOf(IsAutoEndThicknessOffsetEnabled))
                OnPropertyChanged(NameOf(IsAutoThicknessOffsetEnabled))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The aggregate is notified as well, because its getter depends on this flag.
    ''' </summary>
    Public Property IsAutoStartThicknessOffsetEnabled As Boolean
        Get
            Return _IsAutoStartThicknessOffsetEnabled
        End Get
        Set(value As Boolean)
            If _IsAutoStartThicknessOffsetEnabled <> value Then
                _IsAutoStartThicknessOffsetEnabled = value
                OnPropertyChanged(NameOf(IsAutoStartThicknessOffsetEnabled))
                OnPropertyChanged(NameOf(IsAutoThicknessOffsetEnabled))
            End If
        End Set
    End Property

    Public Property IsAutoEndThicknessOffsetEnabled As Boolean
        Get
            Return _IsAutoEndThicknessOffsetEnabled
        End Get
        Set(value As Boolean)
            If _IsAutoEndThicknessOffsetEnabled <> value Then
                _IsAutoEndThicknessOffsetEnabled = value
                OnPropertyChanged(NameOf(IsAutoEndThicknessOffsetEnabled))
                OnPropertyChanged(NameOf(IsAutoThicknessOffsetEnabled))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter combines the two sides through GetCommonOffset. The setter writes both sides and
    ''' notifies only the side whose value differed, followed by the aggregate.
    ''' </summary>
    Public Property UI_ThicknessOffset As Decimal
        Get
            Return Me.GetCommonOffset(_UI_StartThicknessOffset, _UI_EndThicknessOffset)
        End Get
        Set(value As Decimal)
            Dim startChanged = (_UI_StartThicknessOffset <> value)
            Dim endChanged = (_UI_EndThicknessOffset <> value)
            If startChanged OrElse endChanged Then
                _UI_StartThicknessOffset = value
                _UI_EndThicknessOffset = value
                If startChanged Then OnPropertyChanged(NameOf(UI_StartThicknessOffset))
                If endChanged Then OnPropertyChanged(NameOf(UI_EndThicknessOffset))
                OnPropertyChanged(NameOf(UI_ThicknessOffset))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Notifies unconditionally, then the aggregate that depends on it.
    ''' </summary>
    Public Property UI_StartThicknessOffset As Decimal
        Get
            Return _UI_StartThicknessOffset
        End Get
        Set(value As Decimal)
            _UI_StartThicknessOffset = value
            OnPropertyChanged(NameOf(UI_StartThicknessOffset))
            OnPropertyChanged(NameOf(UI_ThicknessOffset))
        End Set
    End Property

    Public Property UI_EndThicknessOffset As Decimal
        Get
            Return _UI_EndThicknessOffset
        End Get
        Set(value As Decimal)
            _UI_EndThicknessOffset = value
            OnPropertyChanged(NameOf(UI_EndThicknessOffset))
            OnPropertyChanged(NameOf(UI_ThicknessOffset))
        End Set
    End Property

    ''' <summary>
    ''' Turning auto on resets the manual start offset to 0 through its property, so that change is
    ''' notified too. Turning it off keeps the current manual value.
    ''' </summary>
    Public Property IsAutoAxisStartOffsetEnabled As Boolean
        Get
            Return _IsAutoAxisStartOffsetEnabled
        End Get
        Set(value As Boolean)
            If _IsAutoAxisStartOffsetEnabled <> value Then
                _IsAutoAxisStartOffsetEnabled = value
                If value Then UI_AxisStartOffset = 0
                OnPropertyChanged(NameOf(IsAutoAxisStartOffsetEnabled))
                OnPropertyChanged(NameOf(IsAutoAxisOffsetEnabled))
            End If
        End Set
    End Property

    Public Property IsAutoAxisEndOffsetEnabled As Boolean
        Get
            Return _IsAutoAxisEndOffsetEnabled
        End Get
        Set(value As Boolean)
            If _IsAutoAxisEndOffsetEnabled <> value Then
                _IsAutoAxisEndOffsetEnabled = value
                If value Then UI_AxisEndOffset = 0
                OnPropertyChanged(NameOf(IsAutoAxisEndOffsetEnabled))
                OnPropertyChanged(NameOf(IsAutoAxisOffsetEnabled))
            End If
        End Set
    End Property

    ''' <summary>
    ''' True only when both sides are automatic. The setter goes through the per-side setters so
    ''' each side gets its reset and notifications.
    ''' </summary>
    Public Property IsAutoAxisOffsetEnabled As Boolean
        Get
            Return _IsAutoAxisStartOffsetEnabled AndAlso _IsAutoAxisEndOffsetEnabled
        End Get
        Set(value As Boolean)
            IsAutoAxisStartOffsetEnabled = value
            IsAutoAxisEndOffsetEnabled = value
        End Set
    End Property

    Public Property UI_AxisStartOffset As Decimal
        Get
            Return _UI_AxisStartOffset
        End Get
        Set(value As Decimal)
            _UI_AxisStartOffset = value
            OnPropertyChanged(NameOf(UI_AxisStartOffset))
        End Set
    End Property

    Public Property UI_AxisEndOffset As Decimal
        Get
            Return _UI_AxisEndOffset
        End Get
        Set(value As Decimal)
            _UI_AxisEndOffset = value
            OnPropertyChanged(NameOf(UI_AxisEndOffset))
        End Set
    End Property

    Public Property IsBackmarkEnabled As Boolean
        Get
            Return _IsBackmarkEnabled
        End Get
        Set(value As Boolean)
            _IsBackmarkEnabled = value
            OnPropertyChanged(NameOf(IsBackmarkEnabled))
        End Set
    End Property

    Public Property IsFlangeABSwapped As Boolean
        Get
            Return _IsFlangeABSwapped
        End Get
        Set(value As Boolean)
            _IsFlangeABSwapped = value
            OnPropertyChanged(NameOf(IsFlangeABSwapped))
        End Set
    End Property

    ''' <summary>
    ''' Unlike most sibling flags, this notifies only on an actual change.
    ''' </summary>
    Public Property IsHorizontalFlangeDown As Boolean
        Get
            Return _IsHorizontalFlangeDown
        End Get
        Set(value As Boolean)
            If _IsHorizontalFlangeDown <> value Then
                _IsHorizontalFlangeDown = value
                OnPropertyChanged(NameOf(IsHorizontalFlangeDown))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain flag with no notification.
    ''' </summary>
    Public Property IsHorizontalFlangeDownUserDefined As Boolean
        Get
            Return _IsHorizontalFlangeDownUserDefined
        End Get
        Set(value As Boolean)
            _IsHorizontalFlangeDownUserDefined = value
        End Set
    End Property

    Public Property IsHiddenInViewer As Boolean
        Get
            Return _IsHiddenInViewer
        End Get
        Set(value As Boolean)
            _IsHiddenInViewer = value
            OnPropertyChanged(NameOf(IsHiddenInViewer))
        End Set
    End Property

#End Region

    ''' <summary>
    ''' MemberwiseClone is shallow: the clone shares the original's lists (for example IFCSegments
    ''' and ConnectionIdentifiers), its reference fields and the PropertyChanged delegate.
    ''' </summary>
    Public Function Clone() As Pat_IFC_Member
        Return CType(MemberwiseClone(), Pat_IFC_Member)
    End Function

    ''' <summary>
    ''' Sets the UI defaults through the properties. Any notifications raised here reach no
    ''' subscriber, since none can be attached yet.
    ''' </summary>
    Sub New()
        MyBase.New
        UI_FlangeDirection = _A
        UI_AngleSection = _A
        UI_FlangeDirectionList = New ObservableCollection(Of String)
        IsAutoThicknessOffsetEnabled = True
        UI_ThicknessOffset = 0
        IsAutoAxisOffsetEnabled = True
        UI_AxisStartOffset = 0
        UI_AxisEndOffset = 0
        IsBackmarkEnabled = False
        IsFlangeABSwapped = False
        IsHiddenInViewer = False
    End Sub

#Region "New"

    ''' <summary>
    ''' MyBase.New(objMember) runs first, because the flange-direction choices below depend on the
    ''' inherited MClass. Columns get only the column key; every other class offers ITPI and OTPO.
    ''' </summary>
    Public Sub New(objMember As Pat_Member, ByVal _PanelID As String, ByVal _OuterDim As Pat_Structure, ByVal _IsAuxilary As Boolean, _CrossMemNum As String, Optional _MergeMemNum As String = "")
        MyBase.New(objMember)
        If Me.MClass.Contains(_MClassTypeKey_Column) Then
            UI_FlangeDirectionList = New ObservableCollection(Of String)(New String() {_MClassTypeKey_Column})
        Else
            UI_FlangeDirectionList = New ObservableCollection(Of String)(New String() {Flange.ITPI.ToString,
                                                                                         Flange.OTPO.ToString})
        End If

        SetDefaultPoints()
        Initialization()
        Me.PanelID = _PanelID
        Me.IsAuxilaryArm = _IsAuxilary
        Me.CrossMemNum = _CrossMemNum

        ' When a merge number is passed, MergeContMemNum is MemberNum with "C" removed for
        ' _Global_Z members and "B" removed otherwise. For example, "C12" along _Global_Z gives
        ' "12".
        If Not _MergeMemNum = _A Then
            Me.MergeContinuos = True
            Me.MergeContMemNum = If(Me.MemDirection = _Global_Z, Me.MemberNum.Replace("C", _A), Me.MemberNum.Replace("B", _A))
        End If

        ' Without an outer structure, the slope vectors and reference point keep their default
        ' zero values.
        If Not _OuterDim Is Nothing Then

            Me.SlopeRefPoint = _OuterDim.SlopeRefPoint
            Me.T_OrthoVector = _OuterDim.T_OrthoVector
            Me.T_PlaneVector = _OuterDim.T_PlaneVector
            Me.L_OrthoVector = _OuterDim.L_OrthoVector
            Me.L_PlaneVector = _OuterDim.L_PlaneVector

            ' The two mirror branches are exclusive: a member that matches the "C" condition never
            ' reaches the "B" one.
            If Me.MemberNum.Contains("C") And (Me.MemDirection = Direction_ZY Or Me.MemDirection = Direction__ZY) Then
                Me.L_OrthoVector = Me.MirrorYVector(Me.L_OrthoVector)
                Me.L_PlaneVector = Me.MirrorYVector(Me.L_PlaneVector)
                SlopeRefPoint = MirrorYVector(SlopeRefPoint)
            ElseIf Me.MemberNum.Contains("B") And (Me.MemDirection = _Global_Z) Then
                Me.T_OrthoVector = Me.MirrorXVector(Me.T_OrthoVector)
                Me.T_PlaneVector = Me.MirrorXVector(Me.T_PlaneVector)
                SlopeRefPoint = MirrorXVector(SlopeRefPoint)
            End If
        End If

        ' _DO members lock the slope angle, put the horizontal flange down and bend at both ends;
        ' _AR members bend only at the start.
        If Me.MClass = _DO Then CanReAssignSlopeAngle = False : IsHorizontalFlangeDown = True : IsStartSideBend = True : IsEndSideBend = True
        If Me.MClass = _AR Then IsStartSideBend = True
        ' On a symmetry side the endpoint comparison below is skipped entirely.
        If Not IsSymmetrySide Then
            ' InStr returns a position, so any match converts to True; columns count as reversed
            ' when the start is higher in Z than the end.
            If InStr(MClass, _MClassTypeKey_Column) Then
                IsReverseFlange = StartZ > EndZ
            Else
                ' When PanelID is Nothing, each ?.Contains yields Nothing, the condition is not
                ' True, and control goes to the surface-based branch. A matching panel whose class
                ' is not _DO or _AR and which contains neither _SN nor _EN leaves IsReverseFlange
                ' unchanged.
                If (PanelID?.Contains(_GN) OrElse PanelID?.Contains(_LN)) Then
                    If MClass = _DO Or MClass = _AR Then
                        ' Auxiliary arms compare along Y; other _DO and _AR members compare along
                        ' X.
                        IsReverseFlange = If(IsAuxilaryArm, StartY > EndY, StartX > EndX)
                    ElseIf PanelID?.Contains(_SN) Then
                        IsReverseFlange = StartX > EndX
                    ElseIf PanelID?.Contains(_EN) Then
                        IsReverseFlange = StartY > EndY
                    End If
                Else
                    ' Members on the _VSZX surface always compare along Y. Elsewhere, _Global_Z
                    ' members compare along X and all others along Y.
                    If Not Me.Surface = _VSZX Then
                        If Me.MemDirection = _Global_Z Then
                            IsReverseFlange = StartX > EndX
                        Else
                            IsReverseFlange = StartY > EndY
                        End If
                    Else
                        IsReverseFlange = StartY > EndY
                    End If
                End If
            End If
        End If

        ' Example: a _Global_Z member with StartX 5 and EndX 2 is reversed, so the slope change
        ' point becomes its start coordinates.
        If IsReverseFlange Then
            SlopeChangeX = CDbl(StartX)
            SlopeChangeY = CDbl(StartY)
            SlopeChangeZ = CDbl(StartZ)
        Else
            SlopeChangeX = CDbl(EndX)
            SlopeChangeY = CDbl(EndY)
            SlopeChangeZ = CDbl(EndZ)
        End If
        ' A member is a column here only if its class is a column and its start and end X and Y
        ' agree within 0.00002, which makes it vertical in plan. For example, StartX 1.00001 and
        ' EndX 1 still qualifies.
        IsColumn = ((MClass.Contains(_MClassTypeKey_Column) AndAlso EqualApprox(StartX, EndX, 0.00002D)) And EqualApprox(StartY, EndY, 0.00002D))
        ' Runs last, so it sees the final coordinates and flags.
        Me.SyncMemberFromEndpoints()
    End Sub

#End Region

#Region "Slope"

    ''' <summary>
    ''' When reversed, the vector runs from the slope change point to the end; otherwise from the
    ''' start to the slope change point. With the constructor's values both cases give End minus
    ''' Start, and they differ only once SlopeChangeX/Y/Z are moved. Assigning it also refreshes
    ''' Member_Dir_UnitVector.
    ''' </summary>
    Public Sub UpdateLegMemberDirVector()
        If IsReverseFlange Then
            Me.Member_DirVector = New Vector3D((CDbl(EndX) - SlopeChangeX), (CDbl(EndY) - SlopeChangeY), (CDbl(EndZ) - SlopeChangeZ))
        Else
            Me.Member_DirVector = New Vector3D((SlopeChangeX - CDbl(StartX)), (SlopeChangeY - CDbl(StartY)), (SlopeChangeZ - CDbl(StartZ)))
        End If
    End Sub

#End Region

#Region "Definition Of Opposite Flange Position"

    ''' <summary>
    ''' ITPI maps to OTPO; every other value, OTPO included, maps to ITPI.
    ''' </summary>
    Public Function OppFlange(ByVal FlangePos As Flange) As Flange
        Return If(FlangePos = Flange.ITPI, Flange.OTPO, Flange.ITPI)
    End Function

    ''' <summary>
    ''' The Boolean overload only negates its argument.
    ''' </summary>
    Public Function OppFlange(ByVal _HorzPos As Boolean) As Boolean
        Return Not (_HorzPos)
    End Function

#End Region

#Region "Set Hip Member End Point And Angle"

    ''' <summary>
    ''' The public entry passes no opposite-member lookup; the Friend overload below supplies one.
    ''' </summary>
    Public Sub SetHipOffsets(TowerIFCMembers As ObservableCollection(Of Pat_IFC_Member))
        ApplyHipOffsets(TowerIFCMembers, Nothing)
    End Sub

    Friend Sub SetHipOffsets(TowerIFCMembers As ObservableCollection(Of Pat_IFC_Member), ByVal GetOppMem As Func(Of IFCMemConnect, Pat_IFC_Member))
        ApplyHipOffsets(TowerIFCMembers, GetOppMem)
    End Sub

    Private Sub ApplyHipOffsets(TowerIFCMembers As ObservableCollection(Of Pat_IFC_Member), ByVal GetOppMem As Func(Of IFCMemConnect, Pat_IFC_Member))
        ' Starts from AS_StartPoint when it is set, otherwise from a Point3 built from the current
        ' start coordinates.
        Dim _StartSegStartPoint As Point3 = If(AS_StartPoint IsNot Nothing, New Point3(AS_StartPoint), New Point3(StartX, StartY, StartZ, _A))
        Dim _EndSegEndPoint As Point3 = If(AS_EndPoint IsNot Nothing, New Point3(AS_EndPoint), New Point3(EndX, EndY, EndZ, _A))

        Dim _AnalysisSTO As SegmentConnection = Nothing
        Dim _AnalysisETO As SegmentConnection = Nothing

        StartConnectedFlangeAngle_UDA = -1
        StartConnectedFlangeName_UDA = _A
        EndConnectedFlangeAngle_UDA = -1
        EndConnectedFlangeName_UDA = _A

        ' Each lookup receives the end's connection, its node and the SegmentConnection variable
        ' for that end, which starts as Nothing.
        Me.TryFindConnectedSegment(TowerIFCMembers, StartIFCMemConnect, PG_StartNode, _AnalysisSTO, GetOppMem)
        Me.TryFindConnectedSegment(TowerIFCMembers, EndIFCMemConnect, PG_EndNode, _AnalysisETO, GetOppMem)
        ' Both ends are projected before either is resolved, because each resolution also takes
        ' the other end's projected offset.
        Dim _StartOffset = Me.ProjectOntoConnection(_StartSegStartPoint, _AnalysisSTO)
        Dim _EndOffset = Me.ProjectOntoConnection(_EndSegEndPoint, _AnalysisETO)
        Dim _StartCenteratedOffset = Me.ResolveFlangePoint(_StartOffset, _EndOffset, _AnalysisSTO)
        Dim _EndCenteratedOffset = Me.ResolveFlangePoint(_EndOffset, _StartOffset, _AnalysisETO)

        ' Writing through the properties raises a notification for each coordinate; the flange
        ' name and angle are then always overwritten from the result.
        Me.StartX = _StartCenteratedOffset.FinalPoint.x
        Me.StartY = _StartCenteratedOffset.FinalPoint.y
        Me.StartZ = _StartCenteratedOffset.FinalPoint.z
        StartConnectedFlangeName_UDA = _StartCenteratedOffset.FlangeName
        StartConnectedFlangeAngle_UDA = _StartCenteratedOffset.FlangeAngle

        Me.EndX = _EndCenteratedOffset.FinalPoint.x
        Me.EndY = _EndCenteratedOffset.FinalPoint.y
        Me.EndZ = _EndCenteratedOffset.FinalPoint.z
        EndConnectedFlangeName_UDA = _EndCenteratedOffset.FlangeName
        EndConnectedFlangeAngle_UDA = _EndCenteratedOffset.FlangeAngle

        ' Runs only after both ends are written, so the member is synced once from the final pair
        ' of endpoints.
        Me.SyncMemberFromEndpoints()
    End Sub

#End Region

End Class
