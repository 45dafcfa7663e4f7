' A WPF dialog that edits a panel's dimensions. It moves values between the owning window's DefVal
' record and string properties bound to text boxes, and then rebuilds the drawing from those
' values. The constructor collects the nodes that can be chosen for a body slope. Window_Loaded
' then calls Read_Values, which fills every field and sets the enable flags from the panel type
' code. Submit checks the required fields, converts them back to Decimal, calls NewDrawing, and
' then replays nodes, members, views and effective-length settings in that order. Empty or zero
' optional values appear as the placeholder "C". A conversion failure can send the user through
' the defaults command, which submits again on its own.
Imports System.ComponentModel
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports AlreTor
Imports App.UndoBinding

Namespace PatGen
Partial Public Class WinDimensions
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Raised by NotifyPropertyChanged, which every property setter below calls only after its
    ''' value has really changed.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' CallerMemberName lets each setter call this with no argument, and the compiler passes the
    ''' setter's own property name, so a renamed property still raises the right name.
    ''' </summary>
    Protected Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' The owning window. Read_Values and submit read and write its DefVal, PanelType and CADPanel
    ''' directly. The constructor is the only place that checks it for Nothing.
    ''' </summary>
    Public ParentWin As MainPWindow

    ''' <summary>
    ''' Each member's effective-length settings as text, saved before NewDrawing and added back
    ''' after the members are recreated.
    ''' </summary>
    Dim EffecLenText As List(Of String)

    ''' <summary>
    ''' Set only after the user accepts defaults following a failed submit. It makes
    ''' CmdDefaultDimensions_Click submit again straight away. Submit clears it on entry, so a later
    ''' normal defaults click does not also submit.
    ''' </summary>
    Dim DefaultOnError As Boolean = False
    ''' <summary>
    ''' The constructor hooks it to the window, and Window_Loaded registers the window as its root
    ''' only after Read_Values has filled the fields.
    ''' </summary>
    Private ReadOnly _dialogUndoContext As New UndoBinder

#Region "Dimensions Input"

    ''' <summary>
    ''' Every string setter in this region follows the same pattern. An ordinal comparison returns
    ''' early when the text is unchanged, so bound controls get no notification for a value they
    ''' already show. The text may be a number or the placeholder "C".
    ''' </summary>
    Private _TxtBWT As String
    Public Property TxtBWT As String
        Get
            Return _TxtBWT
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtBWT, value, StringComparison.Ordinal) Then Return
            _TxtBWT = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _TxtBWL As String
    Public Property TxtBWL As String
        Get
            Return _TxtBWL
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtBWL, value, StringComparison.Ordinal) Then Return
            _TxtBWL = value
            NotifyPropertyChanged()

        End Set
    End Property

    Private _TxtBWZ As String
    Public Property TxtBWZ As String
        Get
            Return _TxtBWZ
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtBWZ, value, StringComparison.Ordinal) Then Return
            _TxtBWZ = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' False only for "LA" panels once Read_Values runs. Submit likewise skips the top-width fields
    ''' for "LA" panels.
    ''' </summary>
    Private _IsTopEnabled As Boolean

    Public Property IsTopEnabled As Boolean
        Get
            Return _IsTopEnabled
        End Get
        Set(ByVal value As Boolean)
            If _IsTopEnabled = value Then Return
            _IsTopEnabled = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _TxtTWT As String
    Public Property TxtTWT As String
        Get
            Return _TxtTWT
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtTWT, value, StringComparison.Ordinal) Then Return
            _TxtTWT = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _TxtTWL As String
    Public Property TxtTWL As String
        Get
            Return _TxtTWL
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtTWL, value, StringComparison.Ordinal) Then Return
            _TxtTWL = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _TxtTWZ As String
    Public Property TxtTWZ As String
        Get
            Return _TxtTWZ
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtTWZ, value, StringComparison.Ordinal) Then Return
            _TxtTWZ = value
            NotifyPropertyChanged()
        End Set
    End Property


    ''' <summary>
    ''' True when the panel type code contains "*". The same test drives IsKinkEnabled and whether
    ''' submit swaps X and Y while rebuilding.
    ''' </summary>
    Private _IsDoublePeakEnabled As Boolean

    Public Property IsDoublePeakEnabled As Boolean
        Get
            Return _IsDoublePeakEnabled
        End Get
        Set(ByVal value As Boolean)
            If _IsDoublePeakEnabled = value Then Return
            _IsDoublePeakEnabled = value
            NotifyPropertyChanged()
        End Set
    End Property


    ''' <summary>
    ''' Copied from CADPanel.IsLongDirection on load and written to DefVal on submit. For "*"
    ''' panels, a False value makes submit rebuild with X and Y swapped.
    ''' </summary>
    Private _IsLongDirection As Boolean

    Public Property IsLongDirection As Boolean
        Get
            Return _IsLongDirection
        End Get
        Set(ByVal value As Boolean)
            If _IsLongDirection = value Then Return
            _IsLongDirection = value
            NotifyPropertyChanged()
        End Set
    End Property


    ''' <summary>
    ''' Enabled for "GA" and "RR" panels. Submit requires both girder lengths only for "GA".
    ''' </summary>
    Private _IsGirderEnabled As Boolean

    Public Property IsGirderEnabled As Boolean
        Get
            Return _IsGirderEnabled
        End Get
        Set(ByVal value As Boolean)
            If _IsGirderEnabled = value Then Return
            _IsGirderEnabled = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _TxtGWT As String
    Public Property TxtGWT As String
        Get
            Return _TxtGWT
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtGWT, value, StringComparison.Ordinal) Then Return
            _TxtGWT = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _TxtGWL As String
    Public Property TxtGWL As String
        Get
            Return _TxtGWL
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtGWL, value, StringComparison.Ordinal) Then Return
            _TxtGWL = value
            NotifyPropertyChanged()
        End Set
    End Property
    ''' <summary>
    ''' Enabled only for "IN" panels. The height and width below then stand in for TX and TZ while
    ''' NewDrawing runs.
    ''' </summary>
    Private _IsInclinedPeakEnabled As Boolean

    Public Property IsInclinedPeakEnabled As Boolean
        Get
            Return _IsInclinedPeakEnabled
        End Get
        Set(ByVal value As Boolean)
            If _IsInclinedPeakEnabled = value Then Return
            _IsInclinedPeakEnabled = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _TxtInclHgt As String
    Public Property TxtInclHgt As String
        Get
            Return _TxtInclHgt
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtInclHgt, value, StringComparison.Ordinal) Then Return
            _TxtInclHgt = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _TxtInclWdt As String
    Public Property TxtInclWdt As String
        Get
            Return _TxtInclWdt
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtInclWdt, value, StringComparison.Ordinal) Then Return
            _TxtInclWdt = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _IsKinkEnabled As Boolean

    Public Property IsKinkEnabled As Boolean
        Get
            Return _IsKinkEnabled
        End Get
        Set(ByVal value As Boolean)
            If _IsKinkEnabled = value Then Return
            _IsKinkEnabled = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _TxtKinkHgt As String
    Public Property TxtKinkHgt As String
        Get
            Return _TxtKinkHgt
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtKinkHgt, value, StringComparison.Ordinal) Then Return
            _TxtKinkHgt = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _TxtKinkWid As String
    Public Property TxtKinkWid As String
        Get
            Return _TxtKinkWid
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtKinkWid, value, StringComparison.Ordinal) Then Return
            _TxtKinkWid = value
            NotifyPropertyChanged()
        End Set
    End Property
    ''' <summary>
    ''' Becomes part of DefVal.UnequalDist as a trailing " l" (True) or " r" (False) after the
    ''' number.
    ''' </summary>
    Private _UneqLeft As Boolean

    Public Property UneqLeft As Boolean
        Get
            Return _UneqLeft
        End Get
        Set(ByVal value As Boolean)
            If _UneqLeft = value Then Return
            _UneqLeft = value
            NotifyPropertyChanged()
        End Set
    End Property


    ''' <summary>
    ''' Enabled only for "LE" and "RE" panels.
    ''' </summary>
    Private _IsUneqEnabled As Boolean

    Public Property IsUneqEnabled As Boolean
        Get
            Return _IsUneqEnabled
        End Get
        Set(ByVal value As Boolean)
            If _IsUneqEnabled = value Then Return
            _IsUneqEnabled = value
            NotifyPropertyChanged()
        End Set
    End Property


    ''' <summary>
    ''' Only the numeric part of DefVal.UnequalDist, or "C" when no unequal distance is set.
    ''' </summary>
    Private _TxtUneq As String
    Public Property TxtUneq As String
        Get
            Return _TxtUneq
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtUneq, value, StringComparison.Ordinal) Then Return
            _TxtUneq = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Enabled only for "HP" panels. Submit then requires TxtWTW.
    ''' </summary>
    Private _IsHorzEnabled As Boolean
    Public Property IsHorzEnabled As Boolean
        Get
            Return _IsHorzEnabled
        End Get
        Set(ByVal value As Boolean)
            If _IsHorzEnabled = value Then Return
            _IsHorzEnabled = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _IsBeamEnabled As Boolean

    Public Property IsBeamEnabled As Boolean
        Get
            Return _IsBeamEnabled
        End Get
        Set(ByVal value As Boolean)
            If _IsBeamEnabled = value Then Return
            _IsBeamEnabled = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _TxtWTW As String
    Public Property TxtWTW As String
        Get
            Return _TxtWTW
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtWTW, value, StringComparison.Ordinal) Then Return
            _TxtWTW = value
            NotifyPropertyChanged()
        End Set
    End Property


    ''' <summary>
    ''' When this holds "C", submit sets DefVal.strBWTH to "C" and leaves BWTHeight as it was.
    ''' </summary>
    Private _TxtWTWS As String
    Public Property TxtWTWS As String
        Get
            Return _TxtWTWS
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtWTWS, value, StringComparison.Ordinal) Then Return
            _TxtWTWS = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private _TxtWPBC As String
    Public Property TxtWPBC As String
        Get
            Return _TxtWPBC
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtWPBC, value, StringComparison.Ordinal) Then Return
            _TxtWPBC = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _TxtHPB As String
    Public Property TxtHPB As String
        Get
            Return _TxtHPB
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtHPB, value, StringComparison.Ordinal) Then Return
            _TxtHPB = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _TxtHM As String
    Public Property TxtHM As String
        Get
            Return _TxtHM
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtHM, value, StringComparison.Ordinal) Then Return
            _TxtHM = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _TxtHMS As String
    Public Property TxtHMS As String
        Get
            Return _TxtHMS
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtHMS, value, StringComparison.Ordinal) Then Return
            _TxtHMS = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Copied to and from DefVal.ArmInvert and shown for panel codes containing "*A".
    ''' </summary>
    Private _IsArmInvert As Boolean

    Public Property IsArmInvert As Boolean
        Get
            Return _IsArmInvert
        End Get
        Set(ByVal value As Boolean)
            If _IsArmInvert = value Then Return
            _IsArmInvert = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _IsArmEnabled As Boolean

    Public Property IsArmEnabled As Boolean
        Get
            Return _IsArmEnabled
        End Get
        Set(ByVal value As Boolean)
            If _IsArmEnabled = value Then Return
            _IsArmEnabled = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' True when the panel code contains "AH". Submit then also requires the arm end width.
    ''' </summary>
    Private _IsEndWEnabled As Boolean

    Public Property IsEndWEnabled As Boolean
        Get
            Return _IsEndWEnabled
        End Get
        Set(ByVal value As Boolean)
            If _IsEndWEnabled = value Then Return
            _IsEndWEnabled = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _TxtArmProj As String
    Public Property TxtArmProj As String
        Get
            Return _TxtArmProj
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtArmProj, value, StringComparison.Ordinal) Then Return
            _TxtArmProj = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _TxtArmEndW As String
    Public Property TxtArmEndW As String
        Get
            Return _TxtArmEndW
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtArmEndW, value, StringComparison.Ordinal) Then Return
            _TxtArmEndW = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _TxtTipZHgt As String
    Public Property TxtTipZHgt As String
        Get
            Return _TxtTipZHgt
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtTipZHgt, value, StringComparison.Ordinal) Then Return
            _TxtTipZHgt = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' True when the panel code contains "G". Submit then requires TxtSBLen, TxtSTLen and
    ''' TxtSHgtShift.
    ''' </summary>
    Private _IsArmSlopeEnabled As Boolean

    Public Property IsArmSlopeEnabled As Boolean
        Get
            Return _IsArmSlopeEnabled
        End Get
        Set(ByVal value As Boolean)
            If _IsArmSlopeEnabled = value Then Return
            _IsArmSlopeEnabled = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _TxtSBLen As String
    Public Property TxtSBLen As String
        Get
            Return _TxtSBLen
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtSBLen, value, StringComparison.Ordinal) Then Return
            _TxtSBLen = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _TxtSTLen As String
    Public Property TxtSTLen As String
        Get
            Return _TxtSTLen
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtSTLen, value, StringComparison.Ordinal) Then Return
            _TxtSTLen = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _TxtSHgtShift As String
    Public Property TxtSHgtShift As String
        Get
            Return _TxtSHgtShift
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtSHgtShift, value, StringComparison.Ordinal) Then Return
            _TxtSHgtShift = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _TxtSHgt As String
    Public Property TxtSHgt As String
        Get
            Return _TxtSHgt
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtSHgt, value, StringComparison.Ordinal) Then Return
            _TxtSHgt = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _TxtSBWid As String
    Public Property TxtSBWid As String
        Get
            Return _TxtSBWid
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtSBWid, value, StringComparison.Ordinal) Then Return
            _TxtSBWid = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _TxtSTWid As String
    Public Property TxtSTWid As String
        Get
            Return _TxtSTWid
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtSTWid, value, StringComparison.Ordinal) Then Return
            _TxtSTWid = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _BWidAutoCalc As Boolean

    Public Property BWidAutoCalc As Boolean
        Get
            Return _BWidAutoCalc
        End Get
        Set(ByVal value As Boolean)
            If _BWidAutoCalc = value Then Return
            _BWidAutoCalc = value
            NotifyPropertyChanged()
        End Set
    End Property
    ''' <summary>
    ''' True only for "CR", "LR" and "RR" panels, which are the same types for which the constructor
    ''' collects candidate nodes.
    ''' </summary>
    Private _IsBodySlopeEnabled As Boolean

    Public Property IsBodySlopeEnabled As Boolean
        Get
            Return _IsBodySlopeEnabled
        End Get
        Set(ByVal value As Boolean)
            If _IsBodySlopeEnabled = value Then Return
            _IsBodySlopeEnabled = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' When True, submit requires BodySlopeNode and all four slope values, and checks that the
    ''' chosen node exists and is not a ghost.
    ''' </summary>
    Private _IsBodySlopeAdded As Boolean
    Public Property IsBodySlopeAdded As Boolean
        Get
            Return _IsBodySlopeAdded
        End Get
        Set(value As Boolean)
            If _IsBodySlopeAdded = value Then Return
            _IsBodySlopeAdded = value
            NotifyPropertyChanged()
        End Set
    End Property


    ''' <summary>
    ''' The constructor creates this once and fills it with candidate node names. It stays empty
    ''' when there is no panel or when the panel type is not one of the three body-slope types.
    ''' </summary>
    Private _BodySlopeNodes As ObservableCollectionFast(Of String)
    Public Property BodySlopeNodes As ObservableCollectionFast(Of String)
        Get
            Return _BodySlopeNodes
        End Get
        Set(value As ObservableCollectionFast(Of String))
            ' Uses object equality, so assigning the same collection instance raises no
            ' notification.
            If Equals(_BodySlopeNodes, value) Then Return
            _BodySlopeNodes = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Becomes "C" whenever the body slope check box is unchecked. Submit rejects "C" here while
    ''' IsBodySlopeAdded is True.
    ''' </summary>
    Private _BodySlopeNode As String
    Public Property BodySlopeNode As String
        Get
            Return _BodySlopeNode
        End Get
        Set(value As String)
            If String.Equals(_BodySlopeNode, value, StringComparison.Ordinal) Then Return
            _BodySlopeNode = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _TxtBodySlopeWidTran As String
    Public Property TxtBodySlopeWidTran As String
        Get
            Return _TxtBodySlopeWidTran
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtBodySlopeWidTran, value, StringComparison.Ordinal) Then Return
            _TxtBodySlopeWidTran = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _TxtBodySlopeHgtTran As String
    Public Property TxtBodySlopeHgtTran As String
        Get
            Return _TxtBodySlopeHgtTran
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtBodySlopeHgtTran, value, StringComparison.Ordinal) Then Return
            _TxtBodySlopeHgtTran = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _TxtBodySlopeWidLong As String
    Public Property TxtBodySlopeWidLong As String
        Get
            Return _TxtBodySlopeWidLong
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtBodySlopeWidLong, value, StringComparison.Ordinal) Then Return
            _TxtBodySlopeWidLong = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _TxtBodySlopeHgtLong As String
    Public Property TxtBodySlopeHgtLong As String
        Get
            Return _TxtBodySlopeHgtLong
        End Get
        Set(ByVal value As String)
            If String.Equals(_TxtBodySlopeHgtLong, value, StringComparison.Ordinal) Then Return
            _TxtBodySlopeHgtLong = value
            NotifyPropertyChanged()
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Runs before Window_Loaded. Read_Values later overwrites the field values set here, so this
    ''' constructor only has to prepare the candidate node list and the undo hook.
    ''' </summary>
    Public Sub New(_ParentWin As MainPWindow)

        ' This call is required by the designer.
        InitializeComponent()

        _dialogUndoContext.HookWindow(Me)

        ' Add any initialization after the InitializeComponent() call.

        'Setting Default Values
        IsTopEnabled = True

        ' Created before the ParentWin check, so the bound list is never Nothing, even with no
        ' owner or no panel.
        BodySlopeNodes = New ObservableCollectionFast(Of String)
        ParentWin = _ParentWin

        ' The candidate search needs a reference node A from the panel and a synthetic node D. D
        ' is built from the default top or bottom dimensions and never added to the panel.
        If ParentWin?.CADPanel IsNot Nothing Then
            'get AB, CD nodes
            Dim A As Pat_Node = Nothing
            Dim D As Pat_Node = Nothing
            ' CR and RR use the first basic node with an AB node at the top level. For example, TY
            ' = 4 and TZ = 10 give D at (0, -2, 10). LR uses the second basic node with a CD node
            ' at the bottom level, at y = -BY/2 and z = BZ.
            If ParentWin.PanelType = "CR" Or ParentWin.PanelType = "RR" Then
                A = ParentWin.CADPanel.BasicNodes(0)
                D = New Pat_Node With {.Name = EnumExtensions.GetDescription(Pat_Enums.NodeNameEnum.AB), .x = 0, .y = -ParentWin.DefVal.TY / 2, .z = ParentWin.DefVal.TZ}
            ElseIf ParentWin.PanelType = "LR" Then
                A = ParentWin.CADPanel.BasicNodes(1)
                D = New Pat_Node With {.Name = EnumExtensions.GetDescription(Pat_Enums.NodeNameEnum.CD), .x = 0, .y = -ParentWin.DefVal.BY / 2, .z = ParentWin.DefVal.BZ}
            End If

            ' For any other panel type D stays Nothing and no candidates are added.
            If D IsNot Nothing Then
                ' Uses the unmodified node list when it has any entries, and falls back to the
                ' current nodes when it is empty.
                For Each node In If(ParentWin.CADPanel.UnModifiedAllNodes.Any(), ParentWin.CADPanel.UnModifiedAllNodes, ParentWin.CADPanel.AllNodes)
                    If Not node.IsGhost Then
                        ' Ghost nodes are never offered. The last argument is the F node name for
                        ' RR panels and the C node name for CR and LR.
                        If node.BodySlopeCondition(A, D, If(ParentWin.PanelType = "RR", EnumExtensions.GetDescription(Pat_Enums.NodeNameEnum.F), EnumExtensions.GetDescription(Pat_Enums.NodeNameEnum.C))) Then
                            BodySlopeNodes.Add(node.Name)
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Filling the fields here rather than in the constructor means the bindings and named controls
    ''' such as TabCrossarm already exist when Read_Values writes to them.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Read_Values()
        _dialogUndoContext.RegisterRoot(TryCast(Me, DependencyObject))
    End Sub

    ''' <summary>
    ''' Pairs with TextBox_SelectAll. A field left empty, left as "C", or holding text that
    ''' IsNumeric rejects becomes "0". For example, a lone "-" or "." passes the keystroke filter
    ''' but becomes "0" here.
    ''' </summary>
    Private Sub TextBox_LostFocus(sender As Object, e As RoutedEventArgs)
        Dim txtB As TextBox = sender
        If txtB.Text = "" Or txtB.Text = "C" Or IsNumeric(txtB.Text) = False Then txtB.Text = "0"
    End Sub

    ''' <summary>
    ''' Each keystroke is checked by appending the typed text to the current text and matching the
    ''' result: an optional sign, an optional digit run ending in a dot, then digits. "12" plus "."
    ''' gives "12." and is accepted. "12." plus "." gives "12.." and the keystroke is rejected.
    ''' Letters, including "C", cannot be typed.
    ''' </summary>
    Private Sub Textbox_NumberValidation(sender As Object, e As TextCompositionEventArgs)
        Dim rgx As New Regex("^[+-]?(\d*\.)?\d*$")
        e.Handled = Not rgx.IsMatch((TryCast(sender, TextBox)).Text & e.Text)
    End Sub

    ''' <summary>
    ''' Handles plain text boxes and MahApps NumericUpDown controls. When a text box showing "0"
    ''' gets focus, its text becomes "C", so a field entered and left without typing goes from "0"
    ''' to "C" and back to "0".
    ''' </summary>
    Private Sub TextBox_SelectAll(sender As Object, e As RoutedEventArgs)
        Dim TxtB = TryCast(sender, TextBox)
        If TxtB Is Nothing Then
            Dim numUpDown = TryCast(sender, MahApps.Metro.Controls.NumericUpDown)
            If numUpDown IsNot Nothing Then
                numUpDown.SelectAll()
            End If
        Else
            TxtB.SelectAll()
            If TxtB.Text = "0" Then TxtB.Text = "C"
        End If
    End Sub

    ''' <summary>
    ''' Swallows the space key at key level, because in WPF a space does not always pass through the
    ''' text-input filter above.
    ''' </summary>
    Private Sub TextBox_HandleSpace(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        e.Handled = (e.Key = System.Windows.Input.Key.Space)
    End Sub
    ''' <summary>
    ''' DefVal must be reset before Read_Values so the fields show the new defaults. When this run
    ''' follows a failed submit, DefaultOnError makes the dialog submit those defaults at once.
    ''' </summary>
    Private Sub CmdDefaultDimensions_Click(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ParentWin.Default_values()
        Read_Values()
        If DefaultOnError Then PCommands.CmdSubmitDimensions.Execute(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Copies DefVal into the bound strings through implicit numeric-to-string conversion. It shows
    ''' "C" for optional values stored as 0 and sets each enable flag from the PanelType code. It
    ''' assumes ParentWin and its CADPanel are not Nothing.
    ''' </summary>
    Private Sub Read_Values()

        TxtBWT = ParentWin.DefVal.BX
        TxtBWL = ParentWin.DefVal.BY
        TxtBWZ = ParentWin.DefVal.BZ

        TxtTWT = ParentWin.DefVal.TX
        TxtTWL = ParentWin.DefVal.TY
        TxtTWZ = ParentWin.DefVal.TZ

        IsTopEnabled = ParentWin.PanelType <> "LA"

        ' Or evaluates every comparison, and the result is True for any of the three body-slope
        ' panel types.
        IsBodySlopeEnabled = ParentWin.PanelType = "CR" Or ParentWin.PanelType = "LR" Or ParentWin.PanelType = "RR"
        IsBodySlopeAdded = ParentWin.DefVal.IsBodySlopeAdded
        BodySlopeNode = ParentWin.DefVal.BodySlopeNode

        ' A stored 0 is shown as "C". Submit reverses this by turning "C" back into 0 for these
        ' fields.
        TxtBodySlopeWidTran = If(ParentWin.DefVal.BodySlopeWidTran <> 0, ParentWin.DefVal.BodySlopeWidTran, "C")
        TxtBodySlopeHgtTran = If(ParentWin.DefVal.BodySlopeHgtTran <> 0, ParentWin.DefVal.BodySlopeHgtTran, "C")
        TxtBodySlopeWidLong = If(ParentWin.DefVal.BodySlopeWidLong <> 0, ParentWin.DefVal.BodySlopeWidLong, "C")
        TxtBodySlopeHgtLong = If(ParentWin.DefVal.BodySlopeHgtLong <> 0, ParentWin.DefVal.BodySlopeHgtLong, "C")


        IsGirderEnabled = (ParentWin.PanelType = "GA" Or ParentWin.PanelType = "RR")

        TxtGWT = ParentWin.DefVal.GirdLenTran
        TxtGWL = ParentWin.DefVal.GirdLenLong

        IsInclinedPeakEnabled = ParentWin.PanelType = "IN"

        TxtInclHgt = ParentWin.DefVal.IncPeakHgt
        TxtInclWdt = ParentWin.DefVal.IncPeakWid

        ' IsKinkEnabled on the next line depends on this value, so this flag must be set first.
        IsDoublePeakEnabled = ParentWin.PanelType.Contains("*")

        IsKinkEnabled = IsDoublePeakEnabled Or ParentWin.PanelType = "F"

        IsUneqEnabled = ParentWin.PanelType = "LE" Or ParentWin.PanelType = "RE"

        TxtKinkHgt = If(ParentWin.DefVal.KinkHeight <> 0, ParentWin.DefVal.KinkHeight, "C")
        TxtKinkWid = If(ParentWin.DefVal.KinkWidth <> 0, ParentWin.DefVal.KinkWidth, "C")

        ' UnequalDist is stored as a number, a space, and "l" or "r". For example, "1.5 l" shows
        ' "1.5" here, and the check at the end of this method then sets UneqLeft to True.
        TxtUneq = If(ParentWin.DefVal.UnequalDist <> "C", Split(ParentWin.DefVal.UnequalDist, " ")(0), "C")

        IsLongDirection = ParentWin.CADPanel.IsLongDirection

        ' InStr returns the 1-based position, or 0 when the text is not found, and any non-zero
        ' result converts to True. For example, "*A" found at position 2 enables the arm.
        IsArmEnabled = InStr(ParentWin.PanelType, "*A")
        IsEndWEnabled = InStr(ParentWin.PanelType, "AH")

        ' The crossarm tab is both enabled and selected for arm panels, so it opens in front for
        ' them.
        TabCrossarm.IsEnabled = InStr(ParentWin.PanelType, "*A")
        TabCrossarm.IsSelected = InStr(ParentWin.PanelType, "*A")

        IsArmInvert = ParentWin.DefVal.ArmInvert

        TxtArmProj = ParentWin.DefVal.Projection
        TxtTipZHgt = ParentWin.DefVal.TipHeight
        TxtArmEndW = ParentWin.DefVal.EndWidth

        IsArmSlopeEnabled = InStr(ParentWin.PanelType, "G")
        TxtSBLen = ParentWin.DefVal.MSLength
        TxtSTLen = ParentWin.DefVal.MSOLength
        TxtSHgtShift = ParentWin.DefVal.MSHeight
        TxtSHgt = If(ParentWin.DefVal.MSOHeight <> 0, ParentWin.DefVal.MSOHeight, "C")
        TxtSBWid = If(ParentWin.DefVal.MSWidth <> 0, ParentWin.DefVal.MSWidth, "C")
        TxtSTWid = If(ParentWin.DefVal.MSOWidth <> 0, ParentWin.DefVal.MSOWidth, "C")
        BWidAutoCalc = ParentWin.DefVal.BWbasedonTW

        IsHorzEnabled = ParentWin.PanelType = "HP"

        TxtWTW = ParentWin.DefVal.BWTLength
        ' A strBWTH value of "C" shows "C" in place of the stored BWTHeight.
        TxtWTWS = If(ParentWin.DefVal.strBWTH = "C", "C", ParentWin.DefVal.BWTHeight)

        IsBeamEnabled = InStr(ParentWin.PanelType, "B")

        TxtWPBC = ParentWin.DefVal.P4Length
        TxtHPB = If(ParentWin.DefVal.P4Height <> 0, ParentWin.DefVal.P4Height, "C")
        TxtHM = ParentWin.DefVal.BMHeight
        TxtHMS = ParentWin.DefVal.BMHShift

        ' UneqLeft changes only when an unequal distance is stored, so without one it keeps its
        ' previous value.
        If ParentWin.DefVal.UnequalDist <> "C" Then
            UneqLeft = (InStr(ParentWin.DefVal.UnequalDist, "l"))
        End If

    End Sub


    '************************************************************************************************************

    Private Sub CmdSubmitDimensions_Click(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ' Cleared first, so a failure during this run only triggers a defaults resubmit if the
        ' user agrees again in the catch block.
        DefaultOnError = False
        'NODES CHECK ++++++++++++++++++++++++++++++++

        If TxtBWT = "C" Or TxtBWL = "C" Or TxtBWZ = "C" _
            Or ((ParentWin.PanelType <> "LA" AndAlso (TxtTWT = "C" Or TxtTWL = "C" Or TxtTWZ = "C")) _
            Or (IsBodySlopeAdded AndAlso (BodySlopeNode = "C" Or TxtBodySlopeWidTran = "C" Or TxtBodySlopeHgtTran = "C" Or TxtBodySlopeWidLong = "C" Or TxtBodySlopeHgtLong = "C"))) _
            Or (ParentWin.PanelType = "GA" AndAlso (TxtGWT = "C" Or TxtGWL = "C")) _
            Or (ParentWin.PanelType = "IN" AndAlso (TxtInclHgt = "C" Or TxtInclWdt = "C")) _
            Or (InStr(ParentWin.PanelType, "*A") AndAlso (TxtArmProj = "C" Or TxtTipZHgt = "C" _
                   Or (InStr(ParentWin.PanelType, "AH") AndAlso TxtArmEndW = "C"))) _
            Or (InStr(ParentWin.PanelType, "G") AndAlso (TxtSBLen = "C" Or TxtSTLen = "C" Or TxtSHgtShift = "C")) _
            Or (ParentWin.PanelType = "HP" AndAlso TxtWTW = "C") _
            Or (InStr(ParentWin.PanelType, "B") AndAlso (TxtWPBC = "C" Or TxtHM = "C" Or TxtHMS = "C")) Then


            ' The check looks only for the literal "C", and only in the fields the current panel
            ' type needs. A blank field does not reach here, because leaving a text box turns it
            ' into "0".
            MsgBox(AppMessage.MandatoryValues, MsgBoxStyle.Exclamation, AppMessage.MsgTitle)
            Exit Sub
        End If

        'check BodySlopeNode and its faces
        Dim bodySlopeFaceNodeInView As Pat_Node = Nothing 'this node must be in the current view
        ' TryFindNode fills the out variable only on success. When no body slope is added the
        ' variable stays Nothing, and the ghost check in the ElseIf is skipped.
        If IsBodySlopeAdded AndAlso Not ParentWin.CADPanel.TryFindNode(BodySlopeNode, bodySlopeFaceNodeInView) Then
            MsgBox(AppMessage.BodySlopeNodeError, MsgBoxStyle.Exclamation, AppMessage.MsgTitle)
            Exit Sub
        ElseIf bodySlopeFaceNodeInView IsNot Nothing AndAlso bodySlopeFaceNodeInView.IsGhost Then
            MsgBox(AppMessage.BodySlopeNodeGhostError, MsgBoxStyle.Exclamation, AppMessage.MsgTitle)
            Exit Sub
        End If

        ' CDec throws on any text it cannot convert, such as "C" in a field converted below
        ' without a placeholder mapping. Values assigned before the failing line keep their new
        ' contents in DefVal.
        Try

            '************ Assignment of default values
            ParentWin.DefVal.BX = CDec(TxtBWT)
            ParentWin.DefVal.BY = CDec(TxtBWL)
            ParentWin.DefVal.BZ = CDec(TxtBWZ)

            ParentWin.DefVal.TX = CDec(TxtTWT)
            ParentWin.DefVal.TY = CDec(TxtTWL)
            ParentWin.DefVal.TZ = CDec(TxtTWZ)

            ParentWin.DefVal.IsBodySlopeAdded = IsBodySlopeAdded
            ParentWin.DefVal.BodySlopeNode = BodySlopeNode
            '********************* overwrite BodySlope Nodes
            ParentWin.DefVal.BodySlopeFaceNode = If(bodySlopeFaceNodeInView Is Nothing, "C", bodySlopeFaceNodeInView.FacePoint)
            ' "C" is mapped to 0 before conversion, the reverse of how Read_Values shows 0 as "C".
            ParentWin.DefVal.BodySlopeWidTran = CDec(If(TxtBodySlopeWidTran = "C", 0, TxtBodySlopeWidTran))
            ParentWin.DefVal.BodySlopeHgtTran = CDec(If(TxtBodySlopeHgtTran = "C", 0, TxtBodySlopeHgtTran))
            ParentWin.DefVal.BodySlopeWidLong = CDec(If(TxtBodySlopeWidLong = "C", 0, TxtBodySlopeWidLong))
            ParentWin.DefVal.BodySlopeHgtLong = CDec(If(TxtBodySlopeHgtLong = "C", 0, TxtBodySlopeHgtLong))


            ParentWin.DefVal.GirdLenTran = CDec(TxtGWT)
            ParentWin.DefVal.GirdLenLong = CDec(TxtGWL)

            ParentWin.DefVal.IncPeakHgt = CDec(TxtInclHgt)
            ParentWin.DefVal.IncPeakWid = CDec(TxtInclWdt)

            ParentWin.DefVal.KinkHeight = CDec(If(TxtKinkHgt = "C", 0, TxtKinkHgt))
            ParentWin.DefVal.KinkWidth = CDec(If(TxtKinkWid = "C", 0, TxtKinkWid))

            ' Rebuilds the stored form that Read_Values splits apart. For example, "2" with
            ' UneqLeft False is stored as "2 r".
            If TxtUneq = "C" Then
                ParentWin.DefVal.UnequalDist = "C"
            Else ' *****************UPPER PEAKS *******************
                ParentWin.DefVal.UnequalDist = TxtUneq
                If UneqLeft Then
                    ParentWin.DefVal.UnequalDist += " l"
                Else
                    ParentWin.DefVal.UnequalDist += " r"
                End If
            End If

            ParentWin.DefVal.IsLongDirection = IsLongDirection

            ParentWin.DefVal.ArmInvert = IsArmInvert
            ParentWin.DefVal.Projection = CDec(TxtArmProj)
            ParentWin.DefVal.TipHeight = CDec(TxtTipZHgt)
            ParentWin.DefVal.EndWidth = CDec(TxtArmEndW)

            ParentWin.DefVal.MSLength = CDec(TxtSBLen)
            ParentWin.DefVal.MSOLength = CDec(TxtSTLen)
            ParentWin.DefVal.MSHeight = CDec(TxtSHgtShift)

            ParentWin.DefVal.MSOHeight = CDec(If(TxtSHgt = "C", 0, TxtSHgt))

            ParentWin.DefVal.MSWidth = CDec(If(TxtSBWid = "C", 0, TxtSBWid))
            ParentWin.DefVal.MSOWidth = CDec(If(TxtSTWid = "C", 0, TxtSTWid))
            ParentWin.DefVal.BWbasedonTW = BWidAutoCalc


            ParentWin.DefVal.BWTLength = CDec(TxtWTW)
            ' strBWTH is set to " " whenever a real height is stored, so Read_Values will show
            ' BWTHeight rather than "C".
            If TxtWTWS = "C" Then
                ParentWin.DefVal.strBWTH = "C"
            Else
                ParentWin.DefVal.BWTHeight = CDec(TxtWTWS)
                ParentWin.DefVal.strBWTH = " "
            End If

            ParentWin.DefVal.P4Length = CDec(TxtWPBC)
            ParentWin.DefVal.P4Height = CDec(If(TxtHPB = "C", 0, TxtHPB))

            ParentWin.DefVal.BMHeight = CDec(TxtHM)
            ParentWin.DefVal.BMHShift = CDec(TxtHMS)

            ' Panel type "C" only saves the values. Every other type rebuilds the drawing from
            ' them.
            If ParentWin.PanelType <> "C" Then

                'CREATE VIEWS ++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                Dim ReorderView As Boolean


                ' The X and Y swap applies only to double-peak ("*") panels that are not in the
                ' long direction. The same flag controls the node and member text replay below.
                ReorderView = ParentWin.PanelType.Contains("*") AndAlso Not ParentWin.DefVal.IsLongDirection



                If ReorderView Then
                    For Each oView As Pat_View In ParentWin.CADPanel.Views.Where(Function(b) Not b.IsDefault)
                        Dim TopView = oView.Point1

                        Pat_Panel.Replace_X_Y_Symmetry(TopView.Name, oView.Point2.Name, oView.Point3.Name)

                    Next
                End If

                ' Where is evaluated lazily. The Views collection captured here is enumerated only
                ' in the surface loop after NewDrawing has run.
                Dim AllViewsInPanel = ParentWin.CADPanel.Views.Where(Function(b) Not b.IsDefault)

                ' Saves each member's number, effective-length type and factors, joined with
                ' EfLconFacSep, so AddEffecLenFromString can apply them to the recreated members
                ' afterwards.
                EffecLenText = New List(Of String)
                For Each mmbr In ParentWin.CADPanel.Members
                    EffecLenText.Add(mmbr.MemberNum & EnumExtensions.EfLconFacSep & mmbr.PG_EffecLenType & EnumExtensions.EfLconFacSep & mmbr.PG_Rxfac & EnumExtensions.EfLconFacSep & mmbr.PG_Ryfac & EnumExtensions.EfLconFacSep & mmbr.PG_Rminfac & EnumExtensions.EfLconFacSep & mmbr.PG_Bendlenfac)
                Next

                ' For "IN" panels, NewDrawing temporarily gets TX and TZ derived from the inclined
                ' peak, and the user's values are put back after it returns. For example,
                ' IncPeakWid 1.5, BZ 10 and IncPeakHgt 3 give TX 3 and TZ 13.
                Dim TopX = ParentWin.DefVal.TX
                Dim TopZ = ParentWin.DefVal.TZ

                If ParentWin.PanelType = "IN" Then
                    ParentWin.DefVal.TX = 2 * ParentWin.DefVal.IncPeakWid
                    ParentWin.DefVal.TZ = ParentWin.DefVal.BZ + ParentWin.DefVal.IncPeakHgt
                End If

                ParentWin.NewDrawing(False)

                If ParentWin.PanelType = "IN" Then
                    ParentWin.DefVal.TX = TopX
                    ParentWin.DefVal.TZ = TopZ
                End If

                '*****************************CREATE NODES
                Dim NewLnNo As Integer = ParentWin.NodesText.Count - 1
                Dim NewNodesTextLine As String
                For ln = 0 To NewLnNo
                    NewNodesTextLine = If(Not ReorderView, ParentWin.NodesText(ln), Pat_Panel.Replace_X_Y_Symmetry(ParentWin.NodesText(ln)))
                    ParentWin.AddNodesFromString(NewNodesTextLine)
                Next

                '**************************************** CREATE MEMBERS ****************************************
                Dim NewLnNoMmbr As Integer = ParentWin.MembersText.Count - 1
                Dim NewMmbrTextLine As String
                For ln = 0 To NewLnNoMmbr
                    ' Each member line goes through the same swap as the node lines, so the
                    ' members' end references match the swapped node names.
                    NewMmbrTextLine = If(Not ReorderView, ParentWin.MembersText(ln), Pat_Panel.Replace_X_Y_Symmetry(ParentWin.MembersText(ln)))
                    ParentWin.AddMembersFromString(NewMmbrTextLine)
                Next

                '************************************************************************************************************************************************************


                For Each View In AllViewsInPanel
                    ' Each view's three points are looked up again by name, so the new view refers
                    ' to the newly created nodes and not to the old objects.
                    ParentWin.AddSurfacesFromString(New Pat_View With {
                                                    .SNum = View.SNum,
                                                    .Name = View.Name,
                                                    .Point1 = ParentWin.CADPanel.FindNode(View.Point1.Name),
                                                    .Point2 = ParentWin.CADPanel.FindNode(View.Point2.Name),
                                                    .Point3 = ParentWin.CADPanel.FindNode(View.Point3.Name),
                                                    .IsDefault = False
                                                })
                Next

                '************************************************************************************************************************************************************
                For il = 0 To EffecLenText.Count - 1
                    ' Runs after the members are recreated, because each saved line begins with a
                    ' member number.
                    ParentWin.AddEffecLenFromString(EffecLenText(il))
                Next

                ' Called once, after every view has been added.
                ParentWin.CADPanel.SetAllNodesSurfaces()
            End If


            ' Setting DialogResult closes the dialog with a positive result. Every early exit
            ' above leaves it open.
            DialogResult = True
        Catch ex As Exception
            ' Answering Yes runs the defaults command, which resets DefVal, reloads the fields
            ' and, because DefaultOnError is now set, submits again. Answering No leaves the
            ' dialog open with its current text.
            If MsgBox(AppMessage.InvalidDimensions, MsgBoxStyle.Question + MsgBoxStyle.Critical + MsgBoxStyle.YesNo, AppMessage.MsgTitle) = MsgBoxResult.Yes Then
                DefaultOnError = True
                PCommands.CmdDefaultDimensions.Execute(Nothing, Nothing)
            End If
            Exit Sub

        End Try
    End Sub

    ''' <summary>
    ''' Clears the selected node so that a later submit cannot carry over a node chosen while the
    ''' body slope was enabled.
    ''' </summary>
    Private Sub ChkEnableSlope_Unchecked(sender As Object, e As RoutedEventArgs)
        BodySlopeNode = "C"
    End Sub

End Class
End Namespace
