''' <summary>
''' Tracks the elevation and widths at which the next extension structure starts, plus a girder
''' width pair waiting to be used. The constructor sets the starting widths, and the elevation
''' starts at the Decimal default of zero. CreateStructure builds a Pat_Structure from the current
''' values. AdvanceToBottom then moves the state to that structure's BElev, BWT and BWL, so each new
''' structure starts where the previous one ended. SetPendingGirder stores a width pair that
''' ConsumePendingGirder hands out once.
''' </summary>
Public Class ExtensionPlacementState
    Private M_CurrentElevation As Decimal
    Private M_CurrentWidthTran As Decimal
    Private M_CurrentWidthLong As Decimal
    Private M_PendingWidthTran As Decimal
    Private M_PendingWidthLong As Decimal
    Private M_HasPendingGirder As Boolean

    Public ReadOnly Property CurrentElevation As Decimal
        Get
            Return M_CurrentElevation
        End Get
    End Property

    Public ReadOnly Property CurrentWidthTran As Decimal
        Get
            Return M_CurrentWidthTran
        End Get
    End Property

    Public ReadOnly Property CurrentWidthLong As Decimal
        Get
            Return M_CurrentWidthLong
        End Get
    End Property

    Public Sub New(_WidthTran As Decimal, _WidthLong As Decimal)
        M_CurrentWidthTran = _WidthTran
        M_CurrentWidthLong = _WidthLong
    End Sub

    Public Function CreateStructure(_SlopeBaseWidthTran As Decimal, _SlopeBaseWidthLong As Decimal, _SlopeTopWidthTran As Decimal, _SlopeTopWidthLong As Decimal, _SlopeHeight As Decimal, _PanelHeight As Decimal) As Pat_Structure
        ' The panel height is passed negated. The current elevation and widths are only read here,
        ' so the state changes only when AdvanceToBottom is called.
        Return New Pat_Structure(_SlopeBaseWidthTran, _SlopeBaseWidthLong, _SlopeTopWidthTran, _SlopeTopWidthLong, _SlopeHeight, -_PanelHeight, M_CurrentElevation, 0D, M_CurrentWidthTran, M_CurrentWidthLong, True)
    End Function

    Public Sub AdvanceToBottom(_Structure As Pat_Structure)
        ' A Nothing structure leaves the state unchanged instead of throwing.
        If _Structure Is Nothing Then
            Return
        End If

        M_CurrentElevation = _Structure.BElev
        M_CurrentWidthTran = _Structure.BWT
        M_CurrentWidthLong = _Structure.BWL
    End Sub

    Public Sub SetPendingGirder(_WidthTran As Decimal, _WidthLong As Decimal)
        M_PendingWidthTran = _WidthTran
        M_PendingWidthLong = _WidthLong
        M_HasPendingGirder = True
    End Sub

    Public Sub ClearPendingGirder()
        M_PendingWidthTran = 0D
        M_PendingWidthLong = 0D
        M_HasPendingGirder = False
    End Sub

    ''' <summary>
    ''' When nothing is pending, this returns False and leaves the ByRef arguments untouched.
    ''' Otherwise it copies the widths out and clears them, so an immediate second call returns
    ''' False.
    ''' </summary>
    Public Function ConsumePendingGirder(ByRef _WidthTran As Decimal, ByRef _WidthLong As Decimal) As Boolean
        If Not M_HasPendingGirder Then
            Return False
        End If

        _WidthTran = M_PendingWidthTran
        _WidthLong = M_PendingWidthLong
        ClearPendingGirder()
        Return True
    End Function
End Class
