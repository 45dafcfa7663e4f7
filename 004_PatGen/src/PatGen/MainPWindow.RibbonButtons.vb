Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading
Imports Fluent
Imports HelixToolkit.Wpf.SharpDX
Imports KeyCabinet
Imports AlreTor
Imports SharpDX
Imports App.Text
Imports App.UndoBinding
Imports Grouping

Imports System.Runtime.CompilerServices

Namespace PatGen


Partial Public Class MainPWindow
    Inherits Fluent.RibbonWindow

#Region "DECLARATIONS"

    ' Enthält die Daten der View 

    ' Das aktuell geöffnete Panel

    ' Neues Fenster für die Änderung der Eigenschaften von der gefundenen Membersliste

    ' Neues Fenster für die Bearbeitung der Pattern2D Views
    Public EditViewsWindow As WinEditViews

    ' Zeigt, ob das letzte Panel Planar oder Single war

    ' Wenn eine Funktion gerade ausgeführt wird, können keine anderen Funktionen aufgerufen werden

    ' Vorherige TempNodePrefix, um einen Knoten im Undo mit einem Klick löschen zu können

    ' Nächste freie Nummer für Knoten

    ' Nächste freie Nummer für Members

    ' Kopie von MemberPrefix

    ' Nächste freie Gruppennummer

    ' Tolerance value used in depth perception in DepthCueColor method

    ' Default Values Class

    ' Die Nodes als String Werte in eine Liste abgelegt

    ' Die Members als String Werte in eine Liste abgelegt

    ' Um den ItemSelected Handler zu stoppen

    ' Wenn Änderungen vorhanden sind und die Funktion die Änderungen gespeichert hat
    ' Dies passiert wenn es Änderungen gibt und man Open drückt; man drückt auf Ja beim Speichern
    ' Öffnet sich eine neue Funktion: Wenn nun in dieser Funktion Änderung passieren, so werden sie in diesem Fall nicht gespeichert
    ' Daher: wenn eine neue Funktion geöffnet wird, wird SaveChanges geändert und kann einfach getestet werden.

    ' Wenn ein Command gedrückt und nicht ausgeführt wurde und auf Ja gedrückt wurde: Brauchen wir es später

    Friend WithEvents QatUndoButton As Fluent.QuickAccessMenuItem

    Friend WithEvents QatRedoButton As Fluent.QuickAccessMenuItem

    Friend WithEvents RibBtnPanelViews As Fluent.SplitButton

    Friend WithEvents RibBtnBeamTruss As Fluent.MenuItem

    Friend WithEvents RibBtnPatGenColor As Fluent.MenuItem

    Friend WithEvents ToggleButtonsList As ListBox

#End Region


#Region "GRAPHIC HELPERS"

    '''<summary>
    ''' Return color adjusted for depth perception.
    '''Wird im Text und Line gebraucht
    '''</summary>
    ''' <param name="color">Original, unadjusted color.</param>
    ''' <param name="distance">Distance (always assumed nonpositive) between node and camera position.</param>
    ''' <returns>Color adjusted for depth perception.</returns>
    Private Function ComputeDepthCueColor(color As Color4, distance As Double) As Color4
        'Wenn fade disabled, verwende immer die original Farben
        'Wenn distance = 0 dann wird 1 geteilt durch 0, was ungültig ist.
        If Not ViewModel.FadeBacksideObjects OrElse distance <= _DepthCueTolerance Then
            ' Every distance at or below 1e-6 keeps the original colour, and that includes zero
            ' and negative values. Alpha is forced to 1 here, whatever alpha the input had.
            Return New Color4(color.Red, color.Green, color.Blue, 1)
        End If

        Dim depthMultiplier = CSng(GetDepthScale(distance))

        ' Convert to fade from alpha=0 to alpha=1.
        ' Fade to black in a black bg and white in white bg
        Dim background As Single = If(ViewModel.BGBLack, 0.0F, 1.0F)

        Dim DeveRed As Single
        Dim DeveGreen As Single
        Dim DeveBlue As Single

        ' Each channel is blended toward the background with the depth multiplier as weight, and
        ' alpha becomes the multiplier. Example with multiplier 0.25 and red 0.8: on black,
        ' 0.8*0.25 + 0*0.75 = 0.2; on white, 0.8*0.25 + 1*0.75 = 0.95.
        DeveRed = color.Red * depthMultiplier + background * (1.0F - depthMultiplier)
        DeveGreen = color.Green * depthMultiplier + background * (1.0F - depthMultiplier)
        DeveBlue = color.Blue * depthMultiplier + background * (1.0F - depthMultiplier)

        Return New Color4(DeveRed, DeveGreen, DeveBlue, depthMultiplier)
    End Function

    'Setzt die Farben zu den gewünschten Farben
    Private Sub ApplyDepthCueToText(billboardText3d As BillboardText3D, cameraPosition As Vector3D, distance As Double, distanceMax As Double)

        ' A missing text object is skipped; there is nothing to colour.
        If IsNothing(billboardText3d) Then
            Exit Sub

        End If

        'Jeder Text hat eine Origin. Mit der Camera Position kann die Distanz zwischen diesen
        ' zwei Punkten berechnet werden. Aus dieser Distanz wird dann die Farbe berechnet.
        For j As Integer = 0 To billboardText3d.TextInfo.Count - 1

            'Holt die Position des Textes
            Dim position = billboardText3d.TextInfo.Item(j).Origin

            ' Berechnung der Distanz zwischen Camera und Position.
            Dim distanceNode = GetDepthFade(New Vector3D(position.X, position.Y, position.Z), cameraPosition, distance, distanceMax)

            ' Die Textfarbe wird entsprechend der Distanz angepasst.
            billboardText3d.TextInfo.Item(j).Foreground = ComputeDepthCueColor(GetBackgroundColor(), distanceNode)

        Next

    End Sub


    'Ist eine Methode um die Farben zurückzugeben
    Private Function GetBackgroundColor() As Color4


        ' Returns the colour that contrasts with the background: black when BGBLack is False and
        ' white when it is set. ComputeDepthCueColor then fades this colour toward the background.
        If ViewModel.BGBLack = False Then
            Return Color4.Black
        Else
            Return Color4.White
        End If

    End Function

#End Region


#Region "NUMBERING"

    ' Prüft die angegebenen Member-Namen gegen das aktuelle Panel
    Private Function TryFindMemberName(memberNames As IEnumerable(Of String), ByRef message As String) As Boolean
        Return PanelNumbering.ValidateMemberReferences(CADPanel, memberNames, message)
    End Function

    ' Nummeriert die Members des Panels und setzt die nächsten freien Nummern
    Private Sub LoadMemberState()
        If CADPanel IsNot Nothing Then
            ' Members are renumbered before the next free member and group numbers are read, so
            ' those numbers follow the new numbering.
            PanelNumbering.RenumberPanel(CADPanel, MembersText)
            MemberPrefix = PanelNumbering.GetNextMemberNum(CADPanel)
            ' tempMemprefix starts as a copy of the newly computed MemberPrefix.
            tempMemprefix = MemberPrefix
            MemGroup = PanelNumbering.GetNextGroupNum(CADPanel)
        End If
    End Sub

    ' Aktualisiert die Knotennamen und die nächste freie Knotennummer
    Private Sub UpdateNodePrefix()
        If CADPanel IsNot Nothing Then
            Dim snapshot As PanelState = CreateUndoSnapshot()

            ' The snapshot is changed first and copied back into the live state only when names or
            ' the next free number differ. Otherwise the live lists are left as they were.
            If ApplyPanelNodeNames(snapshot) Then
                RestoreUndoSnapshot(snapshot)
            End If

            ' This is read from the snapshot whether or not it was restored, because
            ' ApplyNodeNameChanges always writes NextNodePrefix into it. TempNodePrefix starts
            ' equal to NodePrefix.
            NodePrefix = snapshot.NodePrefix
            TempNodePrefix = NodePrefix
        End If
    End Sub

    Private Function ApplyPanelNodeNames(snapshot As PanelState) As Boolean
        If snapshot Is Nothing OrElse CADPanel Is Nothing Then
            Return False
        End If

        ' Only nodes that pass IsFrameworkNode supply names, in BasicNodes order.
        Dim nodeNames As List(Of String) = CADPanel.BasicNodes.Where(AddressOf IsFrameworkNode).Select(AddressOf GetNodeName).ToList()

        Return ApplyNodeNameChanges(snapshot, nodeNames)
    End Function

    ''' <summary>
    ''' Works only on the passed snapshot and never on the window fields. The caller decides whether
    ''' to restore it. Returns False for a Nothing snapshot without touching anything.
    ''' </summary>
    Friend Shared Function ApplyNodeNameChanges(snapshot As PanelState, nodeNames As IEnumerable(Of String)) As Boolean
        If snapshot Is Nothing Then
            Return False
        End If

        Dim renumbering As NodeRenumbering = NodeRemapper.BuildFromNodes(nodeNames, snapshot.NodesText)
        Dim changed As Boolean = renumbering.HasChanges OrElse Not (snapshot.NodePrefix = renumbering.NextNodePrefix)

        If renumbering.HasChanges Then
            ' Node rows, member rows, view points and body slope nodes are all renamed with the
            ' same NodeMap. Remapping only some of them would leave references to node names that
            ' no longer exist.
            NodeRemapper.RemapAllRows(snapshot.NodesText, snapshot.MembersText, renumbering)

            If snapshot.Views IsNot Nothing Then
                For Each view As PanelItem In snapshot.Views
                    view.Point1Name = NodeRemapper.RemapName(view.Point1Name, renumbering.NodeMap)
                    view.Point2Name = NodeRemapper.RemapName(view.Point2Name, renumbering.NodeMap)
                    view.Point3Name = NodeRemapper.RemapName(view.Point3Name, renumbering.NodeMap)
                Next
            End If

            If snapshot.DefVal IsNot Nothing Then
                snapshot.DefVal.BodySlopeNode = NodeRemapper.RemapName(snapshot.DefVal.BodySlopeNode, renumbering.NodeMap)
                snapshot.DefVal.BodySlopeFaceNode = NodeRemapper.RemapName(snapshot.DefVal.BodySlopeFaceNode, renumbering.NodeMap)
            End If
        End If

        snapshot.NodePrefix = renumbering.NextNodePrefix

        Return changed
    End Function

    Friend Function ApplyMemberSelection(memberNums As IEnumerable(Of Integer)) As Boolean
        If CADPanel Is Nothing Then
            Return False
        End If

        ' The snapshot is taken before renumbering so that undo returns to the old numbers. If
        ' nothing changed, the method returns False and records no history entry.
        Dim snapshot As PanelState = CreateUndoSnapshot()

        If Not PanelNumbering.RenumberIfChanged(CADPanel, MembersText, memberNums) Then
            Return False
        End If

        MemberPrefix = PanelNumbering.GetNextMemberNum(CADPanel)
        tempMemprefix = MemberPrefix
        MemGroup = PanelNumbering.GetNextGroupNum(CADPanel)
        ' Renumbering counts as an unsaved change, so the next New, Open or View Pattern asks
        ' about saving again.
        SaveChanges = False
        RefreshDrawing()
        RecordUndoState(StringTable.GetString459(), snapshot)

        Return True
    End Function

#End Region


#Region "QUICK ACCESS BAR HISTORY"

    ' Limit for the amount of action descriptions that the Undo/Redo Menus can show
    Private Const _UndoRedoHistoryMenuLimit As Integer = 20

    ' Undo/Redo Manager
    Private ReadOnly _undoRedoManager As UndoStack

#End Region



#Region "PATTERN SELECTION BUTTON HANDLER AND METHODS"

    ' New Prüft von New: 1. ob der User schon ein Panel geöffnet und jetzt Planar vs Single geändert hat 2. ob der User ein offenes Panel nicht gespeichert hat 
    Private Sub PanelType_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If ViewModel IsNot Nothing Then
            ' The command is disabled while PanelType equals StringTable.C(), the same value for
            ' which Save, Validate and Dimensions only show a message.
            e.CanExecute = Not PanelType = StringTable.C()
        End If
    End Sub

    Private Sub ViewPattern_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If ViewModel IsNot Nothing Then
            ' The command is disabled while the view pattern is open and after a body slope has
            ' been added. A missing DefVal counts as no body slope.
            e.CanExecute = Not ViewModel.IsViewPatternOpen And (DefVal Is Nothing OrElse DefVal.IsBodySlopeAdded = False)
        End If
    End Sub

    Private Sub PanelType_ViewPattern_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If ViewModel IsNot Nothing Then
            e.CanExecute = Not PanelType = StringTable.C() And Not ViewModel.IsViewPatternOpen And (DefVal Is Nothing OrElse DefVal.IsBodySlopeAdded = False)
        End If
    End Sub

#End Region


#Region "UNDO AND REDO HANDLER"

    ' Wenn der Benutzer gerade den Undo Button verwendet um den alter jüngsten Zustand zu erhalten
    ' Das heißt Execute
    Private Sub UndoCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Undo is unavailable while a ribbon function is running, so history cannot change under
        ' an open dialog.
        e.CanExecute = _undoRedoManager.CanUndo AndAlso In_Middle_Of_a_Function = False
    End Sub

    Private Sub UndoCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        _undoRedoManager.Undo()
    End Sub

    ' Wenn der Benutzer gerade den Redo Button verwendet um den alter ältesten Zustand zu erhalten
    Private Sub RedoCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = _undoRedoManager.CanRedo AndAlso In_Middle_Of_a_Function = False
    End Sub

    Private Sub RedoCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        _undoRedoManager.Redo()
    End Sub

    ' Aktualisiert die Undo und Redo Liste, wenn neue Actioncommands hinzugefügt werden
    Private Sub InitializeQuickAccessMenus()
        If QatUndoButton IsNot Nothing AndAlso QatRedoButton IsNot Nothing Then
            PopulateUndoRedoMenu(QatUndoButton, _undoRedoManager.UndoDescriptions(), AddressOf UndoHistoryItem_Click, StringTable.GetString460(), StringTable.GetString461())
            PopulateUndoRedoMenu(QatRedoButton, _undoRedoManager.RedoDescriptions(), AddressOf RedoHistoryItem_Click, StringTable.GetString462(), StringTable.GetString463())
        End If
    End Sub

    ' Leert das Menü und fügt für jede verfügbare Aktion einen Eintrag mit Handler hinzu,
    ' der den Undo Manager aufruft
    Private Sub PopulateUndoRedoMenu(quickAccessButton As Fluent.QuickAccessMenuItem, historyStack As List(Of String), handler As RoutedEventHandler, Undo As String, Redo As String)

        ' The menu is cleared first so that rebuilding it after each action does not append
        ' duplicate entries.
        quickAccessButton.Items.Clear()

        quickAccessButton.ToolTip = MenuBuilder.ResolveLatestLabel(historyStack, Undo, Redo)

        ' At most _UndoRedoHistoryMenuLimit (20) entries are built, however long the history is.
        For Each item As MenuItemModel In MenuBuilder.BuildMenuItems(historyStack, Undo, Redo, _UndoRedoHistoryMenuLimit)

            'Menüeintrag für die Aktion
            Dim actionItem As New Fluent.MenuItem With {.Header = item.Header, .ToolTip = item.ToolTip, .IsEnabled = item.IsEnabled}

            ' Only enabled entries get a Tag and a click handler. The click handlers skip any item
            ' whose Tag is Nothing.
            If item.IsEnabled Then
                actionItem.Tag = item.Level
                AddHandler actionItem.Click, handler
            End If

            quickAccessButton.Items.Add(actionItem)
        Next

    End Sub

    ' Der Methode holt das "Tag" Wert von diesen Menüitem aus dem Undo Button
    ' Dieser Wert wird dann ausgelesen und entsprechend viele Schritte rückgängig gemacht.
    Private Sub UndoHistoryItem_Click(sender As Object, e As RoutedEventArgs)
        ' History menu items are not routed commands, so UndoCommand_CanExecute does not block
        ' them. They need their own check against a running function.
        If In_Middle_Of_a_Function = True Then
            Exit Sub

        End If

        Dim item = TryCast(sender, Fluent.MenuItem)

        If item IsNot Nothing AndAlso item.Tag IsNot Nothing Then
            ' Tag holds the entry's Level, which is the number of steps to undo in one go.
            _undoRedoManager.UndoSteps(CInt(item.Tag))
            e.Handled = True
        End If
    End Sub

    ' Das gleiche Prinzip mit Redo
    Private Sub RedoHistoryItem_Click(sender As Object, e As RoutedEventArgs)
        If In_Middle_Of_a_Function = True Then
            Exit Sub

        End If

        Dim item = TryCast(sender, Fluent.MenuItem)

        If item IsNot Nothing AndAlso item.Tag IsNot Nothing Then
            _undoRedoManager.RedoSteps(CInt(item.Tag))
            e.Handled = True
        End If
    End Sub

#End Region


#Region "BUTTON EVENTS"

    ' Neuer Pattern****************************************************************************************************************************
    Private Sub RibBtnNew_Click(sender As Object, e As ExecutedRoutedEventArgs)

        ' The command is stored before the save prompt, so it is known even when the prompt ends
        ' the function early.
        Last_PatGen_Command = ApplicationCommands.[New]

        ' Wird verwendet um unnötige Messagebox zu vermeiden; Zeigt ob man in der Ribbon-Button Funktion ist oder nicht
        In_Middle_Of_a_Function = True

        ' Es ist ein Neustart
        If PanelType <> StringTable.C() AndAlso SaveChanges = False Then

            ' Gefragt wird ob die geöffneten Daten gespeichert werden sollen
            Dim result As MsgBoxResult = MsgBox(StringTable.GetString464(), vbYesNoCancel Or MsgBoxStyle.Exclamation, StringTable.BP())

            ' Yes saves first and aborts if saving fails. Cancel aborts. No falls through and
            ' discards the open data.
            If result = vbYes Then

                ' Datei wurde nicht gespeichert
                If SavePanelToLibrary() = False Then
                    ' Every exit path must reset In_Middle_Of_a_Function. While it stays True,
                    ' Undo, Redo and the history menus do nothing.
                    In_Middle_Of_a_Function = False
                    Exit Sub

                End If

            ElseIf result = vbCancel Then

                ' Panel wurde nicht geöffnet und ohne frage wird die Funktion beendet und nichts passiert
                In_Middle_Of_a_Function = False
                Exit Sub

            End If
        End If

        ' The snapshot is taken before the dialog so that undo returns to the panel as it was
        ' before New.
        Dim currState As PanelState = CreateUndoSnapshot()

        Dim NewWin As New WinNewPattern() With {.Owner = Me, .ParentWin = Me}

        Dim ShowWindow = NewWin.ShowDialog()
        ' After the inversion, True means the dialog was closed without confirming. The method
        ' then leaves with no changes and no history entry.
        ShowWindow = If(ShowWindow.HasValue, Not ShowWindow.Value, ShowWindow)

        'Wenn Cancel gedrückt wird, sollen keine Änderungen passieren.
        If ShowWindow Then
            In_Middle_Of_a_Function = False
            Exit Sub

        End If

        ' Both text lists are emptied before NewDrawing so that rows from the previous panel do
        ' not carry over.
        NodesText.Clear()

        MembersText.Clear()

        NewDrawing(NewWin.OptNodeCheck, True, True, NewWin.OptMemberCheck)

        RefreshDrawing()

        ' Zoom runs after RefreshDrawing so the extents include the new geometry.
        PCommands.ZoomExtents.Execute(Nothing, Me)

        Dim keys As String = StringTable.GetString465()

        RecordUndoState(keys, currState)

        In_Middle_Of_a_Function = False

    End Sub

    ' ÖFFNEN*********************************************************************************************************************************

    ' Diese Funktion öffnet das Plib File. 
    Private Sub RibBtnOpen_Click(sender As Object, e As ExecutedRoutedEventArgs)

        Last_PatGen_Command = ApplicationCommands.Open
        In_Middle_Of_a_Function = True

        If PanelType <> StringTable.C() Then

            If SaveChanges = False Then

                Dim result As MsgBoxResult = MsgBox(StringTable.GetString464(), vbYesNoCancel Or MsgBoxStyle.Exclamation, StringTable.BP())

                'Hier wird geprüft ob in der Messagebox auf Ja gedrückt wurde  
                'Geht in Save; Aufruf savefunktion
                If result = vbYes Then

                    If SavePanelToLibrary() = False Then
                        In_Middle_Of_a_Function = False
                        Exit Sub

                    End If

                ElseIf result = vbCancel Then

                    ' Wenn abgebrochen wurde, passiert keine Änderungen 
                    In_Middle_Of_a_Function = False
                    Exit Sub

                End If

                ' Marks the pending changes as handled, either saved or discarded, so later
                ' commands skip the prompt until something sets SaveChanges back to False.
                SaveChanges = True

            End If

        End If

        Dim currState As PanelState = CreateUndoSnapshot()

        Dim OpenWin As New WinOpenPattern() With {.Owner = Me, .ParentWin = Me}

        Dim ShowWindow = OpenWin.ShowDialog()
        ShowWindow = If(ShowWindow.HasValue, Not ShowWindow.Value, ShowWindow)

        'Wenn Cancel gedrückt wird, sollen keine Änderungen passieren.
        If ShowWindow Then
            In_Middle_Of_a_Function = False
            Exit Sub

        End If

        ' Loading replaces the current panel. Undo relies on currState, which was taken before the
        ' dialog opened.
        LoadPanelFromText(OpenWin.OpenPlibText.ToString(), True)

        PCommands.ZoomExtents.Execute(Nothing, Me)

        Dim keys As String = StringTable.GetString466()
        RecordUndoState(keys, currState)

        In_Middle_Of_a_Function = False


    End Sub

    ' Sichert File
    Private Sub RibBtnSave_Click(sender As Object, e As ExecutedRoutedEventArgs)

        Last_PatGen_Command = ApplicationCommands.Save

        If PanelType = StringTable.C() Then

            MsgBox(StringTable.GetString467(), vbOKOnly Or MsgBoxStyle.Information, StringTable.BP())

        Else

            Dim result As Boolean = SavePanelToLibrary()

        End If

    End Sub


    Private Sub CloseWindowCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Close()

    End Sub

    ' Prüft das erstellte Pattern
    Private Sub RibBtnValidate_Click(sender As Object, e As ExecutedRoutedEventArgs)

        Last_PatGen_Command = PCommands.CmdValidate
        ' Wird verwendet um unnötige Messagebox zu vermeiden; Zeigt ob man in der Ribbon-Button Funktion ist oder nicht
        In_Middle_Of_a_Function = True

        If PanelType = StringTable.C() Then

            MsgBox(StringTable.GetString468(), vbOKOnly, StringTable.BP())
            In_Middle_Of_a_Function = False
            Exit Sub

        Else

            ValidatePanel(False)

        End If

        In_Middle_Of_a_Function = False

    End Sub

    Private Sub RibBtnViewPattern_Click(sender As Object, e As ExecutedRoutedEventArgs)

        Last_PatGen_Command = PCommands.CmdViewPattern

        If PanelType <> StringTable.C() Then

            'Wenn das eingelesene File gespeichert werden soll und das noch nicht erfolgt ist so wird die MessageBox ausgespielt.
            'Bei YES wird das DRW gespeichert.
            If SaveChanges = False Then

                Dim result As MsgBoxResult = MsgBox(StringTable.GetString469(), MsgBoxStyle.YesNoCancel, StringTable.BP())

                If result = MsgBoxResult.Yes Then

                    Dim SaveReadFileAvail As Boolean = SavePanelToLibrary()

                    If SaveReadFileAvail = False Then

                        Exit Sub

                    End If

                ElseIf result = MsgBoxResult.Cancel Then

                    Exit Sub

                End If

            End If

            SaveChanges = True

        End If

        ' This is a toggle. The panel tree is rebuilt only when the view pattern is being opened,
        ' not when it is closed.
        ViewModel.IsViewPatternOpen = Not ViewModel.IsViewPatternOpen

        If ViewModel.IsViewPatternOpen Then
            RefreshPanelTree()

        End If


    End Sub

    Private Sub RibBtnToggleNodes_Click(sender As Object, e As ExecutedRoutedEventArgs)

        Last_PatGen_Command = PCommands.CmdToggleNodes

        RefreshDrawing()

        'Fügt dem Undo/Redo Header ein neues Element hinzu
        Dim Keys As String = StringTable.GetString470()
        ' Display toggles pass no panel snapshot; only a history entry with the label is added.
        RecordUndoState(Keys, Nothing)

    End Sub

    Private Sub RibBtnToggleNodesText_Click(sender As Object, e As ExecutedRoutedEventArgs)

        Last_PatGen_Command = PCommands.CmdToggleNodesText

        RefreshDrawing()

        'Fügt dem Undo/Redo Header ein neues Element hinzu
        Dim Keys As String = StringTable.GetString471()
        RecordUndoState(Keys, Nothing)

    End Sub

    Private Sub RibBtnToggleSymmetryNodes_Click(sender As Object, e As ExecutedRoutedEventArgs)

        Last_PatGen_Command = PCommands.CmdToggleSymmetryNodes

        RefreshDrawing()

        'Fügt dem Undo/Redo Header ein neues Element hinzu
        Dim Keys As String = StringTable.GetString472()
        RecordUndoState(Keys, Nothing)

    End Sub

    ' öffnet die View Page
    Private Sub RibBtnOpenPatternViews_Click(sender As Object, e As ExecutedRoutedEventArgs)
        RibBtnPanelViews.IsDropDownOpen = True

    End Sub

    Private Sub OnViewSettingChanged(obj As Object, e As RoutedEventArgs)

        ' Ignores changes made while BlockHandlers is set, and any that arrive before the
        ' ViewModel exists.
        If BlockHandlers OrElse (ViewModel Is Nothing) Then
            Exit Sub

        End If

        RefreshDrawing()

        'Fügt dem Undo/Redo Header ein neues Element hinzu
        Dim Keys As String = StringTable.GetString473()

        RecordUndoState(Keys, Nothing)

    End Sub

    Private Sub RibBtnCmdToggleSymmetryMembers_Click(sender As Object, e As ExecutedRoutedEventArgs)
        Last_PatGen_Command = PCommands.CmdToggleSymmetryMembers

        RefreshDrawing()

        'Fügt dem Undo/Redo Header ein neues Element hinzu
        Dim Keys As String = StringTable.GetString474()
        RecordUndoState(Keys, Nothing)


    End Sub

    Private Sub RibBtnUnhideMember_Click(sender As Object, e As ExecutedRoutedEventArgs)

        Dim CurrState As PanelState = CreateUndoSnapshot()

        'Alle Members des Panels wieder sichtbar machen
        If CADPanel IsNot Nothing Then

            For i As Integer = 0 To CADPanel.AllMembers.Count - 1
                CADPanel.AllMembers(i).Visible = True
            Next

            'Toggle members and redundant members both to visible
            ViewModel.ToggleSymmetryMembers = True
            ViewModel.ToggleRedundants = True

            'set SplitPanelViews Menu
            For Each mi In ViewModel.SplitPanelViews
                mi.IsChecked = True

            Next

        End If

        'Remove all selections in the toggle list
        BlockHandlers = True

        ' BlockHandlers is True during this loop so that deselecting each item does not run
        ' OnViewSettingChanged. That handler would otherwise redraw and add one history entry per
        ' item.
        For Each lbit As ListBoxItem In ToggleButtonsList.Items
            lbit.IsSelected = False

        Next

        BlockHandlers = False

        ' A parameter of False keeps the visibility reset but skips the redraw and the history
        ' entry. Nothing or True redraws and records.
        If (e.Parameter IsNot Nothing) AndAlso (Not e.Parameter) Then
            Exit Sub

        End If

        RefreshDrawing()

        Dim Keys As String = StringTable.GetString475()
        RecordUndoState(Keys, CurrState)


    End Sub

    Private Sub RibBtnToggleMemberText_Click(sender As Object, e As ExecutedRoutedEventArgs)

        Last_PatGen_Command = PCommands.CmdToggleMembersText
        RefreshDrawing()

        'Fügt dem Undo/Redo Header ein neues Element hinzu
        Dim Keys As String = StringTable.GetString476()
        RecordUndoState(Keys, Nothing)


    End Sub

    Private Sub RibBtnToggleGroupText_Click(sender As Object, e As ExecutedRoutedEventArgs)

        Last_PatGen_Command = PCommands.CmdToggleGroupsText
        RefreshDrawing()

        Dim Keys As String = StringTable.GetString477()

        'Fügt dem Undo/Redo Header ein neues Element hinzu
        RecordUndoState(Keys, Nothing)

    End Sub

    Private Sub RibBtnToggleRedundant_Click(sender As Object, e As ExecutedRoutedEventArgs)

        Last_PatGen_Command = PCommands.CmdToggleRedundants

        RefreshDrawing()

        'Fügt dem Undo/Redo Header ein neues Element hinzu
        Dim Keys As String = StringTable.GetString478()
        RecordUndoState(Keys, Nothing)


    End Sub

    Private Sub RibBtnEditViews_Click(sender As Object, e As ExecutedRoutedEventArgs)

        EditViewsWindow.Show()

    End Sub

    ' Zeigt das Fenster mit den Member Details
    Private Sub RibBtnMemberDetails_Click(sender As Object, e As ExecutedRoutedEventArgs)

        MemberDetailsWindow.Show()

    End Sub

    ' Ändert die Faces und Member Color auf Beam truss
    Private Sub RibBtnBeamTruss_Click(sender As Object, e As ExecutedRoutedEventArgs)

        ' The two colour options are kept mutually exclusive by setting both checks. Both record
        ' the same history label.
        RibBtnBeamTruss.IsChecked = True
        RibBtnPatGenColor.IsChecked = False
        ViewModel.ModelColor = StringTable.GetString418()
        RefreshDrawing()

        Dim Keys As String = StringTable.GetString479()
        RecordUndoState(Keys, Nothing)


    End Sub

    Private Sub RibBtnPatGenColor_Click(sender As Object, e As ExecutedRoutedEventArgs)
        RibBtnBeamTruss.IsChecked = False
        RibBtnPatGenColor.IsChecked = True
        ViewModel.ModelColor = StringTable.BP()
        RefreshDrawing()

        Dim Keys As String = StringTable.GetString479()
        RecordUndoState(Keys, Nothing)


    End Sub


    ' vm.Camera set back to default location
    Private Sub RibBtnDefaultView_Click(sender As Object, e As RoutedEventArgs)

        If ViewModel IsNot Nothing Then
            ' LookDirection is the negated position, so the camera aims at the origin:
            ' (-200,-200,200) + (200,200,-200) = (0,0,0). Z is up.
            ViewModel.Camera.Position = New Point3D(-200, -200, 200)
            ViewModel.Camera.LookDirection = New Vector3D(200, 200, -200)
            ViewModel.Camera.UpDirection = New Vector3D(0, 0, 1)
            PCommands.ZoomExtents.Execute(Nothing, Me)

        End If

    End Sub


    Private Sub RibBtnDimensions_Click(sender As Object, e As ExecutedRoutedEventArgs)

        Last_PatGen_Command = PCommands.CmdDimensions
        In_Middle_Of_a_Function = True

        If PanelType = StringTable.C() Then

            MsgBox(StringTable.GetString480(), vbOKOnly Or MsgBoxStyle.Information, StringTable.BP())

            In_Middle_Of_a_Function = False
            Exit Sub

        End If

        Dim currState As PanelState = CreateUndoSnapshot()

        Dim DimensionWin As New WinDimensions(Me) With {.Owner = Me}

        Dim ShowDialogWindow = DimensionWin.ShowDialog()
        ShowDialogWindow = If(ShowDialogWindow.HasValue, Not ShowDialogWindow.Value, ShowDialogWindow)

        'Wenn Cancel gedrückt wird, sollen keine Änderungen passieren.
        If ShowDialogWindow Then

            In_Middle_Of_a_Function = False
            Exit Sub

        End If

        ' The flag is cleared before the redraw here. In New and Open it is cleared only after the
        ' history entry is recorded.
        In_Middle_Of_a_Function = False

        RefreshDrawing()

        Dim keys As String = StringTable.GetString481()
        RecordUndoState(keys, currState)

    End Sub

    'Setting Window Pattern menu
    Private Sub RibBtnGeneral_Click(sender As Object, e As ExecutedRoutedEventArgs)
        ' The result of the settings dialog is not checked, so a history entry is recorded whether
        ' the dialog was confirmed or cancelled.
        Dim currState As PanelState = CreateUndoSnapshot()
        Dim settingWin As New WinSettings() With {.DataContext = ViewModel, .Owner = Me}
        Call settingWin.ShowDialog()
        Dim keys As String = StringTable.GetString482()
        RecordUndoState(keys, currState)

    End Sub

#End Region

End Class


End Namespace
