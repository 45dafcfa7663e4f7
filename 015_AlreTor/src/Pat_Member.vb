Imports System
Imports System.Collections.Generic

Public Class Pat_Member

    ''' <summary>
    ''' Member start node A
    ''' </summary>
    Public StartNode As Pat_Node

    ''' <summary>
    ''' Member end node B
    ''' </summary>
    Public EndNode As Pat_Node

    ''' <summary>
    ''' Crosssection end point 1
    ''' </summary>
    Public CrossP1 As Pat_Node

    ''' <summary>
    ''' Crosssection end point 2
    ''' </summary>
    Public CrossP2 As Pat_Node

    Public SubMembers As List(Of Pat_Member)

    ''' <summary>
    ''' member length, based on coordinate system
    ''' </summary>
    Public Length3D As Double

    ''' <summary>
    ''' Warping length (member projection on the XY plane)
    ''' </summary>
    Public LenXY As Double

    ''' <summary>
    ''' Length projection to XZ(out of plane length)
    ''' </summary>
    Public LenXZ As Double

    ''' <summary>
    ''' Not used at the present
    ''' </summary>
    ''' <remarks></remarks>
    Public LenYZ As Double

    ''' <summary>
    ''' Nodes ordered according to node sequence for class of members
    ''' ie; angles, channels, I beam, plate.
    ''' </summary>
    ''' <remarks></remarks>
    Public OrderNodesArray() As Pat_Node

    ''' <summary>
    ''' This variable should hold the position number (from Phidias) 
    ''' Give the current member its genus and differenciate among other
    ''' diffferent members with the same genus.
    ''' eg; 716, STM_XAR_BUE listed in phidais. The prefix 7 should give
    ''' the steel code of the position number, prefix 17 will give the steel
    ''' code of the position. The last three digit should be used in the next
    ''' based calculated desgin value.
    ''' </summary>
    Public MNameFormula As String

    ''' <summary>
    ''' Holds 2nd level name. Should be hold the position number (from Phidias) 
    ''' Give the current member its genus and differenciate among other
    ''' diffferent members with the same genus.
    ''' eg; 716, STM_XAR_BUE listed in phidais. The prefix 7 should give
    ''' the steel code of the position number, prefix 17 will give the steel
    ''' code of the position. The last three digit should be used in the next
    ''' based calculated desgin value.
    ''' </summary>
    Private _Name As String
    Public Overridable Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    ''' <summary>
    ''' Holds 2nd level class, this should be Size name AB70
    ''' </summary>
    Private _MClass As String
    Public Overridable Property MClass() As String
        Get
            Return _MClass
        End Get
        Set(value As String)
            _MClass = value
        End Set
    End Property


    ''' <summary>
    ''' Member number as designed in the 3d program
    ''' Because it is a string it can eaily concatenate other information
    ''' </summary>
    ''' <remarks></remarks>
    Private _MemberNum As String
    Public Overridable Property MemberNum() As String
        Get
            Return _MemberNum
        End Get
        Set(value As String)
            _MemberNum = value
        End Set
    End Property

    ''' <summary>
    ''' If the member is a column 'C' , beam 'B' are secondary 'F'
    ''' </summary>
    Public DesignType As String

    ''' <summary>
    ''' Steel code(Ger, IPE, HEB, BAC )
    ''' </summary>
    Public SteelCode As String


    ''' <summary>
    ''' Surface (British, Metric) 
    ''' </summary>
    Public Surface As String

    ''' <summary>
    ''' Angle of view with with X axis in degree
    ''' </summary>
    Public MViewXAng As Decimal

    Public MultFactor As Integer


    ''' <summary>
    ''' This variable should hold the creation method 
    ''' Created from other members 
    ''' From other members have been giving angle
    ''' </summary>
    Public CreationType As String

    ''' <summary>
    ''' Number of divisions to divided the member into panels
    ''' </summary>
    Public Divisions As Integer

    ''' <summary>
    ''' Holds face value TOP or BOTTOM for apex linkage
    ''' </summary>
    ''' <remarks></remarks>
    Public Face As String

    ''' <summary>
    ''' Symm holds "True" for symetric paris or "False" for non symetric
    ''' </summary>
    ''' <remarks></remarks>
    Public Symm As String

    Public Symmetry As String

    Public Rxfac As Double
    Public Ryfac As Double
    Public Rminfac As Double
    Public Bendlenfac As Double
    Public MaxLR As Integer
    Public KL_R_Profile As AnglesDB
    Public AngleWithHorz As Decimal 'Angle with X axis

    ''' <summary>
    ''' Define if member is YZ X or angled
    ''' </summary>
    ''' <remarks></remarks>
    Public MemDirection As String
    Public MainMemConnect As String ' Main member connection cat name place holder

    Public StartIFCMemConnect As New List(Of IFCMemConnect)
    Public EndIFCMemConnect As New List(Of IFCMemConnect)

    Public GroupName As String

    '   If Tran group Added to an animated group in Syleza it can not be added to 
    '   the Long group
    Public TranGroupNameAdded As Boolean
    Public LongGroupNameAdded As Boolean

    ''' <summary>
    ''' Group name formula. Could be used if changes are desired. Also when numbering members
    ''' </summary>
    ''' <remarks>This formula is independent of the present CXL layer Numbering Code</remarks>
    Public GroupNameFormula As String

    Public GroupDesc As String, GroupNum As Integer, IsContinuosGroup As Boolean
    Public ObjID As Integer, Visible As Boolean, ToggleState As Boolean
    Public IsSymmetrySide As Boolean

    Public DuplicateCheck As Boolean

    Public IsNonViewMember As Boolean
    Public PG_Rxfac As String
    Public PG_Ryfac As String
    Public PG_Rminfac As String
    Public PG_Bendlenfac As String
    Public PG_EffecLenType As String

#Region "Constructors"
    ''' <summary>
    ''' Nodes are allocated here so that ComputeLengths and Clone do not meet Nothing. SubMembers
    ''' stays Nothing until it is assigned.
    ''' </summary>
    Public Sub New()
        StartNode = New Pat_Node()
        EndNode = New Pat_Node()

        CrossP1 = New Pat_Node()
        CrossP2 = New Pat_Node()
        Divisions = 1
        Face = String.Empty
        MemDirection = String.Empty
        PG_Rxfac = String.Empty
        PG_Ryfac = String.Empty
        PG_Rminfac = String.Empty
        PG_Bendlenfac = String.Empty
        PG_EffecLenType = String.Empty
        MainMemConnect = String.Empty
        KL_R_Profile = New AnglesDB
        TranGroupNameAdded = False
        LongGroupNameAdded = False
        ObjID = -1
        Visible = True
        ToggleState = True
    End Sub

    ''' <summary>
    ''' Copies selected property values from another member.
    ''' (StartNode and EndNode are shared with the source, not cloned)
    ''' </summary>
    ''' <param name="objMember">Pat_Member object to be cloned</param>
    ''' <remarks>Used to differentiate among other gropus of members this function is courrently
    ''' not used. It does not copy the offsets.</remarks>
    Protected Sub New(objMember As Pat_Member)
        Name = objMember.Name
        StartNode = objMember.StartNode
        EndNode = objMember.EndNode
        Length3D = objMember.Length3D
        MClass = objMember.MClass
        Surface = objMember.Surface
        MemberNum = objMember.MemberNum
        MemDirection = objMember.MemDirection
        Symmetry = objMember.Symmetry
        CreationType = objMember.CreationType
        OrderNodesArray = objMember.OrderNodesArray
    End Sub

#End Region 'Constructors 

#Region "non shared function block"

    ''' <summary>
    ''' Call this again whenever a node moves. For start (0,0,0) and end (3,4,12): Length3D 13,
    ''' LenXY 5, LenXZ ≈ 12.369, LenYZ ≈ 12.649.
    ''' </summary>
    Public Sub ComputeLengths()
        Length3D = Math.Sqrt((((StartNode.x - EndNode.x) ^ 2) + ((StartNode.y - EndNode.y) ^ 2) + ((StartNode.z - EndNode.z) ^ 2)))
        LenXY = Math.Sqrt((((StartNode.x - EndNode.x) ^ 2) + ((StartNode.y - EndNode.y) ^ 2)))
        LenXZ = Math.Sqrt((((StartNode.x - EndNode.x) ^ 2) + ((StartNode.z - EndNode.z) ^ 2)))
        LenYZ = Math.Sqrt((((StartNode.y - EndNode.y) ^ 2) + ((StartNode.z - EndNode.z) ^ 2)))
    End Sub

    ''' <summary>
    ''' LenXY must come from ComputeLengths first. The absolute rise keeps the result in the first
    ''' quadrant whatever the member direction. For a rise of 12 over LenXY 5, Atan(2.4) ≈ 1.176 rad
    ''' before conversion.
    ''' </summary>
    Public Function ComputeAngleWithHorizontal() As Decimal
        ' A vertical member has LenXY 0, so the division gives infinity and Atan returns pi/2. A
        ' zero-length member has neither rise nor run, so its angle is taken as 0.
        AngleWithHorz = If(EndNode.z = StartNode.z AndAlso LenXY = 0, 0D, CDec(Pat_Math.ToDeg(Math.Atan(Math.Abs((EndNode.z - StartNode.z) / LenXY)))))
        Return AngleWithHorz
    End Function

    ''' <summary>
    ''' Creates a copy of this member
    ''' </summary>
    ''' <remarks>Use to create predefined options</remarks>
    '''
    Public Function Clone(Optional RemoveSubMembers As Boolean = False) As Pat_Member

        ' MemberwiseClone copies references. StartIFCMemConnect, EndIFCMemConnect, OrderNodesArray
        ' and KL_R_Profile remain shared with the original.
        Dim newMember As Pat_Member = CType(MemberwiseClone(), Pat_Member)

        newMember.StartNode = StartNode.Clone()
        newMember.EndNode = EndNode.Clone()
        newMember.CrossP1 = CrossP1.Clone()
        newMember.CrossP2 = CrossP2.Clone()
        ' The new list holds the same sub-member objects, so only list membership is independent
        ' of the original.
        If SubMembers IsNot Nothing Then _
            newMember.SubMembers = If(RemoveSubMembers, New List(Of Pat_Member), New List(Of Pat_Member)(SubMembers))

        Return newMember
    End Function

#End Region 'Non shared functions

End Class
