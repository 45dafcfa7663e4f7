' Lets the user review and edit the flange direction, bolt diameter and bolt count of every tower
' member, then write the edits back to the shared view model. Window_Loaded copies each member of
' MemberTopology.AppGlobals.ViewModel.TowerIFCMembers into a Short_IFC_Member row and binds the
' rows to the grid. Edits change only these row copies until BtnUpdate_Click writes them back to
' the model members, matched by name. BtnDefault_Click resets the rows from the default values
' copied at load. Direction codes are turned into names for display and back into numbers on
' update.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports AlreTor

Namespace BelneRex
Public Class ModifyFlangeWindow
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Row copy of one model member for the grid, holding its editable values beside its default
    ''' values, so edits stay here until written back.
    ''' </summary>
    Public Class Short_IFC_Member
        Implements INotifyPropertyChanged
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Private Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Private _TeklaName As String
        Public Property TeklaName() As String
            Get
                Return _TeklaName
            End Get
            Set
                ' Skipping unchanged values raises PropertyChanged only on a real change, so the
                ' grid refreshes only when a value differs, such as after a reset to defaults.
                If String.Equals(_TeklaName, Value, StringComparison.Ordinal) Then
                    Return
                End If

                _TeklaName = Value
                NotifyPropertyChanged("TeklaName")
            End Set
        End Property
        Private _FlangeDirection As String
        Public Property FlangeDirection() As String
            Get
                Return _FlangeDirection
            End Get
            Set
                If String.Equals(_FlangeDirection, Value, StringComparison.Ordinal) Then
                    Return
                End If

                _FlangeDirection = Value
                NotifyPropertyChanged("FlangeDirection")
            End Set
        End Property
        Private _BoltDiameter As String
        Public Property BoltDiameter() As String
            Get
                Return _BoltDiameter
            End Get
            Set
                If String.Equals(_BoltDiameter, Value, StringComparison.Ordinal) Then
                    Return
                End If

                _BoltDiameter = Value
                NotifyPropertyChanged("BoltDiameter")
            End Set
        End Property
        Private _BoltCount As Integer
        Public Property BoltCount() As Integer
            Get
                Return _BoltCount
            End Get
            Set
                If _BoltCount = Value Then
                    Return
                End If
                _BoltCount = Value
                NotifyPropertyChanged("BoltCount")
            End Set
        End Property
        Private _TeklaMClass As String
        Public Property TeklaMClass() As String
            Get
                Return _TeklaMClass
            End Get
            Set
                If String.Equals(_TeklaMClass, Value, StringComparison.Ordinal) Then
                    Return
                End If
                _TeklaMClass = Value
                NotifyPropertyChanged("TeklaMClass")
            End Set
        End Property

        Private _DefaultFlangeDirection As String
        Public Property DefaultFlangeDirection() As String
            Get
                Return _DefaultFlangeDirection
            End Get
            Set
                If String.Equals(_DefaultFlangeDirection, Value, StringComparison.Ordinal) Then
                    Return
                End If
                _DefaultFlangeDirection = Value
                NotifyPropertyChanged("DefaultFlangeDirection")
            End Set
        End Property
        Private _DefaultBoltDia As String
        Public Property DefaultBoltDia() As String
            Get
                Return _DefaultBoltDia
            End Get
            Set
                If String.Equals(_DefaultBoltDia, Value, StringComparison.Ordinal) Then
                    Return
                End If
                _DefaultBoltDia = Value
                NotifyPropertyChanged("DefaultBoltDia")
            End Set
        End Property
        ''' <summary>
        ''' Held as a string even though the constructor takes an Integer; the value is converted
        ''' both when stored and when BtnDefault_Click copies it back into the Integer BoltCount.
        ''' </summary>
        Private _DefaultBoltCount As String
        Public Property DefaultBoltCount() As String
            Get
                Return _DefaultBoltCount
            End Get
            Set
                If String.Equals(_DefaultBoltCount, Value, StringComparison.Ordinal) Then
                    Return
                End If
                _DefaultBoltCount = Value
                NotifyPropertyChanged("DefaultBoltCount")
            End Set
        End Property
        Public Sub New(_Name As String, _MClass As String, _Direction As String, _BoltDia As String, _BoltCount As Integer, _DefDirection As String, _DefBoltDia As String, _DefBoltCount As Integer)
            TeklaName = _Name
            TeklaMClass = _MClass
            FlangeDirection = _Direction
            BoltDiameter = _BoltDia
            BoltCount = _BoltCount
            DefaultFlangeDirection = _DefDirection
            DefaultBoltDia = _DefBoltDia
            DefaultBoltCount = _DefBoltCount
        End Sub
    End Class

    Private _UI_IFC_Members As ObservableCollection(Of Short_IFC_Member)
    Public Property UI_IFC_Members() As ObservableCollection(Of Short_IFC_Member)
        Get
            Return _UI_IFC_Members
        End Get
        Set

            ' Object.Equals compares the collections by reference, so only assigning a different
            ' collection instance notifies the binding.
            If Object.Equals(_UI_IFC_Members, Value) Then
                Return
            End If

            _UI_IFC_Members = Value
            NotifyPropertyChanged("UI_IFC_Members")
        End Set
    End Property

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' The five names are listed in the same order as the codes 0 to 4 used by
        ' GetDirectionString and GetDirectionValue.
        CmbFlangeDirection.ItemsSource = New ObservableCollection(Of String) From {"Leg", "ITPI", "ITPO", "OTPI", "OTPO"}
        CmbBoltDia.ItemsSource = New ObservableCollection(Of String) From {"12", "16", "20", "24"}

        ' A new collection is built on every load, so rows reflect the model as it is when the
        ' window opens; both buttons rely on this collection existing.
        UI_IFC_Members = New ObservableCollection(Of Short_IFC_Member)
        For Each mb In MemberTopology.AppGlobals.ViewModel.TowerIFCMembers
            ' Directions are shown by name, so GetDirectionString turns the stored code into the
            ' text the direction combo box lists.
            UI_IFC_Members.Add(New Short_IFC_Member(mb.Name, mb.MClass, GetDirectionString(mb.FlangeDirection), mb.DesignGroupData.BoltDia,
                                                    mb.DesignGroupData.BoltCount, GetDirectionString(mb.DefaultFlangeDirection), mb.DefaultBoltDia, mb.DefaultBoltCount))
        Next
        GridMemberFlange.ItemsSource = UI_IFC_Members
    End Sub

    Private Sub ModifyFlangeWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Runs on every activation, so the window can never be made narrower than the width it had
        ' when it was last activated.
        Me.MinWidth = Me.Width
    End Sub

    Private Sub BtnDefault_Click(sender As Object, e As RoutedEventArgs)
        ' Only the three editable fields are reset in the rows; the model is unchanged until
        ' Update is clicked.
        For Each gm In UI_IFC_Members

            gm.FlangeDirection = gm.DefaultFlangeDirection
            gm.BoltDiameter = gm.DefaultBoltDia
            gm.BoltCount = gm.DefaultBoltCount
        Next
    End Sub

    Private Sub BtnUpdate_Click(sender As Object, e As RoutedEventArgs)
        For Each gm In UI_IFC_Members
            ' Rows are matched to model members by TeklaName, so if two members share a name, the
            ' first one found receives the values.
            Dim mb = MemberTopology.AppGlobals.ViewModel.TowerIFCMembers.FirstOrDefault(Function(x) x.Name = gm.TeklaName)
            ' The shown name is turned back into its numeric code before it is stored in the
            ' model.
            mb.FlangeDirection = GetDirectionValue(gm.FlangeDirection)
            mb.DesignGroupData.BoltDia = gm.BoltDiameter
            mb.DesignGroupData.BoltCount = gm.BoltCount
        Next
    End Sub
    ''' <summary>
    ''' Maps a stored code to its display name; for example "2" gives "ITPO", and any code outside
    ''' "0" to "4" gives an empty string.
    ''' </summary>
    Private Function GetDirectionString(_FlangeValue As String) As String
        Select Case _FlangeValue
            Case "0"
                Return "Leg"
            Case "1"
                Return "ITPI"
            Case "2"
                Return "ITPO"
            Case "3"
                Return "OTPI"
            Case "4"
                Return "OTPO"
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Inverse of GetDirectionString; any text not in the list, including the empty string, gives
    ''' 0, the code for "Leg". So a member whose code was not recognised shows a blank direction and
    ''' is written back as 0 on update.
    ''' </summary>
    Private Function GetDirectionValue(_FlangeString As String) As Integer
        Select Case _FlangeString
            Case "Leg"
                Return 0
            Case "ITPI"
                Return 1
            Case "ITPO"
                Return 2
            Case "OTPI"
                Return 3
            Case "OTPO"
                Return 4
            Case Else
                Return 0
        End Select
    End Function
End Class
End Namespace
