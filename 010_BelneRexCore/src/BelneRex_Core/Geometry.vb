' Reads command-line arguments and a geometry input workbook, then produces one output workbook
' per tower combination by configuring a Tower and calling CreateOutputFiles on it. Public module
' fields hold option flags, counters and lookup collections as shared global state, and Main sets
' the flags before any Tower is built. When the input sheet lists tower combinations, each one
' gets a numbered copy of the template workbook. Otherwise the template is moved to the output
' path. The first combination's output workbook is opened when the second combination starts,
' feeds the family manager file after the last one, and is saved at the end.
Imports ClosedXML.Excel
Imports ExternalApp
Namespace BelneRex_Core
Module Geometry
    Public GlobalSecondaryNodesCount As Integer
    Public GlobalViewCount As Integer
    ''' <summary>
    ''' Stays 1 unless the "Geometry Inputs" sheet has a "Tower Combinations" row, in which case
    ''' column D of that row sets it.
    ''' </summary>
    Public GlobalTowerCombCount As Integer
    Public WithoutRed As Boolean
    Public GlobalAngleGroupsList As New List(Of Slope)
    Public GlobalPrimNodesSlopeList As New List(Of Slope)
    Public GlobalSecNodesSlopeList As New List(Of Slope)

    Public GlobalPrimaryId As Integer = 1
    Public GlobalSecondaryId As Integer = 1
    Public GlobalGirderId As Integer = 1

    Public GlobalAngleGroupsDict As New Dictionary(Of String, Integer)

    Public GlobalSortMemberID As New Dictionary(Of String, Integer)
    Public GlobalLegExtnAngleMembersDict As New Dictionary(Of String, String)
    Public OneLegExtDict As New Dictionary(Of String, List(Of Panel))
    Public AllLegExtCornersDict As New Dictionary(Of String, List(Of Panel))
    Public GlobalLEsubmemDict As New Dictionary(Of String, Integer)
    Public GlobalLEsubgroupDict As New Dictionary(Of String, Integer)
    Public GlobalLEsubTGDict As New Dictionary(Of String, Integer)
    Public GlobalLEsubLGDict As New Dictionary(Of String, Integer)

    ''' <summary>
    ''' These are filled only when the second combination starts, from the first combination's
    ''' output workbook. With a single combination they stay Nothing.
    ''' </summary>
    Public TC1_AnglesDB As IXLWorksheet = Nothing
    Public TC1_LoadsInput As IXLWorksheet = Nothing
    Public TC1_ProjectSpecs As IXLWorksheet = Nothing
    Public TC1_SuspInsl As IXLWorksheet = Nothing
    Public TC1_TensInsl As IXLWorksheet = Nothing
    Public TC1_VStringInsl As IXLWorksheet = Nothing

    Public IsContinuousRed As Boolean
    Public UsePanelCG As Boolean
    Public CustomDimensions As Boolean
    Public UseColorDwg As Boolean
    Public MemColorList As New Dictionary(Of String, String)
    Public IncludeUniqueAngleGroups As Boolean
    Public CreateCommonNode As Boolean
    Public SortAngleGroups As Boolean
    Public IncludePLSInputs As Boolean

    Public DesignMembers As Boolean

    <STAThread>
    Sub Main(ByVal Args() As String)

        ' Only the last argument is checked, so --debug must come after all the positional
        ' arguments.
        If Args.Length > 0 Then
            Dim lastArg As String = Args(Args.Length - 1)
            If lastArg = "--debug" AndAlso Not System.Diagnostics.Debugger.IsAttached Then
                Diagnostics.Debugger.Launch()
            End If
        End If

        Dim i As Integer
        Dim tc1_wb As XLWorkbook = Nothing

        Dim tc1_TowPath As String = ""

        Dim hasTowComb As Boolean
        Dim appendDesc As Boolean

        Dim IsClearance As Boolean

        ' Arguments are positional up to index 12 and parsed with CBool. Fewer than 13 arguments
        ' throws when a missing index is read.
        appendDesc = CBool(Args(3)) 'Name by Design (Assigned by user)
        IsClearance = CBool(Args(4)) 'Clearance
        CustomDimensions = CBool(Args(5)) 'Custom Dimension

        SortAngleGroups = CBool(Args(11))
        DesignMembers = CBool(Args(12))
        ExportOptions.ReadArgs(Args)

        ' Defaults are loaded before the settings file, so each key found in the file overwrites
        ' its default.
        AlreTor.DefaultValues.SetDefaultMemberColors(MemColorList)

        UseColorDwg = CBool(Args(6))
        Dim IsOptiTower As Boolean = CBool(Args(8))

        If UseColorDwg Then
            Dim xmlDoc As New Xml.XmlDocument()

            If IO.File.Exists("C:\AlviRex\BelneRex\Settings.xml") Then

                Try
                    xmlDoc.Load("C:\AlviRex\BelneRex\Settings.xml")

                    If xmlDoc.DocumentElement IsNot Nothing AndAlso xmlDoc.DocumentElement.GetElementsByTagName("PatGen").Count <> 0 Then
                        Dim patGenNode As System.Xml.XmlElement = CType(xmlDoc.DocumentElement.GetElementsByTagName("PatGen")(0), System.Xml.XmlElement)

                        If patGenNode.GetElementsByTagName("MemberColors").Count <> 0 Then
                            ' Entries have the form key:color and are separated by "|". A repeated
                            ' key keeps its last color. An entry without ":" throws, and the Catch
                            ' below then stops the loop with earlier entries already applied.
                            Dim memColors As String() = Split(patGenNode.GetElementsByTagName("MemberColors")(0).InnerText, "|")

                            For Each memColor As String In memColors
                                MemColorList(Split(memColor, ":")(0)) = Split(memColor, ":")(1)
                            Next

                        End If
                    End If
                Catch ex As Exception
                    ' A failure while reading settings is only written to debug output, and the
                    ' default colors remain in use.
                    Debug.WriteLine(ex.Message)
                End Try
            End If

        End If


        Console.WriteLine(" Note: Please do not interact with this console screen, while the program is running!" & vbNewLine)
        If IsOptiTower Then
            Console.WriteLine(" BelneRex - OptiTower mode" & vbNewLine)
        End If

        ' OptiTower mode forces both options on and ignores Args(9) and Args(10).
        IncludeUniqueAngleGroups = If(IsOptiTower, True, CBool(Args(9)))
        CreateCommonNode = If(IsOptiTower, True, CBool(Args(10)))

        Dim tc1_SheetInput As IXLWorksheet = Nothing
        Dim tc1_TGWB As XLWorkbook
        tc1_TGWB = New XLWorkbook(Args(1))
        ' If the workbook has no "Geometry Inputs" sheet, tc1_SheetInput stays Nothing and the
        ' LastRowUsed call below throws.
        tc1_TGWB.Worksheets.TryGetWorksheet("Geometry Inputs", tc1_SheetInput)

        GlobalTowerCombCount = 1
        Dim lastRow As Integer = tc1_SheetInput.LastRowUsed.RowNumber
        If tc1_SheetInput.Cell(2, 13).Value = "No" Then
            WithoutRed = True
        End If

        ' A blank P4, S4 or V4 gives the default True, True or False. Otherwise the cell value is
        ' converted to Boolean.
        IsContinuousRed = If(tc1_SheetInput.Cell(4, 16).GetString = "", True, tc1_SheetInput.Cell(4, 16).Value)
        UsePanelCG = If(tc1_SheetInput.Cell(4, 19).GetString = "", True, tc1_SheetInput.Cell(4, 19).Value)
        IncludePLSInputs = If(tc1_SheetInput.Cell(4, 22).GetString = "", False, tc1_SheetInput.Cell(4, 22).Value)

        ' After Exit For, i keeps the header row. Later code uses it as the base row: descriptions
        ' are read from column B of row i + tc, and extension heights from column G of row i.
        For i = 1 To lastRow
            If InStr(CStr(tc1_SheetInput.Cell(i, 1).Value), "Tower Combinations") Then
                GlobalTowerCombCount = CInt(tc1_SheetInput.Cell(i, 4).Value)
                hasTowComb = True
                Exit For
            End If
        Next

        For tc = 1 To GlobalTowerCombCount
            Dim tow_comb As New Tower
            ' Removes "RawTemp" from the template path, so C:\x\TowerRawTemp.xlsm becomes
            ' C:\x\Tower.xlsm.
            tow_comb.OutputFilePath = Replace(Args(0), "RawTemp", "")
            tow_comb.InputFilePath = Args(1)
            tow_comb.LibraryPath = Args(2)
            tow_comb.FileName = IO.Path.GetFileName(Args(1))
            tow_comb.ViewColumns = CInt(Args(7))
            tow_comb.IsOptiTower = IsOptiTower
            ' With no combinations, the single tower gets clearance. Otherwise only the
            ' combination whose number matches the text in P3 gets it.
            If IsClearance Then
                If Not hasTowComb Then
                    tow_comb.IsClearance = True
                ElseIf CStr(tc1_SheetInput.Cell(3, 16).Value) <> "" AndAlso CStr(tc) = CStr(tc1_SheetInput.Cell(3, 16).Value) Then
                    tow_comb.IsClearance = True
                End If
            End If

            If hasTowComb Then
                If tc = 1 Then Console.WriteLine(" Total Tower Combinations: " & GlobalTowerCombCount & vbNewLine)

                tow_comb.PLSData.TowerCombID = tc
                tow_comb.Description = CStr(tc1_SheetInput.Cell(i + tc, 2).Value)
                ' Heights are separated by "|" and taken by position. For example, "0|3|6" with tc
                ' = 2 gives 3. A list shorter than the combination count throws.
                tow_comb.ExtnHeight = CDec(Split(CStr(tc1_SheetInput.Cell(i, 7).Value), "|")(tc - 1))

                GlobalProperties.G_FamilyManagerList.Add(New FamilyManagerPLS(tow_comb.PLSData.TowerCombID, tow_comb.Description, tow_comb.ExtnHeight))

                Console.WriteLine(" Generating Geometry Data for Tower Combination - " & tc & "...")

                ' For example, with tc = 3, description "Base" and appendDesc on, the name is
                ' Tower_TC_03_Base.xlsm in the template's folder. The copy overwrites any existing
                ' file and leaves the template in place for the next combination.
                tow_comb.OutputFilePath = IO.Path.Combine(IO.Path.GetDirectoryName(Args(0)), IO.Path.GetFileNameWithoutExtension(tow_comb.OutputFilePath) & "_TC_" & If(tc < 10, "0" & tc, tc) & If(appendDesc, If(tow_comb.Description = "", "", "_" & tow_comb.Description), "") & ".xlsm")
                System.IO.File.Copy(Args(0), tow_comb.OutputFilePath, True)
            Else
                ' An existing output is deleted first so the move can succeed, except when the
                ' template is named Master.
                If IO.Path.GetFileNameWithoutExtension(Args(0)) <> "Master" Then
                    If IO.File.Exists(tow_comb.OutputFilePath) Then IO.File.Delete(tow_comb.OutputFilePath)
                End If
                IO.File.Move(Args(0), tow_comb.OutputFilePath)

                Console.WriteLine(" Generating Geometry Data for the Tower...")
            End If

            tow_comb.PLSData.SetOutputPath(tow_comb.OutputFilePath)

            If tc = 1 Then
                tc1_TowPath = tow_comb.OutputFilePath
            End If

            ' By this point CreateOutputFiles has finished for combination 1, so its workbook is
            ' opened once and held for the rest of the loop.
            If tc = 2 Then
                tc1_wb = New XLWorkbook(tc1_TowPath)
                tc1_wb.Worksheets.TryGetWorksheet("Project Specs", TC1_ProjectSpecs)
                tc1_wb.Worksheets.TryGetWorksheet("Angle Groups", TC1_AnglesDB)
                tc1_wb.Worksheets.TryGetWorksheet("Loads Input", TC1_LoadsInput)
                tc1_wb.Worksheets.TryGetWorksheet("Suspension Insulators", TC1_SuspInsl)
                tc1_wb.Worksheets.TryGetWorksheet("Strain Insulators", TC1_TensInsl)
                tc1_wb.Worksheets.TryGetWorksheet("2-Part Insulators", TC1_VStringInsl)

            End If
            GlobalProperties.SetCommonTowName(tow_comb.OutputFilePath, tow_comb.InputFilePath)

            tow_comb.PLSData.SetTowPath(hasTowComb)
            ' PLS paths are set only once, from the first combination.
            If tow_comb.IsOptiTower AndAlso tc = 1 Then GlobalProperties.SetPLSPaths(tow_comb.OutputFilePath, tow_comb.InputFilePath)
            tow_comb.CreateOutputFiles()

            ' Runs once, after the last combination, and only in OptiTower mode with more than one
            ' combination. In that case the TC1 sheets were loaded at tc = 2, and
            ' G_FamilyManagerList holds one entry per combination.
            If tow_comb.IsOptiTower AndAlso GlobalTowerCombCount > 1 AndAlso tc = GlobalTowerCombCount Then
                Console.WriteLine(" Generating PLS Family Manager Geometry Data...")
                tow_comb.PLSData.WriteFamilyMangerTowFile(GlobalTowerCombCount, TC1_LoadsInput, TC1_ProjectSpecs, TC1_SuspInsl, TC1_TensInsl, TC1_VStringInsl)
            End If
        Next

        ' Saves the first combination's workbook with any changes made through the shared TC1
        ' worksheet references. tc1_wb is set whenever TC1_AnglesDB is, because TC1_AnglesDB is
        ' read from it.
        If TC1_AnglesDB IsNot Nothing And IncludeUniqueAngleGroups Then
            tc1_wb.Save()
        End If

    End Sub

End Module
End Namespace
