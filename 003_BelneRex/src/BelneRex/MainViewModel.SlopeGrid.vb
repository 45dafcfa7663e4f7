' Part of the main view model that supplies data for the settings panel and the dependency-graph
' display, plus the row types that grids bind to. LoadEntries filters the catalog settings down to
' a fixed set of keys, and the static helpers turn raw strings and flags into display text.
' UpdateDependencyGraph reads a recalculation result and writes the expansion snapshot and the
' status text, and each property setter raises change notification for the view. SlopeGrid rows
' own a collection of PanelGrid rows, and both expose change notification and a shallow copy.
Imports HelixToolkit.Wpf.SharpDX
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports PatGen
Imports AlreTor
Imports RuleCatalog
Imports Resources2


Namespace BelneRex
    Partial Public Class MainViewModel
        Inherits BaseViewModel

#Region "Panel Methods"
        ''' <summary>
        ''' Returns only the catalog settings whose key is in a fixed allow-list, keeping the order
        ''' in which BuildCatalogSettings produced them.
        ''' </summary>
        Private Function LoadEntries() As List(Of SettingDisplayItem)
            ' The set ignores case, so a catalog key that differs from a resource key only in
            ' letter case still passes the filter.
            Dim keys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
                ResourceStrings.PID,
                ResourceStrings.PN,
                ResourceStrings.XHeight,
                ResourceStrings.DThick,
                ResourceStrings.DWidth,
                ResourceStrings.Des,
                ResourceStrings.Hw,
                ResourceStrings.WholeH,
                ResourceStrings.VStartH,
                ResourceStrings.VRotAngle,
                ResourceStrings.TopH,
                ResourceStrings.BotH,
                ResourceStrings.Flan_Count,
                ResourceStrings.LFlanFlag,
                ResourceStrings.RFlanFlag,
                ResourceStrings.TFlanFlag,
                ResourceStrings.BFlanFlag,
                ResourceStrings.CompareKey18,
                ResourceStrings.CompareKey19
            }

            ' Filters with Where rather than looking keys up, so a key that appears twice in the
            ' catalog output appears twice in the result, and an allow-listed key missing from the
            ' catalog is simply absent.
            Return BuildCatalogSettings().
                Where(Function(settingItem As SettingDisplayItem) keys.Contains(settingItem.Key)).
                ToList()
        End Function

        ''' <summary>
        ''' Appends one display row to any collection the caller passes in; the collection is
        ''' changed in place and nothing is returned.
        ''' </summary>
        Private Shared Sub AddEntry(
            ByVal propertyList As ICollection(Of SettingDisplayItem),
            ByVal key As String,
            ByVal displayName As String,
            ByVal displayValue As String)

            ' A Nothing display value is stored as the EmptyString resource, so bound cells never
            ' receive Nothing from this path.
            propertyList.Add(New SettingDisplayItem() With {
                .Key = key,
                .DisplayName = displayName,
                .DisplayValue = If(displayValue, ResourceStrings.EmptyString)
            })
        End Sub

        ''' <summary>
        ''' Maps False to the No resource text and True to the Yes resource text.
        ''' </summary>
        Private Shared Function ToYesNoText(yesNo As Boolean) As String
            If yesNo = False Then
                Return ResourceStrings.No
            End If

            Return ResourceStrings.Yes
        End Function

        ''' <summary>
        ''' Maps a type name to its display form. The input is trimmed and upper-cased for matching,
        ''' but an unmatched value is returned trimmed in its original case.
        ''' </summary>
        Private Shared Function NormalizeTypeName(str As String) As String
            ' Nothing becomes the EmptyString resource before Trim, so a Nothing argument does not
            ' throw here.
            Dim normalized As String = If(str, ResourceStrings.EmptyString).Trim()
            Dim upper = normalized.ToUpperInvariant()
            ' The cases compare against the upper-cased text, so a resource value only matches
            ' when it is equal to that upper-cased form character for character.
            Select Case upper
                Case ResourceStrings.BSurF
                    Return ResourceStrings.BSurS
                Case ResourceStrings.BOpenF
                    Return ResourceStrings.BOpenS
                Case ResourceStrings.BClose_WF
                    Return ResourceStrings.BClose_WS
                Case ResourceStrings.LFlanF
                    Return ResourceStrings.LFlanS
                Case ResourceStrings.BlankF
                    Return ResourceStrings.BlankS
                Case Else
                    ' Fallback for unmatched input: whitespace-only text gives Not_Available, and
                    ' anything else is returned trimmed but not upper-cased. For example, " abc "
                    ' gives "abc" when no case matches "ABC".
                    Return If(String.IsNullOrWhiteSpace(normalized), ResourceStrings.Not_Available, normalized)
            End Select
        End Function

        ''' <summary>
        ''' Works like NormalizeTypeName: trim, upper-case to pick a case, map each listed status to
        ''' its paired resource, and otherwise return the trimmed text or Not_Available when it is
        ''' blank.
        ''' </summary>
        Private Shared Function NormalizeStatus(str As String) As String
            Dim normalized As String = If(str, ResourceStrings.EmptyString).Trim()
            Dim upper = normalized.ToUpperInvariant()
            Select Case upper
                ' Each case returns the resource paired with it in this list. The method does not
                ' derive the result from the input text.
                Case ResourceStrings.Vmd3s
                    Return ResourceStrings.Vmd3D
                Case ResourceStrings.Vm80D
                    Return ResourceStrings.Vm80S
                Case ResourceStrings.Vm90D
                    Return ResourceStrings.Vm90S
                Case ResourceStrings.Vm95D
                    Return ResourceStrings.Vm95S
                Case ResourceStrings.Vm101D
                    Return ResourceStrings.Vm101S
                Case ResourceStrings.Vm105D
                    Return ResourceStrings.Vm105S
                Case Else
                    ' The same blank-or-trimmed fallback as the type-name mapping, so unknown
                    ' statuses still display rather than vanish.
                    Return If(String.IsNullOrWhiteSpace(normalized), ResourceStrings.Not_Available, normalized)
            End Select
        End Function

#End Region

#Region "Mirilio Dependency Graph"
        ''' <summary>
        ''' Read-only view of the backing bolt library field, so a binding only sees a new library
        ''' when something else replaces the field.
        ''' </summary>
        Public ReadOnly Property BoltParameterLibrary As AlreTor.BoltParameterLibrary
            Get
                Return _boltLibrary
            End Get
        End Property

        ''' <summary>
        ''' Exposes the backing collection itself, not a copy, so items added to or removed from it
        ''' reach bound views through the collection's own change events.
        ''' </summary>
        Public ReadOnly Property MirilioSettingsLibraries As ObservableCollection(Of TglbLibrary)
            Get
                Return _boltLibraryItems
            End Get
        End Property

        ''' <summary>
        ''' Snapshot shown by the dependency-graph view. Replacing it raises change notification
        ''' only when the new value differs from the old one.
        ''' </summary>
        Public Property MirilioDependencyExpansion As IFCDependencyExpansionSnapshot
            Get
                Return _dependencyExpansion
            End Get
            Set(value As IFCDependencyExpansionSnapshot)
                ' The shared Equals returns True when both sides are Nothing and otherwise uses
                ' the stored snapshot's own Equals, so setting an equal but different instance
                ' does not notify.
                If Equals(_dependencyExpansion, value) Then
                    Return
                End If

                If ReferenceEquals(_dependencyExpansion, value) Then
                    Return
                End If

                _dependencyExpansion = value
                ' The notification name comes from a resource string, not the property name, so
                ' the binding only refreshes if that resource matches the name the view binds to.
                MyBase.NotifyPropertyChanged(ResourceStrings.MirilioDependencyExpansion)
            End Set
        End Property

        ''' <summary>
        ''' Status text for the dependency graph. After any set the stored value is never Nothing,
        ''' because Nothing is replaced by the EmptyString resource.
        ''' </summary>
        Public Property MirilioDependencyGraphStatus As String
            Get
                Return _dependencyGraphStatus
            End Get
            Set(value As String)
                ' An ordinal compare skips the update when the exact same text is set again.
                If String.Equals(_dependencyGraphStatus, value, StringComparison.Ordinal) Then
                    Return
                End If

                ' A Nothing value is turned into the EmptyString resource and compared again, so
                ' repeatedly setting Nothing raises at most one notification.
                Dim normalizedValue As String = If(value, ResourceStrings.EmptyString)
                If String.Equals(_dependencyGraphStatus, normalizedValue, StringComparison.Ordinal) Then
                    Return
                End If

                _dependencyGraphStatus = normalizedValue
                MyBase.NotifyPropertyChanged(ResourceStrings.MirilioDependencyGraph_Status)
            End Set
        End Property

        ''' <summary>
        ''' Clears the snapshot first, then sets the text, so a view that reacts to either
        ''' notification never shows an old graph next to the new message.
        ''' </summary>
        Friend Sub ShowDependencyMessage(value As String)
            MirilioDependencyExpansion = Nothing
            MirilioDependencyGraphStatus = value
        End Sub

        ''' <summary>
        ''' Publishes the dependency-graph state of a recalculation. Only Compare or Incremental
        ''' requests produce a graph; any other request, or a missing plan, shows a placeholder
        ''' message instead.
        ''' </summary>
        Friend Sub UpdateDependencyGraph(importedDrawing As RecalculationResult)
            ' AndAlso binds tighter than OrElse, so this reads as: plan missing, or requested mode
            ' is neither Compare nor Incremental. The null-conditional keeps a Nothing result from
            ' throwing, and in that case the check ends on the first operand.
            If importedDrawing?.Plan Is Nothing OrElse
               importedDrawing.Plan.RequestedMode <> IFCIncrementalCalculationMode.Compare AndAlso
               importedDrawing.Plan.RequestedMode <> IFCIncrementalCalculationMode.Incremental Then
                ShowDependencyMessage(ResourceStrings.Placeholder_The)
                Return
            End If

            ' The result's own fallback reason wins. The plan's reason is used only when the
            ' result's reason is Nothing or whitespace.
            Dim fallbackReason As String = If(String.IsNullOrWhiteSpace(importedDrawing.FallbackReason), importedDrawing.Plan.FallbackReason, importedDrawing.FallbackReason)
            Dim dependencyExpansion As IFCDependencyExpansionSnapshot = importedDrawing.Plan.DependencyExpansion
            If dependencyExpansion Is Nothing Then
                ' When the plan built no expansion, an unavailable snapshot is made so the view
                ' still has an object to bind. Its text is DependencyGraphNotBuilt when there is
                ' no reason, or the _IFCFallback prefix followed by the reason, and the second
                ' argument is 0.
                dependencyExpansion = IFCDependencyExpansionSnapshot.CreateUnavailable(If(String.IsNullOrWhiteSpace(fallbackReason), ResourceStrings.DependencyGraphNotBuilt, ResourceStrings._IFCFallback & fallbackReason), 0)
            End If

            MirilioDependencyExpansion = dependencyExpansion
            ' This test uses the plan's actual Mode, not RequestedMode, so a requested Incremental
            ' run whose Mode is Compare is reported as a comparison.
            Dim modeSummary As String = If(importedDrawing.Plan.Mode = IFCIncrementalCalculationMode.Compare, ResourceStrings.IFCComparisonRan, ResourceStrings.MirilioDependencyGraph_Build)
            ' In Compare mode with a non-blank fallback reason, the detail is that reason; in
            ' every other case it is the snapshot's Description. For example, Mode Compare with
            ' reason "R" gives IFCComparisonRan followed by "R".
            Dim detailSummary As String = If(importedDrawing.Plan.Mode = IFCIncrementalCalculationMode.Compare AndAlso Not String.IsNullOrWhiteSpace(fallbackReason), fallbackReason, dependencyExpansion.Description)
            ' A verification summary, when present, replaces the composed text completely; the
            ' mode and detail text are used only when Verification or its Summary is Nothing.
            MirilioDependencyGraphStatus = If(importedDrawing.Verification?.Summary, modeSummary & detailSummary)
        End Sub
#End Region

        ''' <summary>
        ''' A release note with display extras: a flag for the newest entry and a shortcut to its
        ''' change list.
        ''' </summary>
        Public Class ReleaseNoteDisplay
            Inherits ReleaseNote

            Public Property IsLatest As Boolean
            ''' <summary>
            ''' Looks up the change list in RSections under the Changes key first, then the Change
            ''' key. It returns Nothing when RSections is Nothing or when neither key is present, so
            ''' callers must handle Nothing.
            ''' </summary>
            Public ReadOnly Property Changes As List(Of String)
                Get
                    If RSections Is Nothing Then Return Nothing

                    ' Both lookups share one out variable. The second lookup runs only after the
                    ' first has failed.
                    Dim out As List(Of String) = Nothing
                    If RSections.TryGetValue(ResourceStrings.Changes, out) Then
                        Return out
                    End If

                    If RSections.TryGetValue(ResourceStrings.Change, out) Then
                        Return out
                    End If

                    Return Nothing
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Plain holder grouping a member's name, number, panel id, count and design group; the
        ''' fields are public and can be changed freely after construction.
        ''' </summary>
        Public Class MemberInfo
            Public PLSName As String
            Public DesignGroupData As DesignGroup
            Public MemberNum As String
            Public PanelID As String
            Public MembersCount As Integer
            ''' <summary>
            ''' Copies each argument into its field as given, without checks, so Nothing strings or
            ''' a negative count are stored unchanged.
            ''' </summary>
            Public Sub New(_Name As String, _Num As String, _PID As String, _Count As Integer, _Design As DesignGroup)
                Me.PLSName = _Name
                Me.MemberNum = _Num
                Me.PanelID = _PID
                Me.MembersCount = _Count
                Me.DesignGroupData = _Design
            End Sub

        End Class

        ''' <summary>
        ''' One row of the slope grid. It holds numeric dimensions, matching text-entry copies of
        ''' them, slope angles and the panels in the slope, and it reports validation through
        ''' IDataErrorInfo.
        ''' </summary>
        Public Class SlopeGrid
            Implements INotifyPropertyChanged
            Implements IDataErrorInfo
            Implements ICloneable

            ''' <summary>
            ''' Plain public field: writing it raises no change notification, unlike the properties
            ''' below.
            ''' </summary>
            Public PCount As Integer

            ''' <summary>
            ''' Every setter in this class passes an explicit resource name, so the CallerMemberName
            ''' default is not what raises these notifications.
            ''' </summary>
            Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
            End Sub

            ''' <summary>
            ''' Declared Private but bound to INotifyPropertyChanged, so subscribers reach it only
            ''' through the interface, which is how WPF bindings attach.
            ''' </summary>
            Private Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
            ''' <summary>
            ''' Panel rows owned by this slope. The constructor assigns a fresh collection, so the
            ''' list starts empty rather than Nothing.
            ''' </summary>
            Private _panelsList As ObservableCollection(Of PanelGrid)
            Public Property PanelsList As ObservableCollection(Of PanelGrid)
                Get
                    Return _panelsList
                End Get
                Set(value As ObservableCollection(Of PanelGrid))
                    ' The shared Equals on collections compares references unless the collection
                    ' type overrides Equals, so assigning a new list with the same items still
                    ' notifies.
                    If Equals(_panelsList, value) Then
                        Return
                    End If

                    _panelsList = value
                    RaisePropertyChanged(ResourceStrings.PList)
                End Set
            End Property


            Private _panelsExpanded As Boolean

            Public Property ArePanelsExpanded As Boolean
                Get
                    Return _panelsExpanded
                End Get
                Set(value As Boolean)
                    ' Boolean and integer setters skip the event when the value is unchanged, so
                    ' bindings that write back the same value do not loop.
                    If _panelsExpanded = value Then
                        Return
                    End If

                    _panelsExpanded = value
                    RaisePropertyChanged(ResourceStrings.IsExpanded)
                End Set
            End Property

            Private _usingFlag As Integer

            Public Property UsingFlag As Integer
                Get
                    Return _usingFlag
                End Get
                Set(value As Integer)
                    If _usingFlag = value Then
                        Return
                    End If

                    _usingFlag = value
                    RaisePropertyChanged(ResourceStrings.UseFlag)
                End Set
            End Property

            Private _slopeId As String

            Public Property ID As String
                Get
                    Return _slopeId
                End Get
                Set(value As String)
                    ' An ordinal compare treats strings that differ only in case as different ids
                    ' and raises the event for them.
                    If String.Equals(_slopeId, value, StringComparison.Ordinal) Then
                        Return
                    End If

                    _slopeId = value
                    RaisePropertyChanged(ResourceStrings.ID)
                End Set
            End Property

            Private _bottomWebThickness As Double
            Public Property BottomWebThickness As Double
                Get
                    Return _bottomWebThickness
                End Get
                Set(value As Double)
                    ' Doubles are compared exactly, so a value that differs by rounding noise
                    ' still counts as a change and raises the event.
                    If _bottomWebThickness = value Then
                        Return
                    End If

                    _bottomWebThickness = value
                    RaisePropertyChanged(ResourceStrings.BWT)
                End Set
            End Property

            Private _topWebThickness As Double

            Public Property TopWebThickness As Double
                Get
                    Return _topWebThickness
                End Get
                Set(value As Double)
                    If _topWebThickness = value Then
                        Return
                    End If

                    _topWebThickness = value
                    RaisePropertyChanged(ResourceStrings.TWT)
                End Set
            End Property

            Private _bottomWebLength As Double

            Public Property BottomWebLength As Double
                Get
                    Return _bottomWebLength
                End Get
                Set(value As Double)
                    If _bottomWebLength = value Then
                        Return
                    End If

                    _bottomWebLength = value
                    RaisePropertyChanged(ResourceStrings.BWL)
                End Set
            End Property

            Private _topWebLength As Double

            Public Property TopWebLength As Double
                Get
                    Return _topWebLength
                End Get
                Set(value As Double)
                    If _topWebLength = value Then
                        Return
                    End If

                    _topWebLength = value
                    RaisePropertyChanged(ResourceStrings.TWL)
                End Set
            End Property

            Private _height As Double

            Public Property Height As Double
                Get
                    Return _height
                End Get
                Set(value As Double)
                    If _height = value Then
                        Return
                    End If

                    _height = value
                    RaisePropertyChanged(ResourceStrings.Hght)
                End Set
            End Property

            Private _panelCount As Integer

            Public Property PanelCount As Integer
                Get
                    Return _panelCount
                End Get
                Set(value As Integer)
                    If _panelCount = value Then
                        Return
                    End If

                    _panelCount = value
                    RaisePropertyChanged(ResourceStrings.PanelCount)
                End Set
            End Property

            ''' <summary>
            ''' Text-entry copy of BottomWebThickness. Validation in Item reads this string
            ''' directly, so the text can hold invalid input without affecting the numeric property.
            ''' </summary>
            Private _bwtText As String

            Public Property BwtText As String
                Get
                    Return _bwtText
                End Get
                Set(value As String)
                    If String.Equals(_bwtText, value, StringComparison.Ordinal) Then
                        Return
                    End If

                    _bwtText = value
                    RaisePropertyChanged(ResourceStrings.SeBWT)
                End Set
            End Property

            Private _twtText As String

            Public Property TwtText As String
                Get
                    Return _twtText
                End Get
                Set(value As String)
                    If String.Equals(_twtText, value, StringComparison.Ordinal) Then
                        Return
                    End If

                    _twtText = value
                    RaisePropertyChanged(ResourceStrings.SeTWT)
                End Set
            End Property

            Private _bwlText As String

            Public Property BwlText As String
                Get
                    Return _bwlText
                End Get
                Set(value As String)
                    If String.Equals(_bwlText, value, StringComparison.Ordinal) Then
                        Return
                    End If

                    _bwlText = value
                    RaisePropertyChanged(ResourceStrings.SeBWL)
                End Set
            End Property

            Private _twlText As String

            Public Property TwlText As String
                Get
                    Return _twlText
                End Get
                Set(value As String)
                    If String.Equals(_twlText, value, StringComparison.Ordinal) Then
                        Return
                    End If

                    _twlText = value
                    RaisePropertyChanged(ResourceStrings.SeTWL)
                End Set
            End Property

            Private _heightText As String
            ''' <summary>
            ''' Text copy of Height. It keeps the lower-case name the grid binds to, and its
            ''' notification uses the sehght resource.
            ''' </summary>
            Public Property seHeight As String
                Get
                    Return _heightText
                End Get
                Set(value As String)
                    If String.Equals(_heightText, value, StringComparison.Ordinal) Then
                        Return
                    End If

                    _heightText = value
                    RaisePropertyChanged(ResourceStrings.sehght)
                End Set
            End Property

            Private _tranSlopeAngle As Decimal
            Public Property TranSlopeAngle As Decimal
                Get
                    Return _tranSlopeAngle
                End Get
                Set(value As Decimal)
                    ' Decimals are boxed and compared by value with the shared Equals, so the same
                    ' amount written with different scale, such as 1.0 and 1.00, is treated as
                    ' equal.
                    If Equals(_tranSlopeAngle, value) Then
                        Return
                    End If

                    _tranSlopeAngle = value
                    RaisePropertyChanged(ResourceStrings.TranSlopeAngle)
                End Set
            End Property

            Private _longSlopeAngle As Decimal
            Public Property LongSlopeAngle As Decimal
                Get
                    Return _longSlopeAngle
                End Get
                Set(value As Decimal)
                    If Equals(_longSlopeAngle, value) Then
                        Return
                    End If

                    _longSlopeAngle = value
                    RaisePropertyChanged(ResourceStrings.LongSlopeAngle)
                End Set
            End Property

            Private _usedHeight As Decimal
            Public Property UsedHeight As Decimal
                Get
                    Return _usedHeight
                End Get
                Set(value As Decimal)
                    If Equals(_usedHeight, value) Then
                        Return
                    End If

                    _usedHeight = value
                    RaisePropertyChanged(ResourceStrings.UsedHeight)
                End Set
            End Property

            ''' <summary>
            ''' Object-level error is always Nothing; all validation is done per column in Item.
            ''' </summary>
            Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
                Get
                    Return Nothing
                End Get
            End Property

            ''' <summary>
            ''' Returns an error message for the named column, or the EmptyString resource when the
            ''' column is valid or is not checked. Numeric columns fail only when below zero, for
            ''' example Height = -1 gives VNonN.
            ''' </summary>
            Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
                Get
                    If columnName = ResourceStrings.BWT AndAlso BottomWebThickness < 0 Then
                        Return ResourceStrings.VNonN
                    ElseIf columnName = ResourceStrings.TWT AndAlso TopWebThickness < 0 Then
                        Return ResourceStrings.VNonN
                    ElseIf columnName = ResourceStrings.BWL AndAlso BottomWebLength < 0 Then
                        Return ResourceStrings.VNonN
                    ElseIf columnName = ResourceStrings.TWL AndAlso TopWebLength < 0 Then
                        Return ResourceStrings.VNonN
                    ElseIf columnName = ResourceStrings.Hght AndAlso Height < 0 Then
                        Return ResourceStrings.VNonN
                    ElseIf columnName = ResourceStrings.PanelCount AndAlso PanelCount < 0 Then
                        Return ResourceStrings.VNonN
                    ElseIf columnName = ResourceStrings.SeBWT Then
                        Dim value As String = Me.BwtText
                        Dim num As Double = 0
                        ' TryParse uses the current culture, so the decimal separator accepted
                        ' here depends on the user's regional settings.
                        If Double.TryParse(value, num) Then
                            If CDbl(Me.BwtText) < 0 Then
                                Return ResourceStrings.VNonN
                            End If
                        ElseIf Me.BwtText <> ResourceStrings.BlankValue Then
                            Return ResourceStrings.VNonND
                        End If
                    ElseIf columnName = ResourceStrings.SeTWT Then
                        Dim value As String = Me.TwtText
                        Dim num As Double = 0
                        If Double.TryParse(value, num) Then
                            If CDbl(Me.TwtText) < 0 Then
                                Return ResourceStrings.VNonN
                            End If
                        ElseIf Me.TwtText <> ResourceStrings.BlankValue Then
                            Return ResourceStrings.VNonND
                        End If
                    ElseIf columnName = ResourceStrings.SeBWL Then
                        Dim value As String = Me.BwlText
                        Dim num As Double = 0
                        If Double.TryParse(value, num) Then
                            If CDbl(Me.BwlText) < 0 Then
                                Return ResourceStrings.VNonN
                            End If
                        ElseIf Me.BwlText <> ResourceStrings.BlankValue Then
                            Return ResourceStrings.VNonND
                        End If
                    ElseIf columnName = ResourceStrings.SeTWL Then
                        Dim value As String = Me.TwlText
                        Dim num As Double = 0
                        If Double.TryParse(value, num) Then
                            If CDbl(Me.TwlText) < 0 Then
                                Return ResourceStrings.VNonN
                            End If
                        ElseIf Me.TwlText <> ResourceStrings.BlankValue Then
                            Return ResourceStrings.VNonND
                        End If
                    ElseIf columnName = ResourceStrings.sehght Then
                        Dim value As String = Me.seHeight
                        Dim num As Double = 0
                        If Double.TryParse(value, num) Then
                            If CDbl(Me.seHeight) < 0 Then
                                Return ResourceStrings.VNonN
                            End If
                        ElseIf Me.seHeight <> ResourceStrings.BlankValue Then
                            Return ResourceStrings.VNonND
                        End If
                    End If

                    ' No rule matched, so the column reports no error.
                    Return ResourceStrings.EmptyString
                End Get
            End Property

            ''' <summary>
            ''' MemberwiseClone makes a shallow copy: the clone shares the same PanelsList
            ''' collection object, so adding or removing panels through either copy affects both.
            ''' </summary>
            Public Function Clone() As Object Implements ICloneable.Clone
                Return MemberwiseClone()
            End Function

            ''' <summary>
            ''' The default id is the text "0". Setting the properties here raises events before
            ''' anyone can subscribe, and PanelsList is never left as Nothing.
            ''' </summary>
            Public Sub New(Optional SlopeId As String = "0")
                ArePanelsExpanded = True
                ID = SlopeId
                PanelsList = New ObservableCollection(Of PanelGrid)()
            End Sub
        End Class

        Partial Public Class PanelGrid
            Inherits Pat_Panel
            Implements INotifyPropertyChanged
            Implements ICloneable

            ''' <summary>
            ''' Backing state for one panel row: identity and naming, the heights that add up
            ''' through the slope, the cell-enable flags and brushes for the grid, mesh and plane
            ''' geometry, and one matching group of fields for each of four arms.
            ''' </summary>
            Private _panelId As Integer
            Private _panelName As String
            Private _panelCode As String
            Private _heightCellDisable As Boolean
            Private _sectionLabel As String
            Private _extnPanelCode As String
            Private _lowerHeight As Decimal
            Private _upperHeight As Decimal
            Private _girderTranCellDisable As Boolean
            Private _girderLongCellDisable As Boolean
            ''' <summary>
            ''' The brush is stored by reference, so the same brush object can be shared by many
            ''' rows.
            ''' </summary>
            Private _buttonColor As System.Windows.Media.Brush
            Private _usingFlag As Integer
            Private _cumulativeHeightTotal As Decimal
            Private _cumulativeSlopeHeight As Decimal
            Private _oldPanelType As String
            ''' <summary>
            ''' Geometry objects are held by reference, so the shallow Clone below shares these
            ''' meshes and planes with the original.
            ''' </summary>
            Private _lArmBotMesh As Polygon3D
            Private _lDArmBotMesh As Polygon3D
            Private _backTowerPlane As Polygon3D
            Private _frontTowerPlane As Polygon3D
            ''' <summary>
            ''' List of planes held by reference; a cloned panel shares the same list, so changes
            ''' through one copy appear in the other.
            ''' </summary>
            Private _horzTowerPlanes As List(Of Polygon3D)
            ''' <summary>
            ''' First of four arm groups (L, R, B, F) with the same layout: a panel, label texts, an
            ''' enabled flag, a detail panel, offset and ratio values, and four public planes,
            ''' bottom and top each in a plain and a D form.
            ''' </summary>
            Private _lArmPanel As Pat_Panel
            Private _lArmLabel As String
            Private _lArmNote As String
            Private _lArmTag As String
            Private _lArmEnabled As Boolean
            Private _lArmDetailPanel As Pat_Panel
            Private _lArmOffset As Double
            Private _lArmRatio As Double
            Private _lArmCaption As String
            Private _lArmSuffix As String
            ''' <summary>
            ''' Public fields, not properties, so assigning these planes raises no change
            ''' notification.
            ''' </summary>
            Public LArmBotPlane As Polygon3D
            Public LDArmBotPlane As Polygon3D
            Public LArmTopPlane As Polygon3D
            Public LDArmTopPlane As Polygon3D
            Private _rArmPanel As Pat_Panel
            Private _rArmLabel As String
            Private _rArmNote As String
            Private _rArmTag As String
            Private _rArmEnabled As Boolean
            Private _rArmDetailPanel As Pat_Panel
            Private _rArmOffset As Double
            Private _rArmRatio As Double
            Private _rArmCaption As String
            Private _rArmSuffix As String
            ''' <summary>
            ''' R arm planes, laid out like the L group above.
            ''' </summary>
            Public RArmBotPlane As Polygon3D
            Public RDArmBotPlane As Polygon3D
            Public RArmTopPlane As Polygon3D
            Public RDArmTopPlane As Polygon3D
            Private _bArmPanel As Pat_Panel
            Private _bArmLabel As String
            Private _bArmNote As String
            Private _bArmTag As String
            Private _bArmEnabled As Boolean
            Private _bArmDetailPanel As Pat_Panel
            Private _bArmOffset As Double
            Private _bArmRatio As Double
            Private _bArmCaption As String
            Private _bArmSuffix As String
            ''' <summary>
            ''' B arm planes, laid out like the L group above.
            ''' </summary>
            Public BArmBotPlane As Polygon3D
            Public BDArmBotPlane As Polygon3D
            Public BArmTopPlane As Polygon3D
            Public BDArmTopPlane As Polygon3D
            Private _fArmPanel As Pat_Panel
            Private _fArmLabel As String
            Private _fArmNote As String
            Private _fArmTag As String
            Private _fArmEnabled As Boolean
            Private _fArmDetailPanel As Pat_Panel
            Private _fArmOffset As Double
            Private _fArmRatio As Double
            Private _fArmCaption As String
            Private _fArmSuffix As String
            ''' <summary>
            ''' F arm planes, laid out like the L group above.
            ''' </summary>
            Public FArmBotPlane As Polygon3D
            Public FDArmBotPlane As Polygon3D
            Public FArmTopPlane As Polygon3D
            Public FDArmTopPlane As Polygon3D
            Private _buttonForeGroundColor As System.Windows.Media.Brush
            Private _extnAddlInputsCellDisable As Boolean
            Private _bodySlopeWidTran As String
            Private _bodySlopeHgtTran As String
            Private _bodySlopeWidLong As String
            Private _bodySlopeHgtLong As String
            Private _kinkHeight As String
            Private _kinkWidth As String
            Private _bwtLength As Double
            Private _bwtHeight As String
            Private _leftIPGrid As Pat_Panel
            Private _isReadOnly As Boolean
            Private _leftIPName As String
            Private _leftIPHeight As Double
            Private _leftIPWidth As String
            ''' <summary>
            ''' A reference to another panel object. Clone copies the reference, not the panel it
            ''' points to.
            ''' </summary>
            Private _linkedPanel As Pat_Panel
            Private _isExcluded As Boolean
            Private _excludeReason As String
            Private _excludeValue As Double
            Private _excludeSource As String

            ''' <summary>
            ''' Public here, unlike SlopeGrid's private event, so code can subscribe directly as
            ''' well as through the interface.
            ''' </summary>
            Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

            Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
            End Sub

            ''' <summary>
            ''' Shadows hides the base Pat_Panel Clone. A call made through a Pat_Panel variable
            ''' does not reach this method, while a call through ICloneable or a PanelGrid variable
            ''' does, and both give a shallow copy.
            ''' </summary>
            Public Shadows Function Clone() As Object Implements ICloneable.Clone
                Return MemberwiseClone()
            End Function

            ''' <summary>
            ''' Follows the same pattern as SlopeGrid.UsingFlag and raises the same UseFlag resource
            ''' name.
            ''' </summary>
            Public Property UsingFlag As Integer
                Get
                    Return _usingFlag
                End Get
                Set(value As Integer)
                    If _usingFlag = value Then
                        Return
                    End If

                    _usingFlag = value
                    RaisePropertyChanged(ResourceStrings.UseFlag)
                End Set
            End Property

            ''' <summary>
            ''' The integer panel id is separate from the string slope id on SlopeGrid; the two only
            ''' share the ID notification name.
            ''' </summary>
            Public Property ID As Int32
                Get
                    Return _panelId
                End Get
                Set(value As Int32)
                    If _panelId = value Then
                        Return
                    End If

                    _panelId = value
                    RaisePropertyChanged(ResourceStrings.ID)
                End Set
            End Property

            ''' <summary>
            ''' Stored running total of height. The setter only records the value and notifies; it
            ''' is not recomputed here from other panels.
            ''' </summary>
            Public Property TotalCumulativeHeight As Decimal
                Get
                    Return _cumulativeHeightTotal
                End Get
                Set(value As Decimal)
                    ' Decimal comparison through the shared Equals is by value, so rewriting an
                    ' equal amount raises no event.
                    If Equals(_cumulativeHeightTotal, value) Then
                        Return
                    End If

                    _cumulativeHeightTotal = value
                    RaisePropertyChanged(ResourceStrings.TotalC)
                End Set
            End Property

            ''' <summary>
            ''' Height accumulated within the slope, kept separately from the overall total; callers
            ''' must set both when heights change.
            ''' </summary>
            Public Property CumulativeHeightInSlope As Decimal
                Get
                    Return _cumulativeSlopeHeight
                End Get
                Set(value As Decimal)
                    If Equals(_cumulativeSlopeHeight, value) Then
                        Return
                    End If

                    _cumulativeSlopeHeight = value
                    RaisePropertyChanged(ResourceStrings.CulmH)
                End Set
            End Property
        End Class

    End Class
End Namespace
