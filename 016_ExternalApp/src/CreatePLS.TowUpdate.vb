' Rewrites the tow geometry text files and their LCG and LCA companion files from spreadsheet
' data. AddAngleMembersForTOW turns a worksheet of angle members into eight-line member records in
' _outputBuilder and also fills the shared global angle member list. GetFixedSupportNodes and
' AddCommonNode derive node labels. UpdateTowFile and UpdateFamilyManagerTowFile each read a whole
' tow file into memory, parse its member records, merge in values from the "Design" sheet of a
' workbook, then overwrite the same file. UpdateLCGTowPath and UpdateLcgFile keep the first line
' of an LCG file pointing at a tow path, and UpdateLcgFile also copies or writes the LCA file.
Imports System.IO
Imports System.Text
Imports ClosedXML.Excel
Imports System.Collections.ObjectModel
Imports StringResources


Partial Public Class CreatePLS
#Region "TG File Output Path"
    ''' <summary>
    ''' Output tow file path; UpdateLcgFile writes it as the first line of the LCG file and compares
    ''' its directory with the path already stored there.
    ''' </summary>
    Public TG_OutputFilePath As String
    ''' <summary>
    ''' Member text built by AddAngleMembersForTOW; each call replaces it with a new builder, so it
    ''' only holds the records from the latest worksheet.
    ''' </summary>
    Dim _outputBuilder As StringBuilder
    ''' <summary>
    ''' Node names collected by GetFixedSupportNodes, which only ever appends to this list.
    ''' </summary>
    Private ReadOnly _nodeNames As New List(Of String)


#End Region

#Region "Add Angle Member"

    ''' <summary>
    ''' Reads every row from 1 to the last used row, with no header row skipped, and emits one
    ''' record per row after a count line. For example, a sheet whose last used row is 40 gives the
    ''' line "40" plus TitleSetEndString, followed by 40 records.
    ''' </summary>
    Public Sub AddAngleMembersForTOW(ByVal _xlAngleMembers As IXLWorksheet)
        Dim _angleMembersCount As Integer = _xlAngleMembers.LastRowUsed.RowNumber

        _outputBuilder = New StringBuilder()
        ' The count comes first because it gives the number of records that follow.
        _outputBuilder.AppendLine(CStr(_angleMembersCount) + PLSDesign.TitleSetEndString)

        For angmemIndex As Integer = 1 To _angleMembersCount

            ' Only for combination 1 is every row copied, columns 1 to 23 in order, into the
            ' shared G_AngleMembersList; for other combinations only the diaphragm rows below can
            ' extend it.
            If TowerCombID = 1 Then
                GlobalProperties.G_AngleMembersList.Add(New AngleMembers(CStr(_xlAngleMembers.Cell(angmemIndex, 1).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 2).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 3).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 4).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 5).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 6).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 7).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 8).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 9).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 10).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 11).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 12).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 13).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 14).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 15).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 16).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 17).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 18).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 19).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 20).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 21).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 22).Value),
                                                  CStr(_xlAngleMembers.Cell(angmemIndex, 23).Value)))
            End If

            ' Diaphragm rows (column 28) are added even for later combinations while the shared
            ' status is NotAdded or InProcess. Setting it to InProcess keeps later rows
            ' qualifying, and the label check on column 1 stops the same member being added twice.
            ' And and Or evaluate every operand here.
            If _xlAngleMembers.Cell(angmemIndex, 28).GetString() = PLSDesign.MemberStatusDiaphragm And (GlobalProperties.G_CommonDiaphragmStatus = GlobalProperties.AddStatus.NotAdded Or GlobalProperties.G_CommonDiaphragmStatus = GlobalProperties.AddStatus.InProcess) Then
                GlobalProperties.G_CommonDiaphragmStatus = GlobalProperties.AddStatus.InProcess

                If Not GlobalProperties.G_AngleMembersList.Any(Function(objAngMem) objAngMem.MemLabel = CStr(_xlAngleMembers.Cell(angmemIndex, 1).Value)) Then
                    GlobalProperties.G_AngleMembersList.Add(New AngleMembers(CStr(_xlAngleMembers.Cell(angmemIndex, 1).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 2).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 3).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 4).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 5).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 6).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 7).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 8).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 9).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 10).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 11).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 12).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 13).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 14).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 15).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 16).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 17).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 18).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 19).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 20).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 21).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 22).Value),
                                                                            CStr(_xlAngleMembers.Cell(angmemIndex, 23).Value)
                                                                            ))
                End If
            End If


            ' Columns 5 and 6 hold the start and end node names, written after the label in column
            ' 1 and before column 12.
            Dim strStart As String = CStr(_xlAngleMembers.Cell(angmemIndex, 5).Value)
            Dim strEnd As String = CStr(_xlAngleMembers.Cell(angmemIndex, 6).Value)

            _outputBuilder.AppendLine(CStr(_xlAngleMembers.Cell(angmemIndex, 1).Value))
            _outputBuilder.AppendLine(strStart)
            _outputBuilder.AppendLine(strEnd)
            _outputBuilder.AppendLine(CStr(_xlAngleMembers.Cell(angmemIndex, 12).Value))

            ' Group and section line built from columns 2 and 3.
            _outputBuilder.AppendLine(String.Format(PLSDesign.Member_GID.AngleGID,
                                                    _xlAngleMembers.Cell(angmemIndex, 2).Value,
                                                    _xlAngleMembers.Cell(angmemIndex, 3).Value))
            ' Column 4 passes through ReplaceNodeLabel with LSymm before the format is filled with
            ' columns 7 to 11.
            _outputBuilder.AppendLine(String.Format(PLSDesign.Member_GWPDC.AngleGWPDC,
                                               ReplaceNodeLabel(PLSDesign.Member_GWPDC.LSymm, _xlAngleMembers.Cell(angmemIndex, 4).GetString()),
                                               _xlAngleMembers.Cell(angmemIndex, 7).GetString(),
                                                _xlAngleMembers.Cell(angmemIndex, 8).GetString(),
                                              _xlAngleMembers.Cell(angmemIndex, 9).GetString(),
                                              _xlAngleMembers.Cell(angmemIndex, 10).GetString(),
                                              _xlAngleMembers.Cell(angmemIndex, 11).GetString()))
            ' Columns 13 to 15 go in as text, and column 16 passes through ReplaceNodeLabel with
            ' LConnLeg.
            _outputBuilder.AppendLine(String.Format(PLSDesign.Member_GCCL.AngleGCLL,
                                                 _xlAngleMembers.Cell(angmemIndex, 13).GetString(),
                                                 _xlAngleMembers.Cell(angmemIndex, 14).GetString(),
                                                 _xlAngleMembers.Cell(angmemIndex, 15).GetString(),
                                                 ReplaceNodeLabel(PLSDesign.Member_GCCL.LConnLeg, _xlAngleMembers.Cell(angmemIndex, 16).GetString())))
            ' End1 closes each record, giving the eight-line layout that UpdateTowFile and
            ' UpdateFamilyManagerTowFile read back.
            _outputBuilder.AppendLine(PLSDesign.Member_GEnd.End1)
        Next
    End Sub

#End Region

#Region "Add Nodes"

    ''' <summary>
    ''' Records a node name plus up to three derived names, chosen by symmetry code: LeftAL adds
    ''' three, LeftA and LeftL one each, any other code none. The stem is the text before the first
    ''' occurrence of the name's last character. For "A12" the last character is '2' and the stem is
    ''' "A1", but for "B22" the stem is "B". An empty name fails at the indexing on the first line.
    ''' </summary>
    Public Sub GetFixedSupportNodes(ByVal NodeName As String, ByVal symm As String)

        Dim lastCharStr As Char = NodeName(NodeName.Length - 1)
        _nodeNames.Add(NodeName)
        If symm = PLSDesign.NodeSymm_LeftAL Then
            _nodeNames.Add(NodeName.Split(lastCharStr)(0) + PLSDesign.NodeLabel)
            _nodeNames.Add(NodeName.Split(lastCharStr)(0) + PLSDesign.NodeLabelLR)
            _nodeNames.Add(NodeName.Split(lastCharStr)(0) + PLSDesign.NodeLabelNoteLabel)
        ElseIf symm = PLSDesign.NodeSymm_LeftA Then
            _nodeNames.Add(NodeName.Split(lastCharStr)(0) + PLSDesign.NodeLabel)
        ElseIf symm = PLSDesign.NodeSymm_LeftL Then
            _nodeNames.Add(NodeName.Split(lastCharStr)(0) + PLSDesign.NodeLabelLR)
        End If

    End Sub

    ''' <summary>
    ''' Reorganise the coords for Common Node levels (0,1,2,3)
    ''' </summary>
    ''' <param name="j">Node Level (node level=(j+1))</param>
    ''' <param name="Condition">Coondition If node is fixed</param>
    ''' <param name="OriginalName">Input Original Node Name</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function AddCommonNode(ByVal j As Integer, ByVal Condition As Boolean, ByVal OriginalName As String) As String

        ' Any j outside 0 to 3, or a false Condition, returns OriginalName unchanged. For example,
        ' j = 2 with Condition true gives NodeLabel2, while j = 4 gives OriginalName.
        Dim RtnName As String = OriginalName
        If Condition = True Then
            If j = 0 Then
                RtnName = PLSDesign.NodeLabel0
            ElseIf j = 1 Then
                RtnName = PLSDesign.NodeLabel1
            ElseIf j = 2 Then
                RtnName = PLSDesign.NodeLabel2
            ElseIf j = 3 Then
                RtnName = PLSDesign.NodeLabel3
            End If
        End If

        Return RtnName
    End Function

    ''' <summary>
    ''' Update Tow geometry file with final tower data
    ''' </summary>
    ''' <param name="TowFile">Tow Geometry file name</param>
    ''' <param name="AngPath">Path for angles section in tow file</param>
    ''' <param name="CurrentTmpDesignName">File containing intermediate tower design </param>
    ''' <param name="GroupList">tower combination group list</param>
    ''' <param name="_IsNonLinear">Check for analysis type</param>
    ''' <param name="_TowerCombName">Tower Combination Name</param>
    Public Shared Sub UpdateTowFile(ByVal TowFile As String, ByVal AngPath As String, ByVal CurrentTmpDesignName As String, ByRef GroupList As List(Of String()), ByVal _IsNonLinear As Boolean, Optional ByVal _TowerCombName As String = "")
        ' Works in two passes. The tow file is first split into tower text, parsed member records
        ' and node text. Then members and groups are rebuilt from the workbook, and the four parts
        ' are written back over TowFile in that order.
        Dim line As String
        Try

            Dim str_Tower As New StringBuilder()
            Dim str_TowerWorksheet As New StringBuilder()
            Dim str_MembersText As New StringBuilder()
            Dim str_NodesText As New StringBuilder()
            ' Three flags drive the scan. TowerSec copies lines into the tower part until the
            ' material header. MaterialSec parses member records after that header until the
            ' member topology header. CheckFile, once a line contains AngPath, copies that line
            ' and all later ones into the node part.
            Dim MaterialSec = False  'format ang sec
            Dim CheckFile = False
            Dim TowerSec = True 'format tower sec

            Dim _plsStandAloneMemberList As New List(Of AngleMembers)
            Dim _objPLSMember As AngleMembers
            Using _PLSinput As New StringReader(File.ReadAllText(TowFile))

                Do
                    line = _PLSinput.ReadLine
                    If line Is Nothing Then Exit Do

                    ' Checked before parsing so the topology header line itself is never read as a
                    ' member label.
                    If line.Contains("=MEMBER TOPOLOGY SELECT") Then MaterialSec = False
                    If line.Contains(AngPath) Then CheckFile = True

                    ' Each member record spans eight lines: label, start node, end node, bolt
                    ' type, quoted group and section, six space-separated fields, four
                    ' space-separated fields, and a closing line that is read but not stored.
                    If MaterialSec Then
                        _objPLSMember = New AngleMembers(line)

                        line = _PLSinput.ReadLine
                        _objPLSMember.StartName = line

                        line = _PLSinput.ReadLine
                        _objPLSMember.EndName = line

                        line = _PLSinput.ReadLine
                        _objPLSMember.BoltType = line

                        line = _PLSinput.ReadLine
                        ' Quotes are removed so the group label and section are stored bare; a
                        ' line with fewer than two space-separated parts throws.
                        _objPLSMember.GroupLabel = line.Split(" "c)(0).Replace(PLSDesign.SingleQuote, PLSDesign.EmptyString)
                        _objPLSMember.Section = line.Split(" "c)(1).Replace(PLSDesign.SingleQuote, PLSDesign.EmptyString)
                        ' RemoveWhiteSpace runs before splitting on a single space; the indexes
                        ' assume six fields here and four on the next line.
                        line = RemoveWhiteSpace(_PLSinput.ReadLine)
                        _objPLSMember.Symmetry = line.Split(" "c)(0)
                        _objPLSMember.EccCode = line.Split(" "c)(1)
                        _objPLSMember.RestCode = line.Split(" "c)(2)
                        _objPLSMember.RLX = line.Split(" "c)(3)
                        _objPLSMember.RLY = line.Split(" "c)(4)
                        _objPLSMember.RLZ = line.Split(" "c)(5)

                        line = RemoveWhiteSpace(_PLSinput.ReadLine)
                        _objPLSMember.BoltCount = line.Split(" "c)(0)
                        _objPLSMember.HoleCount = line.Split(" "c)(1)
                        _objPLSMember.ShearPlanes = line.Split(" "c)(2)
                        _objPLSMember.ConnectLeg = line.Split(" "c)(3)
                        ' This closing line stays in line, so it also passes through the section
                        ' checks below.
                        line = _PLSinput.ReadLine

                        _objPLSMember.SetDefaultValues()
                        _plsStandAloneMemberList.Add(_objPLSMember)
                    End If


                    ' reset angles substitution
                    If Not CheckFile And line.Contains("=MATERIAL RESPONSE TYPE SELECT") Then
                        MaterialSec = True
                        TowerSec = False
                    End If

                    ' append angle members and section
                    If CheckFile Then str_NodesText.AppendLine(line)

                    ' append tower stuff if appropriate
                    If TowerSec Then
                        ' The group topology header is rewritten as the nonlinear or material
                        ' header, chosen by _IsNonLinear. The copied tower part therefore ends
                        ' with that header, directly ahead of the member text written after it.
                        If line.Contains("=GROUP TOPOLOGY SELECT") AndAlso _IsNonLinear Then
                            line = "=NONLINEAR PARAMETERS"
                        ElseIf line.Contains("=GROUP TOPOLOGY SELECT") AndAlso Not _IsNonLinear Then
                            line = "=MATERIAL RESPONSE TYPE SELECT"
                        End If
                        str_Tower.AppendLine(line)
                    End If


                Loop
            End Using

            ' Design values come from the "Design" sheet of the workbook named by
            ' CurrentTmpDesignName, read only after the tow file text is fully held in memory.
            Using objTmpTower As New XLWorkbook(CurrentTmpDesignName)
                Dim xlTowerData As IXLWorksheet = objTmpTower.Worksheet("Design")

                Dim _memsCount As Integer
                Dim intCombRowIndex As Integer
                Dim intMemberRowIndex As Integer
                Dim isMemberDataEmpty As Boolean

                _memsCount = xlTowerData.LastRowUsed.RowNumber

                ' The first GetPLSMemberData call also sets isMemberDataEmpty, which picks the
                ' lookup. When it is set, rows are found in memberDictionary through
                ' GetRowIndexForDataA. Otherwise CheckCombInDataB locates the combination's rows,
                ' and a second GetPLSMemberData call builds mbrDic for GetRowIndexForDataB.
                Dim memberDictionary As Dictionary(Of String, Dictionary(Of String, List(Of Integer))) = GetPLSMemberData(xlTowerData, _memsCount, isMemberDataEmpty)

                Dim mbrDic As Dictionary(Of String, List(Of Integer)) = Nothing
                If Not isMemberDataEmpty Then
                    CheckCombInDataB(xlTowerData, _memsCount, _TowerCombName, intCombRowIndex, intMemberRowIndex)
                    mbrDic = GetPLSMemberData(xlTowerData, intCombRowIndex, intMemberRowIndex)
                End If

                ' The count line is the number of parsed members, and exactly that many records
                ' follow.
                str_MembersText.AppendLine(CStr(_plsStandAloneMemberList.Count) + PLSDesign.TitleSetEndString)
                For memIndex As Integer = 0 To _plsStandAloneMemberList.Count - 1
                    If isMemberDataEmpty Then
                        intMemberRowIndex = GetRowIndexForDataA(memberDictionary, _TowerCombName, _plsStandAloneMemberList(memIndex).MemLabel)
                    Else
                        intMemberRowIndex = GetRowIndexForDataB(mbrDic, _TowerCombName, _plsStandAloneMemberList(memIndex).MemLabel)
                    End If

                    ' Each rebuilt record takes the label, node names, group, section, symmetry,
                    ' RLX, RLY, RLZ and connected leg from the tow file. It takes columns 12, 7, 8
                    ' and 13 to 15 from the Design row found for that member.
                    str_MembersText.AppendLine(String.Format(PLSDesign.Member_GTOP.AngleGTOP, _plsStandAloneMemberList(memIndex).MemLabel,
                                                 PLSDesign.EmptyIntString,
                                                 _plsStandAloneMemberList(memIndex).StartName,
                                                 PLSDesign.EmptyIntString,
                                                 _plsStandAloneMemberList(memIndex).EndName,
                                                 PLSDesign.EmptyIntString,
                                                  xlTowerData.Cell(intMemberRowIndex, 12).Value))

                    str_MembersText.AppendLine(String.Format(PLSDesign.Member_GID.AngleGID,
                                                  _plsStandAloneMemberList(memIndex).GroupLabel, _plsStandAloneMemberList(memIndex).Section))

                    str_MembersText.AppendLine(String.Format(PLSDesign.Member_GWPDC.AngleGWPDC,
                                              _plsStandAloneMemberList(memIndex).Symmetry,
                                              xlTowerData.Cell(intMemberRowIndex, 7).Value,
                                               xlTowerData.Cell(intMemberRowIndex, 8).Value,
                                             _plsStandAloneMemberList(memIndex).RLX,
                                             _plsStandAloneMemberList(memIndex).RLY,
                                             _plsStandAloneMemberList(memIndex).RLZ))
                    str_MembersText.AppendLine(String.Format(PLSDesign.Member_GCCL.AngleGCLL,
                                                 xlTowerData.Cell(intMemberRowIndex, 13).Value,
                                                 xlTowerData.Cell(intMemberRowIndex, 14).Value,
                                                 xlTowerData.Cell(intMemberRowIndex, 15).Value,
                                                 _plsStandAloneMemberList(memIndex).ConnectLeg))
                    str_MembersText.AppendLine(PLSDesign.Member_GEnd.End1)
                Next

                ' Each row of the groups sheet becomes one group line and one GroupList entry.
                Dim xlGroupsData As IXLWorksheet = objTmpTower.Worksheet("Tower Geometry(Groups)")
                Dim rowCount As Integer
                Dim GCounter = 0
                rowCount = xlGroupsData.LastRowUsed.RowNumber

                str_TowerWorksheet.AppendLine(CStr(rowCount) + StringTable.GetString60())

                ' GroupList is ByRef and is replaced here, so the caller receives one pair per
                ' row, column 3 then column 4, and loses its previous list.
                GroupList = New List(Of String())

                For i As Integer = 1 To rowCount
                    ' Columns appear in the order 1, 2, 4, 5, 3, then 6 to 8 through
                    ' ReplaceNodeLabel, then column 9 divided by 100. A value of 85 is written as
                    ' 0.85, and a non-numeric column 9 makes CDbl throw.
                    str_TowerWorksheet.AppendLine(PLSDesign.SingleQuote + xlGroupsData.Cell(i, 1).Value.ToString() + StringTable.GetString25() + xlGroupsData.Cell(i, 2).Value.ToString() + StringTable.GetString25() + xlGroupsData.Cell(i, 4).Value.ToString() + StringTable.GetString25() + xlGroupsData.Cell(i, 5).Value.ToString() + StringTable.GetString25() + xlGroupsData.Cell(i, 3).Value.ToString() + PLSDesign.GroupTitleSetEndString + CStr(ReplaceNodeLabel(PLSDesign.TSNilString, xlGroupsData.Cell(i, 6).Value.ToString())) + PLSDesign.WhiteSpace + CStr(ReplaceNodeLabel(PLSDesign.TS45String, xlGroupsData.Cell(i, 7).Value.ToString())) + PLSDesign.WhiteSpace + CStr(ReplaceNodeLabel(PLSDesign.TS90String, xlGroupsData.Cell(i, 8).Value.ToString())) + PLSDesign.WhiteSpace + CStr(CDbl(xlGroupsData.Cell(i, 9).Value.ToString()) / 100.0))  ' divide by 100 in order to put it on PLS Unit Convention (decimal form from percentage)

                    ' GCounter always equals i - 1, so each new two-element array is filled right
                    ' after it is added.
                    GroupList.Add(New String(1) {})
                    GroupList(GCounter)(0) = xlGroupsData.Cell(i, 3).Value.ToString()
                    GroupList(GCounter)(1) = xlGroupsData.Cell(i, 4).Value.ToString()
                    GCounter += 1
                Next
            End Using

            ' Overwrites TowFile (append is False) with the tower part, members, groups and node
            ' part; WriteLine adds one line break after the node text.
            Dim objTowFile As New StreamWriter(TowFile, False)
            objTowFile.Write(str_Tower)
            objTowFile.Write(str_MembersText)
            objTowFile.Write(str_TowerWorksheet)
            objTowFile.WriteLine(str_NodesText)
            objTowFile.Close()


        Catch ex As Exception
            ' Callers receive a new plain Exception carrying the original message and the
            ' original's inner exception.
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites each member section of a tow file that appears once CheckFor_LinearNonlinearOptions
    ''' has named a tower combination. Design-dependent values are replaced with those from the
    ''' Design row for that combination and member, and every other line keeps its place.
    ''' </summary>
    Public Shared Sub UpdateFamilyManagerTowFile(ByVal TowFile As String, ByVal CurrentTmpDesignName As String, ByVal TowerCombList As ObservableCollection(Of String))
        Dim line As String
        Try
            ' innerBuilder holds the text before the first section. For section i,
            ' _lstOfsectionContainesNodes(i) holds its rewritten records and _lstOfDocHeader(i)
            ' holds the lines after it up to the next section. Writing them alternately restores
            ' the original order.
            Dim innerBuilder As New StringBuilder()
            Dim _lstOfsectionContainesNodes As New List(Of StringBuilder)
            Dim _lstOfDocHeader As New List(Of StringBuilder)

            ' i stays -1 until the first section header, which routes earlier lines to
            ' innerBuilder.
            Dim i As Integer = -1
            Dim NodeCount As Integer = 0
            Dim isClone As Boolean = False
            Dim processTowStage As String = PLSDesign.EmptyString

            ' The whole file is read into memory first, so the same path can be overwritten
            ' afterwards.
            Using _PLSinput As New StringReader(File.ReadAllText(TowFile))

                'processing for mbrList
                Using objTmpTower As New XLWorkbook(CurrentTmpDesignName)

                    Dim xlTowerData As IXLWorksheet = objTmpTower.Worksheet("Design")

                    Dim intCombRowIndex As Integer
                    Dim intMemberRowIndex As Integer
                    Dim isMemberDataEmpty As Boolean

                    Dim lastRowNum As Integer = xlTowerData.LastRowUsed.RowNumber

                    ' isMemberDataEmpty decides whether lookups use this dictionary or a
                    ' per-combination mbrDic built inside each section.
                    Dim memberDictionary As Dictionary(Of String, Dictionary(Of String, List(Of Integer))) = GetPLSMemberData(xlTowerData, lastRowNum, isMemberDataEmpty)

                    Do
                        line = _PLSinput.ReadLine
                        If line Is Nothing Then Exit Do


                        ' processTowStage starts empty and can be set by this call. No section is
                        ' recognised until it is non-empty, and its value is also the combination
                        ' name used for row lookups.
                        CheckFor_LinearNonlinearOptions(line, TowerCombList, processTowStage)

                        ' The header's first space-separated token is the record count; a
                        ' non-numeric token makes CInt throw.
                        If Not processTowStage = PLSDesign.EmptyString AndAlso line.Contains(PLSDesign.LoadingCaseHeader) Then
                            isClone = True
                            i += 1
                            _lstOfsectionContainesNodes.Add(New StringBuilder())
                            _lstOfDocHeader.Add(New StringBuilder())
                            _lstOfsectionContainesNodes(i).AppendLine(line)

                            NodeCount = CInt(line.Split(" "c)(0))
                        End If

                        ' A section ends at a line starting with LoadingCaseEndString; that line
                        ' then falls to the else branch and is kept in _lstOfDocHeader.
                        If isClone AndAlso line.StartsWith(PLSDesign.LoadingCaseEndString) Then
                            isClone = False
                        End If

                        If isClone Then

                            Dim mbrDic As Dictionary(Of String, List(Of Integer)) = Nothing

                            If isMemberDataEmpty = False Then
                                ' The combination lookup is repeated for every section, using the
                                ' current processTowStage.
                                CheckCombInDataB(xlTowerData, lastRowNum, processTowStage, intCombRowIndex, intMemberRowIndex)
                                mbrDic = GetPLSMemberData(xlTowerData, intCombRowIndex, intMemberRowIndex)
                            End If

                            ' Each record is eight lines, the layout UpdateTowFile parses. The
                            ' label is kept and drives the row lookup. The bolt-type line is
                            ' replaced with column 12. The symmetry line keeps its first token and
                            ' takes columns 7 to 11. The connection line keeps its fourth token
                            ' and takes columns 13 to 15. The remaining lines are copied.
                            For greekLine As Integer = 0 To NodeCount - 1
                                line = _PLSinput.ReadLine
                                _lstOfsectionContainesNodes(i).AppendLine(line)

                                If isMemberDataEmpty Then
                                    intMemberRowIndex = GetRowIndexForDataA(memberDictionary, processTowStage, line)
                                Else
                                    intMemberRowIndex = GetRowIndexForDataB(mbrDic, processTowStage, line)
                                End If

                                line = _PLSinput.ReadLine
                                _lstOfsectionContainesNodes(i).AppendLine(line)
                                line = _PLSinput.ReadLine
                                _lstOfsectionContainesNodes(i).AppendLine(line)
                                ' Discarded; column 12 of the Design row is written in its place.
                                _PLSinput.ReadLine()
                                _lstOfsectionContainesNodes(i).AppendLine(CStr(xlTowerData.Cell(intMemberRowIndex, 12).Value))

                                line = _PLSinput.ReadLine
                                _lstOfsectionContainesNodes(i).AppendLine(line)

                                line = RemoveWhiteSpace(_PLSinput.ReadLine)
                                _lstOfsectionContainesNodes(i).AppendLine(String.Format(PLSDesign.Member_GWPDC.AngleGWPDC, line.Split(" "c)(0),
                                                                                   xlTowerData.Cell(intMemberRowIndex, 7).Value,
                                                                                   xlTowerData.Cell(intMemberRowIndex, 8).Value,
                                                                                   xlTowerData.Cell(intMemberRowIndex, 9).Value,
                                                                                   xlTowerData.Cell(intMemberRowIndex, 10).Value,
                                                                                   xlTowerData.Cell(intMemberRowIndex, 11).Value))
                                line = RemoveWhiteSpace(_PLSinput.ReadLine)
                                _lstOfsectionContainesNodes(i).AppendLine(String.Format(PLSDesign.Member_GCCL.AngleGCLL, xlTowerData.Cell(intMemberRowIndex, 13).Value,
                                                                                   xlTowerData.Cell(intMemberRowIndex, 14).Value,
                                                                                   xlTowerData.Cell(intMemberRowIndex, 15).Value,
                                                                                        line.Split(" "c)(3)))
                                line = _PLSinput.ReadLine
                                _lstOfsectionContainesNodes(i).AppendLine(line)

                            Next

                        Else
                            ' coping pls file content other than members groups and 
                            ' nodes which select the design tower in PLS 
                            If i = -1 Then
                                ' Lines before any section go to innerBuilder; later ones attach
                                ' to the most recent section's trailing text.
                                innerBuilder.AppendLine(line)
                            Else
                                _lstOfDocHeader(i).AppendLine(line)
                            End If
                        End If

                    Loop


                End Using


            End Using


            ' Overwrites TowFile with the leading text first, then each section followed by its
            ' trailing text.
            Dim TowerWriter As New StreamWriter(TowFile, False)


            TowerWriter.Write(innerBuilder)

            For i = 0 To _lstOfsectionContainesNodes.Count - 1
                TowerWriter.Write(_lstOfsectionContainesNodes(i))
                TowerWriter.Write(_lstOfDocHeader(i))
            Next

            TowerWriter.Close()

        Catch ex As Exception
            ' Same rewrapping as in UpdateTowFile.
            Throw New Exception(ex.Message, ex.InnerException)
        End Try
    End Sub


#End Region

#Region "Update Tow File Path in PLSGin.LCG file"
    ''' <summary>
    ''' Replaces only the first line of TmpLCGfile with BelneRexOutputFile and keeps the rest. The
    ''' file is read whole before being truncated. An empty file stays empty because it has no first
    ''' line to replace.
    ''' </summary>
    Public Shared Sub UpdateLCGTowPath(ByVal TmpLCGfile As String, ByVal BelneRexOutputFile As String)


        Dim objNewLCGFile As New StringReader(File.ReadAllText(TmpLCGfile))
        Dim Line As String
        Dim replaceLine As Boolean = True
        Using objTmpLCGfile As New StreamWriter(TmpLCGfile, False)
            Do

                Line = objNewLCGFile.ReadLine

                If Line Is Nothing Then Exit Do

                If replaceLine Then
                    objTmpLCGfile.WriteLine(BelneRexOutputFile)
                Else
                    objTmpLCGfile.WriteLine(Line)
                End If
                replaceLine = False

            Loop


            objTmpLCGfile.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Keeps the LCG file pointing at TG_OutputFilePath and prepares the LCA file. An existing LCG
    ''' file whose first path shares the output's directory keeps its content, and only its first
    ''' line is replaced when the stored path differs. A file from another directory, or a missing
    ''' file, is overwritten with a default seven-line file. The LCA file is copied from the path
    ''' stored in the LCG file when its success flag is True; otherwise a default is written.
    ''' </summary>
    Private Sub UpdateLcgFile()
        Dim isPLSSuccess As Boolean
        Dim TempLCA As String = PLSDesign.EmptyString
        If File.Exists((GlobalProperties.LcgPath)) Then
            Dim fileHasSameRepetory As Boolean
            Dim Path As String
            Using objReader As New StreamReader(GlobalProperties.LcgPath)
                Path = objReader.ReadLine
                ' Only the directories are compared; the file names may differ.
                fileHasSameRepetory = System.IO.Path.GetDirectoryName(Path) = System.IO.Path.GetDirectoryName(TG_OutputFilePath)

                If fileHasSameRepetory Then
                    objReader.ReadLine()
                    Path = objReader.ReadLine
                    ' The later fields are read only when the third line contains VersionNote and
                    ' the text between its first and second "v" converts to a decimal above 3; "4"
                    ' qualifies and "3" does not. In that case, after four skipped lines come the
                    ' stored tow path, a Boolean success flag and, when the flag is True, the LCA
                    ' path.
                    If Path.Contains(PLSDesign.VersionNote) Then
                        If CDec(Path.Split("v"c)(1)) > 3 Then
                            objReader.ReadLine()
                            objReader.ReadLine()
                            objReader.ReadLine()
                            objReader.ReadLine()
                            Path = objReader.ReadLine
                            isPLSSuccess = CBool(objReader.ReadLine)
                            If isPLSSuccess Then
                                TempLCA = objReader.ReadLine
                            End If
                        End If

                    End If

                End If
                objReader.Close()
            End Using
            ' Path holds whichever line was read last. The comparison therefore uses the stored
            ' tow path only when the version branch ran, and otherwise the third line.
            If fileHasSameRepetory And Path <> TG_OutputFilePath Then
                Dim objNewLCGFile As New StringReader(File.ReadAllText((GlobalProperties.LcgPath)))
                Dim Line As String
                Dim replaceLine As Boolean = True
                ' Same first-line replacement as UpdateLCGTowPath, applied to LcgPath with
                ' TG_OutputFilePath.
                Using objTmpLCGfile As New StreamWriter((GlobalProperties.LcgPath), False)
                    Do

                        Line = objNewLCGFile.ReadLine

                        If Line Is Nothing Then Exit Do

                        If replaceLine Then
                            objTmpLCGfile.WriteLine(TG_OutputFilePath)
                        Else
                            objTmpLCGfile.WriteLine(Line)
                        End If
                        replaceLine = False

                    Loop

                    objTmpLCGfile.Close()
                End Using
            End If
            ' A file from another directory is discarded by jumping to the default writer below.
            If fileHasSameRepetory = False Then
                GoTo CopyDataFile1
            End If
        Else

            ' The directory is created first so the StreamWriter can open a new file there.
            Directory.CreateDirectory(Path.GetDirectoryName(GlobalProperties.LcgPath))

CopyDataFile1:
            ' The default file starts with TG_OutputFilePath, so the next run's first-line check
            ' finds the same directory.
            Using _lcgWriter As New StreamWriter(GlobalProperties.LcgPath, False)
                _lcgWriter.WriteLine(TG_OutputFilePath)
                _lcgWriter.WriteLine(StringTable.GetString87())
                _lcgWriter.WriteLine(PLSDesign.NoTower_LCTitle)
                _lcgWriter.WriteLine(String.Format(PLSDesign.NoTower_LCTitleNote, PLSDesign.FirstTitle, PLSDesign.FirstTitle, PLSDesign.FirstTitle, PLSDesign.FirstTitle, PLSDesign.FirstTitle, PLSDesign.FirstTitle))
                _lcgWriter.WriteLine(String.Format(PLSDesign.NoTower_LCTitleNote2, PLSDesign.FirstTitle, PLSDesign.FirstTitle))
                _lcgWriter.WriteLine(PLSDesign.NoTower_LCTitleNote3)
                _lcgWriter.WriteLine(PLSDesign.NoTower_LCTitleNote4)
                _lcgWriter.Close()
            End Using

        End If
        ' isPLSSuccess is True only when the version branch read a True flag, and the copy
        ' overwrites LcaPath.
        If isPLSSuccess AndAlso File.Exists(TempLCA) Then
            File.Copy(TempLCA, GlobalProperties.LcaPath, True)
        Else
            ' Otherwise LcaPath is overwritten with a fixed eleven-line default.
            Using _lcaWriter As New StreamWriter(GlobalProperties.LcaPath, False)
                _lcaWriter.WriteLine(PLSDesign.NoLoadingCombinations)
                _lcaWriter.WriteLine(StringTable.GetString95())
                _lcaWriter.WriteLine(PLSDesign.NoLoadingCombinationsHeader)
                _lcaWriter.WriteLine(PLSDesign.EndString)
                _lcaWriter.WriteLine(PLSDesign.NoLoadingCombinationsEnd)
                _lcaWriter.WriteLine(StringTable.GetString99())
                _lcaWriter.WriteLine(PLSDesign.NoLoadingCombinationsPLSGin)
                _lcaWriter.WriteLine(StringTable.GetString101())
                _lcaWriter.WriteLine(PLSDesign.NoLoadingCombinationsPLSGin1)
                _lcaWriter.WriteLine(PLSDesign.NoLoadingCombinationsPLSGin2)
                _lcaWriter.WriteLine(StringTable.GetString104())
                _lcaWriter.Close()
            End Using
        End If
    End Sub
#End Region
End Class
