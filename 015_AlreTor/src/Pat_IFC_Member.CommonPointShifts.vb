' Builds common-point shift records for IFC members and reports whether pending shifts still reach
' a given member. Each candidate is checked at its start side and then its end side. A shift is
' recorded when that side has a common node and a primary connection, its offset is not yet
' included, its node is not excluded and at least one member meets there. Each record also holds
' the side by which each moved member touches the node. A side-key set stops a member side from
' being recorded twice. The helpers only read the per-end offset-included flags and never change
' member state.
Imports Tekla.Structures.Geometry3d
Imports Tekla.Structures.Model
Imports System.Collections.ObjectModel

Partial Public Class Pat_IFC_Member
    Inherits Pat_Member

#Region "Public Variables"

#End Region

#Region "Shared Private Functions"
    ''' <summary>
    ''' The result follows candidate order, with the start side before the end side. Because
    ''' sideKeys exists only for this call, duplicates are dropped only within one collection pass.
    ''' </summary>
    Private Shared Function CollectCommonPointShifts(members As ObservableCollection(Of Pat_IFC_Member), memberList As List(Of Pat_IFC_Member), getPrimaryMember As Func(Of IFCMemConnect, Pat_IFC_Member), candidates As IEnumerable(Of Pat_IFC_Member), firstConnections As Dictionary(Of String, List(Of IFCMemConnect)), secondConnections As Dictionary(Of String, List(Of IFCMemConnect)), thirdConnections As Dictionary(Of String, List(Of IFCMemConnect))) As List(Of CommonPointShift)
        Dim shifts As New List(Of CommonPointShift)()
        ' Ordinal comparison makes key matching exact and case-sensitive.
        Dim sideKeys As New HashSet(Of String)(StringComparer.Ordinal)
        For Each candidate As Pat_IFC_Member In candidates
            If IsOffsetCandidate(candidate) Then
                AddCommonPointShift(shifts, sideKeys, members, memberList, getPrimaryMember, candidate, True, firstConnections, secondConnections, thirdConnections)
                AddCommonPointShift(shifts, sideKeys, members, memberList, getPrimaryMember, candidate, False, firstConnections, secondConnections, thirdConnections)
            End If
        Next
        Return shifts
    End Function

    ''' <summary>
    ''' Adds at most one shift. The member needs a design-group profile. The side is skipped if it
    ''' lacks a node or primary connection, already has its offset included, or sits at an excluded
    ''' node. The member picks one of the three connection maps before the members at the node are
    ''' gathered.
    ''' </summary>
    Private Shared Sub AddCommonPointShift(shifts As List(Of CommonPointShift), sideKeys As HashSet(Of String), members As ObservableCollection(Of Pat_IFC_Member), memberList As List(Of Pat_IFC_Member), getPrimaryMember As Func(Of IFCMemConnect, Pat_IFC_Member), member As Pat_IFC_Member, isStartSide As Boolean, firstConnections As Dictionary(Of String, List(Of IFCMemConnect)), secondConnections As Dictionary(Of String, List(Of IFCMemConnect)), thirdConnections As Dictionary(Of String, List(Of IFCMemConnect)))
        If member IsNot Nothing Then
            If member.DesignGroupData?.TGProfile IsNot Nothing Then
                Dim commonNode As Pat_Node = If(isStartSide, member.PG_StartNode, member.PG_EndNode)
                Dim primaryConnection As IFCMemConnect = If(isStartSide, member.PrimStartConnBeamID, member.PrimEndConnBeamID)
                If commonNode IsNot Nothing AndAlso primaryConnection IsNot Nothing AndAlso Not IsOffsetIncluded(member, isStartSide) AndAlso Not member.IsNodeExcluded(commonNode) Then
                    Dim connections As Dictionary(Of String, List(Of IFCMemConnect)) = member.SelectConnectionMap(firstConnections, secondConnections, thirdConnections)
                    Dim movedMembers As List(Of Pat_IFC_Member) = member.GetMembersAtNode(members, connections, commonNode, getPrimaryMember)
                    ' An empty result adds nothing.
                    If movedMembers.Any() Then
                        Dim movedSides As List(Of MemberSide) = GetMovedMemberSides(movedMembers, commonNode)
                        Dim sideKey As String = GetSideKey(member, isStartSide)
                        ' The key is checked only after moved members are found, so a side that
                        ' yields none does not reserve its key.
                        If Not sideKeys.Contains(sideKey) Then
                            sideKeys.Add(sideKey)
                            shifts.Add(New CommonPointShift() With {.Member = member, .IsStartSide = isStartSide, .CommonNodeKey = member.GetNodeKey(commonNode), .PrimaryMember = getPrimaryMember(primaryConnection), .MovedMembers = movedMembers, .MovedMemberSides = movedSides})
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A moved member whose side at the node cannot be found is dropped. The returned list can
    ''' therefore be shorter than movedMembers. Nothing inputs give an empty list.
    ''' </summary>
    Private Shared Function GetMovedMemberSides(movedMembers As List(Of Pat_IFC_Member), commonNode As Pat_Node) As List(Of MemberSide)
        Dim sides As New List(Of MemberSide)()
        Dim isStartSide As Boolean
        If movedMembers Is Nothing OrElse commonNode Is Nothing Then
            Return sides
        End If
        For Each movedMember As Pat_IFC_Member In movedMembers
            If movedMember IsNot Nothing AndAlso movedMember.TryGetMemberSideAtCommonNode(commonNode, isStartSide) Then
                sides.Add(New MemberSide() With {.Member = movedMember, .IsStartSide = isStartSide})
            End If
        Next
        Return sides
    End Function

    ''' <summary>
    ''' Returns True when some other pending shift still affects this shift's primary member. The
    ''' shift itself is skipped by reference identity.
    ''' </summary>
    Private Shared Function HasPendingShiftOnPrimary(shift As CommonPointShift, pendingShifts As List(Of CommonPointShift)) As Boolean
        If shift Is Nothing OrElse shift.PrimaryMember Is Nothing OrElse pendingShifts Is Nothing Then
            Return False
        ElseIf shift.PrimaryMember.Already_Start_CommonPoint_Offset_Included AndAlso shift.PrimaryMember.Already_End_CommonPoint_Offset_Included Then
            Return False
        End If
        For Each otherShift As CommonPointShift In pendingShifts
            If otherShift IsNot Nothing AndAlso otherShift IsNot shift AndAlso ShiftAffectsMember(otherShift, shift.PrimaryMember) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' First tests the shifted member itself: it must be connected to the member and its shifted
    ''' side must not yet include its offset. If not, the check falls back to the moved member
    ''' sides.
    ''' </summary>
    Private Shared Function ShiftAffectsMember(shift As CommonPointShift, member As Pat_IFC_Member) As Boolean
        If shift Is Nothing OrElse member Is Nothing Then
            Return False
        ElseIf shift.Member IsNot Nothing AndAlso AreMembersConnected(shift.Member, member, False) AndAlso Not IsOffsetIncluded(shift.Member, shift.IsStartSide) Then
            Return True
        Else
            Return MovedSidesAffectMember(shift, member)
        End If
    End Function

    ''' <summary>
    ''' One qualifying moved side is enough. Sides whose offset is already included are ignored.
    ''' </summary>
    Private Shared Function MovedSidesAffectMember(shift As CommonPointShift, member As Pat_IFC_Member) As Boolean
        If shift Is Nothing OrElse member Is Nothing OrElse shift.MovedMemberSides Is Nothing Then
            Return False
        End If
        For Each side As MemberSide In shift.MovedMemberSides
            If side IsNot Nothing AndAlso side.Member IsNot Nothing AndAlso AreMembersConnected(side.Member, member, False) AndAlso Not IsOffsetIncluded(side.Member, side.IsStartSide) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Members flagged as a leg slope change never qualify. Otherwise the Surface and MClass text
    ''' tests decide.
    ''' </summary>
    Private Shared Function IsOffsetCandidate(member As Pat_IFC_Member) As Boolean
        If member Is Nothing OrElse member.IsLegSlopeChange Then
            Return False
        Else
            Return (InStr(member.Surface, "") > 0 OrElse member.Surface = "") AndAlso InStr(member.MClass, "") = 0
        End If
    End Function

    ''' <summary>
    ''' Reads the flag for the chosen end. A Nothing member counts as not included.
    ''' </summary>
    Private Shared Function IsOffsetIncluded(member As Pat_IFC_Member, isStartSide As Boolean) As Boolean
        If member Is Nothing Then
            Return False
        Else
            Return If(isStartSide, member.Already_Start_CommonPoint_Offset_Included, member.Already_End_CommonPoint_Offset_Included)
        End If
    End Function

    ''' <summary>
    ''' Combines the panel ID, member number and side. Nothing IDs are replaced before formatting,
    ''' so the format call never receives Nothing.
    ''' </summary>
    Private Shared Function GetSideKey(member As Pat_IFC_Member, isStartSide As Boolean) As String
        If member Is Nothing Then
            Return ""
        Else
            Return String.Format("", If(member.PanelID, ""), If(member.MemberNum, ""), If(isStartSide, "", ""))
        End If
    End Function
#End Region


End Class
