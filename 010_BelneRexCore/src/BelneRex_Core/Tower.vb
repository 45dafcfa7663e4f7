' Finds ghost nodes across a tower's slopes and panels, groups them into per-geometry contexts,
' and renames them when node coordinates are written to a worksheet. CheckGhostNodes scans each
' panel body and its ten optional IP and arm geometries, setting _hasGhosts and rejecting any
' ghost that is also a framework node. BuildGhostGraph runs only when that flag is set: it creates
' one ContextItem per geometry, marks mirrored pairs and links related contexts, then hands them
' all to an AliasResolver. PromoteNodes depends on that resolver and on NodeCoordSheet to assign
' names and append rows. The lookup helpers pick one node by name or by rounded coordinates and
' throw InvalidDataException when none qualifies.
Imports System.IO
Imports ClosedXML.Excel
Imports DecimalPoints
Imports ExternalApp
Imports AlreTor
Imports Resources

Namespace BelneRex_Core
   Partial Public Class Tower

#Region "Tower Properties and variables"

      ''' <summary>
      ''' Contexts in creation order; AddGhostContext passes the current count to each new
      ''' ContextItem, so that number matches the item's position here until ClearGhosts or
      ''' BuildGhostGraph replaces the list.
      ''' </summary>
      Private _ghostContexts As List(Of ContextItem) = New List(Of ContextItem)
      ''' <summary>
      ''' Resolver built at the end of BuildGhostGraph from _ghostContexts; it stays Nothing when no
      ''' ghosts were found, and then PromoteNodes returns without writing anything.
      ''' </summary>
      Private TowerDesigner As AliasResolver
      ''' <summary>
      ''' Set by CheckGhostNodes and read by BuildGhostGraph, which builds no contexts while it is
      ''' False, so CheckGhostNodes must run first.
      ''' </summary>
      Private _hasGhosts As Boolean
      ''' <summary>
      ''' Sequence number for names given to promoted nodes that have no existing worksheet row;
      ''' PromoteNodes restarts it at 1, and each such node takes the current value before it is
      ''' incremented.
      ''' </summary>
      Private _promotionCounter As Integer


      Public FileName As String
      Public OutputFilePath As String
      Public InputFilePath As String
      Public LibraryPath As String
      Public Description As String
      Public ViewColumns As Integer
      Public ExtnHeight As Decimal
      Public IsClearance As Boolean
      Public IsOptiTower As Boolean
      Public UnitSystem As Pat_Enums.UnitSystemEnum

      Private TowerName As String
      Private TowerNumber As String
      Private _inputFolder As String
      Private _reportTitle As String
      Private Grade As String
      Private Label As String
      Private Tag As String

      Private _plsExporter As New CreatePLS
      Private _inputWorkbook As XLWorkbook
      Private _outputWorkbook As XLWorkbook
      Private _isExporting As Boolean
      Private _leftArmSheet As IXLWorksheet
      Private MainSheet As IXLWorksheet
      Private _rightArmSheet As IXLWorksheet
      Private _rightIPSheet As IXLWorksheet
      Private MaterialSheet As IXLWorksheet
      Private Worksheet As IXLWorksheet
      Private _frontArmSheet As IXLWorksheet
      Private _hasFrontSheet As Boolean
      Private _frontIPSheet As IXLWorksheet
      Private InsulatorSheet As IXLWorksheet
      Private TensionSheet As IXLWorksheet
      Private StringSheet As IXLWorksheet
      Private _memberSheet As IXLWorksheet
      Private _memberDetailSheet As IXLWorksheet
      Private _summarySheet As IXLWorksheet
      Private _rowCursor, _columnCursor, MaterialRow, RowCount As Integer

      Private ReadOnly YieldStrengths As Dictionary(Of String, Decimal) = New Dictionary(Of String, Decimal)

      Private _boltSheet As IXLWorksheet
      Private _boltDetailSheet As IXLWorksheet
      Private NodeCoordSheet As IXLWorksheet
      Private Worksheet2 As IXLWorksheet
      Private _panelSheet As IXLWorksheet
      Private SourceSheet As IXLWorksheet
      Private _wireSheet As IXLWorksheet
      Private ArmSheet As IXLWorksheet
      Private ReportSheet3 As IXLWorksheet
      Private _platformDetailSheet As IXLWorksheet
      Private FrontSheet0 As IXLWorksheet
      Private FrontSheet30 As IXLWorksheet
      Private FrontSheet45 As IXLWorksheet
      Private SideSheet0 As IXLWorksheet
      Private SideSheet45 As IXLWorksheet
      Private SideSheet90 As IXLWorksheet
      Private ReportSheet As IXLWorksheet
      Private _circuitDetailSheet As IXLWorksheet
      Private ReportSheet2 As IXLWorksheet
      Private PrimarySheet As IXLWorksheet
      Private SecondarySheet As IXLWorksheet
      Private NotesSheet As IXLWorksheet

      Private _sheetWidth, ExportedCount, SecondaryRow, PrimaryLastRow As Integer

      Private ReadOnly _leftArms As List(Of Pat_Arm) = New List(Of Pat_Arm)
      Private ReadOnly _leftArmsBackup As List(Of Pat_Arm) = New List(Of Pat_Arm)
      Private ReadOnly _rightArms As List(Of Pat_Arm) = New List(Of Pat_Arm)
      Private ReadOnly _rightArmsBackup As List(Of Pat_Arm) = New List(Of Pat_Arm)
      Private _scaleFactor As Double
      Private SlopeCount, _endElevation, _elevationStep As Integer

      Private _elevationLabels As Dictionary(Of Integer, String)
      Private _slopes As List(Of Slope)
      Private ReadOnly WindLevels As List(Of WindLevel) = New List(Of WindLevel)
      Private SortedWindLevels As List(Of WindLevel) = New List(Of WindLevel)
      ''' <summary>
      ''' The six limits are typed Object and start as boxed Integer values, rising in steps of
      ''' 100000 from the first to the last.
      ''' </summary>
      Private _lowLoadLimit As Object = 100000
      Private _midLoadLimit As Object = 200000
      Private _highLoadLimit As Object = 300000
      Private _extremeLoadLimit As Object = 400000
      Private _tallyFifth As Object = 500000
      Private _maxLoadLimit As Object = 600000
      Private FirstNote As String
      Private SecondNote As String
      Private _headerText As String
      Private _footerText As String
      Private ReadOnly SectionOneLabels As Dictionary(Of Double, String) = New Dictionary(Of Double, String)
      Private ReadOnly SectionTwoLabels As Dictionary(Of Double, String) = New Dictionary(Of Double, String)
      Private ReadOnly SectionThreeLabels As Dictionary(Of Double, String) = New Dictionary(Of Double, String)
      Private ReadOnly SectionFourLabels As Dictionary(Of Double, String) = New Dictionary(Of Double, String)
      Private ReadOnly Heights As List(Of Double) = New List(Of Double)

      Private _dimensionType As DimensionType
      Private MaxLoad As Decimal
      Private AltMaxLoad, SpanOffset, AltSpanOffset As Decimal
      Private ColumnIndex, AltColumnIndex As Integer
      Private _dragList As List(Of Drag)
      Private _gustList As List(Of Gust)
      Private _baseWindA, _baseWindB, _windPressureA, _windPressureB As Decimal
      Private _iceLoadA, _iceLoadB, BaseFactor, _seismicLoadB, Density, MinAngleWithHorz As Decimal
      Private SteelRowOffset, _panelCountB As Integer
      Private PanelFormulas As String(,)
      Private PanelLabels As String(,)
      Private PanelIndices As Integer(,)
      Private MaxHalfBaseWidthX, MaxHalfBaseWidthY As Decimal
      Private _activeWindLevel As String
      Private SpecialLevelIndex, _gridRowsB, _gridColsA, _gridColsB As Integer
      ''' <summary>
      ''' The name sets and indexes use StringComparer.Ordinal, so keys that differ only in letter
      ''' case or in culture-specific form stay separate.
      ''' </summary>
      Private ReadOnly _seenNames As HashSet(Of String) = New HashSet(Of String)(StringComparer.Ordinal)
      Private ReadOnly _nameIndexA As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)(StringComparer.Ordinal)
      Private ReadOnly IndexByName As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)(StringComparer.Ordinal)
      Private ReadOnly AltIndexByName As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)(StringComparer.Ordinal)
      ''' <summary>
      ''' Keyed by Object, so lookups use each key's own Equals; for key types that do not override
      ''' it, two keys match only when they are the same instance.
      ''' </summary>
      Private ReadOnly MemberCache As Dictionary(Of Object, Dictionary(Of String, Pat_Member)) = New Dictionary(Of Object, Dictionary(Of String, Pat_Member))
      ''' <summary>
      ''' For List(Of T) or array keys, equality is by reference, so a second list holding the same
      ''' members gets its own entry.
      ''' </summary>
      Private ReadOnly MemberCache2 As Dictionary(Of IList(Of Pat_Member), Dictionary(Of String, String)) = New Dictionary(
            Of IList(Of Pat_Member), Dictionary(Of String, String))
      Private ReadOnly _seenKeys As HashSet(Of String) = New HashSet(Of String)(StringComparer.Ordinal)
      Private _contextMapA As SheetBuffer
      Private ReadOnly _formulaByName As Dictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.Ordinal)
      Private LeftCalculator, RightCalculator As SheetBuffer
      Private _lastSyncedRow, NextIndex, _nextRow As Integer
      Private _firstLabelUsed As Boolean
      Public TowerPanels As List(Of Panel) = New List(Of Panel)
      Private _reportWorkbook As XLWorkbook
      Private BaseSpan, MidSpan, LimitSpan As Decimal
      Private TowerType As String
      Public UI_ClearanceList As List(Of Pat_Arm.Clearance) = New List(Of Pat_Arm.Clearance)
      Public UI_CircuitList As List(Of Pat_Arm.Circuit) = New List(Of Pat_Arm.Circuit)


      Private ReadOnly _clearanceIndex As Dictionary(Of Pat_Arm.ClearanceData, Integer) = New Dictionary(
                  Of Pat_Arm.ClearanceData, Integer)

      ''' <summary>
      ''' Tuple keys compare component by component with each component's Equals, so the same panel,
      ''' text and clearance data count as one entry even when they come from separate Tuple
      ''' instances.
      ''' </summary>
      Private ReadOnly _clearanceKeys As HashSet(Of Tuple(Of Panel, String, Pat_Arm.ClearanceData)) _
                  = New HashSet(Of Tuple(Of Panel, String, Pat_Arm.ClearanceData))

      Private ReadOnly _armLayouts As Dictionary(Of Pat_Arm, DecimalPoint) = New Dictionary(Of Pat_Arm, DecimalPoint)

#End Region


      ''' <summary>
      ''' Resets every piece of ghost state, including _hasGhosts, so BuildGhostGraph builds nothing
      ''' and PromoteNodes returns at once until CheckGhostNodes finds ghosts again.
      ''' </summary>
      Private Sub ClearGhosts()
         ' The old resolver gets its RestoreEndpoints call before the reference is dropped; when
         ' there is no resolver, nothing is called.
         If TowerDesigner IsNot Nothing Then TowerDesigner.RestoreEndpoints()
         _ghostContexts = New List(Of ContextItem)
         TowerDesigner = Nothing
         _hasGhosts = False
         _promotionCounter = 0
      End Sub


      ''' <summary>
      ''' Scans every panel of every slope: the body nodes first, then each of the ten optional IP
      ''' and arm geometries that is present. Each HasGhostNodes call is placed before Or
      ''' _hasGhosts, and Or does not short-circuit, so every geometry is still scanned after a
      ''' ghost is found and a framework ghost anywhere raises its exception. That exception leaves
      ''' _hasGhosts holding only what was found before it.
      ''' </summary>
      Private Sub CheckGhostNodes()
         ' 🚀 清空并重置状态
         _hasGhosts = False

         ' =========================================================================
         ' 遍历所有的段 (Slope) 和基准 (Panel)
         ' =========================================================================
         For iSlope As Integer = 0 To _slopes.Count - 1
            ' _slopes must be set before this runs, since the loop bounds come from it and from
            ' each slope's panels list.
            Dim cSlope As Slope = _slopes(iSlope)
            For iPanel As Integer = 0 To cSlope.panels.Count - 1
               ' The location key uses 1-based numbers: slope index 0 with panel index 2 is
               ' formatted with 1 and 3, and each geometry check appends its own text to the key
               ' for error messages.
               Dim cPanel As Panel = cSlope.panels(iPanel)
               ' ===== 生成验证/诊断用的标识键 (仅用于抛出更友好的报错，不再负责分配编号) =====
               Dim cSubKey As String = String.Format(StringTable.GetText14(), iSlope + 1, iPanel + 1)


               '--------------------------------------------
               '-------------查找主移动Node节点-------------
               '--------------------------------------------
               _hasGhosts = HasGhostNodes(cPanel.BasicNodes, cSubKey & StringTable.GetText15()) Or _hasGhosts

               '--------------------------------------------
               '-------------查找左侧IP和其上的点-----------
               '--------------------------------------------
               If cPanel.LeftIP IsNot Nothing Then _hasGhosts = HasGhostNodes(cPanel.LeftIP.BasicNodes, cSubKey & StringTable.GetText16()) Or _hasGhosts
               '--------------------------------------------
               '-------------查找右侧IP和其上的点-----------
               '--------------------------------------------
               If cPanel.RightIP IsNot Nothing Then _hasGhosts = HasGhostNodes(cPanel.RightIP.BasicNodes, cSubKey & StringTable.GetText17()) Or _hasGhosts

               '--------------------------------------------
               '-------------查找左上曲臂和其上的点---------
               '--------------------------------------------
               If cPanel.LeftArm IsNot Nothing Then _hasGhosts = HasGhostNodes(cPanel.LeftArm.BasicNodes, cSubKey & StringTable.GetText18()) Or _hasGhosts
               '--------------------------------------------
               '-------------查找右上曲臂和其上的点---------
               '--------------------------------------------
               If cPanel.RightArm IsNot Nothing Then _hasGhosts = HasGhostNodes(cPanel.RightArm.BasicNodes, cSubKey & StringTable.GetText19()) Or _hasGhosts

               '--------------------------------------------
               '-------------查找左下曲臂和其上的点---------
               '--------------------------------------------
               If cPanel.BackArm IsNot Nothing Then _hasGhosts = HasGhostNodes(cPanel.BackArm.BasicNodes, cSubKey & StringTable.GetText20()) Or _hasGhosts

               '--------------------------------------------
               '-------------查找右下曲臂和其上的点---------
               '--------------------------------------------
               If cPanel.FrontArm IsNot Nothing Then _hasGhosts = HasGhostNodes(cPanel.FrontArm.BasicNodes, cSubKey & StringTable.GetText21()) Or _hasGhosts


               '--------------------------------------------
               '-------------查找左侧CrossIP和其上的点-------
               '--------------------------------------------
               If cPanel.LeftIP_Arm IsNot Nothing Then _hasGhosts = HasGhostNodes(cPanel.LeftIP_Arm.BasicNodes, cSubKey & StringTable.GetText22()) Or _hasGhosts
               '--------------------------------------------
               '-------------查找右侧CrossIP和其上的点-------
               '--------------------------------------------
               If cPanel.RightIP_Arm IsNot Nothing Then _hasGhosts = HasGhostNodes(cPanel.RightIP_Arm.BasicNodes, cSubKey & StringTable.GetText23()) Or _hasGhosts

               '--------------------------------------------
               '-------------查找左下曲臂和其上的点---------
               '--------------------------------------------
               If cPanel.BackIP_Arm IsNot Nothing Then _hasGhosts = HasGhostNodes(cPanel.BackIP_Arm.BasicNodes, cSubKey & StringTable.GetText24()) Or _hasGhosts

               '--------------------------------------------
               '-------------查找右下曲臂和其上的点---------
               '--------------------------------------------
               If cPanel.FrontIP_Arm IsNot Nothing Then _hasGhosts = HasGhostNodes(cPanel.FrontIP_Arm.BasicNodes, cSubKey & StringTable.GetText25()) Or _hasGhosts

            Next
         Next

      End Sub


      ''' <summary>
      ''' Reports whether any node in the list is flagged IsGhost. A Nothing list is treated as
      ''' empty and Nothing entries are skipped, so both give False.
      ''' </summary>
      Private Shared Function HasGhostNodes(ByVal nodes As IEnumerable(Of Pat_Node), ByVal location As String) As Boolean
         Dim cNodeExist As Boolean = False
         For Each cNode As Pat_Node In If(nodes, Enumerable.Empty(Of Pat_Node)())
            If cNode IsNot Nothing AndAlso cNode.IsGhost Then
               cNodeExist = True
               ' A ghost that is also a framework node is rejected at once with an
               ' InvalidDataException naming the node and the location; the loop does not continue
               ' past it.
               If cNode.FrameWorkNode Then
                  Throw New InvalidDataException(String.Format(StringTable.GetText26(), cNode.Name, location))
               End If
            End If
         Next
         Return cNodeExist
      End Function

      ''' <summary>
      ''' Returns the first candidate whose Name equals nodeName. Only that first match is examined,
      ''' so a later node with the same name is never considered, even when the first one is
      ''' rejected.
      ''' </summary>
      Private Shared Function FindNodeByName(ByVal excludedNodes As IEnumerable(Of Pat_Node),
                                             ByVal candidates As IEnumerable(Of Pat_Node),
                                             ByVal nodeName As String,
                                             ByVal location As String) As Pat_Node

         ' A Nothing candidate list acts as empty and Nothing entries never match, so both lead to
         ' the not-found exception below.
         Dim foundNode As Pat_Node = (If(candidates, Enumerable.Empty(Of Pat_Node)())).FirstOrDefault(
                  Function(ByVal node As Pat_Node) If(node IsNot Nothing, node.Name = nodeName, False))
         If foundNode Is Nothing Then
            Throw New InvalidDataException(String.Format(StringTable.GetText27(), nodeName, location))
         End If

         ' Even a found node is refused when HasMatchingNamedNode reports a match for it against
         ' excludedNodes; this throws instead of trying the next candidate with the same name.
         If HasMatchingNamedNode(excludedNodes, foundNode) Then
            Throw New InvalidDataException(String.Format(StringTable.GetText28(), nodeName, location))
         End If

         Return foundNode
      End Function

      ' 2025-08-26，升级程序功能，查找指定名称、高程和挂点方向的节点，以免重名节点的干扰
      Friend Shared Function FindNodeByNameAndIndex(ByVal excludedNodes As IEnumerable(Of Pat_Node),
                                                    ByVal candidates As IEnumerable(Of Pat_Node),
                                                    ByVal nodeName As String,
                                                    ByVal location As String,
                                                    ByVal elevation As Integer,
                                                    ByVal symmetry As String) As Pat_Node

         ' Unlike FindNodeByName, every node with the name is kept and PickNode chooses among
         ' them. Elevation and symmetry play no part in matching; PickNode only places them in its
         ' error messages.
         Dim matchedNodes As IEnumerable(Of Pat_Node) = (If(candidates, Enumerable.Empty(Of Pat_Node)())).Where(
                  Function(ByVal node As Pat_Node) If(node IsNot Nothing, node.Name = nodeName, False))

         Return PickNode(excludedNodes, matchedNodes, nodeName, location, elevation, symmetry)
      End Function

      ''' <summary>
      ''' Matches candidates whose X, Y and Z each equal the target after rounding to three
      ''' decimals, then lets PickNode choose one of them.
      ''' </summary>
      Friend Shared Function FindNodeByCoordinates(ByVal excludedNodes As IEnumerable(Of Pat_Node),
                                                   ByVal candidates As IEnumerable(Of Pat_Node),
                                                   ByVal targetX As Decimal,
                                                   ByVal targetY As Decimal,
                                                   ByVal targetZ As Decimal,
                                                   ByVal location As String,
                                                   ByVal elevation As Integer,
                                                   ByVal symmetry As String) As Pat_Node

         ' This formatted coordinate text takes the place of a node name in PickNode's messages.
         Dim coordinateText As String = String.Format(StringTable.GetText29(), targetX, targetY, targetZ)
         Dim matchedNodes As IEnumerable(Of Pat_Node) = (If(candidates, Enumerable.Empty(Of Pat_Node)())).Where(
                                                Function(ByVal node As Pat_Node) As Boolean
                                                   If node Is Nothing Then Return False

                                                   ' Math.Round on Decimal rounds a midpoint to the
                                                   ' even digit, so 1.2345 becomes 1.234 and 1.2355
                                                   ' becomes 1.236. Close values can still fail to
                                                   ' match: 1.2344 and 1.2346 are 0.0002 apart but
                                                   ' round to 1.234 and 1.235. Each node coordinate is
                                                   ' converted with CDec before rounding.
                                                   Return Math.Round(CDec(node.X), 3) = Math.Round(targetX, 3) AndAlso
                                                          Math.Round(CDec(node.Y), 3) = Math.Round(targetY, 3) AndAlso
                                                          Math.Round(CDec(node.Z), 3) = Math.Round(targetZ, 3)
                                                End Function)

         Return PickNode(excludedNodes, matchedNodes, coordinateText, location, elevation, symmetry)
      End Function

      ''' <summary>
      ''' Chooses from already-matched candidates in their enumeration order. The first node that is
      ''' not in excludedNodes and has a non-empty PLSName wins; a Nothing excludedNodes excludes
      ''' nothing. Every failure throws InvalidDataException carrying the elevation, location,
      ''' symmetry and a name.
      ''' </summary>
      Private Shared Function PickNode(excludedNodes As IEnumerable(Of Pat_Node),
                                       candidates As IEnumerable(Of Pat_Node),
                                       nodeName As String,
                                       location As String,
                                       elevation As Integer,
                                       symmetry As String) As Pat_Node
         Dim nodeList As IEnumerable(Of Pat_Node) = If(candidates, Enumerable.Empty(Of Pat_Node))
         ' Nothing entries are dropped and the rest are copied into a list, so the caller's filter
         ' query is evaluated only once here.
         Dim matchedNodes As List(Of Pat_Node) = nodeList.Where(Function(node As Pat_Node) node IsNot Nothing).ToList()
         ' A complete lack of matches is reported with nodeName, which for coordinate lookups is
         ' the coordinate text.
         If matchedNodes.Count = 0 Then
            Throw New InvalidDataException(String.Format(StringTable.GetText30(), elevation, location, symmetry, nodeName))
         End If

         ' Exclusion is checked with Contains using default equality, and a node whose PLSName is
         ' Nothing or empty cannot be picked even when it is not excluded.
         Dim exactNode As Pat_Node = matchedNodes.FirstOrDefault(Function(node As Pat_Node) (excludedNodes Is Nothing OrElse Not excludedNodes.Contains(node)) AndAlso Not String.IsNullOrEmpty(node.PLSName))
         If exactNode Is Nothing Then
            ' With no node that can be picked, the failure splits in two: if every match is
            ' excluded, the message names the first match; otherwise every non-excluded match
            ' lacks a PLSName, and the message names the first non-excluded one.
            Dim includedNode As Pat_Node = matchedNodes.FirstOrDefault(Function(node As Pat_Node) excludedNodes Is Nothing OrElse Not excludedNodes.Contains(node))
            Dim recoveryExample As String = If(includedNode Is Nothing, matchedNodes(0).Name, includedNode.Name)
            If includedNode Is Nothing Then
               Throw New InvalidDataException(String.Format(StringTable.GetText31(), elevation, location, recoveryExample, symmetry))
            End If
            Throw New InvalidDataException(String.Format(StringTable.GetText32(), elevation, location, symmetry, recoveryExample))
         End If

         Return exactNode
      End Function

#Region "ADD ghost nodes"

      ''' <summary>
      ''' Rebuilds the ghost contexts from scratch in three passes when _hasGhosts is set: one
      ''' context for each present geometry of every panel, mirror marking within each panel, then
      ''' pairwise linking. The previous resolver is restored and dropped first, so a call while
      ''' _hasGhosts is False leaves no resolver and PromoteNodes does nothing. Unlike ClearGhosts,
      ''' this keeps _hasGhosts as it is.
      ''' </summary>
      Private Sub BuildGhostGraph()
         If TowerDesigner IsNot Nothing Then TowerDesigner.RestoreEndpoints()
         _ghostContexts = New List(Of ContextItem)
         TowerDesigner = Nothing
         _promotionCounter = 0

         ''''''''''''''''''''''''''''''''''''''''''''''''
         ''''''''        BEGIN LOOP FOR ALL SLOPES        '
         ''''''''''''''''''''''''''''''''''''''''''''''''
         If _hasGhosts Then
            ' Context creation order is fixed for each panel: body, left and right IP, left and
            ' right arm, back and front arm, then the left, right, back and front IP arms. List
            ' positions and the order of the linking loops follow from it.
            For slp As Integer = 0 To _slopes.Count - 1

               For pan As Integer = 0 To _slopes(slp).panels.Count - 1
                  ' The body context is created with level 0; every other geometry gets level 3,
                  ' the AddGhostContext default, passed explicitly.
                  Dim cPanel As Panel = _slopes(slp).panels(pan)
                  ' ===== 生成验证/诊断用的标识键 (仅用于抛出更友好的报错，不再负责分配编号) =====
                  Dim cSubKey As String = String.Format(StringTable.GetText14(), slp + 1, pan + 1)


                  '--------------------------------------------
                  '-------------查找主移动Node节点---------------
                  '--------------------------------------------
                  AddGhostContext(cSubKey & StringTable.GetText15(), GhostNodeOutputContextKind.Body, cPanel,
                                  cPanel.BasicNodes, cPanel.AllNodes, cPanel.dict, 0)

                  '--------------------------------------------
                  '-------------左侧IP和其上的点-----------
                  '--------------------------------------------
                  Dim MirrorALIP As ContextItem = Nothing
                  ' Each side's context is held in a local only for the mirror pass after all of
                  ' this panel's contexts exist; they start as Nothing so that an absent geometry
                  ' forms no pair.
                  Dim MirrorARIP As ContextItem = Nothing
                  If cPanel.LeftIP IsNot Nothing Then
                     MirrorALIP = AddGhostContext(cSubKey & StringTable.GetText16(), GhostNodeOutputContextKind.LeftIP, cPanel.LeftIP,
                                                  cPanel.LeftIP.BasicNodes, cPanel.LeftIP.AllNodes, cPanel.LIPDict, 3)
                  End If
                  '--------------------------------------------
                  '-------------右侧IP和其上的点-----------
                  '--------------------------------------------
                  If cPanel.RightIP IsNot Nothing Then
                     MirrorARIP = AddGhostContext(cSubKey & StringTable.GetText17(), GhostNodeOutputContextKind.RightIP, cPanel.RightIP,
                                                  cPanel.RightIP.BasicNodes, cPanel.RightIP.AllNodes, cPanel.RIPDict, 3)
                  End If
                  '--------------------------------------------
                  '-------------左上曲臂和其上的点---------
                  '--------------------------------------------
                  Dim MirrorALArm As ContextItem = Nothing
                  Dim MirrorARArm As ContextItem = Nothing
                  If cPanel.LeftArm IsNot Nothing Then
                     MirrorALArm = AddGhostContext(cSubKey & StringTable.GetText18(), GhostNodeOutputContextKind.LeftArm, cPanel.LeftArm,
                                                   cPanel.LeftArm.BasicNodes, cPanel.LeftArm.AllNodes, cPanel.LArmdict, 3)
                  End If
                  '--------------------------------------------
                  '-------------右上曲臂和其上的点---------
                  '--------------------------------------------
                  If cPanel.RightArm IsNot Nothing Then
                     MirrorARArm = AddGhostContext(cSubKey & StringTable.GetText19(), GhostNodeOutputContextKind.RightArm, cPanel.RightArm,
                                                   cPanel.RightArm.BasicNodes, cPanel.RightArm.AllNodes, cPanel.RArmdict, 3)
                  End If
                  '--------------------------------------------
                  '-------------左下曲臂和其上的点---------
                  '--------------------------------------------
                  Dim MirrorABArm As ContextItem = Nothing
                  Dim MirrorAFArm As ContextItem = Nothing
                  If cPanel.BackArm IsNot Nothing Then
                     MirrorABArm = AddGhostContext(cSubKey & StringTable.GetText20(), GhostNodeOutputContextKind.BackArm, cPanel.BackArm,
                                                   cPanel.BackArm.BasicNodes, cPanel.BackArm.AllNodes, cPanel.BArmdict, 3)
                  End If
                  '--------------------------------------------
                  '-------------右下曲臂和其上的点---------
                  '--------------------------------------------
                  If cPanel.FrontArm IsNot Nothing Then
                     MirrorAFArm = AddGhostContext(cSubKey & StringTable.GetText21(), GhostNodeOutputContextKind.FrontArm, cPanel.FrontArm,
                                                   cPanel.FrontArm.BasicNodes, cPanel.FrontArm.AllNodes, cPanel.FArmdict, 3)
                  End If

                  '--------------------------------------------
                  '-------------左侧CrossIP和其上的点-------
                  '--------------------------------------------
                  Dim MirrorALCIP As ContextItem = Nothing
                  Dim MirrorARCIP As ContextItem = Nothing
                  If cPanel.LeftIP_Arm IsNot Nothing Then
                     MirrorALCIP = AddGhostContext(cSubKey & StringTable.GetText22(), GhostNodeOutputContextKind.LeftIPArm, cPanel.LeftIP_Arm,
                                                   cPanel.LeftIP_Arm.BasicNodes, cPanel.LeftIP_Arm.AllNodes, cPanel.LCAIPDict, 3)
                  End If
                  '--------------------------------------------
                  '-------------右侧CrossIP和其上的点-------
                  '--------------------------------------------
                  If cPanel.RightIP_Arm IsNot Nothing Then
                     MirrorARCIP = AddGhostContext(cSubKey & StringTable.GetText23(), GhostNodeOutputContextKind.RightIPArm, cPanel.RightIP_Arm,
                                                   cPanel.RightIP_Arm.BasicNodes, cPanel.RightIP_Arm.AllNodes, cPanel.RCAIPDict, 3)
                  End If

                  '--------------------------------------------
                  '-------------左下曲臂和其上的点---------
                  '--------------------------------------------
                  Dim MirrorABCIP As ContextItem = Nothing
                  Dim MirrorAFCIP As ContextItem = Nothing
                  If cPanel.BackIP_Arm IsNot Nothing Then
                     MirrorABCIP = AddGhostContext(cSubKey & StringTable.GetText24(), GhostNodeOutputContextKind.BackIPArm, cPanel.BackIP_Arm,
                                                   cPanel.BackIP_Arm.BasicNodes, cPanel.BackIP_Arm.AllNodes, cPanel.BCAIPDict, 3)
                  End If
                  '--------------------------------------------
                  '-------------右下曲臂和其上的点---------
                  '--------------------------------------------
                  If cPanel.FrontIP_Arm IsNot Nothing Then
                     MirrorAFCIP = AddGhostContext(cSubKey & StringTable.GetText25(), GhostNodeOutputContextKind.FrontIPArm, cPanel.FrontIP_Arm,
                                                   cPanel.FrontIP_Arm.BasicNodes, cPanel.FrontIP_Arm.AllNodes, cPanel.FCAIPDict, 3)
                  End If
                  '------------------------------------------------
                  '----------- Now，补充对称空间节点上下文信息       ------------
                  '------------------------------------------------
                  If MirrorALIP IsNot Nothing AndAlso MirrorARIP IsNot Nothing AndAlso cPanel.LeftIP.SameIP Then
                     ' The right IP context becomes a mirror of the left one only when both exist
                     ' and the left IP reports SameIP; the mirror then carries the first suffix
                     ' text.
                     SetMirrorSuffix(MirrorARIP, MirrorALIP, StringTable.GetText12())
                  End If
                  If MirrorALArm IsNot Nothing AndAlso MirrorARArm IsNot Nothing Then
                     ' For arms, the flag read is SameArm on the left arm.
                     If cPanel.LeftArm.SameArm Then
                        SetMirrorSuffix(MirrorARArm, MirrorALArm, StringTable.GetText12())
                     End If
                  End If
                  ' Back and front arms pair the other way round: the front context points to the
                  ' back one and receives the second suffix text.
                  If MirrorABArm IsNot Nothing AndAlso MirrorAFArm IsNot Nothing Then
                     If cPanel.BackArm.SameArm Then
                        SetMirrorSuffix(MirrorAFArm, MirrorABArm, StringTable.GetText13())
                     End If
                  End If

                  ' Cross IP arms follow the same pattern, gated by SameIP_Arm on the left and
                  ' back geometries.
                  If MirrorALCIP IsNot Nothing AndAlso MirrorARCIP IsNot Nothing AndAlso cPanel.LeftIP_Arm.SameIP_Arm Then
                     SetMirrorSuffix(MirrorARCIP, MirrorALCIP, StringTable.GetText12())
                  End If
                  If MirrorABCIP IsNot Nothing AndAlso MirrorAFCIP IsNot Nothing AndAlso cPanel.BackIP_Arm.SameIP_Arm Then
                     SetMirrorSuffix(MirrorAFCIP, MirrorABCIP, StringTable.GetText13())
                  End If
               Next pan
            Next slp

            ' Every unordered pair of contexts is tested once, with head before iGhostNode, and
            ' LinkBothWays makes each link symmetric. With n contexts this is n(n-1)/2 tests, for
            ' example 36 tests for 9 contexts, and each test locates both panels again by scanning
            ' all slopes.
            For head As Integer = 0 To _ghostContexts.Count - 2
               For iGhostNode As Integer = head + 1 To _ghostContexts.Count - 1
                  Dim HeadNode As ContextItem = _ghostContexts(head)
                  Dim CurNode As ContextItem = _ghostContexts(iGhostNode)
                  Dim HeadGeometry As Panel = FindPanelOf(HeadNode)
                  Dim CurGeometry As Panel = FindPanelOf(CurNode)
                  ' SameGeometry is True when both contexts belong to the same panel, including
                  ' two different geometries of that panel, not only when they share a geometry
                  ' object.
                  Dim SameGeometry As Boolean = (HeadGeometry Is CurGeometry)
                  ' A pair is linked when both panels were found, AreMirrorable accepts the two
                  ' kinds, the panels are the same or adjacent, and at least one node object
                  ' appears in both contexts' AllNodes. AndAlso stops at the first failing test,
                  ' so the node comparison runs only for pairs that pass the cheaper checks.
                  If HeadGeometry IsNot Nothing AndAlso CurGeometry IsNot Nothing _
                        AndAlso AreMirrorable(HeadNode, CurNode, SameGeometry) _
                        AndAlso (SameGeometry OrElse AreAdjacent(HeadGeometry, CurGeometry)) _
                        AndAlso ShareGhostNodes(HeadNode, CurNode) Then

                     HeadNode.LinkBothWays(CurNode)
                  End If
               Next
            Next

            ' 最终输出前读非法值，让输出解析的时候明确知道谁是幽灵节点，谁不是幽灵节点
            TowerDesigner = New AliasResolver(_ghostContexts)
         End If
      End Sub

      ''' <summary>
      ''' Creates the context for one geometry, appends it, and returns it so the caller can mark
      ''' mirrors. The index passed is the count before the add, which equals the item's position in
      ''' _ghostContexts; for example, the fourth context created receives 3.
      ''' </summary>
      Private Function AddGhostContext(ByVal contextKey As String,
                                       ByVal kind As GhostNodeOutputContextKind,
                                       ByVal geometry As Object,
                                       ByVal basicNodes As List(Of Pat_Node),
                                       ByVal allNodes As List(Of Pat_Node),
                                       ByVal nodeDictionary As Dictionary(Of String, String),
                                       Optional ByVal level As Integer = 3) As ContextItem

         Dim cGHN As New ContextItem(contextKey, kind, geometry, basicNodes, allNodes, nodeDictionary, level, _ghostContexts.Count)
         _ghostContexts.Add(cGHN)
         Return cGHN
      End Function

      ' 增加参考节点指针，以便于后面的节点重编号
      Private Shared Sub SetMirrorSuffix(ByVal mirrorContext As ContextItem, ByVal representative As ContextItem, suffix As String)

         ' ApplySymmetry later finds this context through its representative and merges the suffix
         ' into the symmetry of the representative's promoted node.
         mirrorContext.RepresentativeContext = representative
         mirrorContext.MirrorSuffix = suffix

      End Sub

      ''' <summary>
      ''' Decides from context kinds alone whether two contexts may be linked. Across different
      ''' panels, only two body contexts qualify. Within one panel, a body pairs with any kind
      ''' except the four IP arms, and two non-body contexts pair only when one is an arm and the
      ''' other is the IP arm on the same side. For example, LeftArm with LeftIPArm gives True,
      ''' while LeftIP with LeftArm, or LeftArm with RightIPArm, gives False.
      ''' </summary>
      Private Shared Function AreMirrorable(ByVal first As ContextItem,
                                            ByVal second As ContextItem,
                                            ByVal sameGeometry As Boolean) As Boolean
         If first Is Nothing OrElse second Is Nothing Then
            Return False
         End If

         If Not sameGeometry Then
            Return first.Kind = GhostNodeOutputContextKind.Body _
            AndAlso second.Kind = GhostNodeOutputContextKind.Body
         End If

         If first.Kind = GhostNodeOutputContextKind.Body OrElse second.Kind = GhostNodeOutputContextKind.Body Then
            Dim cNonBodyKind As GhostNodeOutputContextKind =
                  If(first.Kind = GhostNodeOutputContextKind.Body, second.Kind, first.Kind)
            Return cNonBodyKind <> GhostNodeOutputContextKind.LeftIPArm AndAlso
                   cNonBodyKind <> GhostNodeOutputContextKind.RightIPArm AndAlso
                   cNonBodyKind <> GhostNodeOutputContextKind.BackIPArm AndAlso
                   cNonBodyKind <> GhostNodeOutputContextKind.FrontIPArm
         End If

         Dim cLeftKind As GhostNodeOutputContextKind = first.Kind
         Dim cRightKind As GhostNodeOutputContextKind = second.Kind
         ' In each of these conditions AndAlso binds tighter than OrElse, so each one accepts the
         ' two kinds in either order.
         If cLeftKind = GhostNodeOutputContextKind.LeftArm AndAlso cRightKind = GhostNodeOutputContextKind.LeftIPArm OrElse
            cRightKind = GhostNodeOutputContextKind.LeftArm AndAlso cLeftKind = GhostNodeOutputContextKind.LeftIPArm Then
            Return True
         End If

         If cLeftKind = GhostNodeOutputContextKind.RightArm AndAlso cRightKind = GhostNodeOutputContextKind.RightIPArm OrElse
            cRightKind = GhostNodeOutputContextKind.RightArm AndAlso cLeftKind = GhostNodeOutputContextKind.RightIPArm Then
            Return True
         End If

         If cLeftKind = GhostNodeOutputContextKind.BackArm AndAlso cRightKind = GhostNodeOutputContextKind.BackIPArm OrElse
            cRightKind = GhostNodeOutputContextKind.BackArm AndAlso cLeftKind = GhostNodeOutputContextKind.BackIPArm Then
            Return True
         End If

         Return cLeftKind = GhostNodeOutputContextKind.FrontArm AndAlso cRightKind = GhostNodeOutputContextKind.FrontIPArm OrElse
                cRightKind = GhostNodeOutputContextKind.FrontArm AndAlso cLeftKind = GhostNodeOutputContextKind.FrontIPArm
      End Function

      ''' <summary>
      ''' Tests whether any node object in the first context's AllNodes also appears in the
      ''' second's, using Contains with default equality. The cost grows with the product of the two
      ''' list sizes.
      ''' </summary>
      Private Shared Function ShareGhostNodes(ByVal first As ContextItem,
                                              ByVal second As ContextItem) As Boolean
         If first Is Nothing OrElse second Is Nothing Then
            Return False
         End If

         Return first.AllNodes.Any(Function(ByVal node As Pat_Node) second.AllNodes.Contains(node))
      End Function

      ''' <summary>
      ''' Maps a context back to the panel that owns its geometry, comparing by reference against
      ''' the panel and each of its ten sub-geometries. The first panel in slope order wins, and
      ''' Nothing is returned when none matches, which makes the linking test skip the pair.
      ''' </summary>
      Private Function FindPanelOf(ByVal context As ContextItem) As Panel
         If context Is Nothing Then
            Return Nothing
         End If

         For Each cSlope As Slope In _slopes
            For Each cPanel As Panel In cSlope.panels
               If context.Geometry Is cPanel OrElse
                  context.Geometry Is cPanel.LeftIP OrElse
                  context.Geometry Is cPanel.RightIP OrElse
                  context.Geometry Is cPanel.LeftArm OrElse
                  context.Geometry Is cPanel.RightArm OrElse
                  context.Geometry Is cPanel.BackArm OrElse
                  context.Geometry Is cPanel.FrontArm OrElse
                  context.Geometry Is cPanel.LeftIP_Arm OrElse
                  context.Geometry Is cPanel.RightIP_Arm OrElse
                  context.Geometry Is cPanel.BackIP_Arm OrElse
                  context.Geometry Is cPanel.FrontIP_Arm Then
                  Return cPanel
               End If
            Next
         Next

         Return Nothing
      End Function

      ''' <summary>
      ''' Panels on the same slope are adjacent only when their indices differ by 1. Panels on
      ''' different slopes count as adjacent whenever the slope indices differ by 1, whatever their
      ''' positions: slope 0 panel 5 with slope 1 panel 0 qualifies, and so does slope 0 panel 0
      ''' with slope 1 panel 7. If either panel is not found, the result is False.
      ''' </summary>
      Private Function AreAdjacent(ByVal first As Panel,
                                   ByVal second As Panel) As Boolean
         Dim cSlopeIndex1 As Integer
         Dim cPanelIndex1 As Integer
         Dim cSlopeIndex2 As Integer
         Dim cPanelIndex2 As Integer
         Return LocatePanel(first, cSlopeIndex1, cPanelIndex1) AndAlso LocatePanel(second, cSlopeIndex2, cPanelIndex2) AndAlso
                If(cSlopeIndex1 = cSlopeIndex2, Math.Abs(cPanelIndex1 - cPanelIndex2) = 1, Math.Abs(cSlopeIndex1 - cSlopeIndex2) = 1)
      End Function

      Private Function LocatePanel(ByVal target As Panel,
                                   ByRef slopeIndex As Integer,
                                   ByRef panelIndex As Integer) As Boolean
         ' Both outputs stay -1 when the target is not found by reference in any slope.
         slopeIndex = -1
         panelIndex = -1
         For iSlope As Integer = 0 To _slopes.Count - 1
            For iPanel As Integer = 0 To _slopes(iSlope).panels.Count - 1
               If _slopes(iSlope).panels(iPanel) Is target Then
                  slopeIndex = iSlope
                  panelIndex = iPanel
                  Return True
               End If
            Next
         Next
         Return False
      End Function


      ''' <summary>
      ''' Writes promoted ghost nodes using the resolver built by BuildGhostGraph, so that method
      ''' must have run with ghosts found, and NodeCoordSheet must be set. row is the next free row
      ''' on NodeCoordSheet and advances by one only for each newly appended node.
      ''' </summary>
      Private Sub PromoteNodes(ByRef row As Integer)

         If TowerDesigner Is Nothing Then Return

         ' ResolveAliases is called once per PromoteNodes call, before Promotions is enumerated.
         TowerDesigner.ResolveAliases()
         _promotionCounter = 1
         Dim cPromotion As PromotionEntry
         Dim cHeadNode As Pat_Node
         For Each cPromotion In TowerDesigner.Promotions
            cHeadNode = cPromotion.Node

            ' The head node's name, passed through AliasResolver.StripSuffix, is the key later
            ' written into the context's NodeDictionary.
            Dim cHeadNodeKey As String = AliasResolver.StripSuffix(cHeadNode.Name)
            ' Starting values for the first name and the full-name text; in the existing-row
            ' branch, they go to AssignPartNodeNames and CreateToken after TryGetNodeLocation.
            Dim cFirstPLSNodeName As String = StringTable.GetText0()
            Dim cFirstFullPLSName As String = StringTable.GetText2()
            Dim cRowDefinedWorksheet As IXLRow = Nothing
            ' When TryGetNodeLocation returns True, the node already has a row and only that row's
            ' second cell is rewritten; otherwise a new name is made and a new row is appended.
            If TryGetNodeLocation(cPromotion.Context, cHeadNode, cFirstPLSNodeName, cFirstFullPLSName, cRowDefinedWorksheet) Then
               ' Symmetry is merged from the mirror contexts before the second cell is rewritten,
               ' so the written value includes their suffixes.
               ApplySymmetry(cPromotion.Context, cHeadNode)
               ' 输出m-MasterNodes节点共用同一行的pls_name名称
               cRowDefinedWorksheet.Cell(2).Value = ResolveNodeName(cRowDefinedWorksheet.Cell(2).GetString(), cHeadNode.Symmetry)

               AssignPartNodeNames(cPromotion.Context, cHeadNode, cFirstPLSNodeName, cFirstFullPLSName)
               TowerDesigner.CreateToken(cFirstPLSNodeName, cHeadNode.FullPLSName)
               ' In both branches, the context's dictionary maps the stripped name to the chosen
               ' first name, overwriting any earlier value for that key.
               cPromotion.Context.NodeDictionary(cHeadNodeKey) = cFirstPLSNodeName
            Else
               ' New names are a fixed prefix text followed by the counter, so the first new node
               ' gets the prefix and 1, and the next gets the prefix and 2.
               cFirstPLSNodeName = StringTable.GetText7() & _promotionCounter
               _promotionCounter += 1
               cHeadNode.PLSName = cFirstPLSNodeName
               cHeadNode.FullPLSName = cFirstPLSNodeName & StringTable.GetText2()

               ' As in the other branch, symmetry is merged before it is written to the new row's
               ' second column.
               ApplySymmetry(cPromotion.Context, cHeadNode)
               AssignPartNodeNames(cPromotion.Context, cHeadNode, cFirstPLSNodeName, StringTable.GetText2())
               TowerDesigner.CreateToken(cFirstPLSNodeName, cHeadNode.FullPLSName)
               cPromotion.Context.NodeDictionary(cHeadNodeKey) = cFirstPLSNodeName
               Dim cWorksheet As IXLWorksheet = NodeCoordSheet
               cWorksheet.Cell(row, 1).Value = cFirstPLSNodeName
               cWorksheet.Cell(row, 2).Value = cHeadNode.Symmetry
               ' Coordinates are written as -y, x, z: a node at x 2, y 5, z 10 gives -5, 2 and 10
               ' in columns 3 to 5. VB names are case-insensitive, so x, y and z here are the same
               ' members read as X, Y and Z elsewhere.
               cWorksheet.Cell(row, 3).Value = -cHeadNode.y
               cWorksheet.Cell(row, 4).Value = cHeadNode.x
               cWorksheet.Cell(row, 5).Value = cHeadNode.z

               ' Columns 6 through 11 all receive the same fixed text.
               For col As Integer = 6 To 11
                  cWorksheet.Cell(row, col).Value = StringTable.GetText33()
               Next col
               ' Advancing the ByRef row lets the caller continue writing after the appended rows.
               row += 1

            End If
         Next

      End Sub

      ''' <summary>
      ''' Merges into the node's symmetry the suffix of every context that names this context as its
      ''' representative, one at a time in list order.
      ''' </summary>
      Private Sub ApplySymmetry(ByVal context As ContextItem, ByVal node As Pat_Node)

         ' The query is deferred; it scans all of _ghostContexts when the loop starts, once for
         ' each promoted node.
         Dim CnRepresentativeNodes = From RNodes In _ghostContexts
                                     Where RNodes.RepresentativeContext Is context
         For Each cGHN As ContextItem In CnRepresentativeNodes
            node.Symmetry = CombineSymmetry(node.Symmetry, cGHN.MirrorSuffix)
         Next

      End Sub

      ''' <summary>
      ''' Adds one suffix to a symmetry text and returns one of four fixed texts.
      ''' </summary>
      Private Shared Function CombineSymmetry(ByVal symmetry As String,
                                              ByVal suffix As String) As String
         ' The existing symmetry is searched for each of the two suffix texts; a Nothing symmetry
         ' is first replaced by a fixed text.
         Dim cLeft As Boolean = (If(symmetry, StringTable.GetText0())).Contains(StringTable.GetText12())
         Dim cRight As Boolean = (If(symmetry, StringTable.GetText0())).Contains(StringTable.GetText13())

         If suffix = StringTable.GetText12() Then
            cLeft = True
         End If

         If suffix = StringTable.GetText13() Then
            cRight = True
         End If

         ' The two flags select the result. Flags are only ever set, never cleared, so calling
         ' again with the same suffix gives the same result, and applying one suffix after the
         ' other gives the combined value in either order.
         If cLeft AndAlso cRight Then
            Return StringTable.GetText34()
         ElseIf cLeft Then
            Return StringTable.GetText35()
         ElseIf cRight Then
            Return StringTable.GetText36()
         Else
            Return StringTable.GetText37()
         End If
      End Function

#End Region

   End Class
End Namespace
