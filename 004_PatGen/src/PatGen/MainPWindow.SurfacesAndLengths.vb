' Manages the window's shape views, member settings and validation. Parsed input adds extra shape
' views to CADPanel and to ViewModel.SplitPanelViews, and tab-separated effective-length lines are
' copied onto a member and up to three related members. Member colours in MemColorList are saved
' into My.Settings as one tab-joined string. ValidatePanel runs the panel validator and can show
' the results in a modal dialog.
Imports System.Windows.Controls
Imports AlreTor
Imports App.Text

Namespace PatGen

    Partial Public Class MainPWindow
        Inherits Fluent.RibbonWindow


        ''' <summary>
        ''' Colour map keyed by string; SaveMemberColors writes each key and value as an adjacent
        ''' tab-separated pair.
        ''' </summary>
        Public MemColorList As Dictionary(Of String, String)


#Region "CustomLocalPosLoads"

        Friend WithEvents FluentBackstage As Fluent.Backstage
        Friend WithEvents RibBtnUndo As Fluent.Button
        Friend WithEvents RibBtnRedo As Fluent.Button
        Friend WithEvents RibBtnSplitCreateNodes As Fluent.SplitButton
        Friend WithEvents TglNodesText As Fluent.ToggleButton
        Friend WithEvents RibBtnSplitCreateMembers As Fluent.SplitButton
        Friend WithEvents PatternSearchTextBox As System.Windows.Controls.TextBox
        Friend WithEvents PanelTree As System.Windows.Controls.TreeView
        Friend WithEvents TglBtnElev As System.Windows.Controls.ListBoxItem
        Friend WithEvents TglBtnDia As System.Windows.Controls.ListBoxItem
        Friend WithEvents TglBtnHip As System.Windows.Controls.ListBoxItem
        Friend WithEvents TglBtnAbot As System.Windows.Controls.ListBoxItem
        Friend WithEvents TglBtnAtop As System.Windows.Controls.ListBoxItem
        Friend WithEvents TglBtnPInner As System.Windows.Controls.ListBoxItem
        Friend WithEvents TglBtnBotDia As System.Windows.Controls.ListBoxItem
        Friend WithEvents TglBtnWInner As System.Windows.Controls.ListBoxItem
#End Region

        ''' <summary>
        ''' Adds the view only when DuplicateViewCheck returns an empty string, then creates a
        ''' checked "Extra shape" menu item tagged with the view's SNum. The ByRef flag is raised by
        ''' one for each rejected view, so a caller can tally duplicates across several calls.
        ''' </summary>
        Public Sub AddSurfacesFromString(objview As Pat_View, Optional ByRef flag As Integer = 0)
            If CADPanel.DuplicateViewCheck(objview, DefVal?.ArmInvert) = "" Then
                CADPanel.Views.Add(objview)
                SNum += 1
                UpdateViews(objview.SNum, StringTable.GetString613())
                ' BlockHandlers stays True only while the menu item is built and inserted, and is
                ' cleared right after.
                BlockHandlers = True
                Dim mitem As New MenuItem With {.IsCheckable = True, .IsChecked = True, .Header = "Extra shape " & objview.SNum, .Tag = CInt(objview.SNum)}
                AddHandler mitem.Checked, AddressOf OnViewSettingChanged
                AddHandler mitem.Unchecked, AddressOf OnViewSettingChanged
                ' If any item is already checked, the new item goes before the last entry;
                ' otherwise it is appended. With three items and one checked, it is inserted at
                ' index 2.
                If ViewModel.SplitPanelViews.FirstOrDefault(Function(mm) mm.IsChecked = True) IsNot Nothing Then
                    ViewModel.SplitPanelViews.Insert(ViewModel.SplitPanelViews.Count - 1, mitem)
                Else
                    ViewModel.SplitPanelViews.Add(mitem)
                End If
                BlockHandlers = False
            Else
                flag += 1
            End If
        End Sub

        ''' <summary>
        ''' Expects Textline to hold at least five tab-separated fields: member number, length type,
        ''' then the Rx, Ry and Rmin factors, with an optional sixth bend-length factor. The target
        ''' is looked up in Members, but its related members are looked up in AllMembers.
        ''' </summary>
        Public Sub AddEffecLenFromString(Textline As String)

            Dim targetmem As Pat_Member = CADPanel.Members.FirstOrDefault(Function(mm) mm.MemberNum = Split(Textline, ChrW(9))(0))
            If targetmem IsNot Nothing Then
                targetmem.PG_EffecLenType = Split(Textline, ChrW(9))(1)
                targetmem.PG_Rxfac = Split(Textline, ChrW(9))(2)
                targetmem.PG_Ryfac = Split(Textline, ChrW(9))(3)
                targetmem.PG_Rminfac = Split(Textline, ChrW(9))(4)
                ' The bend factor is read only when there are exactly six fields (UBound = 5).
                ' "12<tab>K<tab>1<tab>1<tab>1" gives UBound 4, so it is set to "".
                targetmem.PG_Bendlenfac = If(UBound(Split(Textline, ChrW(9))) = 5, Split(Textline, ChrW(9))(5), "")

                ' Each of the three lookups (PG_NumP1x with -1, 1 and 2) copies the same five
                ' values. A related member that is not found is simply skipped.
                Dim targetmem2 As Pat_Member = CADPanel.AllMembers.FirstOrDefault(Function(mm) mm.MemberNum = targetmem.PG_NumP1x(0, 0, -1))
                If targetmem2 IsNot Nothing Then
                    targetmem2.PG_EffecLenType = targetmem.PG_EffecLenType
                    targetmem2.PG_Rxfac = targetmem.PG_Rxfac
                    targetmem2.PG_Ryfac = targetmem.PG_Ryfac
                    targetmem2.PG_Rminfac = targetmem.PG_Rminfac
                    targetmem2.PG_Bendlenfac = targetmem.PG_Bendlenfac
                End If


                Dim targetmem3 As Pat_Member = CADPanel.AllMembers.FirstOrDefault(Function(mm) mm.MemberNum = targetmem.PG_NumP1x(0, 0, 1))
                If targetmem3 IsNot Nothing Then
                    targetmem3.PG_EffecLenType = targetmem.PG_EffecLenType
                    targetmem3.PG_Rxfac = targetmem.PG_Rxfac
                    targetmem3.PG_Ryfac = targetmem.PG_Ryfac
                    targetmem3.PG_Rminfac = targetmem.PG_Rminfac
                    targetmem3.PG_Bendlenfac = targetmem.PG_Bendlenfac
                End If

                Dim targetmem4 As Pat_Member = CADPanel.AllMembers.FirstOrDefault(Function(mm) mm.MemberNum = targetmem.PG_NumP1x(0, 0, 2))
                If targetmem4 IsNot Nothing Then
                    targetmem4.PG_EffecLenType = targetmem.PG_EffecLenType
                    targetmem4.PG_Rxfac = targetmem.PG_Rxfac
                    targetmem4.PG_Ryfac = targetmem.PG_Ryfac
                    targetmem4.PG_Rminfac = targetmem.PG_Rminfac
                    targetmem4.PG_Bendlenfac = targetmem.PG_Bendlenfac
                End If

            End If

        End Sub

        ''' <summary>
        ''' Produces "key&lt;tab&gt;value&lt;tab&gt;key&lt;tab&gt;value…". For example, A→red and
        ''' B→blue give "A&lt;tab&gt;red&lt;tab&gt;B&lt;tab&gt;blue". Only the setting is assigned
        ''' here; nothing in this method persists it.
        ''' </summary>
        Private Sub SaveMemberColors()
            My.Settings.MemberColors = "" 'Empty settings member list to avoid duplicates
            For Each key In MemColorList.Keys
                If My.Settings.MemberColors = "" Then
                    My.Settings.MemberColors = key & vbTab & MemColorList(key)
                Else
                    My.Settings.MemberColors += vbTab & key & vbTab & MemColorList(key)
                End If
            Next
        End Sub

        ''' <summary>
        ''' With SuppressReport set, the result returns without any UI. Otherwise errors and
        ''' warnings are each joined by newlines into a modal WinValidations dialog owned by this
        ''' window, and the same result is returned once the dialog closes.
        ''' </summary>
        Private Function ValidatePanel(Optional ByVal SuppressReport As Boolean = False) As PatGenPanelValidationResult
            Dim validationResults = PatGenPanelValidator.Validate(Me.CADPanel, DefVal?.ArmInvert, True)

            If SuppressReport Then
                Return validationResults
            End If

            Dim validator As New WinValidations With {.Owner = Me}
            validator.SetValidationResults(String.Join(vbNewLine, validationResults.ErrorMessages), String.Join(vbNewLine, validationResults.WarningMessages))
            validator.ShowDialog()

            Return validationResults
        End Function
    End Class

End Namespace
