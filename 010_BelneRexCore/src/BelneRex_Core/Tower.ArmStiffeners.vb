' Finds plan points on tower arms and panels and writes label entries for them through
' WritePanelLabels. GergindekiPlN scans every given panel, plus that panel's IP members for one
' side, for the node lying closest above an arm's third basic node. AkslaraStifnerEkle collects
' arms for two sides and sorts each list by third-node height. For every arm it writes one entry
' linking it to the arm returned by FindNearestArm and one entry at its end-node height. For the
' highest arm on each side, it then writes one more entry to the point returned by GergindekiPlN.
' The two side loops mirror each other with opposite X signs and direction values.
Imports AlreTor
Imports Serilog
Imports DecimalPoints
Imports Resources

Namespace BelneRex_Core
Partial Public Class Tower

#Region "Seçili yan panele ait gergi noktasını bulur"
    ''' <summary>
    ''' Seçili PatArm kendi panelinde olmayabilir onun için tüm yanpanelleri tarıyoruz.
    ''' </summary>
    Friend Shared Function GergindekiPlN(ByVal ps As IEnumerable(Of Panel),
                                         ByVal q As AlreTor.Pat_Arm,
                                         ByVal tip As String,
                                         ByVal katsayi As Decimal) As DecimalPoint

        ' Without a third basic node there is no reference height, so the function returns
        ' Nothing, as it does for null inputs.
        If ps Is Nothing OrElse q Is Nothing OrElse q.BasicNodes Is Nothing OrElse q.BasicNodes.Count < 3 Then Return Nothing


        Dim mn As DecimalPoint = Nothing
        ' Candidates must lie strictly above this height. The one with the smallest height
        ' difference wins.
        Dim hMin As Decimal = q.BasicNodes(2).z
        Dim deltaMin As Decimal = Decimal.MaxValue
        ' ayna picks the side. When tip matches GetText184 case-insensitively, the Right IP
        ' members are scanned and a panel's second node is passed to ToPlanPoint with True.
        Dim ayna As Boolean = String.Equals(tip, StringTable.GetText184(), StringComparison.OrdinalIgnoreCase)


        For Each p In ps
            If p Is Nothing Then Continue For
            ' Pairs each candidate node with the flag handed to ToPlanPoint. The list is rebuilt
            ' for every panel.
            Dim nn As New List(Of KeyValuePair(Of Pat_Node, Boolean))
            If Not String.IsNullOrWhiteSpace(p.PanelType) AndAlso
           p.PanelType.IndexOf(StringTable.CachedText490(), StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
           p.BasicNodes IsNot Nothing AndAlso p.BasicNodes.Count >= 2 Then

                ' For a panel whose type equals GetText207 on the ayna side, the third node is
                ' used instead, with the flag False.
                If ayna AndAlso p.PanelType.Equals(StringTable.GetText207(), StringComparison.OrdinalIgnoreCase) AndAlso
               p.BasicNodes.Count >= 3 Then
                    nn.Add(New KeyValuePair(Of Pat_Node, Boolean)(p.BasicNodes(2), False))
                Else
                    nn.Add(New KeyValuePair(Of Pat_Node, Boolean)(p.BasicNodes(1), ayna))
                End If
            End If

            've iplerin ikinci noktaları
            For Each pl In If(ayna, {p.RightIP, p.RightIP_Arm}, {p.LeftIP, p.LeftIP_Arm})
                ' IP members without a second node add no candidate.
                If pl Is Nothing OrElse pl.BasicNodes Is Nothing OrElse pl.BasicNodes.Count < 2 Then Continue For
                nn.Add(New KeyValuePair(Of Pat_Node, Boolean)(pl.BasicNodes(1), False))
            Next

            For Each n In nn
                Dim nod As Pat_Node = n.Key
                'Her NODU TARA.
                If nod Is Nothing OrElse nod.z <= hMin Then Continue For
                Dim delta As Decimal = nod.z - hMin
                ' On equal deltas the first node found is kept, because the test is >=.
                If delta >= deltaMin Then Continue For
                deltaMin = delta
                mn = ToPlanPoint(nod, katsayi, n.Value)
            Next

        Next

        ' Returns Nothing when no panel or IP node lies above the arm.
        Return mn

    End Function
#End Region

#Region "5. AkslaraStifner"
    Private Sub AkslaraStifnerEkle(ByVal s As LineWriter,
                  ByVal q As Decimal)

        ' akslar is only read later, by the GergindekiPlN calls for the highest arms.
        Dim akslar As List(Of Panel) = CollectPanels()


        Dim q2 As List(Of AlreTor.Pat_Arm) = CollectArmsForSide(StringTable.GetText183())

        ' Keeping only arms with three or more nodes gives every BasicNodes(2) read below a node.
        ' The ascending sort puts the highest arm last.
        Dim dhS As List(Of AlreTor.Pat_Arm) = (From a As AlreTor.Pat_Arm In q2 Where a IsNot Nothing AndAlso
                                             a.BasicNodes IsNot Nothing AndAlso a.BasicNodes.Count >= 3
                                        Order By a.BasicNodes(2).z Ascending).ToList


        Dim q3 As List(Of AlreTor.Pat_Arm) = CollectArmsForSide(StringTable.GetText184())

        Dim dhsl As List(Of AlreTor.Pat_Arm) = (From a As AlreTor.Pat_Arm In q3 Where a IsNot Nothing AndAlso
                                             a.BasicNodes IsNot Nothing AndAlso a.BasicNodes.Count >= 3
                                        Order By a.BasicNodes(2).z Ascending).ToList


        For Each dh In dhS

            Dim plM As DecimalPoint = ToPlanPoint(dh.BasicNodes(2), q, False)
            Dim p As AlreTor.Pat_Node = GetArmEndNode(dh, False)

            ' Stifer yeri yoksa
            If plM Is Nothing Then Continue For
            If p Is Nothing Then Continue For

            ' The entry runs between the neighbour arm's plan Y and this arm's plan Y, at X =
            ' -MaxHalfBaseWidthX - q, with offset +2000 and direction 1.
            Dim sagdaki As AlreTor.Pat_Arm = FindNearestArm(dhS, dh)
            If sagdaki IsNot Nothing Then
                Dim sOzeli As DecimalPoint = ToPlanPoint(sagdaki.BasicNodes(2), q, False)
                WritePanelLabels(s, -MaxHalfBaseWidthX - q, sOzeli.Y, -MaxHalfBaseWidthX - q, plM.Y, +2000, sOzeli.X, plM.X, 1,
                   True, False, StringTable.CachedText493())
            End If
            ' z is scaled by 1000 and rounded to 6 places. For example, z = 12.3456 gives 12345.6,
            ' and the entry is then placed at 11895.6.
            Dim hh As Decimal = Math.Round(p.z * 1000, 6)
            WritePanelLabels(s, plM.X, hh - 450, -q, hh - 450,
               400, hh, hh, 1, False, True, StringTable.CachedText493())
        Next

        ' Mirrors the loop above with X = MaxHalfBaseWidthX - q, offset -2000 and direction -1.
        ' The horizontal entry runs from -q to plM.X.
        For Each dh In dhsl

            Dim plM As DecimalPoint = ToPlanPoint(dh.BasicNodes(2), q, False)
            Dim p As AlreTor.Pat_Node = GetArmEndNode(dh, False)

            ' Stifer yeri yoksa
            If plM Is Nothing Then Continue For
            If p Is Nothing Then Continue For

            Dim solddaki As AlreTor.Pat_Arm = FindNearestArm(dhsl, dh)
            If solddaki IsNot Nothing Then
                Dim sOzeli As DecimalPoint = ToPlanPoint(solddaki.BasicNodes(2), q, False)
                WritePanelLabels(s, MaxHalfBaseWidthX - q, sOzeli.Y, MaxHalfBaseWidthX - q, plM.Y, -2000, sOzeli.X, plM.X, -1, True, False, StringTable.CachedText493())
            End If
            Dim hh As Decimal = Math.Round(p.z * 1000, 6)
            WritePanelLabels(s, -q, hh - 450, plM.X, hh - 450, 400, hh, hh, -1, False, True, StringTable.CachedText493())
        Next


        If dhS.Count > 0 Then
            ' The last element after the ascending sort is the highest arm. Its third node is
            ' linked to the closest node above it found by GergindekiPlN.
            Dim ilkNoduKesilen As AlreTor.Pat_Arm = dhS(dhS.Count - 1)
            Dim ilkNoduKesilenInYs As DecimalPoint = ToPlanPoint(ilkNoduKesilen.BasicNodes(2), q, False)

            Dim yanKnt As DecimalPoint = GergindekiPlN(akslar, ilkNoduKesilen, StringTable.GetText183(), q)
            If yanKnt IsNot Nothing Then
                WritePanelLabels(s, -MaxHalfBaseWidthX - q, ilkNoduKesilenInYs.Y, -MaxHalfBaseWidthX - q, yanKnt.Y, +2000, ilkNoduKesilenInYs.X, yanKnt.X, 1,
                   True, False, StringTable.CachedText493())
            End If
        End If

        If dhsl.Count > 0 Then
            Dim ilkNoduKesilen As AlreTor.Pat_Arm = dhsl(dhsl.Count - 1)
            Dim ilkNoduKesilenInYs As DecimalPoint = ToPlanPoint(ilkNoduKesilen.BasicNodes(2), q, False)

            ' Passing GetText184 makes ayna True inside GergindekiPlN, so the Right IP members are
            ' scanned.
            Dim yanKnt As DecimalPoint = GergindekiPlN(akslar, ilkNoduKesilen, StringTable.GetText184(), q)
            If yanKnt IsNot Nothing Then
                WritePanelLabels(s, MaxHalfBaseWidthX - q, ilkNoduKesilenInYs.Y, MaxHalfBaseWidthX - q, yanKnt.Y, -2000, ilkNoduKesilenInYs.X, yanKnt.X, -1, True, False, StringTable.CachedText493())
            End If
        End If

    End Sub


#End Region

End Class
End Namespace
