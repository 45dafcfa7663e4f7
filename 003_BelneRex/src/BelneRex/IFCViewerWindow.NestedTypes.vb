' Defines two refresh entry points and the private helper types the viewer window works with. Both
' refresh methods only call RefreshAll, so the rest of the window can use either one. The nested
' types cover several jobs: bolt-hole geometry, the state carried through one apply or refresh
' pass, lists of scene elements kept for later use, settings values captured before a refresh, and
' equality rules for points and edges, such as for use in hash-based collections.
Imports System.Windows
Imports System.Windows.Controls
Imports HelixToolkit.Wpf.SharpDX
Imports MahApps.Metro.Controls
Imports Ookii.Dialogs.Wpf
Imports AlreTor
Imports SharpDX
Imports Point3 = AlreTor.Point3

Namespace BelneRex
Partial Public Class IFCViewerWindow
    Inherits Fluent.RibbonWindow


    ''' <summary>
    ''' Does nothing beyond RefreshAll, so it behaves exactly like RefreshViewerTwo.
    ''' </summary>
    Private Sub RefreshViewerOne()
        RefreshAll()
    End Sub

    ''' <summary>
    ''' Also delegates straight to RefreshAll.
    ''' </summary>
    Private Sub RefreshViewerTwo()
        RefreshAll()
    End Sub

#Region "Nested Types"

    ''' <summary>
    ''' Holds a point and two directions for one bolt hole. Nothing here normalizes the vectors or
    ''' checks that they are perpendicular.
    ''' </summary>
    Private Class BoltHoleMarker
        Public Property Center As Vector3
        Public Property AxisDirection As Vector3
        Public Property FlangeDirection As Vector3
    End Class

    ''' <summary>
    ''' Bundles the inputs, results, flags and pre-refresh selection for one refresh pass into a
    ''' single object, so they can travel together between steps.
    ''' </summary>
    Private Class ApplyOperation
        Public Property ClearSelectionAfterHide As Boolean
        Public Property HostWindow As MainWindow
        Public Property InputChanges As RuleCatalog.MemberChangeSet
        Public Property IncrementalResult As RuleCatalog.RecalculationResult

        Public Property IsCloseDiscardRestore As Boolean
        ''' <summary>
        ''' When True, this viewer refresh is for default Mirilio arrangement calculation
        ''' </summary>
        Public Property IsDefaultArrangement As Boolean
        Public Property IsSettingsRefresh As Boolean

        ''' <summary>
        ''' Mirilio settings window that initiated this refresh.
        ''' </summary>
        Public Property SettingsWindow As MirilioSettingsWindow

        ''' <summary>
        ''' Snapshot of the viewer state that should be restored when returning from settings.
        ''' </summary>
        Public Property SettingsRefreshViewState As SettingsRefreshViewState2

        ''' <summary>
        ''' A refresh that never sets this property runs with the Full mode.
        ''' </summary>
        Public Property RequestedCalculationMode As IFCIncrementalCalculationMode = IFCIncrementalCalculationMode.Full
        ''' <summary>
        ''' Primary selected member name before the refresh.
        ''' </summary>
        Public Property PreviousPrimarySelectedMemberName As String

        ''' <summary>
        ''' All selected member names before the refresh.
        ''' </summary>
        Public Property PreviousSelectedMemberNames As List(Of String)

        ''' <summary>
        ''' Indicates whether the current refresh requires a full viewer reset
        ''' </summary>
        Public Property RequiresFullViewerRefresh As Boolean

        Public Property TopologyPlan As MemberTopology.OperationPlan
        Public Property TopologyResult As MemberTopology.MemberChangeSet
        Public Property WasMultiSelection As Boolean
    End Class

    ''' <summary>
    ''' Holds five separate Element3D lists, one for each kind of geometry, so each group can be
    ''' kept and used on its own.
    ''' </summary>
    Private Class ModelSnapshot
        Public Property FlangeModels As List(Of Element3D)
        Public Property WireframeModels As List(Of Element3D)
        Public Property BackmarkModels As List(Of Element3D)
        Public Property BoltFillModels As List(Of Element3D)
        Public Property BoltWireModels As List(Of Element3D)
    End Class

    ''' <summary>
    ''' Relies entirely on Vector3's own Equals and GetHashCode. Points therefore match only when
    ''' every component is exactly equal, with no tolerance.
    ''' </summary>
    Private Class Vector3Comparer
        Implements IEqualityComparer(Of Vector3)

        Public Overloads Function Equals(a As Vector3, b As Vector3) As Boolean Implements IEqualityComparer(Of Vector3).Equals
            Return a.Equals(b)
        End Function

        Public Overloads Function GetHashCode(v As Vector3) As Integer Implements IEqualityComparer(Of Vector3).GetHashCode
            Return v.GetHashCode()
        End Function
    End Class

    ''' <summary>
    ''' Unordered pair of endpoints; equal when (P,Q) or (Q,P) match.
    ''' </summary>
    Private Class EdgeComparer
        Implements IEqualityComparer(Of (Vector3, Vector3))

        Public Overloads Function Equals(a As (Vector3, Vector3), b As (Vector3, Vector3)) As Boolean _
            Implements IEqualityComparer(Of (Vector3, Vector3)).Equals
            ' Checks both orders, so (P,Q) equals (Q,P).
            Return (a.Item1.Equals(b.Item1) AndAlso a.Item2.Equals(b.Item2)) OrElse
                   (a.Item1.Equals(b.Item2) AndAlso a.Item2.Equals(b.Item1))
        End Function

        Public Overloads Function GetHashCode(edge As (Vector3, Vector3)) As Integer _
            Implements IEqualityComparer(Of (Vector3, Vector3)).GetHashCode
            ' XOR gives the same hash in either order, which the order-free Equals needs. An edge
            ' whose two endpoints are equal always hashes to 0, because x Xor x is 0.
            Return edge.Item1.GetHashCode() Xor edge.Item2.GetHashCode()
        End Function
    End Class

    ''' <summary>
    ''' Captures settings values and three nullable multi-selection flags, which can each be True,
    ''' False or Nothing.
    ''' </summary>
    Private Class SettingsRefreshViewState2
        Public Property HoldValues As MemberTopology.MemberDesignSettings
        Public Property SelectedInputValues As MemberTopology.MemberDesignSettings
        Public Property MultiShowBackmarks As Boolean?
        Public Property MultiSwapFlanges As Boolean?
        Public Property MultiHide As Boolean?
    End Class

#End Region

End Class
End Namespace
