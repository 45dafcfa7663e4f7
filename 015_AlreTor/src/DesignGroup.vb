' Describes a design group: its name, steel type, an AnglesDB profile, bolt and hole counts and
' bolt diameter, each raising PropertyChanged when set. The BoltDia setter converts the value it
' receives before storing it and drops any cached BoltParameters. The BoltParameters getter falls
' back to AlreTor.BoltParameters.CreateFallback whenever that cache is empty or its Diameter
' differs from the stored diameter. Clone and CopyValuesFrom both give the copy its own profile
' object.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class DesignGroup
    Implements INotifyPropertyChanged

    Public Property GroupName As String
        Get
            Return _groupName
        End Get
        Set(value As String)
            _groupName = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property TGProfile As AnglesDB
        Get
            Return _tgProfile
        End Get
        Set(value As AnglesDB)
            _tgProfile = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property SteelType As String
        Get
            Return _steelType
        End Get
        Set(value As String)
            _steelType = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property BoltCount As Integer
        Get
            Return _boltCount
        End Get
        Set(value As Integer)
            _boltCount = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property HoleCount As Integer
        Get
            Return _holeCount
        End Get
        Set(value As Integer)
            _holeCount = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property BoltDia As Decimal
        Get
            Return _boltDia
        End Get
        Set(value As Decimal)
            ' Stored as 10 × (value − 0.15), so 1.75 is stored as 16; the getter returns the
            ' converted value, so reading BoltDia and assigning it back converts it again.
            _boltDia = 10D * (value - 0.15D)
            ' Clearing the cache makes the getter below use the fallback until new parameters are
            ' assigned.
            _boltParameters = Nothing
            NotifyPropertyChanged()
            NotifyPropertyChanged(NameOf(BoltParameters))
        End Set
    End Property

    Public Property BoltParameters As BoltParameters
        Get
            ' A cached object is used only while its Diameter equals the stored diameter;
            ' otherwise a fallback is built on every read.
            If _boltParameters IsNot Nothing AndAlso _boltParameters.Diameter = _boltDia Then
                Return _boltParameters
            End If
            Return AlreTor.BoltParameters.CreateFallback(_boltDia)
        End Get
        Set(value As BoltParameters)
            _boltParameters = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _groupName As String
    Private _tgProfile As AnglesDB
    Private _steelType As String
    Private _boltCount As Integer
    Private _holeCount As Integer
    Private _boltDia As Decimal
    Private _boltParameters As BoltParameters

    Public Sub New()
    End Sub

    Public Sub New(_Name As String, _Steel As String, _TGProfile As AnglesDB, _Count As Integer, _Dia As Decimal)
        ' HoleCount defaults to 0.
        Me.New(_Name, _Steel, _TGProfile, _Count, _Dia, 0)
    End Sub

    Public Sub New(_Name As String, _Steel As String, _TGProfile As AnglesDB, _Count As Integer, _Dia As Decimal, _Holes As Integer)
        GroupName = _Name
        SteelType = _Steel
        TGProfile = _TGProfile
        BoltCount = _Count
        ' Goes through the setter, so _Dia is converted as described there.
        BoltDia = _Dia
        HoleCount = _Holes
    End Sub

    Public Function Clone() As DesignGroup
        Dim copy = DirectCast(MemberwiseClone(), DesignGroup)
        ' Removes the original's handlers, so the TGProfile assignment below notifies no one.
        copy.PropertyChangedEvent = Nothing
        ' Gives the copy its own profile instead of the reference MemberwiseClone shared.
        copy.TGProfile = TGProfile?.Clone()
        Return copy
    End Function

    Public Sub CopyValuesFrom(_Source As DesignGroup)
        If _Source Is Nothing Then Exit Sub
        ' Writes the backing fields directly, so BoltDia is copied already converted rather than
        ' converted a second time, and the source's cached BoltParameters are kept.
        _groupName = _Source.GroupName
        _tgProfile = _Source.TGProfile?.Clone()
        _steelType = _Source.SteelType
        _boltCount = _Source.BoltCount
        _holeCount = _Source.HoleCount
        _boltDia = _Source.BoltDia
        _boltParameters = _Source._boltParameters
        ' A Nothing property name tells listeners that all properties may have changed, in place
        ' of one event per field.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Nothing))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(<CallerMemberName()> Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
