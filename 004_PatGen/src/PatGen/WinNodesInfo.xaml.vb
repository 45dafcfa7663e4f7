' Dialog window that collects how nodes are placed along a panel: a face, a symmetry option and a
' division spec, which the OK handler turns into the NodeRatio string. The panel type copied from
' the parent window decides which faces and symmetries the combo boxes offer. Loaded fills the
' face list, and each face selection rebuilds the symmetry list. Keystrokes in the divisions box
' are filtered by whichever radio button is checked, and OK re-validates the whole text before
' setting DialogResult.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports App.UndoBinding

Namespace PatGen
Public Class WinNodesInfo
    Implements INotifyPropertyChanged


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' CallerMemberName fills in the name of the calling property, so setters can call this with no
    ''' argument and bindings still get the right name.
    ''' </summary>
    Protected Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub


    ''' <summary>
    ''' Copied once from the parent window in the constructor; Window_Loaded and
    ''' CmbFace_SelectionChanged test it to decide which face and symmetry entries are offered.
    ''' </summary>
    Private ReadOnly PanelType As String

    ''' <summary>
    ''' Plain field with no change notification; it is written only by OkButton_Click, and only on
    ''' the paths that end with DialogResult = True.
    ''' </summary>
    Public NodeRatio As String
    Private _NFace As String
    Public Property NFace As String
        Get
            Return _NFace
        End Get
        Set(ByVal value As String)
            ' Returning early when the value is unchanged keeps PropertyChanged from firing for
            ' no-op assignments; String.Equals also treats two Nothing values as equal.
            If String.Equals(_NFace, value) Then Return
            _NFace = value
            NotifyPropertyChanged()
        End Set
    End Property
    Private _NSymm As String
    Public Property NSymm As String
        Get
            Return _NSymm
        End Get
        Set(ByVal value As String)
            If String.Equals(_NSymm, value) Then Return
            _NSymm = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _StartName As String
    Public Property StartName As String
        Get
            Return _StartName
        End Get
        Set(ByVal value As String)
            If String.Equals(_StartName, value) Then Return
            _StartName = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _EndName As String
    Public Property EndName As String
        Get
            Return _EndName
        End Get
        Set(ByVal value As String)
            If String.Equals(_EndName, value) Then Return
            _EndName = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _StartName2 As String
    Public Property StartName2 As String
        Get
            Return _StartName2
        End Get
        Set(ByVal value As String)
            If String.Equals(_StartName2, value) Then Return
            _StartName2 = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _EndName2 As String
    Public Property EndName2 As String
        Get
            Return _EndName2
        End Get
        Set(ByVal value As String)
            If String.Equals(_EndName2, value) Then Return
            _EndName2 = value
            NotifyPropertyChanged()
        End Set
    End Property


    ''' <summary>
    ''' Each Boolean property here follows the same pattern as the string ones: notify only when the
    ''' stored value actually changes.
    ''' </summary>
    Private _IsGhost As Boolean
    Public Property IsGhost As Boolean
        Get
            Return _IsGhost
        End Get
        Set(ByVal value As Boolean)
            If _IsGhost = value Then Return
            _IsGhost = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _Divisions As String
    Public Property Divisions As String
        Get
            Return _Divisions
        End Get
        Set(ByVal value As String)
            If String.Equals(_Divisions, value) Then Return
            _Divisions = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _StartNode2Name As String
    Public Property StartNode2Name As String
        Get
            Return _StartNode2Name
        End Get
        Set(ByVal value As String)
            If String.Equals(_StartNode2Name, value) Then Return
            _StartNode2Name = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _VisibleE2 As Boolean
    Public Property VisibleE2 As Boolean
        Get
            Return _VisibleE2
        End Get
        Set(ByVal value As Boolean)
            If _VisibleE2 = value Then Return
            _VisibleE2 = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _VisibleS2 As Boolean
    Public Property VisibleS2 As Boolean
        Get
            Return _VisibleS2
        End Get
        Set(ByVal value As Boolean)
            If _VisibleS2 = value Then Return
            _VisibleS2 = value
            NotifyPropertyChanged()
        End Set
    End Property


    Sub New(ByVal ParentWin As MainPWindow)
        InitializeComponent()
        ' The window is hooked to the undo binder at construction, but its root is registered only
        ' in Window_Loaded, after the combo boxes are filled.
        _dialogUndoContext.HookWindow(Me)

        PanelType = ParentWin.PanelType

        ' The backing fields already default to False, so with the equality guard in the setters
        ' these three assignments raise no PropertyChanged events.
        VisibleS2 = False
        VisibleE2 = False
        IsGhost = False
    End Sub


    Private ReadOnly _dialogUndoContext As New UndoBinder
    Private Sub RdoCheckedChanged(sender As Object, e As RoutedEventArgs)
        ' Only the sender's name is checked, so any radio button other than RdbEqual selects the
        ' from/to label. The text is reset to Provis.Nulla, so input typed under one mode is not
        ' carried into the other.
        LblDivision.Text = If((TryCast(sender, RadioButton)?.Name) = NameOf(RdbEqual), Provis.Division_lbl, Provis.PFromTo_lbl)
        TxtDivisions.Text = Provis.Nulla
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        RdbEqual.IsChecked = True
        TxtDivisions.Focus()

        CmbFace.Items.Clear()
        ' The side face is offered only when the panel type matches none of these quadro, panel,
        ' mesh or plane selections. The top face is always added, so the list is never empty and
        ' index 0 is always valid.
        If Not (PanelType.Contains(Provis.Quadro_select) Or PanelType.Contains(Provis.panel_Config_Quadro) Or PanelType.Contains(Provis.Panel_select) Or PanelType.Contains(Provis.PanelMesh_select) Or PanelType = Provis.Plane_select) Then
            CmbFace.Items.Add(Provis.Side_lbl)
        End If
        CmbFace.Items.Add(Provis.Top_lbl)
        ' Changing the selected index raises SelectionChanged, which is what fills the symmetry
        ' list for the initial face.
        CmbFace.SelectedIndex = 0
        _dialogUndoContext.RegisterRoot(Me)
    End Sub

    ''' <summary>
    ''' Rebuilds the symmetry choices for the chosen face. Brick panel types skip every branch and
    ''' get only the final Top_lbl entry. Quadro, plane and the two mesh types get Nul_lbl.
    ''' Otherwise, the top face gets two symmetry pairs plus Nul_lbl and the side face gets two
    ''' entries. Top_lbl is appended in every case.
    ''' </summary>
    Private Sub CmbFace_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        NFace = CStr(CmbFace.SelectedItem)
        CmbSymm.Items.Clear()
        If InStr(PanelType, Provis.Brick) = 0 Then
            If InStr(PanelType, Provis.Quadro_select) Or PanelType = Provis.Plane_select Or PanelType = Provis.SolidMesh_select Or PanelType = Provis.CentMesh_select Then
                CmbSymm.Items.Add(Provis.Nul_lbl)
            Else
                If NFace = Provis.Top_lbl Then
                    CmbSymm.Items.Add(Provis.Both_EW_SN_Symm)
                    CmbSymm.Items.Add(Provis.Both_RD_LU_Symm)
                    CmbSymm.Items.Add(Provis.Nul_lbl)
                Else
                    If NFace = Provis.Side_lbl Then
                        CmbSymm.Items.Add(Provis.Both_EW_SN_Symm)
                        CmbSymm.Items.Add(Provis.SDouble_2_4_lbl)
                    End If
                End If
            End If
        End If
        CmbSymm.Items.Add(Provis.Top_lbl)
        CmbSymm.SelectedIndex = 0
    End Sub


    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs)
        NFace = CStr(CmbFace.SelectedItem)
        NSymm = CStr(CmbSymm.SelectedItem)

        If TxtDivisions.IsEnabled Then
            ' Reads the Divisions property rather than the text box directly. A Nothing value is
            ' replaced by Provis.Nulla before trimming, so an empty or whitespace-only entry is
            ' caught below.
            Dim rawValue = If(Divisions, Provis.Nulla).Trim()

            If String.IsNullOrWhiteSpace(rawValue) Then
                MsgBox(Provis.donot_html, MsgBoxStyle.Exclamation, Provis.info_label)
                Exit Sub
            End If

            Dim uniformCount As Integer
            If RdbEqual.IsChecked Then
                ' NumberStyles.None accepts digits only, with no sign, separators or surrounding
                ' spaces. The earlier Trim lets padded input still pass.
                If Not Integer.TryParse(rawValue, NumberStyles.None, CultureInfo.InvariantCulture, uniformCount) Then
                    MsgBox(Provis.donotPPPPPPPP_html, MsgBoxStyle.Exclamation, Provis.info_label)
                    Exit Sub
                End If

                If uniformCount <= 1 Then
                    MsgBox(Provis.donotPPPPPPPPPPP_html, MsgBoxStyle.Exclamation, Provis.info_label)
                    Exit Sub
                End If

                NodeRatio = Provis.Nulla
                ' For equal spacing, each gap is 1/n rounded to four places and written n-1 times,
                ' each followed by Provis.Nulapsp. For example, n=4 gives "0.25" three times, and
                ' n=3 gives "0.3333" twice.
                Dim value = Math.Round(1D / uniformCount, 4).ToString(CultureInfo.InvariantCulture)
                For i = 1 To uniformCount - 1
                    NodeRatio &= value & Provis.Nulapsp
                Next
            Else
                Dim parts = rawValue.Split(","c)
                ' Unequal mode needs at least two comma-separated parts; a single number is
                ' rejected.
                If parts.Length < 2 Then
                    MsgBox(Provis.donotPP_html, MsgBoxStyle.Exclamation, Provis.info_label)
                    Exit Sub
                End If

                ' When the text ends with Provis.Nulapsp, the last part is allowed to equal
                ' Provis.Nulla, and the missing share is computed as the residual below. A Nulla
                ' part anywhere else is an error.
                Dim endsWithResidual = rawValue.EndsWith(Provis.Nulapsp, System.StringComparison.Ordinal)
                Dim componentValue As New List(Of String)
                Dim totalValue = 0D

                For i = 0 To parts.Length - 1
                    Dim current = parts(i).Trim()

                    If current = Provis.Nulla Then
                        If Not endsWithResidual OrElse i <> parts.Length - 1 Then
                            MsgBox(Provis.donotP_html, MsgBoxStyle.Exclamation, Provis.info_label)
                            Exit Sub
                        End If
                        Continue For
                    End If

                    Dim currentValue As Decimal
                    ' A leading sign is allowed by the parser, but negative and zero values are
                    ' rejected by the next check.
                    If Not Decimal.TryParse(current, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, currentValue) Then
                        MsgBox(Provis.dannnnnnn_html, MsgBoxStyle.Exclamation, Provis.info_label)
                        Exit Sub
                    End If

                    If currentValue <= 0 Then
                        MsgBox(Provis.donottttt_html, MsgBoxStyle.Exclamation, Provis.info_label)
                        Exit Sub
                    End If

                    totalValue += currentValue
                    componentValue.Add(current)
                Next

                ' With a trailing residual, 1 minus the sum must stay positive. For example, 0.2
                ' and 0.3 give a residual of 0.5, which is appended. Without a residual, the parts
                ' must sum to exactly 1, as in 0.2, 0.3 and 0.5.
                If endsWithResidual Then
                    Dim residualValue = 1D - totalValue
                    If residualValue <= 0 Then
                        MsgBox(Provis.dodtt_html, MsgBoxStyle.Exclamation, Provis.info_label)
                        Exit Sub
                    End If
                    componentValue.Add(residualValue.ToString(CultureInfo.InvariantCulture))
                ElseIf totalValue <> 1D Then
                    MsgBox(Provis.donottttt_html, MsgBoxStyle.Exclamation, Provis.info_label)
                    Exit Sub
                End If

                ' The parts are kept as the user typed them after trimming, not re-formatted, and
                ' only the computed residual is produced by ToString.
                NodeRatio = String.Join(Provis.Nulapsp, componentValue)
            End If
        End If

        ' Setting DialogResult closes a window shown with ShowDialog. Every validation failure
        ' above exits first, leaving the dialog open with NodeRatio unchanged.
        Me.DialogResult = True
    End Sub

    Private Sub TextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        ' In equal mode, only input that parses as an integer is let through. Unequal mode also
        ' allows Provis.Slash and Provis.Nulapsp, and everything else is blocked.
        If RdbEqual.IsChecked And Integer.TryParse(e.Text, Nothing) Then
            e.Handled = False
        ElseIf (RdbUnequal.IsChecked And (Integer.TryParse(e.Text, Nothing) Or e.Text = Provis.Slash Or e.Text = Provis.Nulapsp)) Then
            Dim tb = DirectCast(sender, TextBox)
            ' The check runs on the text as it would look after the insertion at the caret, not on
            ' the single typed character.
            Dim probableResult = tb.Text.Insert(tb.CaretIndex, e.Text)

            ' Rejects a result that is only a separator, or that contains spaces around commas, a
            ' double comma or any space.
            If probableResult = Provis.Slash Or probableResult = Provis.Nulapsp Or probableResult.Contains(" ,") Or probableResult.Contains(", ") Or probableResult.Contains(",,") Or probableResult.Contains(" ") Then
                e.Handled = True
                Return
            End If

            e.Handled = False

            ' Each non-Nulla component must parse as an invariant-culture decimal. A single
            ' failure blocks the keystroke even though e.Handled was cleared above.
            Dim components = probableResult.Split(","c)
            Dim i = 0
            While i < components.Length
                Dim componentString = components(i)
                If componentString <> Provis.Nulla Then
                    Dim componentValue As Decimal
                    If Not Decimal.TryParse(componentString, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, componentValue) Then
                        e.Handled = True
                    End If
                End If
                i += 1
            End While
        Else
            e.Handled = True
        End If
    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Space confirms the dialog as if OK were clicked. Marking it handled stops the space from
        ' reaching the text box, where the input filter would reject it anyway.
        If (e.Key = Key.Space) Then
            btnOK.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
            e.Handled = True
        End If
    End Sub

End Class
End Namespace
