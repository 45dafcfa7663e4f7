' Holds one angle section's descriptive text, dimensions and six BM values, with change
' notification on the BM values, splice gap and cleat clearance. The full constructor takes the BM
' values from a positional list, picks FirstBM from them, and creates an IFCProfileShape subclass
' chosen by AngleType. Clone produces an independent copy, including its own profile object, with
' no subscribers attached.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class AnglesDB
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Plain fields, so assigning them raises no PropertyChanged.
    ''' </summary>
    Public PLSAngleType As String
    Public AngleType As String
    Public AngleSize As String
    Public GrossArea As Decimal
    Public WidthA As Decimal
    Public WidthB As Decimal
    Public Thickness As Decimal

    ''' <summary>
    ''' Stays Nothing when AngleType matches none of the four types the constructor checks.
    ''' </summary>
    Public IFCProfile As IFCProfileShape

    Public Property BM11 As Decimal
        Get
            Return _bm11
        End Get
        Set(value As Decimal)
            _bm11 = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property BM21 As Decimal
        Get
            Return _bm21
        End Get
        Set(value As Decimal)
            _bm21 = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property BM22 As Decimal
        Get
            Return _bm22
        End Get
        Set(value As Decimal)
            _bm22 = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property BM31 As Decimal
        Get
            Return _bm31
        End Get
        Set(value As Decimal)
            _bm31 = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property BM32 As Decimal
        Get
            Return _bm32
        End Get
        Set(value As Decimal)
            _bm32 = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property BM33 As Decimal
        Get
            Return _bm33
        End Get
        Set(value As Decimal)
            _bm33 = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property SpliceGap As Decimal
        Get
            Return _spliceGap
        End Get
        Set(value As Decimal)
            _spliceGap = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property CleatClearance As Decimal
        Get
            Return _cleatClearance
        End Get
        Set(value As Decimal)
            _cleatClearance = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other properties here, setting FirstBM raises no PropertyChanged.
    ''' </summary>
    Public Property FirstBM As Decimal
        Get
            Return _firstBM
        End Get
        Set(value As Decimal)
            _firstBM = value
        End Set
    End Property

    Public Function Clone() As AnglesDB
        ' MemberwiseClone shares the profile reference and the subscriber list, so both are
        ' replaced below.
        Dim copy = DirectCast(MemberwiseClone(), AnglesDB)
        ' Detaches the original's handlers so changes to the copy do not notify them.
        copy.PropertyChangedEvent = Nothing
        If IFCProfile IsNot Nothing Then
            ' Creates the same runtime subclass through its parameterless constructor, so the
            ' profile kind is kept, then copies all seven properties so that editing the copy's
            ' profile leaves the original unchanged.
            Dim shape = CType(Activator.CreateInstance(IFCProfile.GetType()), IFCProfileShape)
            shape.ProfileName = IFCProfile.ProfileName
            shape.WidthA = IFCProfile.WidthA
            shape.WidthB = IFCProfile.WidthB
            shape.Thickness = IFCProfile.Thickness
            shape.FilletRadius = IFCProfile.FilletRadius
            shape.EdgeRadius = IFCProfile.EdgeRadius
            shape.LegSlope = IFCProfile.LegSlope
            copy.IFCProfile = shape
        End If
        Return copy
    End Function


    ''' <summary>
    ''' Splice gap stays at 6 and cleat clearance at -1 through the field initialisers, matching the
    ''' other constructor's defaults.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' GrossArea is not set here and stays 0.
    ''' </summary>
    Public Sub New(_PLSType As String, _Type As String, _Size As String, _WidthA As Decimal, _WidthB As Decimal, _Thickness As Decimal, _BackMarksList As List(Of Decimal), Optional _SpliceGapValue As Decimal = 6, Optional _CleatClearanceValue As Decimal = -1)
        PLSAngleType = _PLSType
        AngleType = _Type
        AngleSize = _Size
        WidthA = _WidthA
        WidthB = _WidthB
        Thickness = _Thickness
        SpliceGap = _SpliceGapValue
        CleatClearance = _CleatClearanceValue

        ' A non-empty list is read by position and must hold at least six items, or Item throws;
        ' an empty list leaves all BM values and FirstBM at 0.
        If _BackMarksList.Any = True Then
            BM11 = _BackMarksList.Item(0)
            BM21 = _BackMarksList.Item(1)
            BM22 = _BackMarksList.Item(2)
            BM31 = _BackMarksList.Item(3)
            BM32 = _BackMarksList.Item(4)
            BM33 = _BackMarksList.Item(5)
            ' FirstBM takes the first positive value among BM31, then BM21, then falls back to
            ' BM11; for example, BM31 = 0 and BM21 = 45 gives 45, and if both are 0 or less, BM11
            ' is used whatever its sign.
            If BM31 > 0 Then
                FirstBM = BM31
            ElseIf BM21 > 0 Then
                FirstBM = BM21
            Else
                FirstBM = BM11
            End If
        End If

        ' Each branch crosses the legs: the profile's WidthB gets the angle's WidthA and its
        ' WidthA gets WidthB, so a 100 by 75 angle gives WidthA 75 and WidthB 100; both radii are
        ' fixed at 2 and the slope at 0.
        If AngleType = BL_LS Then
            IFCProfile = New LShapedProfile With {.WidthB = _WidthA, .WidthA = _WidthB, .Thickness = _Thickness, .FilletRadius = 2.0, .EdgeRadius = 2.0, .LegSlope = 0.0, .ProfileName = AngleSize}
        ElseIf AngleType = BL_DLS Then
            IFCProfile = New DLShapedProfile With {.WidthB = _WidthA, .WidthA = _WidthB, .Thickness = _Thickness, .FilletRadius = 2.0, .EdgeRadius = 2.0, .LegSlope = 0.0, .ProfileName = AngleSize}
        ElseIf AngleType = BL_SLA Then
            IFCProfile = New STLShapedProfile With {.WidthB = _WidthA, .WidthA = _WidthB, .Thickness = _Thickness, .FilletRadius = 2.0, .EdgeRadius = 2.0, .LegSlope = 0.0, .ProfileName = AngleSize}
        ElseIf AngleType = BL_QLS Then
            IFCProfile = New QLShapedProfile With {.WidthB = _WidthA, .WidthA = _WidthB, .Thickness = _Thickness, .FilletRadius = 2.0, .EdgeRadius = 2.0, .LegSlope = 0.0, .ProfileName = AngleSize}
        End If
    End Sub


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' CallerMemberName fills in the calling property's name.
    ''' </summary>
    Private Sub NotifyPropertyChanged(<CallerMemberName()> Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _bm11 As Decimal
    Private _bm21 As Decimal
    Private _bm22 As Decimal
    Private _bm31 As Decimal
    Private _bm32 As Decimal
    Private _bm33 As Decimal
    Private _spliceGap As Decimal = 6
    Private _cleatClearance As Decimal = -1
    Private _firstBM As Decimal

End Class
