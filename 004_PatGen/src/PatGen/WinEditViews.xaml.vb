' Shows the views of the parent window's CAD panel as rows in a grid and sends edit and delete
' requests for a row back to that parent. LoadContent copies each view into a ViewInfo row,
' numbers the rows from 1 in enumeration order, and replaces PanelViews as a whole so the bindings
' pick up the new list. It runs on Loaded and again whenever the window becomes visible. Row
' buttons take their ViewInfo from the button's DataContext and pass the zero-based index ID - 1
' to ParentWin.UpdateViews. Closing only hides the window, so the same instance is shown again
' later, and ParentWin must be set before it loads.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports App.Text
Imports AlreTor

Namespace PatGen
Public Class WinEditViews : Implements INotifyPropertyChanged
    ''' <summary>
    ''' The owning main window. Its CADPanel supplies the views, and its UpdateViews applies edits
    ''' and deletions.
    ''' </summary>
    Public ParentWin As MainPWindow
    ' Multicasting Event Handler - EventArgs
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ' This method is called by the Set accessor of each property. -> CallerMemberName
    ' The CallerMemberName attribute that is applied to the optional propertyName parameter.
    Protected Sub NotifyPropertyChanged(<CallerMemberName()> Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub



    ''' <summary>
    ''' One grid row: a copy of a panel view's number, name, default flag and three nodes. Change
    ''' notification lets the grid update when the delete renumbering below rewrites a row.
    ''' </summary>
    Public Class ViewInfo : Implements INotifyPropertyChanged
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Sub NotifyPropertyChanged(<CallerMemberName()> Optional ByVal propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' 1-based position of the row in PanelViews; the row handlers subtract 1 to get the index
        ''' they pass to the parent.
        ''' </summary>
        Private _ID As Integer
        Public Property ID As Integer
            Get
                Return _ID
            End Get
            Set(ByVal value As Integer)
                ' Each setter returns early when the value is unchanged, so no PropertyChanged is
                ' raised. The property name it sends comes from StringTable, not from
                ' CallerMemberName.
                If _ID = value Then
                    Return
                End If
                _ID = value
                NotifyPropertyChanged(StringTable.GetString630())
            End Set
        End Property

        Private _SNum As Integer
        Public Property SNum As Integer
            Get
                Return _SNum
            End Get
            Set(ByVal value As Integer)
                If _SNum = value Then
                    Return
                End If
                _SNum = value
                NotifyPropertyChanged(StringTable.GetString631())
            End Set
        End Property

        Private _Name As String
        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                ' Uses ordinal comparison, so a change in letter case alone counts as a change and
                ' notifies.
                If String.Equals(_Name, value, StringComparison.Ordinal) Then
                    Return
                End If
                _Name = value
                NotifyPropertyChanged(StringTable.GetString448())
            End Set
        End Property

        Private _IsDefault As Boolean
        Public Property IsDefault As Boolean
            Get
                Return _IsDefault
            End Get
            Set(ByVal value As Boolean)
                If _IsDefault = value Then
                    Return
                End If
                _IsDefault = value
                NotifyPropertyChanged(StringTable.GetString632())
            End Set
        End Property

        Private _Point1 As Pat_Node
        Public Property Point1 As Pat_Node
            Get
                Return _Point1
            End Get
            Set(ByVal value As Pat_Node)
                ' Object.Equals handles Nothing on either side and otherwise uses Pat_Node's own
                ' Equals.
                If Object.Equals(_Point1, value) Then
                    Return
                End If

                _Point1 = value
                NotifyPropertyChanged(StringTable.GetString633())
            End Set
        End Property

        Private _Point2 As Pat_Node
        Public Property Point2 As Pat_Node
            Get
                Return _Point2
            End Get
            Set(ByVal value As Pat_Node)
                If Object.Equals(_Point2, value) Then
                    Return
                End If

                _Point2 = value
                NotifyPropertyChanged(StringTable.GetString634())
            End Set
        End Property

        Private _Point3 As Pat_Node
        Public Property Point3 As Pat_Node
            Get
                Return _Point3
            End Get
            Set(ByVal value As Pat_Node)
                If Object.Equals(_Point3, value) Then
                    Return
                End If

                _Point3 = value
                NotifyPropertyChanged(StringTable.GetString635())
            End Set
        End Property

    End Class

    Private _PanelViews As New ObservableCollectionFast(Of ViewInfo)
    Public Property PanelViews As ObservableCollectionFast(Of ViewInfo)
        Get
            Return _PanelViews
        End Get
        Set(ByVal value As ObservableCollectionFast(Of ViewInfo))
            ' LoadContent passes a new collection each time, so the grid is rebound to the fresh
            ' list instead of being edited in place.
            If Object.Equals(_PanelViews, value) Then
                Return
            End If

            _PanelViews = value
            NotifyPropertyChanged(StringTable.GetPanelViewsName())
        End Set
    End Property


    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        LoadContent()
    End Sub

    ' Content only loads when it becomes visible
    Private Sub WinEditViews_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        If IsVisible Then LoadContent()
    End Sub

    Public Sub LoadContent()
        Dim i As Integer = 0
        ' Rows are built in a separate collection and assigned once, so the grid sees one
        ' replacement instead of one change per row.
        Dim tmp As New ObservableCollectionFast(Of ViewInfo)
        For Each v As Pat_View In ParentWin.CADPanel.Views
            ' SNum, Name and the points are copied from the view as they are now, so later panel
            ' changes show only after another LoadContent.
            tmp.Add(New ViewInfo With {.ID = i + 1, .SNum = v.SNum, .Name = v.Name, .IsDefault = v.IsDefault, .Point1 = v.Point1, .Point2 = v.Point2, .Point3 = v.Point3})
            i += 1
        Next
        PanelViews = tmp
    End Sub

    Private Sub EditRow_Click(sender As Object, e As RoutedEventArgs)
        Dim Temp_View As ViewInfo = TryCast(DirectCast(sender, Button).DataContext, ViewInfo)
        ' While the parent reports it is in the middle of a function, the request is refused with
        ' a message and nothing changes.
        If ParentWin.In_Middle_Of_a_Function Then
            MessageBox.Show(StringTable.GetBusyMessage(), StringTable.GetViewsCaption(), MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            ParentWin.UpdateViews(Temp_View.ID - 1, StringTable.GetEditViewAction())
        End If
    End Sub

    Private Sub DeleteRow_Click(sender As Object, e As RoutedEventArgs)
        Dim Temp_View As ViewInfo = TryCast(DirectCast(sender, Button).DataContext, ViewInfo)
        If ParentWin.In_Middle_Of_a_Function Then
            MessageBox.Show(StringTable.GetBusyMessage(), StringTable.GetViewsCaption(), MessageBoxButton.OK, MessageBoxImage.Information)
        Else
            ' No is the default button, so pressing Enter on the prompt keeps the view.
            If MessageBox.Show(Me, StringTable.GetDeletePromptStart() & Temp_View.Name & StringTable.GetDeletePromptEnd(), StringTable.GetViewsCaption(), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) = MessageBoxResult.Yes Then
                PanelViews.Remove(Temp_View)
                ' Renumbers the rows that followed the removed one. Example: with IDs 1 to 4 and
                ' ID 2 deleted, Remove leaves the old rows 3 and 4 at indices 1 and 2. They get
                ' IDs 2 and 3, their SNum drops by 1, and each name is rebuilt from the
                ' StringTable prefix and the new SNum.
                For i As Integer = Temp_View.ID - 1 To PanelViews.Count - 1
                    PanelViews(i).ID = i + 1
                    PanelViews(i).SNum -= 1
                    PanelViews(i).Name = StringTable.GetViewNamePrefix() & PanelViews(i).SNum
                Next
                ' The parent receives the removed row's zero-based index after the grid has
                ' already been renumbered.
                ParentWin.UpdateViews(Temp_View.ID - 1, StringTable.GetDeleteViewAction())
            End If
        End If
    End Sub

    Private Sub DataGrid_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        ' Scrolls by a third of the wheel delta: one notch of 120 moves the offset by 40, and a
        ' positive delta scrolls up.
        DataGrid_ScrollViewer.ScrollToVerticalOffset(DataGrid_ScrollViewer.VerticalOffset - e.Delta / 3)
    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        ' Cancelling the close and hiding keeps this instance for reuse; IsVisibleChanged reloads
        ' the rows when it is shown again.
        e.Cancel = True
        Me.Hide()
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        ' Close raises Closing, so this button hides the window through the handler above.
        Close()
    End Sub

    Private Sub DataGrid_MouseDown(sender As Object, e As MouseButtonEventArgs)
    End Sub

End Class
End Namespace
