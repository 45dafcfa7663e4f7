' Defines row models for data grids held by the view model: a leg-combination row with four corner
' values and a wind corner, tower-combination rows that each own an observable list of panel rows,
' and panel rows that reference slope and panel grid objects. Every setter returns early on an
' unchanged value and otherwise raises PropertyChanged so bound grid cells update. The copy
' constructors chain together. Copying a tower combination builds a new panel row for each source
' row, and each panel row copy clones its PanelGrid, SlopeGrid and leg panels. As a result, a
' duplicated combination does not share row objects with its source.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Media
Imports PatGen
Imports PatGen.Geometry
Imports PatServices
Imports Tekla.Structures.Model
Imports BelneRex.Revit

Namespace BelneRex
Partial Public Class MainViewModel
    Inherits BaseViewModel

#Region "Color Material Setting"

#Region "Leg Comb Modol - Buttons"
    Partial Public Class LegCombGrid
        Implements System.ComponentModel.INotifyPropertyChanged, ICloneable

        ''' <summary>
        ''' WindCorner stores its value in _legNoteD, so trace that field when following the wind
        ''' corner value.
        ''' </summary>
        Private _corner1 As String
        Private _corner2 As String
        Private _corner3 As String
        Private _corner4 As String
        Private _legNoteD As String

        ''' <summary>
        ''' Corner1 passes no name to RaisePropertyChanged, while the other properties pass their
        ''' own name as a literal. Those literals must be edited by hand if a property is renamed.
        ''' </summary>
        Public Property Corner1() As String
            Get
                Return _corner1
            End Get
            Set(value As String)
                If String.Equals(_corner1, value, StringComparison.Ordinal) Then Return
                _corner1 = value
                RaisePropertyChanged()
            End Set
        End Property


        Public Property Corner2() As String
            Get
                Return _corner2
            End Get
            Set(value As String)
                If String.Equals(_corner2, value, StringComparison.Ordinal) Then Return
                _corner2 = value
                RaisePropertyChanged("Corner2")
            End Set
        End Property


        Public Property Corner3() As String
            Get
                Return _corner3
            End Get
            Set(value As String)
                If String.Equals(_corner3, value, StringComparison.Ordinal) Then Return
                _corner3 = value
                RaisePropertyChanged("Corner3")
            End Set
        End Property


        Public Property Corner4() As String
            Get
                Return _corner4
            End Get
            Set(value As String)
                If String.Equals(_corner4, value, StringComparison.Ordinal) Then Return
                _corner4 = value
                RaisePropertyChanged("Corner4")
            End Set
        End Property
        Public Property WindCorner() As String
            Get
                Return _legNoteD
            End Get
            Set(value As String)
                If String.Equals(_legNoteD, value, StringComparison.Ordinal) Then Return
                _legNoteD = value
                RaisePropertyChanged("WindCorner")
            End Set
        End Property

        ''' <summary>
        ''' Only LegCode is set here. The corner and wind corner values stay Nothing until assigned.
        ''' </summary>
        Public Sub New(_LegCode As String)
            LegCode = _LegCode
        End Sub
    End Class

#End Region

#End Region

#Region "Analysis Data Grid - Tower Combination"


    '-------------- Tower Combination Grid Class --------------

    Public Class TowCombGrid
        Implements System.ComponentModel.INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' CallerMemberName supplies the calling property's name, so setters in this class pass no
        ''' argument.
        ''' </summary>
        Private Sub RaisePropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Private _id As Integer

        Public Property ID() As Integer
            Get
                Return _id
            End Get
            Set(value As Integer)
                If _id = value Then Return
                _id = value
                Me.RaisePropertyChanged()
            End Set
        End Property

        Private _tcName As String
        Public Property TCName() As String
            Get
                Return _tcName
            End Get
            Set(value As String)
                If String.Equals(_tcName, value, StringComparison.Ordinal) Then Return
                _tcName = value
                RaisePropertyChanged()
            End Set
        End Property

        Private _isDefault As Boolean
        ''' <summary>
        ''' IsDefault starts False and neither constructor sets it, so a row made by the copy
        ''' constructor is never default, even when its source is.
        ''' </summary>
        Public Property IsDefault() As Boolean
            Get
                Return _isDefault
            End Get
            Set(value As Boolean)
                If _isDefault <> value Then
                    _isDefault = value
                    RaisePropertyChanged()
                End If
            End Set
        End Property


        Private _description As String
        Public Property Description() As String
            Get
                Return _description
            End Get
            Set(value As String)
                If String.Equals(_description, value, StringComparison.Ordinal) Then Return
                _description = value
                RaisePropertyChanged()
            End Set
        End Property


        Private _count As Integer
        Public Property Count() As Integer
            Get
                Return _count
            End Get
            Set(value As Integer)
                If _count = value Then Return
                _count = value
                RaisePropertyChanged()
            End Set
        End Property

        Private _extnHeight As Decimal
        ''' <summary>
        ''' Count and ExtnHeight stay 0 under the name/ID constructor. Decimal comparison treats
        ''' 1.50 and 1.5 as equal, so that change raises no event.
        ''' </summary>
        Public Property ExtnHeight() As Decimal
            Get
                Return _extnHeight
            End Get
            Set(value As Decimal)
                If _extnHeight = value Then Return
                _extnHeight = value
                RaisePropertyChanged()
            End Set
        End Property

        Private _towCPanelsList As ObservableCollection(Of TowCombPanelsGrid)
        Public Property TowCPanelsList() As ObservableCollection(Of TowCombPanelsGrid)
            Get
                Return _towCPanelsList
            End Get
            Set(value As ObservableCollection(Of TowCombPanelsGrid))
                ' Shared Object.Equals falls back to reference equality for ObservableCollection,
                ' so only assigning a different instance raises the event. Adding or removing
                ' panels raises the collection's own CollectionChanged, not PropertyChanged here.
                If Equals(_towCPanelsList, value) Then Return
                _towCPanelsList = value
                RaisePropertyChanged()
            End Set
        End Property


        '**Default Sub
        'Description was added as Primary column and user may want to
        'have the empty description.
        Public Sub New(TowCombName As String, TID As Integer)
            ID = TID
            TCName = TowCombName
            Description = TowSymbols.EmptySiteName
            ' The panel list starts empty rather than Nothing, which the copy constructor relies
            ' on when it iterates a source row's list.
            TowCPanelsList = New ObservableCollection(Of TowCombPanelsGrid)
        End Sub

        ''' <summary>
        ''' TCName is copied only when Set_TCName is True. Otherwise it stays Nothing so the caller
        ''' can assign a new name. IsDefault is not copied.
        ''' </summary>
        Public Sub New(item As TowCombGrid, Optional Set_TCName As Boolean = False)
            ID = item.ID
            If Set_TCName Then
                TCName = item.TCName
            End If

            Description = item.Description
            Count = item.Count
            ExtnHeight = item.ExtnHeight

            ' A fresh collection receives a copy of each panel row, so editing or reordering
            ' panels in the copy leaves the source untouched. item.TowCPanelsList must not be
            ' Nothing, or the loop throws.
            TowCPanelsList = New ObservableCollection(Of TowCombPanelsGrid)

            For Each TCPanel As TowCombPanelsGrid In item.TowCPanelsList
                TowCPanelsList.Add(New TowCombPanelsGrid(TCPanel))
            Next
        End Sub

    End Class

    ''' <summary>
    ''' One panel row within a tower combination, holding slope, panel, wind load and panel type
    ''' text alongside the PanelGrid and SlopeGrid objects and an optional list of leg panels.
    ''' </summary>
    Public Class TowCombPanelsGrid
        Implements System.ComponentModel.INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private Sub RaisePropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Private _towPanelId As Integer
        Public Property TowPanelID() As Integer
            Get
                Return _towPanelId
            End Get
            Set(value As Integer)
                If _towPanelId = value Then Return
                _towPanelId = value
                Me.RaisePropertyChanged()
            End Set
        End Property

        Private _towSlope As String
        Public Property TowSlope() As String
            Get
                Return _towSlope
            End Get
            Set(value As String)
                If String.Equals(_towSlope, value, StringComparison.Ordinal) Then Return
                _towSlope = value
                RaisePropertyChanged()
            End Set
        End Property

        Private _towPanel As String
        Public Property TowPanel() As String
            Get
                Return _towPanel
            End Get
            Set(value As String)
                If String.Equals(_towPanel, value, StringComparison.Ordinal) Then Return
                _towPanel = value
                RaisePropertyChanged()
            End Set
        End Property

        Private _towWindLoad As String
        Public Property TowWindLoad() As String
            Get
                Return _towWindLoad
            End Get
            Set(value As String)
                If String.Equals(_towWindLoad, value, StringComparison.Ordinal) Then Return
                _towWindLoad = value
                RaisePropertyChanged()
            End Set
        End Property


        Private _slopeObj As SlopeGrid
        Public Property SlopeObj() As SlopeGrid
            Get
                Return _slopeObj
            End Get
            Set(value As SlopeGrid)
                ' Shared Object.Equals handles Nothing on either side and otherwise calls the
                ' instance's Equals. Whether an equal but distinct object raises an event
                ' therefore depends on SlopeGrid and PanelGrid.
                If Equals(_slopeObj, value) Then Return
                _slopeObj = value
                RaisePropertyChanged()
            End Set
        End Property

        Private _panelObj As PanelGrid
        Public Property PanelObj() As PanelGrid
            Get
                Return _panelObj
            End Get
            Set(value As PanelGrid)
                If Equals(_panelObj, value) Then Return
                _panelObj = value
                RaisePropertyChanged()
            End Set
        End Property

        Private _towPanelType As String
        Public Property TowPanelType() As String
            Get
                Return _towPanelType
            End Get
            Set(value As String)
                If String.Equals(_towPanelType, value, StringComparison.Ordinal) Then Return
                _towPanelType = value
                RaisePropertyChanged()
            End Set
        End Property

        Private _legPanelsList As List(Of PanelGrid)
        ''' <summary>
        ''' LegPanelsList is a plain List, so changes to its contents notify nothing; only replacing
        ''' the list raises PropertyChanged.
        ''' </summary>
        Public Property LegPanelsList() As List(Of PanelGrid)
            Get
                Return _legPanelsList
            End Get
            Set(value As List(Of PanelGrid))
                If Equals(_legPanelsList, value) Then Return
                _legPanelsList = value
                RaisePropertyChanged()
            End Set
        End Property


        ''' <summary>
        ''' Fills every text field and both grid objects with TowSymbols placeholders, so a new row
        ''' shows placeholder values instead of blanks. LegPanelsList is left as Nothing.
        ''' </summary>
        Public Sub New(DefTowPanelID As Integer)
            TowPanelID = DefTowPanelID
            TowSlope = TowSymbols.EmptySlope
            TowPanel = TowSymbols.EmptyPanel
            TowWindLoad = TowSymbols.EmptyToBeDefined
            PanelObj = New PanelGrid(TowSymbols.EmptyPanel)
            SlopeObj = New SlopeGrid(TowSymbols.EmptySlope)
            TowPanelType = TowSymbols.EmptyToBeDefined
        End Sub

        Public Sub New(item As TowCombPanelsGrid)
            TowPanelID = item.TowPanelID
            TowSlope = item.TowSlope
            TowPanel = item.TowPanel
            TowWindLoad = item.TowWindLoad
            ' The ?. lets a source with no PanelObj produce a copy with no PanelObj, since CType
            ' of Nothing is Nothing. SlopeObj has no such guard, so the source's SlopeObj must be
            ' set. Clone returns Object, hence the casts.
            PanelObj = CType(item.PanelObj?.Clone(), PanelGrid)
            SlopeObj = CType(item.SlopeObj.Clone(), SlopeGrid)
            TowPanelType = item.TowPanelType
            ' A source without a leg list yields a copy whose list is also Nothing rather than
            ' empty, keeping the two states distinct. When the list exists, each entry is cloned
            ' into a new list.
            If item.LegPanelsList IsNot Nothing Then
                LegPanelsList = New List(Of PanelGrid)
                For Each LegPanel As PanelGrid In item.LegPanelsList
                    LegPanelsList.Add(CType(LegPanel.Clone(), PanelGrid))
                Next
            End If
        End Sub

    End Class


#End Region

End Class
End Namespace
