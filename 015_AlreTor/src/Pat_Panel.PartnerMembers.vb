' Builds the derived data of a panel once its members and nodes exist: mirrored partner members
' for double-symmetric panels, connection links for IFC-class members, views with their angles,
' and effective lengths. CreatePartnerMembers fills DSymmMembers first and then reads it back when
' collecting MainMemConnect, so the mirrored copies take part in that search. CreateViews turns
' the first dr SurfacesData entries into Pat_View objects, sets view angles and then calls
' AddEffectiveLength. CalcLegZOffset sets LegZOffset from the first two basic nodes before
' FillNodes runs.
#Region " Imports "

Imports AlreTor.Pat_Enums.NodeNameEnum
Imports AlreTor.Pat_Enums.PatLog
Imports AlreTor.Pat_Enums.PointPlaceEnum
Imports AlreTor.Pat_Enums.StrCase

#End Region

Partial Public Class Pat_Panel
    Inherits PanelsInfo

#Region "Properties"

    ''' <summary>
    ''' Number of SurfacesData entries read by CreateViews, which walks indices 1 to dr, so entry 0
    ''' is never read there and zero adds no views.
    ''' </summary>
    Private dr As Integer
    ''' <summary>
    ''' When set, CreateViews passes each view's three node names through Replace_X_Y_Symmetry
    ''' before they are looked up.
    ''' </summary>
    Private IsDSymmPanel As Boolean 'bIsDSymmPanel
#End Region

    Private Sub CreatePartnerMembers()
        'Create Partner Member Collections

        For i As Integer = 0 To Members.Count - 1

            Dim ManiMema As Pat_Member = Members(i)

            ' Only members on a Surf_y_y surface of a panel whose type contains TypeOfHMSec are
            ' copied, and the original goes into DSymmMembers before its mirrors. Because And does
            ' not short-circuit, both InStr tests always run.
            If InStr(PanelType, TypeOfHMSec) > 0 And InStr(ManiMema.Surface, Surf_y_y) > 0 Then
                DSymmMembers.Add(Members(i))

                ' Symm_XY yields three mirrors (both axes, x only, y only), so one member becomes
                ' four entries. Symm_XY_th yields only the both-axes mirror. Any other symmetry
                ' value adds just the original.
                If ManiMema.Symmetry = Symm_XY Then

                    'Symm XY

                    Dim Symm_XY_Member As Pat_Member = ManiMema.Clone(False)

                    ' Each mirror reads its coordinates from the source member rather than from a
                    ' previous mirror. For example, a node at x = 2.5 becomes x = -2.5.
                    Symm_XY_Member.StartNode.x = -ManiMema.StartNode.x
                    Symm_XY_Member.StartNode.y = -ManiMema.StartNode.y
                    Symm_XY_Member.EndNode.x = -ManiMema.EndNode.x
                    Symm_XY_Member.EndNode.y = -ManiMema.EndNode.y
                    ' The ordered node array is rebuilt after the end nodes move, so the name
                    ' matching later in this method sees the mirrored member's nodes.
                    Symm_XY_Member.OrderNodesArray = UpdateNodesArray(Symm_XY_Member, False, False)

                    DSymmMembers.Add(Symm_XY_Member)

                    'Symm X

                    Dim Symm_X_Member As Pat_Member = ManiMema.Clone(False)

                    Symm_X_Member.StartNode.x = -ManiMema.StartNode.x
                    Symm_X_Member.EndNode.x = -ManiMema.EndNode.x
                    Symm_X_Member.OrderNodesArray = UpdateNodesArray(Symm_X_Member, False, False)

                    DSymmMembers.Add(Symm_X_Member)

                    'Symm Y

                    Dim Symm_Y_Member As Pat_Member = ManiMema.Clone(False)

                    Symm_Y_Member.StartNode.y = -ManiMema.StartNode.y
                    Symm_Y_Member.EndNode.y = -ManiMema.EndNode.y
                    Symm_Y_Member.OrderNodesArray = UpdateNodesArray(Symm_Y_Member, False, False)

                    DSymmMembers.Add(Symm_Y_Member)

                ElseIf ManiMema.Symmetry = Symm_X Then
                    'Symm X

                    Dim Symm_X_Member As Pat_Member = ManiMema.Clone(False)

                    Symm_X_Member.StartNode.x = -ManiMema.StartNode.x
                    Symm_X_Member.EndNode.x = -ManiMema.EndNode.x
                    Symm_X_Member.OrderNodesArray = UpdateNodesArray(Symm_X_Member, False, False)

                    DSymmMembers.Add(Symm_X_Member)

                ElseIf ManiMema.Symmetry = Symm_Y Then
                    'Symm Y

                    Dim Symm_Y_Member As Pat_Member = ManiMema.Clone(False)

                    Symm_Y_Member.StartNode.y = -ManiMema.StartNode.y
                    Symm_Y_Member.EndNode.y = -ManiMema.EndNode.y
                    Symm_Y_Member.OrderNodesArray = UpdateNodesArray(Symm_Y_Member, False, False)

                    DSymmMembers.Add(Symm_Y_Member)

                ElseIf ManiMema.Symmetry = Symm_XY_th Then
                    'Symm XY

                    Dim Symm_XY_Member As Pat_Member = ManiMema.Clone(False)

                    Symm_XY_Member.StartNode.x = -ManiMema.StartNode.x
                    Symm_XY_Member.StartNode.y = -ManiMema.StartNode.y
                    Symm_XY_Member.EndNode.x = -ManiMema.EndNode.x
                    Symm_XY_Member.EndNode.y = -ManiMema.EndNode.y
                    Symm_XY_Member.OrderNodesArray = UpdateNodesArray(Symm_XY_Member, False, False)

                    DSymmMembers.Add(Symm_XY_Member)

                End If
            End If
        Next

        'Assign IFC MainMemConnect
        'Assign MainMemConnect to IFC
        For i As Integer = 0 To IFC_Members.Count - 1
            Dim IfcM As Pat_IFC_Member = IFC_Members(i)

            If IfcM.MClass = Member_Class_IFC Then

                ' Only earlier entries (j < i) are searched. VB And binds tighter than Or, so the
                ' test reads: a DirZ member matches earlier members of any direction, a DirX_Z
                ' member matches earlier DirX_Z or DirZ members, and a DirY_Z member matches
                ' earlier DirY_Z or DirZ members.
                For j As Integer = 0 To i - 1
                    If IfcM.MemDirection = DirZ Or IfcM.MemDirection = DirX_Z And (IFC_Members(j).MemDirection = DirX_Z Or IFC_Members(j).MemDirection = DirZ) Or IfcM.MemDirection = DirY_Z And (IFC_Members(j).MemDirection = DirY_Z Or IFC_Members(j).MemDirection = DirZ) Then

                        For k As Integer = 0 To IFC_Members(j).OrderNodesArray.Length - 1

                            If IfcM.StartNode.Name = IFC_Members(j).OrderNodesArray(k).Name Then
                                ' A link is added only while the list is empty, so the earliest
                                ' qualifying member wins each end.
                                If Not IfcM.StartIFCMemConnect.Any Then
                                    IfcM.StartIFCMemConnect.Add(New IFCMemConnect(PanelID, IFC_Members(j).MemberNum, IFC_Members(j).MClass, IFC_Members(j).Surface))
                                End If
                            End If

                            If IfcM.EndNode.Name = IFC_Members(j).OrderNodesArray(k).Name Then
                                If Not IfcM.EndIFCMemConnect.Any Then
                                    IfcM.EndIFCMemConnect.Add(New IFCMemConnect(PanelID, IFC_Members(j).MemberNum, IFC_Members(j).MClass, IFC_Members(j).Surface))
                                End If
                            End If

                            ' This leaves only the node loop. Later j iterations still run but add
                            ' nothing, because both lists are already non-empty.
                            If IfcM.StartIFCMemConnect.Any And IfcM.EndIFCMemConnect.Any Then Exit For
                        Next

                    End If

                Next

            End If

        Next


        'Assign MainMemConnect to Members
        For i As Integer = 0 To Members.Count - 1

            Dim Member = Members(i)

            ' Only IFC-class members collect links, and only to non-IFC members in Members and
            ' DSymmMembers. Each node in the other member's OrderNodesArray that carries this
            ' member's start or end name appends one number.
            If Member.MClass = Member_Class_IFC Then

                For j As Integer = 0 To Members.Count - 1

                    If Not Members(j).MClass = Member_Class_IFC Then
                        For k As Integer = 0 To Members(j).OrderNodesArray.Length - 1

                            If Member.StartNode.Name = Members(j).OrderNodesArray(k).Name Or Member.EndNode.Name = Members(j).OrderNodesArray(k).Name Then

                                ' Char_A marks an empty list. The first match replaces it and
                                ' later matches are joined with Char_Comma, so matches to members
                                ' 12 and then 15 give 12, Char_Comma, 15.
                                Member.MainMemConnect = If(Member.MainMemConnect = Char_A, Members(j).MemberNum, Member.MainMemConnect & Char_Comma & Members(j).MemberNum)

                            End If
                        Next
                    End If

                Next

                ' DSymmMembers holds the originals as well as their mirrors, so members on the
                ' symmetric surface can also match here, in addition to the pass over Members.
                For j As Integer = 0 To DSymmMembers.Count - 1
                    If Not DSymmMembers(j).MClass = Member_Class_IFC Then

                        For k As Integer = 0 To DSymmMembers(j).OrderNodesArray.Length - 1

                            If Member.StartNode.Name = DSymmMembers(j).OrderNodesArray(k).Name _
                                Or Member.EndNode.Name = DSymmMembers(j).OrderNodesArray(k).Name Then

                                Member.MainMemConnect = If(Member.MainMemConnect = Char_A, DSymmMembers(j).MemberNum, Member.MainMemConnect & Char_Comma & DSymmMembers(j).MemberNum)

                            End If
                        Next
                    End If
                Next

            End If

        Next

    End Sub


    ''' <summary>
    ''' Appends one view per SurfacesData entry from 1 to dr, then recomputes the angles of every
    ''' view in the list, including views present before the call.
    ''' </summary>
    Private Sub CreateViews()

        Dim ViewOffset As Integer = Views.Count
        For i As Integer = 1 To dr

            'SurfacesData format is: ViewNum -> Node2,Node1,Node3
            Dim viewnode1 As String = String.Empty, viewnode2 As String = String.Empty, viewnode3 As String = String.Empty

            ' Field 0 is the view number and fields 1 to 3 are node names. An entry with fewer
            ' than four fields throws IndexOutOfRangeException.
            viewnode1 = Split(SurfacesData(i), Char_SemiColumn)(1)
            viewnode2 = Split(SurfacesData(i), Char_SemiColumn)(2)
            viewnode3 = Split(SurfacesData(i), Char_SemiColumn)(3)

            If IsDSymmPanel Then
                Replace_X_Y_Symmetry(viewnode1, viewnode2, viewnode3)
            End If

            ' Replace removes every occurrence of ExtraNodeletter, not only the trailing one. Last
            ' throws on an empty name.
            If IsAuxilary Then
                'Find Auxilary Nodes
                If viewnode1.Last = ExtraNodeletter Then viewnode1 = viewnode1.Replace(ExtraNodeletter, String.Empty)
                If viewnode2.Last = ExtraNodeletter Then viewnode2 = viewnode2.Replace(ExtraNodeletter, String.Empty)
                If viewnode3.Last = ExtraNodeletter Then viewnode3 = viewnode3.Replace(ExtraNodeletter, String.Empty)
            End If

            ' The view number is offset by the views already in the list before this call. Starting
            ' from an empty list, entries numbered 1 and 2 become views 1 and 2. CInt throws if the first field
            ' is not numeric.
            Views.Add(New Pat_View(FindNode(viewnode1, DefaultName, False), FindNode(viewnode2, DefaultName, False), FindNode(viewnode3, DefaultName, False), CInt(Split(SurfacesData(i), Char_SemiColumn)(0)) + ViewOffset, False))
        Next

        ' Views list contains Views for both Maxy Panel and Auxilary

        For Each itView As Pat_View In Views
            itView.SetViewAngles(PanelType, PanelID, IsAuxilary)
        Next

        'Create IFC M.view data
        For Each itIfcM As Pat_IFC_Member In IFC_Members
            For Each itView As Pat_View In Views
                ' The first view whose MemberViewCheck accepts the member's end nodes supplies
                ' MViewXAng. If no view accepts it, the value is left unchanged.
                If itView.MemberViewCheck(itIfcM.StartNode, itIfcM.EndNode) Then
                    itIfcM.MViewXAng = itView.XAng
                    Exit For
                End If
            Next
        Next

        ' The parameterless overload runs only after the views and the IFC members' view angles
        ' are set.
        AddEffectiveLength()

    End Sub


    ''' <summary>
    ''' Reapplies the four-argument AddEffectiveLength overload to each sub-member of each member,
    ''' passing EffecLenData and the sub-member's own CrossP1 and CrossP2.
    ''' </summary>
    Private Sub FixEffectiveLength()
        'Fix Effective length Problem
        For i As Integer = 0 To Members.Count - 1
            For j As Integer = 0 To Members(i).SubMembers.Count - 1
                AddEffectiveLength(Members(i).SubMembers(j), EffecLenData, Members(i).SubMembers(j).CrossP1, Members(i).SubMembers(j).CrossP2)
            Next
        Next
    End Sub


    Private Sub CalcLegZOffset()
        '          y=Syma(1)  x=Syma(1)    
        ' BOX   N7*--------*N1 BoxTopNode 
        '             / | \                  
        '            /  |  \ z=Syma(1)       
        '           /   |   \               
        '      N5*-----|----*N3 BoxBotNode
        '         \    |    /            
        '  (No4)   \   |   /  (No2) 
        '           \  |  /       
        '            \ | /        
        '             \|/        
        ' BOX_HM      N8*      BoxTopNode 
        '                     
        '           N6*          BoxBotNode
        '             
        '               N4*      (No2=IPE)   
        '
        '          y=Syma(1)   x=Syma(1)
        ' BOXw    N7*--------*N1  BoxTopNode  z=Syma(1)
        '           / | \
        '          /  |  \ (No3)
        '         /   |   \
        '    N5*-----|-----*N3  BoxBotNode
        '       \    |    /
        '  No4   \  No2  / (No3)
        '         \ | /
        '          \|/
        '          N8*            (No2=IPE)
        '

        If PanelType <> TypeOfHMSec_Z Then
            ' Builds the node array between the first two basic nodes, and the offset is half the
            ' z distance between its first two entries. For example, z = 0 and z = 3 give 1.5. The
            ' array must hold at least two entries.
            Dim BoxTopNode As Pat_Node() = UpdateNodesArray(BasicNodes(0), BasicNodes(1), -1, False, False)
            LegZOffset = (BoxTopNode(1).z - BoxTopNode(0).z) / 2
        End If

        ' Runs for every panel type. For TypeOfHMSec_Z, LegZOffset keeps whatever value it had
        ' before.
        FillNodes()
    End Sub

End Class
