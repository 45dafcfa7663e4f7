Imports ClosedXML.Excel
Imports AlreTor
Imports System.Collections.ObjectModel

Namespace BelneRex_Core
Partial Public Class Tower

#Region "Private Member Variables"
#End Region

#Region "New Tower Data"
#End Region

#Region "Tower Interface Functions"
    ''' <summary>Finds the ID for <paramref name="memberNum"/> in <see cref="IndexByName"/>, or the next free ID if it isn't there</summary>
    ''' <returns>The Item Number of the <see cref="Pat_Member"/> with <see cref="Pat_Member.MemberNum"/> equal to <paramref name="memberNum"/></returns>
    Private Function GetOrAssignIndex(memberNum As String) As Integer
        Dim index As Integer
        ' A null memberNum is looked up as the empty string.
        If IndexByName.TryGetValue(If(memberNum, String.Empty), index) Then
            Return index
        Else
            ' Returns one past NextIndex without storing the name or advancing NextIndex, so two
            ' unknown names get the same ID until NextIndex changes.
            Return NextIndex + 1
        End If
    End Function
    ''' <summary>Finds the ID for <paramref name="memberNum"/> in <see cref="IndexByName"/></summary>
    ''' <param name="memberNum">String key to find in <see cref="IndexByName"/></param>
    ''' <param name="index">The Item Number of the <see cref="Pat_Member"/> with <see cref="Pat_Member.MemberNum"/> equal to <paramref name="memberNum"/></param>
    ''' <returns>True if the <paramref name="memberNum"/> key exists in <see cref="IndexByName"/></returns>
    Private Function TryGetIndex(memberNum As String, ByRef index As Integer) As Boolean
        Return IndexByName.TryGetValue(If(memberNum, String.Empty), index)
    End Function
    ''' <summary>Finds the ID for <paramref name="memberNum"/> in <see cref="AltIndexByName"/></summary>
    ''' <returns><inheritdoc cref="TryGetIndex(String, ByRef Integer)" path="/returns"/></returns>
    Private Function TryGetAltIndex(memberNum As String, ByRef index As Integer) As Boolean
        Return AltIndexByName.TryGetValue(If(memberNum, String.Empty), index)
    End Function
    ''' <summary>Find the correct member of type <typeparamref name="TMember"/> in <paramref name="list"/> with <see cref="Pat_Member.MemberNum"/> equal to <paramref name="memberNum"/></summary>
    ''' <typeparam name="TMember">Specific type of the <see cref="Pat_Member"/> to find the <see cref="Pat_Member.MemberNum"/> in. Must inherit from <see cref="Pat_Member"/></typeparam>
    ''' <param name="list">List to search in. Can be null</param>
    ''' <param name="memberNum">The key to find in <paramref name="list"/>. If <paramref name="list"/> is null, <paramref name="memberNum"/> can also be anything</param>
    ''' <param name="throwIfMissing">Optional; throw an error if the key isn't found if true, return null/default if false (default behavior)</param>
    ''' <returns>The <see cref="Pat_Member"/> instance with <see cref="Pat_Member.MemberNum"/> matching <paramref name="memberNum"/></returns>
    Private Function FindMember(Of TMember As Pat_Member)(list As IList(Of TMember), memberNum As String, Optional throwIfMissing As Boolean = False) As TMember
        ' A null list returns Nothing, or throws when throwIfMissing is set, before the cache is
        ' used.
        If list Is Nothing Then
            If throwIfMissing Then
                Throw New InvalidOperationException("Member requested from empty list.")
            Else
                Return Nothing
            End If
        End If
        Dim lookup As Dictionary(Of String, Pat_Member) = Nothing
        ' The cache is keyed by the list object and built once, so members added to that list
        ' after its first lookup are never found here.
        If Not MemberCache.TryGetValue(list, lookup) Then
            lookup = New Dictionary(Of String, Pat_Member)(StringComparer.Ordinal)
            For Each member In list
                Dim key As String = If(member.MemberNum, String.Empty)
                ' When several members share a MemberNum, only the first in list order can be
                ' found; a null MemberNum is stored under the empty key.
                If Not lookup.ContainsKey(key) Then
                    lookup.Add(key, member)
                End If
            Next
            MemberCache.Add(list, lookup)
        End If
        Dim found As Pat_Member = Nothing
        ' Keys compare ordinally, so case and culture must match exactly.
        If lookup.TryGetValue(If(memberNum, String.Empty), found) Then
            Return found
        Else
            If throwIfMissing Then
                Throw New InvalidOperationException("Member requested from empty list.")
            Else
                Return Nothing
            End If
        End If
    End Function
    ''' <summary>
    ''' Reads the Tower sheet top-down: the circuit table, then the clearance table, each headed by
    ''' a row whose column B holds its row count. i tracks the current row throughout, so every
    ''' block depends on the row offsets before it.
    ''' </summary>
    Private Sub LoadFromWorksheet()
        'Read the Circuit list from the Tower worksheet
        Dim i As Integer
        'Store the row where the circuit start cell is
        For i = 1 To RowCount
            ' If no row in column A contains the marker, the loop ends with i = RowCount + 1, and
            ' the reads below start past the counted rows.
            If InStr(Worksheet.Cell(i, 1).Value, "Circuit Input") <> 0 Then Exit For
        Next i
        'Offset to point to the first value
        Dim countRow As Integer = i
        'Read the default clearance selection values
        BaseSpan = If(CStr(Worksheet.Cell(3, 15).Value) <> "", Worksheet.Cell(3, 15).Value, 0)
        MidSpan = If(CStr(Worksheet.Cell(3, 17).Value) <> "", Worksheet.Cell(3, 17).Value, 0)
        TowerType = If(CStr(Worksheet.Cell(3, 21).Value) <> "", Worksheet.Cell(3, 21).Value, "User Defined") 'if this value is changed, it needs to be changed on the excel sheet as well
        LimitSpan = If(CStr(Worksheet.Cell(3, 22).Value) <> "", Worksheet.Cell(3, 22).Value, 0)
        'Add each circuit to the circuit list
        i += 1
        ' Column B of the circuit header holds the circuit count; the loop runs zero times when it
        ' is 0 or less.
        For c = 1 To Worksheet.Cell(countRow, 2).Value
            i += 1
            UI_CircuitList.Add(New Pat_Arm.Circuit With {.ID = Worksheet.Cell(i, 1).Value,
                                            .CircuitName = Worksheet.Cell(i, 2).Value,
                                            .GroundClear = Worksheet.Cell(i, 3).Value,
                                            .MaxCondSag = Worksheet.Cell(i, 4).Value,
                                            .SagErrorPercent = Worksheet.Cell(i, 5).Value,
                                            .SagError = Worksheet.Cell(i, 6).Value,
                                            .VArmToArm = Worksheet.Cell(i, 7).Value,
                                            .HArmToArm = Worksheet.Cell(i, 8).Value,
                                            .ShieldingAngle = Worksheet.Cell(i, 9).Value,
                                            .InArmElevAngle = Worksheet.Cell(i, 10).Value,
                                            .InArmBotAngle = Worksheet.Cell(i, 11).Value})

        Next
        'Read the Clearance list from the Tower worksheet; go down 2 to skip a row, and set countRow = i after
        i += 2
        ' One blank row separates the tables. With circuits on rows 12 and 13, the clearance
        ' header is row 15 and the first clearance is row 17.
        countRow = i
        'Add each clearance to the clearance list
        i += 1
        Dim clr As Pat_Arm.Clearance
        For c = 1 To Worksheet.Cell(countRow, 2).Value
            i += 1
            clr = New Pat_Arm.Clearance(Worksheet.Cell(i, 1).Value, Worksheet.Cell(i, 2).Value) 'Set the ID and the Name parameter
            ' Cells read through GetString = "" become 0 when blank. Cells read through Value
            ' alone are assigned whatever the cell holds.
            clr.SuspensionInsulator = New Pat_Arm.Clearance.Insulator("User Defined") With {
                .HangarLength = Worksheet.Cell(i, 4).Value, 'HangarLength is the insulator string length, centerline of conductor to the attachment point
                    .MinInsulatorLength = Worksheet.Cell(i, 5).Value,
                    .MaxInsulatorLength = Worksheet.Cell(i, 6).Value,
                    .AddlInsulatorLinks = Worksheet.Cell(i, 7).Value,
                    .DownDropAngle = Worksheet.Cell(i, 8).Value,
                    .DownDropDistance = If(Worksheet.Cell(i, 20).GetString = "", 0D, Worksheet.Cell(i, 20).Value) 'Column T
            }
            clr.DrawingError = Worksheet.Cell(i, 9).Value
            clr.TowerOffset = Worksheet.Cell(i, 13).Value
            clr.ArmBotOffset = Worksheet.Cell(i, 14).Value
            clr.ArmTopOffset = Worksheet.Cell(i, 15).Value
            clr.BundleConductorType = Worksheet.Cell(i, 16).Value
            clr.ConductorSpacingLength = Worksheet.Cell(i, 17).Value
            clr.ConductorSpacingHeight = Worksheet.Cell(i, 18).Value
            clr.ConductorRotationAngle = Worksheet.Cell(i, 19).Value
            clr.TensionFrontInsulator = New Pat_Arm.Clearance.Insulator("") With {
                .StrainPlateWidth = If(InStr(Worksheet.Cell(i, 10).GetString, "|") <> 0, Split(Worksheet.Cell(i, 10).GetString, "|")(0), Worksheet.Cell(i, 10).Value / 2), 'Column J, 1st (if there's | in the cell). Separate plate width for front and back -- otherwise half of the cell value
                    .MinInsulatorLength = If(Worksheet.Cell(i, 21).GetString = "", 0D, Worksheet.Cell(i, 21).Value), 'column U
                    .MaxInsulatorLength = If(Worksheet.Cell(i, 22).GetString = "", 0D, Worksheet.Cell(i, 22).Value), 'column V
                    .AddlInsulatorLinks = If(Worksheet.Cell(i, 23).GetString = "", 0D, Worksheet.Cell(i, 23).Value), 'column W
                    .DownDropDistance = If(Worksheet.Cell(i, 31).GetString = "", 0D, Worksheet.Cell(i, 31).Value), 'Column AE
                    .DeviationAngle = Worksheet.Cell(i, 11).Value 'Column K
            }
            clr.TensionBackInsulator = New Pat_Arm.Clearance.Insulator("") With {
                .StrainPlateWidth = If(InStr(Worksheet.Cell(i, 10).GetString, "|") <> 0, Split(Worksheet.Cell(i, 10).GetString, "|")(1), Worksheet.Cell(i, 10).Value / 2),
                    .MinInsulatorLength = If(Worksheet.Cell(i, 24).GetString = "", 0D, Worksheet.Cell(i, 24).Value), 'column X
                    .MaxInsulatorLength = If(Worksheet.Cell(i, 25).GetString = "", 0D, Worksheet.Cell(i, 25).Value), 'column Y
                    .AddlInsulatorLinks = If(Worksheet.Cell(i, 26).GetString = "", 0D, Worksheet.Cell(i, 26).Value), 'column Z
                    .DownDropDistance = If(Worksheet.Cell(i, 33).GetString = "", 0D, Worksheet.Cell(i, 33).Value), 'Column AG
                    .DeviationAngle = Worksheet.Cell(i, 12).Value 'Column L
            }
            clr.DeviationDirection = If(Worksheet.Cell(i, 27).GetString = "", 0, Worksheet.Cell(i, 27).Value)
            clr.IsSameAsOther = If(Worksheet.Cell(i, 28).GetString = "", 0, Worksheet.Cell(i, 28).Value)
            clr.JumperDepth = If(Worksheet.Cell(i, 29).GetString = "", 0D, Worksheet.Cell(i, 29).Value) 'Column AC
            clr.HasPilot = If(Worksheet.Cell(i, 35).GetString = "", 0, Worksheet.Cell(i, 35).Value)
            clr.IsOnePilot = If(Worksheet.Cell(i, 36).GetString = "", 0, Worksheet.Cell(i, 36).Value)
            'Only set the lengths of the pilot insulator
            clr.PilotInsulator = New Pat_Arm.Clearance.Insulator("") With {
                .HangarLength = If(Worksheet.Cell(i, 37).GetString = "", 0D, Worksheet.Cell(i, 37).Value), 'column AK
                .MinInsulatorLength = If(Worksheet.Cell(i, 38).GetString = "", 0D, Worksheet.Cell(i, 38).Value), 'column AL
                .MaxInsulatorLength = If(Worksheet.Cell(i, 39).GetString = "", 0D, Worksheet.Cell(i, 39).Value), 'column AM
                .AddlInsulatorLinks = If(Worksheet.Cell(i, 40).GetString = "", 0D, Worksheet.Cell(i, 40).Value) 'column AN
            }
            clr.InslWeight = If(Worksheet.Cell(i, 42).GetString = "", 0D, Worksheet.Cell(i, 42).Value) 'column AP
            clr.InslWindArea = If(Worksheet.Cell(i, 43).GetString = "", 0D, Worksheet.Cell(i, 43).Value) 'column AQ
            clr.InslTensionCapacity = If(Worksheet.Cell(i, 44).GetString = "", 0D, Worksheet.Cell(i, 44).Value) 'column AR
            clr.InslHardwareCapacity = If(Worksheet.Cell(i, 56).GetString = "", 0D, Worksheet.Cell(i, 56).Value) 'column BD
            clr.PilotInslWeight = If(Worksheet.Cell(i, 53).GetString = "", 0D, Worksheet.Cell(i, 53).Value) 'column BA
            clr.PilotInslWindArea = If(Worksheet.Cell(i, 54).GetString = "", 0D, Worksheet.Cell(i, 54).Value) 'column BB
            clr.PilotInslTensionCapacity = If(Worksheet.Cell(i, 55).GetString = "", 0D, Worksheet.Cell(i, 55).Value) 'column BC
            clr.PilotInslHardwareCapacity = If(Worksheet.Cell(i, 57).GetString = "", 0D, Worksheet.Cell(i, 57).Value) 'column BE
            ' Column AT wins over column BG, so a row flagged for both becomes Vstring. A blank
            ' cell counts as False; otherwise it must hold text CBool accepts, such as TRUE or FALSE.
            clr.ClearanceType = If(Worksheet.Cell(i, 46).GetString <> "" AndAlso CBool(Worksheet.Cell(i, 46).GetString), Pat_Enums.ClearanceTypeEnum.Vstring, If(Worksheet.Cell(i, 59).GetString <> "" AndAlso CBool(Worksheet.Cell(i, 59).GetString), Pat_Enums.ClearanceTypeEnum.Ystring, Pat_Enums.ClearanceTypeEnum.Istring)) 'column AT, column BG
            clr.VStringInsulator = New Pat_Arm.Clearance.Insulator("") With {
                .HangarLength = If(Worksheet.Cell(i, 47).GetString = "", 0D, Worksheet.Cell(i, 47).Value), 'column AU
                .MinInsulatorLength = If(Worksheet.Cell(i, 48).GetString = "", 0D, Worksheet.Cell(i, 48).Value), 'column AV
                .MaxInsulatorLength = If(Worksheet.Cell(i, 49).GetString = "", 0D, Worksheet.Cell(i, 49).Value), 'column AW
                .AddlInsulatorLinks = If(Worksheet.Cell(i, 50).GetString = "", 0D, Worksheet.Cell(i, 50).Value) 'column AX
            }
            clr.VStringRadius = If(Worksheet.Cell(i, 51).GetString = "", 0D, Worksheet.Cell(i, 51).Value) 'column AY
            clr.VerticalVOffset = If(Worksheet.Cell(i, 52).GetString = "", 0D, Worksheet.Cell(i, 52).Value) 'column AZ
            clr.YStringInsulator = New Pat_Arm.Clearance.Insulator("") With {
                .HangarLength = If(Worksheet.Cell(i, 60).GetString = "", 0D, Worksheet.Cell(i, 60).Value), 'column BH
                .MinInsulatorLength = If(Worksheet.Cell(i, 61).GetString = "", 0D, Worksheet.Cell(i, 61).Value), 'column BI
                .MaxInsulatorLength = If(Worksheet.Cell(i, 62).GetString = "", 0D, Worksheet.Cell(i, 62).Value), 'column BJ
                .AddlInsulatorLinks = If(Worksheet.Cell(i, 63).GetString = "", 0D, Worksheet.Cell(i, 63).Value), 'column BK
                .YIStringInsulator = New Pat_Arm.Clearance.Insulator("") With {
                    .HangarLength = If(Worksheet.Cell(i, 64).GetString = "", 0D, Worksheet.Cell(i, 64).Value), 'column BL
                    .MinInsulatorLength = If(Worksheet.Cell(i, 65).GetString = "", 0D, Worksheet.Cell(i, 65).Value), 'column BM
                    .MaxInsulatorLength = If(Worksheet.Cell(i, 66).GetString = "", 0D, Worksheet.Cell(i, 66).Value), 'column BN
                    .AddlInsulatorLinks = If(Worksheet.Cell(i, 67).GetString = "", 0D, Worksheet.Cell(i, 67).Value) 'column BO
                }
            }
            'Read the swing list from the clearance information; add in the minimum/maximum swings to the clearance object
            clr.SwingList = New ObservableCollection(Of Pat_Arm.ClearanceSwing)
            'Skip a row then read the list of ClearanceSwings for the clearance
            i += 1
            ' Column B of the swing row holds the count n, and the swings sit in columns 3 to n +
            ' 2 of this row and the row below; n = 4 reads columns C to F.
            For j = 3 To CInt(Worksheet.Cell(i, 2).Value) + 2
                clr.SwingList.Add(New Pat_Arm.ClearanceSwing(Worksheet.Cell(i, j).Value, Worksheet.Cell(i + 1, j).Value))
            Next
            clr.nSwingsList = clr.SwingList.Count
            ' Both limits start at 0, so MinSwing is never above 0 and MaxSwing never below 0.
            ' Swings of 10 and 25 give 0 and 25, and an empty list gives 0 and 0.
            clr.MinSwing = 0D
            clr.MaxSwing = 0D
            For Each s In clr.SwingList
                If s.Angle < clr.MinSwing Then clr.MinSwing = s.Angle
                If s.Angle > clr.MaxSwing Then clr.MaxSwing = s.Angle
            Next
            ' Moves onto the second swing row so the next clearance's i += 1 lands on the row
            ' right after it. Each clearance uses three rows: data, swing, swing.
            i += 1
            UI_ClearanceList.Add(clr)
        Next
    End Sub
#End Region

End Class
End Namespace
