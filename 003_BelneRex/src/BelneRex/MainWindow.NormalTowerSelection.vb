' Keeps a list of wind load entries in one string, and handles a tower combination choice by
' selecting the matching view model combination, labelling the ribbon button, redrawing and
' zooming.
Option Explicit On
Imports System.Runtime.CompilerServices
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Media3D
Imports Fluent
Imports HelixToolkit.Wpf.SharpDX
Imports Serilog
Imports MemberTopology

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Ribbon △1"

#Region "TowerComb"

    Private Property WindLoadAt As String
        Get
            Return _WindLoadAt
        End Get
        Set(value As String)
            ' Assigning c() resets the stored entries instead of appending to them.
            If value = Resources2.ResourceStrings.c() Then
                _WindLoadAt = Resources2.ResourceStrings.c()
                Return
            End If
            ' Appends only values not already among the n()-separated entries, so duplicates are
            ' ignored; no separator is added while the stored text equals c().
            If Array.IndexOf(_WindLoadAt.Split(New String() {Resources2.ResourceStrings.n()}, StringSplitOptions.None), value) < 0 Then
                _WindLoadAt &= If(_WindLoadAt = Resources2.ResourceStrings.c(), Resources2.ResourceStrings.c(), Resources2.ResourceStrings.n()) & value
            End If
        End Set
    End Property

    Public Sub NormalTowerComboBox_SelectionChanged()
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Return
        If AppGlobals.ViewModel.nTowCombs <= 0 Then Return
        ' NormalTowerID counts from 1 and the list from 0, so ID 3 selects TowCombsList(2).
        TowCombSelectedID = AppGlobals.ViewModel.NormalTowerID - 1
        AppGlobals.ViewModel.TowCombSelected = AppGlobals.ViewModel.TowCombsList(TowCombSelectedID)
        RibBtnTowerComb.Header = AppGlobals.ViewModel.TowCombSelected.TCName
        ' Redraws only when both lists have items and no file is being opened; the zoom below runs
        ' whenever the guards above pass.
        If AppGlobals.ViewModel.SlopesList.Any And AppGlobals.ViewModel.TowCombsList.Any And Not IsOpeningFile Then
            RefreshDrawing(True, True)
        End If
        RibbonCommands.ZoomExtents.Execute(Nothing, Me)
    End Sub


#End Region


#End Region


End Class
End Namespace
