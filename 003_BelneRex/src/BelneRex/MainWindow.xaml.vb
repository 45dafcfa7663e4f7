Option Strict On

Imports System.ComponentModel
Imports System.IO.Compression
Imports Microsoft.Win32

Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text.Json

Imports System.Web.Script.Serialization

Imports HelixToolkit.Wpf.SharpDX
Imports ClosedXML.Excel
Imports Tekla.Structures
Imports Ookii.Dialogs.Wpf
Imports Serilog

Imports System.Windows.Controls
Imports HelixToolkit.SharpDX.core
Imports KeyCabinet.ConfigIniValues

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    Private _saveWorkingMirilioInputsOnSaveAs As Boolean
    Private _mirilioLoadWarningShown As Boolean
    Private JointErrFlag As Boolean

    ' User HighLight

    Private HighlightedPanelId As String
    ''' <summary>
    ''' When row virtualization is on, a DataGridRow that scrolls out of view can be dropped or
    ''' reused for another item. A row kept in one of these fields may then no longer show the item
    ''' it was taken for.
    ''' </summary>
    Private HighlightedRow As DataGridRow
    Private HighlightedExtnRow As DataGridRow
    Private HighlightedLegCombRow As DataGridRow
    Private HighlightedTowCombRow As DataGridRow

    ''' <summary>
    ''' These hold the bound data objects themselves, which stay valid when the row containers above
    ''' are discarded or reused.
    ''' </summary>
    Private HighlightedExtnItem As MainViewModel.PanelGrid
    Private HighlightedLegCombItem As MainViewModel.LegCombGrid
    Private HighlightedTowCombItem As MainViewModel.TowCombPanelsGrid

    'Declare Private variable                                           
    Private SlopeSelected As Integer
    Private PanelSelected As Integer
    Private ExtnPanelSelectedCode As String

    ' get product license data

    ''' <summary>
    ''' Nothing until a task is assigned. Awaiting Nothing raises NullReferenceException, and
    ''' awaiting a faulted task rethrows the exception it failed with.
    ''' </summary>
    Private _StartupPatternLoadTask As Task

    ' Temp Img Path

    Private _MirilioIncrementalModelContext As RuleCatalog.IncrementalModel

    ' Tekla Model

    ' Syleza Model

    ' Lines and Meshes in the main 3D window
    ''' <summary>
    ''' These builders are not ReadOnly, so each can be replaced with a new one. A builder that is
    ''' kept and reused still holds everything already added to it.
    ''' </summary>
    Private StrainPlateLB As LineBuilder
    ''' <summary>
    ''' Private constants, so they cannot change at run time and only this class can refer to them.
    ''' </summary>
    Private Const _BodyNodePickTag As String = "BelneRex.BodyNodePick"
    Private Const _BodyNodePickNamePrefix As String = "TG_BodyPick_"
    Private _MirilioLibraryRefreshSettings As MirilioSettingsWindow

    ''' <summary>
    ''' WithEvents ties the Handles clauses of this class to whatever control the field holds.
    ''' Assigning another control moves those handlers to it, and setting the field to Nothing
    ''' detaches them. Friend makes each field visible to the whole assembly, not just this class.
    ''' The Global prefix resolves type names from the root namespace, so a type called System,
    ''' Fluent, MahApps or HelixToolkit declared inside BelneRex cannot capture these declarations.
    ''' </summary>

    ''' <summary>
    ''' When nothing is selected, a ComboBox reports SelectedItem as Nothing and SelectedIndex as
    ''' -1. This applies to every ComboBox field below.
    ''' </summary>

End Class
End Namespace
