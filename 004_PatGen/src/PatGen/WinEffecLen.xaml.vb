' A dialog for entering an effective length in one of three modes: factor, length or predefined.
' The caller fills the public fields before the window loads. Window_Loaded copies them into the
' properties of the mode named by EffectiveInput and checks that mode's option. BtnOK_Click writes
' the chosen mode's values back into the same fields and closes the dialog only when no error flag
' is set. The properties raise PropertyChanged so the window can data-bind to them, and a
' per-dialog UndoBinder is hooked in the constructor and given its root at the end of Loaded.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MahApps.Metro.Controls
Imports App.UndoBinding

Namespace PatGen
Public Class WinEffecLen
  Implements INotifyPropertyChanged

#Region "Properties"

  ''' <summary>
  ''' Textbox enabled state
  ''' </summary>
  Property TxtLenEnabled As Boolean
    Get
      Return _TxtLenEnabled
    End Get
    Set
      ' The setter returns early when the value is unchanged, so PropertyChanged fires only on a
      ' real change; every property setter below follows this pattern.
      If _TxtLenEnabled = Value Then Return
      _TxtLenEnabled = Value
      NotifyPropertyChanged()
    End Set
  End Property
  Private _TxtLenEnabled As Boolean
  Property lblPreDefErrorVisibilty As Boolean
    Get
      Return _lblPreDefErrorVisibilty
    End Get
    Set
      If _lblPreDefErrorVisibilty = Value Then Return
      _lblPreDefErrorVisibilty = Value
      NotifyPropertyChanged()
    End Set
  End Property
  Private _lblPreDefErrorVisibilty As Boolean
  Property lblLenErrorVisibilty As Boolean
    Get
      Return _lblLenErrorVisibilty
    End Get
    Set
      If _lblLenErrorVisibilty = Value Then Return
      _lblLenErrorVisibilty = Value
      NotifyPropertyChanged()
    End Set
  End Property
  Private _lblLenErrorVisibilty As Boolean
  Property TxtRxF As String
    Get
      Return _TxtRxF
    End Get
    Set
      ' The string setters compare ordinally, so a change only in letter case still counts as a
      ' change and raises the event.
      If String.Equals(_TxtRxF, Value, StringComparison.Ordinal) Then Return
      _TxtRxF = Value
      NotifyPropertyChanged()
    End Set
  End Property
  Private _TxtRxF As String
  Property TxtRyF As String
    Get
      Return _TxtRyF
    End Get
    Set
      If String.Equals(_TxtRyF, Value, StringComparison.Ordinal) Then Return
      _TxtRyF = Value
      NotifyPropertyChanged()
    End Set
  End Property
  Private _TxtRyF As String
  Property TxtRminF As String
    Get
      Return _TxtRminF
    End Get
    Set
      If String.Equals(_TxtRminF, Value, StringComparison.Ordinal) Then Return
      _TxtRminF = Value
      NotifyPropertyChanged()
    End Set
  End Property
  Private _TxtRminF As String
  Property LblDiv As String
    Get
      Return _LblDiv
    End Get
    Set
      If String.Equals(_LblDiv, Value, StringComparison.Ordinal) Then Return
      _LblDiv = Value
      NotifyPropertyChanged()
    End Set
  End Property
  Private _LblDiv As String
  Property TxtRxL As String
    Get
      Return _TxtRxL
    End Get
    Set
      If String.Equals(_TxtRxL, Value, StringComparison.Ordinal) Then Return
      _TxtRxL = Value
      NotifyPropertyChanged()
    End Set
  End Property
  Private _TxtRxL As String
  Property TxtRyL As String
    Get
      Return _TxtRyL
    End Get
    Set
      If String.Equals(_TxtRyL, Value, StringComparison.Ordinal) Then Return
      _TxtRyL = Value
      NotifyPropertyChanged()
    End Set
  End Property
  Private _TxtRyL As String
  Property TxtRminL As String
    Get
      Return _TxtRminL
    End Get
    Set
      If String.Equals(_TxtRminL, Value, StringComparison.Ordinal) Then Return
      _TxtRminL = Value
      NotifyPropertyChanged()
    End Set
  End Property
  Private _TxtRminL As String
  Property TxtRxP As String
    Get
      Return _TxtRxP
    End Get
    Set
      If String.Equals(_TxtRxP, Value, StringComparison.Ordinal) Then Return
      _TxtRxP = Value
      NotifyPropertyChanged()
    End Set
  End Property
  Private _TxtRxP As String
  Property ErrTextRxVisibilty As Boolean
    Get
      Return _ErrTextRxVisibilty
    End Get
    Set
      If _ErrTextRxVisibilty = Value Then Return
      _ErrTextRxVisibilty = Value
      NotifyPropertyChanged()
    End Set
  End Property
  Private _ErrTextRxVisibilty As Boolean
  Property ErrTextRyVisibilty As Boolean
    Get
      Return _ErrTextRyVisibilty
    End Get
    Set
      If _ErrTextRyVisibilty = Value Then Return
      _ErrTextRyVisibilty = Value
      NotifyPropertyChanged()
    End Set
  End Property
  Private _ErrTextRyVisibilty As Boolean
  Property ErrTextRminVisibilty As Boolean
    Get
      Return _ErrTextRminVisibilty
    End Get
    Set
      If _ErrTextRminVisibilty = Value Then Return
      _ErrTextRminVisibilty = Value
      NotifyPropertyChanged()
    End Set
  End Property
  Private _ErrTextRminVisibilty As Boolean
  Property BendFactorSelected As String
    Get
      Return _BendFactorSelected
    End Get
    Set
      If String.Equals(_BendFactorSelected, Value, StringComparison.Ordinal) Then Return
      _BendFactorSelected = Value
      NotifyPropertyChanged()
    End Set
  End Property
  Private _BendFactorSelected As String
  ''' <summary>
  ''' These public fields are the dialog's input and output and raise no notifications, so changing
  ''' them after Loaded does not reach the properties. Rx, Ry and Rmin are shared by all three
  ''' modes, and EffectiveInput chooses which mode's properties receive them.
  ''' </summary>
  Public TmpMemberNum As String
  Public EffectiveInput As String
  Public Rx As String
  Public Ry As String
  Public Rmin As String
  Public BLF As String
  ''' <summary>
  ''' This field is read only when the predefined option becomes checked. A False value shows the
  ''' predefined error, and that error blocks OK.
  ''' </summary>
  Public IsPreDefOk As Boolean
#End Region

#Region "Events"

  Public Event PropertyChanged As PropertyChangedEventHandler _
    Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' CallerMemberName supplies the calling property's name, so the setters call this with no
  ''' argument.
  ''' </summary>
  Protected Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub

#End Region

#Region "UndoContext"

  ''' <summary>
  ''' One binder is used per dialog. It is hooked to the window in the constructor, and its root is
  ''' registered only after Loaded has filled the properties.
  ''' </summary>
  Private ReadOnly _dialogUndoContext As New UndoBinder
#End Region

  Sub New()
    InitializeComponent()
    ' This runs after InitializeComponent so the window's XAML content already exists when the
    ' binder hooks it.
    _dialogUndoContext.HookWindow(Me)
  End Sub

#Region "EventHandler"
  ''' <summary>
  ''' Handle the "SPACE" (quasi "mouse click")
  ''' </summary>
  Private Sub TextBox_HandleSpace(sender As Object, e As KeyEventArgs)
    ' Mark "SPACE" as handled
    e.Handled = e.Key = Key.Space
  End Sub

  ''' <summary>
  ''' The sender may be a TextBox or a NumericUpDown, and its Tag text decides which error flag is
  ''' updated. The tests run in the order Rx, Ry, Rmin and the first match wins, so a Tag whose text
  ''' contains more than one of these keys updates only the first flag. A TextBox is flagged when
  ''' its text equals the CMN_EmptyString text; a NumericUpDown is flagged when Value holds no
  ''' number.
  ''' </summary>
  Private Sub TextBox_LostFocus(sender As Object, e As EventArgs)
    Dim textBox As TextBox = TryCast(sender, TextBox)
    Dim numericUpDn As NumericUpDown = TryCast(sender, NumericUpDown)
    If textBox IsNot Nothing Then
      If textBox.Tag?.ToString().Contains(UcLanguage.GetString("CMN_Rx")) Then
        ErrTextRxVisibilty = textBox.Text = UcLanguage.GetString("CMN_EmptyString")
      ElseIf textBox.Tag?.ToString().Contains(UcLanguage.GetString("CMN_Ry")) Then
        ErrTextRyVisibilty = textBox.Text = UcLanguage.GetString("CMN_EmptyString")
      ElseIf textBox.Tag?.ToString().Contains(UcLanguage.GetString("CMN_Rmin")) Then
        ErrTextRminVisibilty = textBox.Text = UcLanguage.GetString("CMN_EmptyString")
      End If
    Else
      With numericUpDn
        If numericUpDn.Tag?.ToString().Contains(UcLanguage.GetString("CMN_Rx")) Then
          ErrTextRxVisibilty = Not numericUpDn.Value.HasValue
        ElseIf numericUpDn.Tag?.ToString().Contains(UcLanguage.GetString("CMN_Ry")) Then
          ErrTextRyVisibilty = Not numericUpDn.Value.HasValue
        ElseIf numericUpDn.Tag?.ToString().Contains(UcLanguage.GetString("CMN_Rmin")) Then
          ErrTextRminVisibilty = Not numericUpDn.Value.HasValue
        End If
      End With
    End If

  End Sub

  ''' <summary>
  ''' The help text follows the checked option. Its captions are the same strings that BtnOK_Click
  ''' stores in EffectiveInput. If no option is checked, nothing is shown.
  ''' </summary>
  Private Sub HelpButton_Click(sender As Object, e As RoutedEventArgs)
    If OptFactor.IsChecked Then
      MsgBox(UcLanguage.GetString("EPP_sHlpTextWE"), MsgBoxStyle.OkOnly, UcLanguage.GetString("EPP_sHlpAskWE"))
    ElseIf OptLength.IsChecked Then
      MsgBox(UcLanguage.GetString("EPP_sHlpTextLen"), MsgBoxStyle.OkOnly, UcLanguage.GetString("EPP_sHlpAskLen"))
    ElseIf OptPredef.IsChecked Then
      MsgBox(UcLanguage.GetString("EPP_sPreDefHlpText"), MsgBoxStyle.OkOnly, UcLanguage.GetString("EPP_sPreDefHlpAsk"))
    End If
  End Sub

  ''' <summary>
  ''' Loaded fills both combo boxes, clears the field error flags and selects the mode. For example,
  ''' when EffectiveInput equals the EPP_sHlpAskLen text, Rx, Ry and Rmin go into the length
  ''' properties and OptLength is checked. A value matching none of the three captions leaves every
  ''' option unchecked.
  ''' </summary>
  Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
    cmbXList.Items.Add(UcLanguage.GetString("EPP_sFCTRDef"))
    cmbXList.Items.Add(UcLanguage.GetString("EPP_sFCTRDef20"))
    cmbXList.Items.Add(UcLanguage.GetString("CMN_sIndividual"))
    ErrTextRxVisibilty = False
    ErrTextRyVisibilty = False
    ErrTextRminVisibilty = False
    TblPreDefError.Text = UcLanguage.GetString("EPP_sPreDefError")

    ' Factor mode is also chosen when EffectiveInput equals the CMN_EmptyString text.
    If EffectiveInput = UcLanguage.GetString("EPP_sHlpAskWE") Or EffectiveInput = UcLanguage.GetString("CMN_EmptyString") Then
      TxtRxF = Rx
      TxtRyF = Ry
      TxtRminF = Rmin
      OptFactor.IsChecked = True
    ElseIf EffectiveInput = UcLanguage.GetString("EPP_sHlpAskLen") Then
      TxtRxL = Rx
      TxtRyL = Ry
      TxtRminL = Rmin
      OptLength.IsChecked = True
    ElseIf EffectiveInput = UcLanguage.GetString("EPP_sPreDefHlpAsk") Then
      ' Predefined mode takes only Rx; Ry and Rmin are not carried into this mode.
      TxtRxP = Rx
      OptPredef.IsChecked = True
    End If
    cmbBendLenFac.Items.Add(UcLanguage.GetString("MDL_cBendQrSt"))
    cmbBendLenFac.Items.Add(UcLanguage.GetString("MDL_cBendDyn"))
    cmbBendLenFac.Items.Add(UcLanguage.GetString("MDL_cLenDef"))
    cmbBendLenFac.Items.Add(UcLanguage.GetString("MDL_cLenLt8"))
    cmbBendLenFac.Items.Add(UcLanguage.GetString("MDL_cBendSt52"))
    ' BLF is copied unchanged into the selection after the items exist.
    BendFactorSelected = BLF

    ' Registration comes last, after all initial values are in place.
    _dialogUndoContext.RegisterRoot(Me)
  End Sub

  ''' <summary>
  ''' After the first render, this focuses the first field of factor or length mode; predefined mode
  ''' gets no explicit focus. The Focusable check skips controls that cannot take focus.
  ''' </summary>
  Private Sub Window_ContentRendered(sender As Object, e As EventArgs)

    If EffectiveInput = UcLanguage.GetString("EPP_sHlpAskWE") Or EffectiveInput = UcLanguage.GetString("CMN_EmptyString") Then
      If TxtORxF.Focusable Then
        TxtORxF.Focus()
      End If
    ElseIf EffectiveInput = UcLanguage.GetString("EPP_sHlpAskLen") Then
      If TxtORxL.Focusable Then
        TxtORxL.Focus()
      End If
    End If
  End Sub

#Region "Nonclickable buttons"

  Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
    ' Space pressed anywhere, even inside an input field, clicks OK. The window's preview event
    ' fires before the focused control's. Focus moves to OK first, so the field's LostFocus
    ' refreshes its error flag before the checks.
    If e.Key = Key.Space Then
      btnOK.Focus()
      btnOK.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
      ' Marking the key handled keeps the Space from reaching the focused control, so no space is
      ' typed into the field.
      e.Handled = True
    End If
  End Sub
#End Region

  ''' <summary>
  ''' The chosen mode's values are written back to the public fields before validation, so they
  ''' change even when the dialog stays open. Setting DialogResult True closes a window shown with
  ''' ShowDialog.
  ''' </summary>
  Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs)

    If OptFactor.IsChecked Then
      EffectiveInput = UcLanguage.GetString("EPP_sHlpAskWE")
      Rx = TxtRxF
      Ry = TxtRyF
      Rmin = TxtRminF
    ElseIf OptLength.IsChecked Then
      EffectiveInput = UcLanguage.GetString("EPP_sHlpAskLen")
      Rx = TxtRxL
      Ry = TxtRyL
      Rmin = TxtRminL
    ElseIf OptPredef.IsChecked Then
      EffectiveInput = UcLanguage.GetString("EPP_sPreDefHlpAsk")
      Rx = TxtRxP
      ' Predefined mode clears Ry and Rmin to the CMN_EmptyString text.
      Ry = UcLanguage.GetString("CMN_EmptyString")
      Rmin = UcLanguage.GetString("CMN_EmptyString")
    End If

    ' Only the first two captions are translated to their factor strings. For example, choosing
    ' the MDL_cLenDef item stores that caption text itself in BLF, and a typed entry is stored as
    ' typed.
    Select Case BendFactorSelected
      Case UcLanguage.GetString("MDL_cBendQrSt")
        BLF = UcLanguage.GetString("MDL_sBendQrStFactor")
      Case UcLanguage.GetString("MDL_cBendDyn")
        BLF = UcLanguage.GetString("MDL_sBendDynFactor")
      Case Else
        BLF = BendFactorSelected
    End Select

    ' Any one of the five flags keeps the dialog open with the flagged field visible, so the user
    ' can correct it and press OK again.
    If Not lblLenErrorVisibilty And Not lblPreDefErrorVisibilty _
      And Not ErrTextRxVisibilty And Not ErrTextRyVisibilty And Not ErrTextRminVisibilty Then
      DialogResult = True
    End If
  End Sub

  ''' <summary>
  ''' The field flags are recomputed from the factor properties, so switching modes shows errors for
  ''' the fields now visible rather than stale ones.
  ''' </summary>
  Private Sub OptFactor_Checked(sender As Object, e As RoutedEventArgs)
    lblLenErrorVisibilty = False
    lblPreDefErrorVisibilty = False
    ErrTextRxVisibilty = TxtRxF = UcLanguage.GetString("CMN_EmptyString")
    ErrTextRyVisibilty = TxtRyF = UcLanguage.GetString("CMN_EmptyString")
    ErrTextRminVisibilty = TxtRminF = UcLanguage.GetString("CMN_EmptyString")
    LblDiv = UcLanguage.GetString("CMN_EmptyString")
  End Sub

  Private Sub OptLength_Checked(sender As Object, e As RoutedEventArgs)
    lblLenErrorVisibilty = False
    lblPreDefErrorVisibilty = False
    ErrTextRxVisibilty = TxtRxL = UcLanguage.GetString("CMN_EmptyString")
    ErrTextRyVisibilty = TxtRyL = UcLanguage.GetString("CMN_EmptyString")
    ErrTextRminVisibilty = TxtRminL = UcLanguage.GetString("CMN_EmptyString")

    ' Length mode needs TmpMemberNum. When it is set, the fields are enabled and LblDiv is built
    ' as MDL_tDiv + member number + EPP_sLenOverlap.
    If TmpMemberNum <> UcLanguage.GetString("CMN_EmptyString") Then
      TxtLenEnabled = True
      LblDiv = UcLanguage.GetString("MDL_tDiv") & TmpMemberNum & UcLanguage.GetString("EPP_sLenOverlap")
    Else
      ' Without a member number, the fields are disabled and a single length error replaces the
      ' per-field flags. Because that error is set, OK cannot close the dialog in this mode.
      TxtLenEnabled = False
      lblLenErrorVisibilty = True
      ErrTextRxVisibilty = False
      ErrTextRyVisibilty = False
      ErrTextRminVisibilty = False
    End If
  End Sub

  ''' <summary>
  ''' Predefined mode clears every field flag and the division label, so its only possible error is
  ''' the predefined one.
  ''' </summary>
  Private Sub OptPredef_Checked(sender As Object, e As RoutedEventArgs)
    lblLenErrorVisibilty = False
    ErrTextRxVisibilty = False
    ErrTextRyVisibilty = False
    ErrTextRminVisibilty = False
    LblDiv = UcLanguage.GetString("CMN_EmptyString")
    lblPreDefErrorVisibilty = Not IsPreDefOk

  End Sub

  ''' <summary>
  ''' This selects the whole content of either control type, so typing replaces the old value.
  ''' </summary>
  Private Sub TextBox_SelectAll(sender As Object, e As RoutedEventArgs)
    Dim textBox As TextBox = TryCast(sender, TextBox)
    Dim numericUpDn As NumericUpDown = TryCast(sender, NumericUpDown)
    If textBox IsNot Nothing Then
      textBox.SelectAll()
    Else
      numericUpDn.SelectAll()
    End If
  End Sub
#End Region

End Class
End Namespace
