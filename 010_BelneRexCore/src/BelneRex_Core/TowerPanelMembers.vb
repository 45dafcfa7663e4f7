Imports ClosedXML.Excel
Imports ExternalApp
Imports AlreTor
Imports DecimalPoints
Imports Resources

Namespace BelneRex_Core
    Partial Public Class Tower

        ''' <summary>
        ''' Writes every member row of the tower to the wire sheet: for each slope and panel, first
        ''' the body members, then the left and right insulator panels, the left, right, back and
        ''' front cross-arms, and the left, right, back and front insulator arms, always in that
        ''' order. Rows go through a buffer that is flushed once at the end. As a side effect,
        ''' sub-member names, some node names, symmetry codes, multiplication factors and a few
        ''' panel node fields are written back onto the model. Rows of extension-leg members are
        ''' queued for angle assignment, which runs after the flush.
        ''' </summary>
        Private Sub ExportPanelMembers()
            ' Starts as Nothing, and that Nothing is the value the constructor on the next line
            ' receives, because the variable is read as the argument before it is reassigned.
            Dim angleAssigner As AngleMemberAssigner = Nothing
            ' From here on the variable holds the new assigner. Every later use in this method
            ' goes through this one instance, up to the deferred AssignAngleMembers call that runs
            ' after the flush.
            angleAssigner = New AngleMemberAssigner(angleAssigner)
            ' Owner is set once, before any angle entry exists, and is not changed again in this
            ' method. The assigner therefore has this tower as its owner when AssignAngleMembers
            ' runs at the end.
            angleAssigner.Owner = Me
            ' The start message goes to the same logger category that the Catch block uses for its
            ' debug message, so the start of the export and any failure report appear under one
            ' source.
            LoggerHelper.CreateLogger(StringTable.GetText52()).Information(StringTable.CachedText410())
            ' Clears contents and formats of the whole sheet, so rows from an earlier, longer
            ' export cannot survive below the new last row.
            _wireSheet.Cells().Clear(XLClearOptions.All)
            ' Column 28 holds only the on-ground flag written for body rows and stays hidden.
            _wireSheet.Column(28).Hide()
            ' Timed from here so the summary logged after the loops covers building the rows but
            ' not the flush.
            Dim watch As Stopwatch = Stopwatch.StartNew()
            ' The buffer is sized to 28 columns so the hidden flag column fits. Every GetCell call
            ' below uses 1-based sheet rows and columns.
            Dim buffer As New SheetBuffer(_wireSheet, 1, 1, 28, False)
            ' A new list for each export. Each entry pairs a sheet row number with the extension
            ' data it belongs to, so these row numbers must match the rows the buffer writes.
            angleAssigner.AngleEntries = New List(Of Tuple(Of Integer, ExtensionData))
            ' Declared outside the Try so the Catch can log which slope and panel was being
            ' exported when the failure happened.
            Dim iSlope As Integer, iPanel As Integer
            ' The Try begins only after the sheet has been cleared, the flag column hidden and the
            ' buffer created. A failure in those setup steps therefore propagates without the
            ' slope and panel debug message that the Catch writes.
            Try
                ' These four counters live for the whole export across all slopes and panels, so
                ' numbering of non-extension body members carries on from one slope to the next
                ' instead of restarting. memberCounts is keyed by member name formula and used for
                ' divided members. The three group counters are keyed by group name formula, one
                ' for each member direction.
                Dim memberCounts As New Dictionary(Of String, Integer)
                ' Counter for undivided body members of the first tested direction on
                ' non-extension panels. A Dictionary built without a comparer compares keys with
                ' ordinal equality, so two group formulas that differ only in letter case are
                ' numbered separately.
                Dim groupCounts1 As New Dictionary(Of String, Integer)
                ' Second-direction counter. A group formula that has reached 3 in groupCounts1 can
                ' still be at 1 here, because the three dictionaries never read each other.
                Dim groupCounts2 As New Dictionary(Of String, Integer)
                ' Third-direction counter. A member whose direction matches none of the three
                ' tests touches no dictionary at all, so it never shifts the numbering of the
                ' members that do.
                Dim groupCounts3 As New Dictionary(Of String, Integer)
                ' row starts at 1 and goes up by one for each sub-member written in any part, so
                ' it always points at the next empty sheet row.
                Dim iMember, row, classRow As Integer
                ' startName and endName are assigned for every row before columns 5 and 6 are
                ' written, so no name leaks from one row into the next. countText is used only by
                ' the body branch, where it carries the current count as text into both name
                ' suffixes.
                Dim startName, endName, countText As String
                ' Both are output slots filled by SplitFirstToken. They are reused by every node
                ' lookup and hold valid data only right after the call that filled them.
                Dim nodeSuffix As String = StringTable.GetText0()
                ' Both start at GetText0, but every read of nodeKey or nodeSuffix follows a
                ' SplitFirstToken call on the same end. The starting value is therefore never the
                ' one used in a dictionary lookup or a suffix test.
                Dim nodeKey As String = StringTable.GetText0()
                ' The first row written is sheet row 1, so this method writes no header row. Every
                ' row number handed to the angle assigner counts from this start, and the buffer
                ' was created with the same first row.
                row = 1
                ' Holds either Nothing or a panel taken from ExportOptions.ExtensionPanels. Only
                ' the body-member loop reads it. The insulator and arm parts of the same panel
                ' always draw fresh numbers from their own counters.
                Dim templatePanel As Panel
                ' All three are filled only after every slope is done. They are read from the
                ' buffer and passed to both the summary log and the logged flush step.
                Dim rowCount, nonBlankCount, formulaCount As Integer
                ' Set once per body row and read twice: it is written into the flag column and it
                ' decides whether the row is queued for angle assignment.
                Dim isOnGround As Boolean
                ' Slopes with an index of SlopeCount or more are treated as extension slopes
                ' throughout this loop.
                For iSlope = 0 To _slopes.Count - 1
                    ' A slope with an empty panel list runs this loop zero times, so it gets no
                    ' template search and no rows. Inside the loop at least one panel exists,
                    ' which is what makes the later read of panels(0) valid.
                    For iPanel = 0 To _slopes(iSlope).panels.Count - 1
                        ' Reset for each panel so a template found for one panel never carries
                        ' over to the next.
                        templatePanel = Nothing
                        ' Declared without an initializer inside the panel loop. A Visual Basic
                        ' local declared this way keeps its value from one loop iteration to the
                        ' next, which is why it is set explicitly before the arm parts use it.
                        Dim symmetry As String
                        ' This local also keeps its value between panel iterations, so a list
                        ' found for one panel would still be here for the next. It is cleared
                        ' right before each lookup for that reason.
                        Dim storedPanels As List(Of Panel)
                        ' Only extension slopes whose first panel has the extension panel type
                        ' look for a template. The test reads panels(0), not the current panel.
                        ' panels(0) always exists because we are inside the panel loop. AndAlso
                        ' keeps the cast from running on body slopes, and a panel that is not a
                        ' PanelsInfo would fail the DirectCast.
                        If iSlope >= SlopeCount AndAlso DirectCast(_slopes(iSlope).panels(0), PanelsInfo).PanelType = StringTable.GetText319() Then
                            ' The reset comes before TryGetValue, so a lookup that fails for this
                            ' panel cannot leave the list found for a previous panel in the
                            ' variable.
                            storedPanels = Nothing
                            ' Searches panels stored under this slope name by earlier passes (see
                            ' the bookkeeping at the end of the panel loop) in the order they were
                            ' added. The first equal panel becomes the template, so an identical
                            ' extension panel reuses the existing names instead of drawing new
                            ' numbers.
                            If ExportOptions.ExtensionPanels.TryGetValue(_slopes(iSlope).slopeName, storedPanels) Then
                                ' Stored panels are tried in the order they were added. When two
                                ' stored panels are both equal to the current one, the earlier one
                                ' is always chosen and the later one is never used as a template.
                                For iStored As Integer = 0 To storedPanels.Count - 1
                                    ' Only this equality decides the template; the panel index
                                    ' plays no part. For example, panel 3 of a slope can take its
                                    ' names from a stored panel that was panel 0 of an earlier
                                    ' slope with the same slope name.
                                    If PanelComparer.ArePanelsEqual(storedPanels(iStored), _slopes(iSlope).panels(iPanel)) Then
                                        ' The stored panel is kept by reference. The names copied
                                        ' from it are the ones its sub-members held after its own
                                        ' export, because each export writes the generated names
                                        ' back onto the model.
                                        templatePanel = storedPanels(iStored)
                                        ' Stops at the first equal panel. Without Exit For the
                                        ' loop would go on, and the last equal panel in the list
                                        ' would end up as the template.
                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                        'Body members
                        For iMember = 0 To _slopes(iSlope).panels(iPanel).Members.Count - 1
                            ' A member for which HasBoundaryNodeIn returns true against the
                            ' panel's basic nodes is left out completely: it gets no row and
                            ' changes no counter.
                            If Not HasBoundaryNodeIn(_slopes(iSlope).panels(iPanel).BasicNodes, _slopes(iSlope).panels(iPanel).Members(iMember)) Then
                                ' Every member property read or written below with a leading dot
                                ' refers to this member of the current panel. The sub-member names
                                ' assigned inside the block are the ones that stay on the model
                                ' after the export.
                                With _slopes(iSlope).panels(iPanel).Members(iMember)
                                    ' The exclusion test comes before any counting, so an excluded
                                    ' member takes no number. And evaluates both operands.
                                    If ExportOptions.SkipExcludedClass And .MClass = StringTable.GetText363() Then Continue For
                                    ' One row per sub-member. A member with zero divisions writes
                                    ' nothing and takes no number.
                                    For iSub As Integer = 0 To .Divisions - 1
                                        ' A template copies both names by index. This relies on
                                        ' the template panel having the same members in the same
                                        ' order, each with at least as many sub-members. No
                                        ' counter moves in this case, so later non-template
                                        ' members continue from where the counters stood.
                                        If templatePanel IsNot Nothing Then
                                            ' The name formula is copied exactly as the template
                                            ' holds it, including any count suffix. A template
                                            ' sub-member that was numbered 2 therefore gives this
                                            ' sub-member the number 2 as well, without consulting
                                            ' any counter.
                                            .SubMembers(iSub).MNameFormula = templatePanel.Members(iMember).SubMembers(iSub).MNameFormula
                                            ' Name is copied in a separate step from MNameFormula.
                                            ' The two stay exactly as consistent with each other
                                            ' as they were on the template sub-member.
                                            .SubMembers(iSub).Name = templatePanel.Members(iMember).SubMembers(iSub).Name
                                        ' Undivided members are numbered per group within their
                                        ' direction. A member whose direction matches none of the
                                        ' three values tested below keeps the sub-member names it
                                        ' already had.
                                        ElseIf .Divisions = 1 Then
                                            ' The direction is compared as text against three
                                            ' StringTable values in turn. The first match decides
                                            ' which pair of counters (local or ExportOptions) is
                                            ' used, and a member matching none of them takes no
                                            ' number at all.
                                            If .MemDirection = StringTable.GetText37() Then
                                                ' Extension panels count in the ExportOptions
                                                ' dictionaries instead of the local ones. This
                                                ' method never resets those, so their numbering
                                                ' carries across slopes and across anything else
                                                ' that uses the same ExportOptions.
                                                If DirectCast(_slopes(iSlope).panels(iPanel), PanelsInfo).PanelType = StringTable.GetText319() Then
                                                    ' The first member of a group always starts at 1.
                                                    ' Each later member adds one, except a member whose
                                                    ' creation type equals CachedText377, which reuses
                                                    ' the current number.
                                                    If ExportOptions.ExtensionGroupCounts1.ContainsKey(.GroupNameFormula) Then
                                                        ' Compared only when the group formula is already
                                                        ' known. A first member whose creation type is
                                                        ' CachedText377 still creates the entry in the Else
                                                        ' branch and starts at 1 like any other member.
                                                        If .CreationType <> StringTable.CachedText377() Then
                                                            ' The entry already exists here, so the stored count
                                                            ' for this group formula goes up by one. Counts
                                                            ' never go down during an export, so a later member
                                                            ' of the group always gets at least the number of
                                                            ' the one before.
                                                            ExportOptions.ExtensionGroupCounts1(.GroupNameFormula) += 1
                                                        End If
                                                    Else
                                                        ' First sight of this group formula in the extension
                                                        ' counters. Whatever the member's creation type, the
                                                        ' count starts at 1, so the first member keeps the
                                                        ' bare name.
                                                        ExportOptions.ExtensionGroupCounts1(.GroupNameFormula) = 1
                                                    End If
                                                    ' Read after the update, so the member's own number
                                                    ' is used and never the count from before it. CStr
                                                    ' of an Integer gives plain digits such as 2 or 12,
                                                    ' and those digits go into the names.
                                                    countText = CStr(ExportOptions.ExtensionGroupCounts1(.GroupNameFormula))
                                                Else
                                                    ' Non-extension path: the same rule is applied
                                                    ' against the local dictionary. Because this
                                                    ' dictionary is created for each call, body
                                                    ' numbering starts again at 1 on every export,
                                                    ' unlike the extension counters.
                                                    If groupCounts1.ContainsKey(.GroupNameFormula) Then
                                                        If .CreationType <> StringTable.CachedText377() Then
                                                            groupCounts1(.GroupNameFormula) += 1
                                                        End If
                                                    Else
                                                        ' Assigning through the indexer of a Dictionary adds
                                                        ' the key when it is missing, so no separate Add
                                                        ' call is needed to create the first entry.
                                                        groupCounts1(.GroupNameFormula) = 1
                                                    End If
                                                    ' Same conversion as on the extension path. From
                                                    ' here on both paths feed one shared suffix-building
                                                    ' step through countText.
                                                    countText = CStr(groupCounts1(.GroupNameFormula))
                                                End If
                                                ' A count of 1 leaves both names bare. Any higher
                                                ' count is appended between the suffix pieces.
                                                ' Example: three members of one group get counts 1,
                                                ' 2 and 3. The first keeps MNameFormula. The second
                                                ' gets MNameFormula & CachedText411 & "2" &
                                                ' CachedText380 and Name & CachedText412 & "2". If
                                                ' the second had creation type CachedText377, it
                                                ' would stay at 1 and share the bare name, and the
                                                ' third would get 2.
                                                .SubMembers(iSub).MNameFormula = .MNameFormula & If(CDbl(countText) = 1, StringTable.GetText0(), StringTable.CachedText411() & countText & StringTable.CachedText380())
                                                ' CDbl turns the count text back into a number for
                                                ' the test. countText came from CStr of an integer,
                                                ' so a count of 1 is the only value that leaves Name
                                                ' unchanged, and any other count adds CachedText412
                                                ' and the digits.
                                                .SubMembers(iSub).Name = .Name & If(CDbl(countText) = 1, StringTable.GetText0(), StringTable.CachedText412() & countText)
                                            ' Same rule with its own counters, so a group name
                                            ' already used in the first direction starts again at
                                            ' 1 here.
                                            ElseIf .MemDirection = StringTable.CachedText381() Then
                                                ' The panel type is read again for each direction
                                                ' from the current panel. This differs from the
                                                ' template test at the top of the panel loop, which
                                                ' reads the type of panels(0).
                                                If DirectCast(_slopes(iSlope).panels(iPanel), PanelsInfo).PanelType = StringTable.GetText319() Then
                                                    If ExportOptions.ExtensionGroupCounts2.ContainsKey(.GroupNameFormula) Then
                                                        If .CreationType <> StringTable.CachedText377() Then
                                                            ExportOptions.ExtensionGroupCounts2(.GroupNameFormula) += 1
                                                        End If
                                                    Else
                                                        ExportOptions.ExtensionGroupCounts2(.GroupNameFormula) = 1
                                                    End If
                                                    ' Taken after the increment, so the number belongs
                                                    ' to this member. A member with creation type
                                                    ' CachedText377 reads the unchanged count and shares
                                                    ' the number of the member before it.
                                                    countText = CStr(ExportOptions.ExtensionGroupCounts2(.GroupNameFormula))
                                                Else
                                                    If groupCounts2.ContainsKey(.GroupNameFormula) Then
                                                        If .CreationType <> StringTable.CachedText377() Then
                                                            groupCounts2(.GroupNameFormula) += 1
                                                        End If
                                                    Else
                                                        ' A group formula seen for the first time in the
                                                        ' second direction starts at 1 here, even if the
                                                        ' same formula already has a higher count in the
                                                        ' first-direction dictionary.
                                                        groupCounts2(.GroupNameFormula) = 1
                                                    End If
                                                    countText = CStr(groupCounts2(.GroupNameFormula))
                                                End If
                                                ' The suffix format is the same as for the first
                                                ' direction. Two members in different directions
                                                ' with the same group formula can therefore both get
                                                ' the bare name, since each starts at count 1 in its
                                                ' own dictionary.
                                                .SubMembers(iSub).MNameFormula = .MNameFormula & If(CDbl(countText) = 1, StringTable.GetText0(), StringTable.CachedText411() & countText & StringTable.CachedText380())
                                                .SubMembers(iSub).Name = .Name & If(CDbl(countText) = 1, StringTable.GetText0(), StringTable.CachedText412() & countText)
                                            ' Third direction, again with separate counters.
                                            ElseIf .MemDirection = StringTable.CachedText383() Then
                                                ' Third direction, extension path:
                                                ' ExtensionGroupCounts3 is shared with every other
                                                ' user of ExportOptions, just like the first two
                                                ' extension counters.
                                                If DirectCast(_slopes(iSlope).panels(iPanel), PanelsInfo).PanelType = StringTable.GetText319() Then
                                                    If ExportOptions.ExtensionGroupCounts3.ContainsKey(.GroupNameFormula) Then
                                                        If .CreationType <> StringTable.CachedText377() Then
                                                            ExportOptions.ExtensionGroupCounts3(.GroupNameFormula) += 1
                                                        End If
                                                    Else
                                                        ExportOptions.ExtensionGroupCounts3(.GroupNameFormula) = 1
                                                    End If
                                                    ' Converted right after the update, as in the other
                                                    ' two directions, so the name below carries this
                                                    ' member's own number.
                                                    countText = CStr(ExportOptions.ExtensionGroupCounts3(.GroupNameFormula))
                                                Else
                                                    If groupCounts3.ContainsKey(.GroupNameFormula) Then
                                                        If .CreationType <> StringTable.CachedText377() Then
                                                            groupCounts3(.GroupNameFormula) += 1
                                                        End If
                                                    Else
                                                        groupCounts3(.GroupNameFormula) = 1
                                                    End If
                                                    ' Local third-direction count. Like the other local
                                                    ' counters, it is discarded when the method ends.
                                                    countText = CStr(groupCounts3(.GroupNameFormula))
                                                End If
                                                ' The same bare-at-1 rule as the other directions.
                                                ' For example, counts 1 and 2 give MNameFormula
                                                ' unchanged for the first member and MNameFormula
                                                ' with CachedText411, 2 and CachedText380 for the
                                                ' second.
                                                .SubMembers(iSub).MNameFormula = .MNameFormula & If(CDbl(countText) = 1, StringTable.GetText0(), StringTable.CachedText411() & countText & StringTable.CachedText380())
                                                .SubMembers(iSub).Name = .Name & If(CDbl(countText) = 1, StringTable.GetText0(), StringTable.CachedText412() & countText)
                                            End If
                                        Else
                                            ' Divided members are counted per member name formula
                                            ' rather than per group, and every sub-member takes a
                                            ' number. A member with three divisions uses 1, 2 and
                                            ' 3, and the next divided member with the same name
                                            ' formula continues at 4. Creation type plays no part
                                            ' here.
                                            If DirectCast(_slopes(iSlope).panels(iPanel), PanelsInfo).PanelType = StringTable.GetText319() Then
                                                ' Keyed by the member's name formula, not its group.
                                                ' Two divided members of different groups that share
                                                ' a name formula therefore draw from one sequence.
                                                If ExportOptions.ExtensionMemberCounts.ContainsKey(.MNameFormula) Then
                                                    ' Here creation type is not tested, so every
                                                    ' sub-member adds one. A member with Divisions 4
                                                    ' always moves this count forward by exactly 4.
                                                    ExportOptions.ExtensionMemberCounts(.MNameFormula) += 1
                                                Else
                                                    ' The first sub-member of the first divided member
                                                    ' with this name formula gets 1. Unlike undivided
                                                    ' members, that 1 still appears in the name.
                                                    ExportOptions.ExtensionMemberCounts(.MNameFormula) = 1
                                                End If
                                                ' The number is read right after the update, so
                                                ' sub-member iSub gets the value just reached. For
                                                ' example, the first sub-member of a three-division
                                                ' member reads 1, and the next two read 2 and 3.
                                                countText = CStr(ExportOptions.ExtensionMemberCounts(.MNameFormula))
                                            Else
                                                If memberCounts.ContainsKey(.MNameFormula) Then
                                                    ' Local path for divided members of non-extension
                                                    ' panels. Numbering continues across every slope and
                                                    ' panel of this export, because memberCounts is
                                                    ' created once before the loops.
                                                    memberCounts(.MNameFormula) += 1
                                                Else
                                                    ' A new name formula enters the local counter at 1.
                                                    ' Only the entry for this formula is created; other
                                                    ' formulas keep their own counts.
                                                    memberCounts(.MNameFormula) = 1
                                                End If
                                                ' Converted to text for the suffix just below, which
                                                ' always appends the number, whatever it is.
                                                countText = CStr(memberCounts(.MNameFormula))
                                            End If
                                            ' Unlike undivided members, the number is always
                                            ' appended, even when it is 1.
                                            .SubMembers(iSub).MNameFormula = .MNameFormula & StringTable.CachedText411() & countText & StringTable.CachedText380()
                                            ' Name gets the number after CachedText412 with
                                            ' nothing after it, even at count 1. A two-division
                                            ' member with a fresh name formula therefore gets Name
                                            ' & CachedText412 & 1 and Name & CachedText412 & 2.
                                            .SubMembers(iSub).Name = .Name & StringTable.CachedText412() & countText
                                        End If
                                        ' Column 1 gets the numbered name formula and column 2 the
                                        ' group formula. Both are written as formulas, not values.
                                        buffer.GetCell(row, 1).FormulaA1 = .SubMembers(iSub).MNameFormula
                                        ' Every sub-member of one member writes the same group
                                        ' formula. The numbering suffix changes only the name
                                        ' column, never this one.
                                        buffer.GetCell(row, 2).FormulaA1 = .GroupNameFormula
                                        ' Every row of this panel, including its insulator and arm
                                        ' parts below, carries the panel's section number.
                                        buffer.GetCell(row, 3).Value = _slopes(iSlope).panels(iPanel).SectionNum
                                        ' The member's Symmetry is written as it stands. Body
                                        ' members get no symmetry rewrite here, unlike the
                                        ' insulator and arm parts with SameIP, SameArm or
                                        ' SameIP_Arm.
                                        buffer.GetCell(row, 4).Value = .Symmetry
                                        ' ResolvePlsName turns the panel-local node name into the
                                        ' sheet name. When the node is one of the two names
                                        ' compared below, the resolved name is also stored on the
                                        ' panel as Node1P or Node2P, and each later match
                                        ' overwrites it.
                                        startName = ResolvePlsName(_slopes(iSlope), _slopes(iSlope).panels(iPanel), .SubMembers(iSub).StartNode.Name, iPanel)
                                        ' The raw local node name is tested, not the resolved one.
                                        ' Which of Node1P or Node2P gets updated therefore depends
                                        ' only on the panel-local name.
                                        If .SubMembers(iSub).StartNode.Name = StringTable.GetText188() Then
                                            ' After the body loop, Node1P holds the resolved name
                                            ' from the last body row of this panel that touched
                                            ' GetText188, whether at its start or its end.
                                            _slopes(iSlope).panels(iPanel).Node1P = startName
                                        ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText189() Then
                                            ' Node2P follows the same last-write rule for
                                            ' GetText189. A panel with no such ends keeps whatever
                                            ' Node2P held before this export.
                                            _slopes(iSlope).panels(iPanel).Node2P = startName
                                        End If
                                        ' End node handled the same way, after the start node, so
                                        ' an end match overwrites a start match in the same row.
                                        endName = ResolvePlsName(_slopes(iSlope), _slopes(iSlope).panels(iPanel), .SubMembers(iSub).EndNode.Name, iPanel)
                                        If .SubMembers(iSub).EndNode.Name = StringTable.GetText188() Then
                                            ' A row whose start and end are both GetText188 leaves
                                            ' Node1P holding the resolved end name, because this
                                            ' assignment runs after the start assignment.
                                            _slopes(iSlope).panels(iPanel).Node1P = endName
                                        ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText189() Then
                                            _slopes(iSlope).panels(iPanel).Node2P = endName
                                        End If
                                        ' Written as plain values, unlike the formula columns 1
                                        ' and 2. The sheet therefore shows the resolved names
                                        ' exactly as ResolvePlsName returned them.
                                        buffer.GetCell(row, 5).Value = startName
                                        buffer.GetCell(row, 6).Value = endName
                                        ' Rounding to 10 decimals removes floating-point noise.
                                        ' For example, 0.30000000000000004 is written as 0.3.
                                        buffer.GetCell(row, 9).Value = Math.Round(.SubMembers(iSub).Rxfac, 10)
                                        ' The same ten-decimal rounding is applied to each of the
                                        ' three factors, so all three columns hold values of
                                        ' matching precision.
                                        buffer.GetCell(row, 10).Value = Math.Round(.SubMembers(iSub).Ryfac, 10)
                                        ' Rminfac goes to column 11, completing columns 9 to 11.
                                        ' Columns 24 to 27 are never written by this method.
                                        buffer.GetCell(row, 11).Value = Math.Round(.SubMembers(iSub).Rminfac, 10)
                                        ' Column 12 points at the main sheet without a row number.
                                        ' The class-dependent formulas below append classRow
                                        ' instead.
                                        buffer.GetCell(row, 12).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText413()
                                        ' FindRowIndex gives the main sheet row of the member
                                        ' class. Each formula in columns 7, 8 and 13 to 23 ends
                                        ' with that row number, so a class row of 12 makes all of
                                        ' them end in 12.
                                        classRow = FindRowIndex(.MClass)
                                        ' Each of these formulas is built by joining the
                                        ' GetText365 prefix, the main sheet name, a piece specific
                                        ' to the column and the class row. Nothing is added
                                        ' between them, so any separator the formula needs must
                                        ' come from the pieces.
                                        buffer.GetCell(row, 7).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText414() & CStr(classRow)
                                        ' Column 8 uses CachedText415. Columns 7 and 8 sit before
                                        ' the rounded factor columns, while the rest of the class
                                        ' formulas follow them.
                                        buffer.GetCell(row, 8).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText415() & CStr(classRow)
                                        ' Columns 13 to 23 take the consecutive pieces
                                        ' CachedText416 to CachedText426 in order. Moving a column
                                        ' means moving its piece along with it.
                                        buffer.GetCell(row, 13).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText416() & CStr(classRow)
                                        buffer.GetCell(row, 14).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText417() & CStr(classRow)
                                        buffer.GetCell(row, 15).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText418() & CStr(classRow)
                                        buffer.GetCell(row, 16).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText419() & CStr(classRow)
                                        ' Same pattern for column 16. Only the piece differs from
                                        ' one column to the next; prefix, sheet name and class row
                                        ' are shared.
                                        buffer.GetCell(row, 17).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText420() & CStr(classRow)
                                        buffer.GetCell(row, 18).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText421() & CStr(classRow)
                                        buffer.GetCell(row, 19).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText422() & CStr(classRow)
                                        buffer.GetCell(row, 20).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText423() & CStr(classRow)
                                        buffer.GetCell(row, 21).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText424() & CStr(classRow)
                                        buffer.GetCell(row, 22).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText425() & CStr(classRow)
                                        ' Last class formula of a body row. Column 23 pairs with
                                        ' CachedText426, the end of the range used for body
                                        ' members and left and right arms.
                                        buffer.GetCell(row, 23).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText426() & CStr(classRow)
                                        ' Uses exact equality with zero: both ends must be at z =
                                        ' 0 for the member to count as on the ground. The flag is
                                        ' written to the hidden column 28.
                                        isOnGround = .SubMembers(iSub).StartNode.z = 0 And .SubMembers(iSub).EndNode.z = 0
                                        ' Stored as a Boolean cell value. A member with one end at
                                        ' z = 0 and the other above it counts as not on the
                                        ' ground, so it is queued when its slope is an extension
                                        ' slope.
                                        buffer.GetCell(row, 28).Value = isOnGround
                                        ' Only members of extension slopes that are not on the
                                        ' ground are queued for angle assignment, keyed by the row
                                        ' just written and before row moves on.
                                        If iSlope >= SlopeCount AndAlso Not isOnGround Then
                                            ' Declared with an initializer inside the If, so every
                                            ' queued row starts from Nothing. Extension data from
                                            ' an earlier row can never carry over.
                                            Dim extension As ExtensionData = Nothing
                                            ' Family data is indexed by TowerCombID - 1, so the
                                            ' combination ID is 1-based here.
                                            If _slopes(iSlope).TreatAsBodyExtensionOutput Then
                                                ' TreatAsBodyExtensionOutput is tested first. A
                                                ' slope with both flags set therefore takes the
                                                ' family Panel entry and never a leg corner.
                                                extension = GlobalProperties.G_FamilyManagerList(PLSData.TowerCombID - 1).Panel
                                            ElseIf _slopes(iSlope).IsTerminalLegCombination Then
                                                ' For terminal leg combinations, panels 0 to 3 take
                                                ' leg corners 1 to 4. extension stays Nothing when
                                                ' the corner is missing, when the panel index is
                                                ' above 3, or when the slope is neither kind. The
                                                ' entry is added with Nothing in all of these cases.
                                                If iPanel = 0 AndAlso GlobalProperties.G_FamilyManagerList(PLSData.TowerCombID - 1).LegCorner1 IsNot Nothing Then
                                                    ' Panel 0 takes LegCorner1. The family entry is
                                                    ' looked up again for each test instead of being
                                                    ' held in a local, so every test reads the current
                                                    ' list.
                                                    extension = GlobalProperties.G_FamilyManagerList(PLSData.TowerCombID - 1).LegCorner1
                                                ElseIf iPanel = 1 AndAlso GlobalProperties.G_FamilyManagerList(PLSData.TowerCombID - 1).LegCorner2 IsNot Nothing Then
                                                    ' Panel 1 takes LegCorner2 when it is present. A
                                                    ' missing LegCorner2 does not fall back to any other
                                                    ' corner, so extension stays Nothing.
                                                    extension = GlobalProperties.G_FamilyManagerList(PLSData.TowerCombID - 1).LegCorner2
                                                ElseIf iPanel = 2 AndAlso GlobalProperties.G_FamilyManagerList(PLSData.TowerCombID - 1).LegCorner3 IsNot Nothing Then
                                                    ' Panel 2 takes LegCorner3 on the same terms: it is
                                                    ' only read when the index matches and the corner
                                                    ' exists.
                                                    extension = GlobalProperties.G_FamilyManagerList(PLSData.TowerCombID - 1).LegCorner3
                                                ElseIf iPanel = 3 AndAlso GlobalProperties.G_FamilyManagerList(PLSData.TowerCombID - 1).LegCorner4 IsNot Nothing Then
                                                    ' Panel 3 takes LegCorner4. Panels with an index of
                                                    ' 4 or more on a terminal leg combination skip all
                                                    ' four tests.
                                                    extension = GlobalProperties.G_FamilyManagerList(PLSData.TowerCombID - 1).LegCorner4
                                                End If
                                            End If
                                            ' The pair is built from the current row before the
                                            ' increment below, so the entry points at the row just
                                            ' filled. The tuple is created for each sub-member, so
                                            ' a divided member queues one entry per row.
                                            angleAssigner.AngleEntries.Add(Tuple.Create(row, extension))
                                        End If
                                        ' row moves on only after all cells of a sub-member are
                                        ' filled. A member skipped by the boundary or exclusion
                                        ' test leaves row unchanged, so the next written row
                                        ' follows on directly.
                                        row += 1
                                    Next
                                End With
                            End If
                        Next

                        'Left insulator panel
                        If _slopes(iSlope).panels(iPanel).LeftIP IsNot Nothing Then
                            ' These counters are created for each part of each panel, so numbering
                            ' in every insulator panel and arm restarts at 1. Only body members
                            ' share numbers across panels.
                            Dim partMemberCounts As New Dictionary(Of String, Integer)
                            ' Group numbering is per part. The first undivided member of a group
                            ' in this left insulator panel gets the bare name, even if the same
                            ' group formula has already reached count 5 among the body members.
                            Dim partGroupCounts As New Dictionary(Of String, Integer)
                            ' iMember is the method-wide variable also used by the body loop. Each
                            ' part restarts it at 0, so it only ever refers to the member list of
                            ' the part being written.
                            For iMember = 0 To _slopes(iSlope).panels(iPanel).LeftIP.Members.Count - 1
                                ' Boundary filtering uses the insulator panel's own BasicNodes,
                                ' not those of the body panel, so a member can be filtered here
                                ' but not in the body, or the reverse.
                                If Not HasBoundaryNodeIn(_slopes(iSlope).panels(iPanel).LeftIP.BasicNodes, _slopes(iSlope).panels(iPanel).LeftIP.Members(iMember)) Then
                                    ' Every dotted property below belongs to this insulator panel
                                    ' member. Symmetry and MultFactor changes made inside the
                                    ' block stay on that member after the export.
                                    With _slopes(iSlope).panels(iPanel).LeftIP.Members(iMember)
                                        ' With SameIP, the left insulator panel stands for both
                                        ' sides. Its symmetry codes are rewritten, MultFactor
                                        ' becomes 2 whatever the original code was, and the right
                                        ' insulator panel is skipped below. The rewrite changes
                                        ' the model member in place and runs before the exclusion
                                        ' check, so excluded members are rewritten too.
                                        If _slopes(iSlope).panels(iPanel).LeftIP.SameIP Then
                                            ' Symm changes together with Symmetry in each branch.
                                            ' A member whose code is neither GetText36 nor
                                            ' GetText37 keeps both Symmetry and Symm, although its
                                            ' MultFactor still becomes 2.
                                            If .Symmetry = StringTable.GetText36() Then
                                                .Symmetry = StringTable.GetText34()
                                                .Symm = StringTable.GetText164()
                                            ElseIf .Symmetry = StringTable.GetText37() Then
                                                .Symmetry = StringTable.GetText35()
                                                .Symm = StringTable.CachedText427()
                                            End If
                                            ' Applied after both symmetry branches, so even a
                                            ' member with an unmatched code is counted twice
                                            ' through MultFactor when the left panel stands for
                                            ' both sides.
                                            .MultFactor = 2
                                        End If
                                        ' And, not AndAlso, so MClass is compared even when
                                        ' SkipExcludedClass is False. Continue For here targets
                                        ' the iMember loop, because the sub-member loop has not
                                        ' been entered yet.
                                        If ExportOptions.SkipExcludedClass And .MClass = StringTable.GetText363() Then Continue For
                                        ' One row per sub-member. A member with Divisions at 0 or
                                        ' below writes nothing and leaves both part counters
                                        ' untouched.
                                        For iSub As Integer = 0 To .Divisions - 1
                                            ' Same numbering rule as for undivided body members: a
                                            ' bare name at count 1, and creation type
                                            ' CachedText377 reuses the current number. Column 1
                                            ' gets exactly the text stored as the sub-member's
                                            ' MNameFormula.
                                            If .Divisions = 1 Then
                                                ' Only reached when Divisions is 1, so the
                                                ' sub-member loop runs once and each undivided
                                                ' member moves the group count at most once.
                                                If partGroupCounts.ContainsKey(.GroupNameFormula) Then
                                                    If .CreationType <> StringTable.CachedText377() Then
                                                        partGroupCounts(.GroupNameFormula) += 1
                                                    End If
                                                Else
                                                    partGroupCounts(.GroupNameFormula) = 1
                                                End If
                                                ' This part writes column 1 directly from the newly
                                                ' built text and then stores the same text on the
                                                ' sub-member, unlike the body branch, which stores
                                                ' first and writes from the stored value.
                                                buffer.GetCell(row, 1).FormulaA1 = .MNameFormula & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText411() & CStr(partGroupCounts(.GroupNameFormula)) & StringTable.CachedText380())
                                                ' The same text as column 1, stored so that later
                                                ' readers of the model see the numbered name formula
                                                ' that was exported.
                                                .SubMembers(iSub).MNameFormula = .MNameFormula & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText411() & CStr(partGroupCounts(.GroupNameFormula)) & StringTable.CachedText380())
                                                ' CachedText412 and the count are added only when
                                                ' the count is above 1. The Name suffix and the
                                                ' MNameFormula suffix therefore appear or vanish
                                                ' together.
                                                .SubMembers(iSub).Name = .Name & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText412() & CStr(partGroupCounts(.GroupNameFormula)))
                                            Else
                                                ' Divided members always carry their number, counted
                                                ' per member name formula within this part.
                                                If partMemberCounts.ContainsKey(.MNameFormula) Then
                                                    partMemberCounts(.MNameFormula) += 1
                                                Else
                                                    partMemberCounts(.MNameFormula) = 1
                                                End If
                                                ' Divided members always carry their number in
                                                ' column 1, even at 1, so no two sub-members of one
                                                ' member share a name formula.
                                                buffer.GetCell(row, 1).FormulaA1 = .MNameFormula & StringTable.CachedText411() & CStr(partMemberCounts(.MNameFormula)) & StringTable.CachedText380()
                                                .SubMembers(iSub).MNameFormula = .MNameFormula & StringTable.CachedText411() & CStr(partMemberCounts(.MNameFormula)) & StringTable.CachedText380()
                                                ' Name is numbered from the same count as the
                                                ' formula, so the Name and MNameFormula of a
                                                ' sub-member always carry the same digits.
                                                .SubMembers(iSub).Name = .Name & StringTable.CachedText412() & CStr(partMemberCounts(.MNameFormula))
                                            End If
                                            ' All sub-members of a member share its group formula,
                                            ' as in the body part.
                                            buffer.GetCell(row, 2).FormulaA1 = .GroupNameFormula
                                            ' The body panel's section number is used, not a value
                                            ' from the insulator panel, so insulator rows sort
                                            ' with their panel.
                                            buffer.GetCell(row, 3).Value = _slopes(iSlope).panels(iPanel).SectionNum
                                            ' Written after any SameIP rewrite, so a rewritten
                                            ' member shows its new Symmetry code in column 4.
                                            buffer.GetCell(row, 4).Value = .Symmetry
                                            ' Node name GetText188 gets a different suffix on the
                                            ' slope's last panel (iPanel = nPanels - 1) than on
                                            ' all other panels.
                                            If .SubMembers(iSub).StartNode.Name = StringTable.GetText188() And iPanel = _slopes(iSlope).nPanels - 1 Then
                                                ' On the slope's last panel, GetText188 resolves
                                                ' through the GetText253 key with suffix GetText2.
                                                ' The last-panel test uses nPanels rather than
                                                ' panels.Count, unlike the cross-arm parts.
                                                startName = _slopes(iSlope).panels(iPanel).LIPDict(StringTable.GetText253()) & StringTable.GetText2()
                                            ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText188() Then
                                                ' On every other panel the same GetText253 key gets
                                                ' GetText3 instead. For example, with nPanels 5,
                                                ' panel 4 takes GetText2 and panels 0 to 3 take
                                                ' GetText3.
                                                startName = _slopes(iSlope).panels(iPanel).LIPDict(StringTable.GetText253()) & StringTable.GetText3()
                                            ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText189() Then
                                                ' GetText189 always takes the GetText284 key and
                                                ' suffix GetText2. Panel position plays no part for
                                                ' this name.
                                                startName = _slopes(iSlope).panels(iPanel).LIPDict(StringTable.GetText284()) & StringTable.GetText2()
                                            ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText208() Then
                                                ' GetText208 resolves through the GetText276 key,
                                                ' again with suffix GetText2 on every panel.
                                                startName = _slopes(iSlope).panels(iPanel).LIPDict(StringTable.GetText276()) & StringTable.GetText2()
                                            Else
                                                ' Any other node name is split into a key for
                                                ' LIPDict and a suffix. A GetText2 suffix is
                                                ' replaced by GetText3, and any other suffix is kept
                                                ' as it is.
                                                SplitFirstToken(.SubMembers(iSub).StartNode.Name, nodeKey, nodeSuffix)
                                                ' The suffix test is exact equality. A suffix that
                                                ' merely contains GetText2 inside longer text is
                                                ' kept as it is rather than swapped.
                                                startName = _slopes(iSlope).panels(iPanel).LIPDict(nodeKey) & If(nodeSuffix = StringTable.GetText2(), StringTable.GetText3(), nodeSuffix)
                                            End If
                                            ' The end node follows the identical chain against the
                                            ' same LIPDict. Start and end ends are resolved
                                            ' independently, so one row can mix a fixed-key name
                                            ' with a split name.
                                            If .SubMembers(iSub).EndNode.Name = StringTable.GetText188() And iPanel = _slopes(iSlope).nPanels - 1 Then
                                                endName = _slopes(iSlope).panels(iPanel).LIPDict(StringTable.GetText253()) & StringTable.GetText2()
                                            ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText188() Then
                                                ' Non-last panels take GetText3 for a GetText188
                                                ' end, matching the rule for the start node.
                                                endName = _slopes(iSlope).panels(iPanel).LIPDict(StringTable.GetText253()) & StringTable.GetText3()
                                            ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText189() Then
                                                ' A GetText189 end resolves with GetText2 on every
                                                ' panel, just like a GetText189 start.
                                                endName = _slopes(iSlope).panels(iPanel).LIPDict(StringTable.GetText284()) & StringTable.GetText2()
                                            ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText208() Then
                                                ' A GetText208 end uses the GetText276 key with
                                                ' suffix GetText2.
                                                endName = _slopes(iSlope).panels(iPanel).LIPDict(StringTable.GetText276()) & StringTable.GetText2()
                                            Else
                                                ' The split overwrites the values left by the start
                                                ' node's split, so only the end node's key and
                                                ' suffix are used below.
                                                SplitFirstToken(.SubMembers(iSub).EndNode.Name, nodeKey, nodeSuffix)
                                                ' The same GetText2-to-GetText3 swap as for the
                                                ' start node. Any other suffix passes through
                                                ' unchanged.
                                                endName = _slopes(iSlope).panels(iPanel).LIPDict(nodeKey) & If(nodeSuffix = StringTable.GetText2(), StringTable.GetText3(), nodeSuffix)
                                            End If
                                            ' The override lookup runs after the branch chain and
                                            ' receives the raw node name. Its return value is what
                                            ' goes into columns 5 and 6.
                                            startName = LookupOverrideValue(_slopes(iSlope).panels(iPanel).LeftIP, .SubMembers(iSub).StartNode.Name, startName)
                                            ' Same lookup for the end node. Start and end are
                                            ' looked up separately, so one end can be overridden
                                            ' while the other keeps the chain result.
                                            endName = LookupOverrideValue(_slopes(iSlope).panels(iPanel).LeftIP, .SubMembers(iSub).EndNode.Name, endName)
                                            ' The names written are the override results, not the
                                            ' chain results.
                                            buffer.GetCell(row, 5).Value = startName
                                            buffer.GetCell(row, 6).Value = endName
                                            ' Same ten-decimal banker's rounding as the body rows,
                                            ' so the factors of insulator rows match those of body
                                            ' rows in precision.
                                            buffer.GetCell(row, 9).Value = Math.Round(.SubMembers(iSub).Rxfac, 10)
                                            buffer.GetCell(row, 10).Value = Math.Round(.SubMembers(iSub).Ryfac, 10)
                                            buffer.GetCell(row, 11).Value = Math.Round(.SubMembers(iSub).Rminfac, 10)
                                            ' Insulator panels use the formula pieces
                                            ' CachedText428 to CachedText441. Body members and
                                            ' left and right cross-arms use CachedText413 to
                                            ' CachedText426.
                                            buffer.GetCell(row, 12).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText428()
                                            ' Recomputed from this member's own class, so a class
                                            ' row never carries over from the row before.
                                            classRow = FindRowIndex(.MClass)
                                            ' Columns 7 and 8 take CachedText429 and
                                            ' CachedText430, the insulator counterparts of the
                                            ' body pieces CachedText414 and CachedText415.
                                            buffer.GetCell(row, 7).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText429() & CStr(classRow)
                                            buffer.GetCell(row, 8).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText430() & CStr(classRow)
                                            ' Columns 13 to 23 take the consecutive pieces
                                            ' CachedText431 to CachedText441, each joined with the
                                            ' class row of this member.
                                            buffer.GetCell(row, 13).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText431() & CStr(classRow)
                                            buffer.GetCell(row, 14).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText432() & CStr(classRow)
                                            buffer.GetCell(row, 15).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText433() & CStr(classRow)
                                            buffer.GetCell(row, 16).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText434() & CStr(classRow)
                                            buffer.GetCell(row, 17).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText435() & CStr(classRow)
                                            buffer.GetCell(row, 18).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText436() & CStr(classRow)
                                            buffer.GetCell(row, 19).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText437() & CStr(classRow)
                                            buffer.GetCell(row, 20).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText438() & CStr(classRow)
                                            buffer.GetCell(row, 21).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText439() & CStr(classRow)
                                            buffer.GetCell(row, 22).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText440() & CStr(classRow)
                                            ' Column 23 closes the insulator piece range at
                                            ' CachedText441. Columns 24 to 28 stay empty for
                                            ' insulator rows.
                                            buffer.GetCell(row, 23).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText441() & CStr(classRow)
                                            ' Moves to the next empty sheet row. Body rows and
                                            ' every part share this one counter, so insulator rows
                                            ' follow directly after the panel's body rows.
                                            row += 1
                                        Next
                                    End With
                                End If
                            Next
                        End If

                        'Right insulator panel
                        If _slopes(iSlope).panels(iPanel).RightIP IsNot Nothing Then
                            ' Skipped when the left insulator panel has SameIP, because the left
                            ' side was already written with MultFactor 2. OrElse keeps LeftIP from
                            ' being read when it is Nothing.
                            If _slopes(iSlope).panels(iPanel).LeftIP Is Nothing OrElse Not _slopes(iSlope).panels(iPanel).LeftIP.SameIP Then
                                ' Created inside the inner If, so these counters are fresh and
                                ' independent of the left insulator panel's counters, even for
                                ' matching group formulas.
                                Dim partMemberCounts As New Dictionary(Of String, Integer)
                                Dim partGroupCounts As New Dictionary(Of String, Integer)
                                ' RightIP is read only after the Nothing test above. With SameIP
                                ' on the left, the whole loop is skipped and RightIP's members are
                                ' never read.
                                For iMember = 0 To _slopes(iSlope).panels(iPanel).RightIP.Members.Count - 1
                                    ' Filtering uses RightIP's own BasicNodes.
                                    If Not HasBoundaryNodeIn(_slopes(iSlope).panels(iPanel).RightIP.BasicNodes, _slopes(iSlope).panels(iPanel).RightIP.Members(iMember)) Then
                                        With _slopes(iSlope).panels(iPanel).RightIP.Members(iMember)
                                            ' Right insulator members get no symmetry rewrite, so
                                            ' the exclusion test is the first step for each
                                            ' member.
                                            If ExportOptions.SkipExcludedClass And .MClass = StringTable.GetText363() Then Continue For
                                            For iSub As Integer = 0 To .Divisions - 1
                                                ' Undivided members follow the group rule of the
                                                ' left insulator panel: a bare name at 1 and a
                                                ' shared number for creation type CachedText377.
                                                If .Divisions = 1 Then
                                                    If partGroupCounts.ContainsKey(.GroupNameFormula) Then
                                                        If .CreationType <> StringTable.CachedText377() Then
                                                            partGroupCounts(.GroupNameFormula) += 1
                                                        End If
                                                    Else
                                                        partGroupCounts(.GroupNameFormula) = 1
                                                    End If
                                                    ' Column 1 is written straight from the built text,
                                                    ' before the same text is stored on the sub-member.
                                                    buffer.GetCell(row, 1).FormulaA1 = .MNameFormula & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText411() & CStr(partGroupCounts(.GroupNameFormula)) & StringTable.CachedText380())
                                                    .SubMembers(iSub).MNameFormula = .MNameFormula & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText411() & CStr(partGroupCounts(.GroupNameFormula)) & StringTable.CachedText380())
                                                    .SubMembers(iSub).Name = .Name & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText412() & CStr(partGroupCounts(.GroupNameFormula)))
                                                Else
                                                    ' Divided members count per name formula, starting
                                                    ' at 1 in this part.
                                                    If partMemberCounts.ContainsKey(.MNameFormula) Then
                                                        partMemberCounts(.MNameFormula) += 1
                                                    Else
                                                        partMemberCounts(.MNameFormula) = 1
                                                    End If
                                                    ' The number is always appended for divided members,
                                                    ' matching the left insulator panel.
                                                    buffer.GetCell(row, 1).FormulaA1 = .MNameFormula & StringTable.CachedText411() & CStr(partMemberCounts(.MNameFormula)) & StringTable.CachedText380()
                                                    .SubMembers(iSub).MNameFormula = .MNameFormula & StringTable.CachedText411() & CStr(partMemberCounts(.MNameFormula)) & StringTable.CachedText380()
                                                    .SubMembers(iSub).Name = .Name & StringTable.CachedText412() & CStr(partMemberCounts(.MNameFormula))
                                                End If
                                                ' Same group formula for every sub-member of the
                                                ' member.
                                                buffer.GetCell(row, 2).FormulaA1 = .GroupNameFormula
                                                buffer.GetCell(row, 3).Value = _slopes(iSlope).panels(iPanel).SectionNum
                                                buffer.GetCell(row, 4).Value = .Symmetry
                                                ' nodeName keeps the start name as it was before any
                                                ' Replace below. Both InStr tests read this saved
                                                ' value, not the renamed one.
                                                Dim nodeName As String = .SubMembers(iSub).StartNode.Name
                                                ' Side marks are swapped (GetText2 to GetText12,
                                                ' then GetText13 to GetText11) in two cases: start
                                                ' node names GetText188 or GetText343 on panels
                                                ' whose type contains neither GetText203 nor
                                                ' GetText315, and names GetText208 or GetText344 on
                                                ' any panel. Both tests check the name saved before
                                                ' the first Replace, while the second Replace works
                                                ' on the name already changed by the first.
                                                If ((nodeName = StringTable.GetText188() Or nodeName = StringTable.GetText343()) And InStr(DirectCast(_slopes(iSlope).panels(iPanel), PanelsInfo).PanelType, StringTable.GetText203()) = 0 And InStr(DirectCast(_slopes(iSlope).panels(iPanel), PanelsInfo).PanelType, StringTable.GetText315()) = 0) Or nodeName = StringTable.GetText208() Or nodeName = StringTable.GetText344() Then
                                                    ' InStr returns the 1-based position, or 0 when
                                                    ' there is no match, so a positive result means
                                                    ' GetText2 occurs in the saved name. String.Replace
                                                    ' changes every occurrence, not just the first.
                                                    If InStr(nodeName, StringTable.GetText2()) > 0 Then
                                                        ' The new name is stored on the sub-member, so the
                                                        ' branch chain below and any later reader of the
                                                        ' model see it.
                                                        .SubMembers(iSub).StartNode.Name = .SubMembers(iSub).StartNode.Name.Replace(StringTable.GetText2(), StringTable.GetText12())
                                                    End If
                                                    ' This Replace runs on the name that may already
                                                    ' have been changed just above. When the original
                                                    ' name held both marks, both swaps are applied one
                                                    ' after the other.
                                                    If InStr(nodeName, StringTable.GetText13()) > 0 Then
                                                        ' The result is stored back on the start node, so
                                                        ' the branch chain below and any later reader of the
                                                        ' model see the swapped name.
                                                        .SubMembers(iSub).StartNode.Name = .SubMembers(iSub).StartNode.Name.Replace(StringTable.GetText13(), StringTable.GetText11())
                                                    End If
                                                End If
                                                ' Same swap for the end node.
                                                nodeName = .SubMembers(iSub).EndNode.Name
                                                ' The panel type test uses InStr. Any type
                                                ' containing GetText203 or GetText315 anywhere
                                                ' blocks the swap for GetText188 and GetText343
                                                ' ends, but not for GetText208 or GetText344.
                                                If ((nodeName = StringTable.GetText188() Or nodeName = StringTable.GetText343()) And InStr(DirectCast(_slopes(iSlope).panels(iPanel), PanelsInfo).PanelType, StringTable.GetText203()) = 0 And InStr(DirectCast(_slopes(iSlope).panels(iPanel), PanelsInfo).PanelType, StringTable.GetText315()) = 0) Or nodeName = StringTable.GetText208() Or nodeName = StringTable.GetText344() Then
                                                    ' End node: GetText2 becomes GetText12 when the
                                                    ' saved end name contains it.
                                                    If InStr(nodeName, StringTable.GetText2()) > 0 Then
                                                        .SubMembers(iSub).EndNode.Name = .SubMembers(iSub).EndNode.Name.Replace(StringTable.GetText2(), StringTable.GetText12())
                                                    End If
                                                    ' As for the start node, the test reads the saved
                                                    ' end name while the Replace works on the possibly
                                                    ' updated one.
                                                    If InStr(nodeName, StringTable.GetText13()) > 0 Then
                                                        .SubMembers(iSub).EndNode.Name = .SubMembers(iSub).EndNode.Name.Replace(StringTable.GetText13(), StringTable.GetText11())
                                                    End If
                                                End If
                                                ' The chain compares the node names after any swap.
                                                ' Once renamed, a node can stop matching the names
                                                ' tested here and drop to the SplitFirstToken
                                                ' default.
                                                If .SubMembers(iSub).StartNode.Name = StringTable.GetText188() And iPanel = _slopes(iSlope).nPanels - 1 Then
                                                    ' Resolves through RIPDict, the right panel's own
                                                    ' dictionary, with the same keys as LIPDict.
                                                    startName = _slopes(iSlope).panels(iPanel).RIPDict(StringTable.GetText253()) & StringTable.GetText2()
                                                ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText188() Then
                                                    ' Non-last panels take GetText3 for GetText188, as
                                                    ' on the left side.
                                                    startName = _slopes(iSlope).panels(iPanel).RIPDict(StringTable.GetText253()) & StringTable.GetText3()
                                                ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText189() Then
                                                    ' GetText189 uses the GetText284 key with GetText2,
                                                    ' independent of position.
                                                    startName = _slopes(iSlope).panels(iPanel).RIPDict(StringTable.GetText284()) & StringTable.GetText2()
                                                ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText208() Then
                                                    ' GetText208 uses the GetText276 key. A start node
                                                    ' renamed by the swap above no longer equals
                                                    ' GetText208 and drops to the default split.
                                                    startName = _slopes(iSlope).panels(iPanel).RIPDict(StringTable.GetText276()) & StringTable.GetText2()
                                                Else
                                                    ' Splits the start name as it stands after any swap,
                                                    ' so the key and suffix come from the renamed form.
                                                    SplitFirstToken(.SubMembers(iSub).StartNode.Name, nodeKey, nodeSuffix)
                                                    ' The suffix swap to GetText3 applies only on exact
                                                    ' equality with GetText2. A suffix GetText12
                                                    ' produced by the rename above is therefore kept.
                                                    startName = _slopes(iSlope).panels(iPanel).RIPDict(nodeKey) & If(nodeSuffix = StringTable.GetText2(), StringTable.GetText3(), nodeSuffix)
                                                End If
                                                If .SubMembers(iSub).EndNode.Name = StringTable.GetText188() And iPanel = _slopes(iSlope).nPanels - 1 Then
                                                    ' End on the last panel: GetText253 key with suffix
                                                    ' GetText2.
                                                    endName = _slopes(iSlope).panels(iPanel).RIPDict(StringTable.GetText253()) & StringTable.GetText2()
                                                ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText188() Then
                                                    ' End on any other panel: GetText253 key with suffix
                                                    ' GetText3.
                                                    endName = _slopes(iSlope).panels(iPanel).RIPDict(StringTable.GetText253()) & StringTable.GetText3()
                                                ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText189() Then
                                                    endName = _slopes(iSlope).panels(iPanel).RIPDict(StringTable.GetText284()) & StringTable.GetText2()
                                                ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText208() Then
                                                    endName = _slopes(iSlope).panels(iPanel).RIPDict(StringTable.GetText276()) & StringTable.GetText2()
                                                Else
                                                    ' Split of the end name after its swap. nodeKey and
                                                    ' nodeSuffix now hold end values only.
                                                    SplitFirstToken(.SubMembers(iSub).EndNode.Name, nodeKey, nodeSuffix)
                                                    ' Same default rule as the start node, looked up in
                                                    ' RIPDict.
                                                    endName = _slopes(iSlope).panels(iPanel).RIPDict(nodeKey) & If(nodeSuffix = StringTable.GetText2(), StringTable.GetText3(), nodeSuffix)
                                                End If
                                                ' Keyed by RightIP, so overrides defined on the left
                                                ' insulator panel never apply to right rows. The
                                                ' name passed is the possibly renamed one.
                                                startName = LookupOverrideValue(_slopes(iSlope).panels(iPanel).RightIP, .SubMembers(iSub).StartNode.Name, startName)
                                                ' End override with the same RightIP key and the
                                                ' swapped end name.
                                                endName = LookupOverrideValue(_slopes(iSlope).panels(iPanel).RightIP, .SubMembers(iSub).EndNode.Name, endName)
                                                ' Columns 5 and 6 receive the override results.
                                                buffer.GetCell(row, 5).Value = startName
                                                buffer.GetCell(row, 6).Value = endName
                                                buffer.GetCell(row, 9).Value = Math.Round(.SubMembers(iSub).Rxfac, 10)
                                                buffer.GetCell(row, 10).Value = Math.Round(.SubMembers(iSub).Ryfac, 10)
                                                buffer.GetCell(row, 11).Value = Math.Round(.SubMembers(iSub).Rminfac, 10)
                                                ' The right insulator panel uses the same formula
                                                ' pieces as the left one.
                                                buffer.GetCell(row, 12).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText428()
                                                ' The class row is looked up again for this
                                                ' right-panel member.
                                                classRow = FindRowIndex(.MClass)
                                                ' Uses the insulator pieces from CachedText429, as
                                                ' the left insulator panel does.
                                                buffer.GetCell(row, 7).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText429() & CStr(classRow)
                                                buffer.GetCell(row, 8).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText430() & CStr(classRow)
                                                buffer.GetCell(row, 13).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText431() & CStr(classRow)
                                                buffer.GetCell(row, 14).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText432() & CStr(classRow)
                                                buffer.GetCell(row, 15).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText433() & CStr(classRow)
                                                buffer.GetCell(row, 16).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText434() & CStr(classRow)
                                                buffer.GetCell(row, 17).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText435() & CStr(classRow)
                                                buffer.GetCell(row, 18).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText436() & CStr(classRow)
                                                buffer.GetCell(row, 19).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText437() & CStr(classRow)
                                                buffer.GetCell(row, 20).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText438() & CStr(classRow)
                                                buffer.GetCell(row, 21).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText439() & CStr(classRow)
                                                buffer.GetCell(row, 22).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText440() & CStr(classRow)
                                                ' Column 23 ends with CachedText441 and the class
                                                ' row, the last formula of the row.
                                                buffer.GetCell(row, 23).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText441() & CStr(classRow)
                                                ' Advances to the next sheet row, shared with every
                                                ' other part.
                                                row += 1
                                            Next
                                        End With
                                    End If
                                Next
                            End If
                        End If

                        ' Cleared before the arm parts. They use it to hold the symmetry of the
                        ' node found for the end currently being resolved.
                        symmetry = StringTable.GetText0()

                        'Left cross arm
                        If _slopes(iSlope).panels(iPanel).WithLeftCrossArm Then
                            ' Left cross-arm counters. When WithLeftCrossArm is False this block
                            ' is skipped and no counters are created.
                            Dim partMemberCounts As New Dictionary(Of String, Integer)
                            Dim partGroupCounts As New Dictionary(Of String, Integer)
                            ' LeftArm is read only when WithLeftCrossArm is True, so that flag is
                            ' what guards the reads of LeftArm in this part.
                            For iMember = 0 To _slopes(iSlope).panels(iPanel).LeftArm.Members.Count - 1
                                ' Filters against LeftArm's own BasicNodes.
                                If Not HasBoundaryNodeIn(_slopes(iSlope).panels(iPanel).LeftArm.BasicNodes, _slopes(iSlope).panels(iPanel).LeftArm.Members(iMember)) Then
                                    ' Changes made inside this block, including SameArm rewrites,
                                    ' stay on the left arm's members after the export.
                                    With _slopes(iSlope).panels(iPanel).LeftArm.Members(iMember)
                                        ' With SameArm, the left cross-arm stands for both sides
                                        ' and the right arm is skipped below. A GetText36 member
                                        ' becomes GetText34 with factor 2. Every GetText37 member
                                        ' gets Symm CachedText427. It becomes CachedText443 with
                                        ' factor 3 when its surface lacks CachedText442 and
                                        ' exactly one of the two arms is mirrored; otherwise it
                                        ' becomes GetText35 with factor 2. RightArm is read in
                                        ' several of these cases, so it must exist whenever the
                                        ' left arm has SameArm. These changes are made on the
                                        ' model in place, before the exclusion check.
                                        If _slopes(iSlope).panels(iPanel).LeftArm.SameArm Then
                                            ' GetText36 maps to GetText34 with Symm GetText164 and
                                            ' factor 2, the same mapping the insulator panel uses
                                            ' for that code.
                                            If .Symmetry = StringTable.GetText36() Then
                                                .Symmetry = StringTable.GetText34()
                                                .Symm = StringTable.GetText164()
                                                .MultFactor = 2
                                            ' Every GetText37 member gets Symm CachedText427
                                            ' whichever branch below then picks for Symmetry and
                                            ' MultFactor.
                                            ElseIf .Symmetry = StringTable.GetText37() Then
                                                .Symm = StringTable.CachedText427()
                                                ' Worked case: left mirrored, right not mirrored and
                                                ' a surface without CachedText442 gives
                                                ' CachedText443 and factor 3. Left and right both
                                                ' mirrored gives GetText35 and factor 2.
                                                If _slopes(iSlope).panels(iPanel).LeftArm.IsMirrored Then
                                                    ' InStr returns 0 when the surface lacks
                                                    ' CachedText442. Only that case can lead to factor
                                                    ' 3.
                                                    If InStr(.Surface, StringTable.CachedText442()) = 0 Then
                                                        ' Reached only when the left arm is mirrored and the
                                                        ' surface lacks CachedText442, so here the right
                                                        ' arm's mirroring alone picks between factor 2 and
                                                        ' factor 3.
                                                        If _slopes(iSlope).panels(iPanel).RightArm.IsMirrored Then
                                                            .Symmetry = StringTable.GetText35()
                                                            .MultFactor = 2
                                                        Else
                                                            ' Exactly one mirrored arm gives CachedText443 with
                                                            ' factor 3.
                                                            .Symmetry = StringTable.CachedText443()
                                                            .MultFactor = 3
                                                        End If
                                                    Else
                                                        ' A surface containing CachedText442 always ends at
                                                        ' GetText35 with factor 2, whatever the right arm's
                                                        ' mirroring.
                                                        .Symmetry = StringTable.GetText35()
                                                        .MultFactor = 2
                                                    End If
                                                ElseIf _slopes(iSlope).panels(iPanel).RightArm.IsMirrored And InStr(.Surface, StringTable.CachedText442()) = 0 Then
                                                    .Symmetry = StringTable.CachedText443()
                                                    .MultFactor = 3
                                                Else
                                                    ' Neither arm mirrored, or a surface with
                                                    ' CachedText442, gives GetText35 with factor 2.
                                                    .Symmetry = StringTable.GetText35()
                                                    .MultFactor = 2
                                                End If
                                            End If
                                        End If
                                        ' Runs after the symmetry rewrite above, so excluded
                                        ' members keep the rewritten values even though they get
                                        ' no row.
                                        If ExportOptions.SkipExcludedClass And .MClass = StringTable.GetText363() Then Continue For
                                        ' Sub-member loop for left arm members. Members with zero
                                        ' divisions add no rows.
                                        For iSub As Integer = 0 To .Divisions - 1
                                            If .Divisions = 1 Then
                                                ' The group rule matches the insulator parts: counts
                                                ' per group formula within this arm, with
                                                ' CachedText377 sharing the current number.
                                                If partGroupCounts.ContainsKey(.GroupNameFormula) Then
                                                    If .CreationType <> StringTable.CachedText377() Then
                                                        partGroupCounts(.GroupNameFormula) += 1
                                                    End If
                                                Else
                                                    partGroupCounts(.GroupNameFormula) = 1
                                                End If
                                                ' Column 1 is written from the newly built text.
                                                buffer.GetCell(row, 1).FormulaA1 = .MNameFormula & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText411() & CStr(partGroupCounts(.GroupNameFormula)) & StringTable.CachedText380())
                                                .SubMembers(iSub).MNameFormula = .MNameFormula & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText411() & CStr(partGroupCounts(.GroupNameFormula)) & StringTable.CachedText380())
                                                .SubMembers(iSub).Name = .Name & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText412() & CStr(partGroupCounts(.GroupNameFormula)))
                                            Else
                                                ' Divided left-arm members count per name formula
                                                ' within this arm.
                                                If partMemberCounts.ContainsKey(.MNameFormula) Then
                                                    partMemberCounts(.MNameFormula) += 1
                                                Else
                                                    partMemberCounts(.MNameFormula) = 1
                                                End If
                                                ' The number is always present for divided members.
                                                buffer.GetCell(row, 1).FormulaA1 = .MNameFormula & StringTable.CachedText411() & CStr(partMemberCounts(.MNameFormula)) & StringTable.CachedText380()
                                                .SubMembers(iSub).MNameFormula = .MNameFormula & StringTable.CachedText411() & CStr(partMemberCounts(.MNameFormula)) & StringTable.CachedText380()
                                                .SubMembers(iSub).Name = .Name & StringTable.CachedText412() & CStr(partMemberCounts(.MNameFormula))
                                            End If
                                            ' The group formula is written as a formula, as in
                                            ' every part.
                                            buffer.GetCell(row, 2).FormulaA1 = .GroupNameFormula
                                            buffer.GetCell(row, 3).Value = _slopes(iSlope).panels(iPanel).SectionNum
                                            ' Written after the SameArm rewrite, so column 4 shows
                                            ' the new code.
                                            buffer.GetCell(row, 4).Value = .Symmetry
                                            ' GetText188 uses the LArmdict GetText253 key only
                                            ' when LeftCABody1P ties the arm to the end of the
                                            ' slope where this panel sits. That means GetText188
                                            ' on the first panel (or on the second when panel 0
                                            ' has type GetText246), or GetText189 on the last
                                            ' panel (or on the second-to-last when the last has
                                            ' type GetText246). AndAlso binds tighter than OrElse,
                                            ' so each index test pairs with its own type test.
                                            ' Otherwise the name falls to the later branches.
                                            If .SubMembers(iSub).StartNode.Name = StringTable.GetText188() And ((_slopes(iSlope).panels(iPanel).LeftCABody1P = StringTable.GetText188() And (iPanel = 0 OrElse iPanel = 1 AndAlso DirectCast(_slopes(iSlope).panels(0), PanelsInfo).PanelType = StringTable.GetText246())) Or (_slopes(iSlope).panels(iPanel).LeftCABody1P = StringTable.GetText189() And (iPanel = _slopes(iSlope).panels.Count - 1 OrElse iPanel = _slopes(iSlope).panels.Count - 2 AndAlso DirectCast(_slopes(iSlope).panels(iPanel + 1), PanelsInfo).PanelType = StringTable.GetText246()))) Then
                                                ' Worked case: 4 panels, panel 3 of type GetText246
                                                ' and LeftCABody1P equal to GetText189. A GetText188
                                                ' start matches on panel 3 (last) and panel 2
                                                ' (second-to-last with a GetText246 successor), but
                                                ' not on panels 0 or 1.
                                                startName = _slopes(iSlope).panels(iPanel).LArmdict(StringTable.GetText253()) & StringTable.GetText2()
                                            ' Same rule for GetText189, driven by LeftCABody2P.
                                            ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText189() And ((_slopes(iSlope).panels(iPanel).LeftCABody2P = StringTable.GetText188() And (iPanel = 0 OrElse iPanel = 1 AndAlso DirectCast(_slopes(iSlope).panels(0), PanelsInfo).PanelType = StringTable.GetText246())) Or (_slopes(iSlope).panels(iPanel).LeftCABody2P = StringTable.GetText189() And (iPanel = _slopes(iSlope).panels.Count - 1 OrElse iPanel = _slopes(iSlope).panels.Count - 2 AndAlso DirectCast(_slopes(iSlope).panels(iPanel + 1), PanelsInfo).PanelType = StringTable.GetText246()))) Then
                                                ' GetText189 resolves through the GetText284 key
                                                ' with suffix GetText2 only when LeftCABody2P places
                                                ' it at an end of the slope. Otherwise it falls
                                                ' through to the later branches.
                                                startName = _slopes(iSlope).panels(iPanel).LArmdict(StringTable.GetText284()) & StringTable.GetText2()
                                            ' GetText208 has no position test and always resolves
                                            ' through the GetText276 key with suffix GetText2.
                                            ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText208() Then
                                                startName = _slopes(iSlope).panels(iPanel).LArmdict(StringTable.GetText276()) & StringTable.GetText2()
                                            ' These two names get their own keys only on a
                                            ' double-slope arm. Otherwise they drop to the default
                                            ' split.
                                            ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText345() And _slopes(iSlope).panels(iPanel).LeftArm.WithDoubleSlope Then
                                                ' GetText345 uses key GetText279 only on a
                                                ' double-slope left arm. Without that flag it goes
                                                ' through the default split.
                                                startName = _slopes(iSlope).panels(iPanel).LArmdict(StringTable.GetText279()) & StringTable.GetText2()
                                            ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText346() And _slopes(iSlope).panels(iPanel).LeftArm.WithDoubleSlope Then
                                                ' GetText346 uses key GetText280 on the same
                                                ' condition.
                                                startName = _slopes(iSlope).panels(iPanel).LArmdict(StringTable.GetText280()) & StringTable.GetText2()
                                            Else
                                                ' Default split for every other name, and for
                                                ' GetText188 or GetText189 away from the slope ends.
                                                SplitFirstToken(.SubMembers(iSub).StartNode.Name, nodeKey, nodeSuffix)
                                                ' Looked up in LArmdict with the usual suffix swap
                                                ' from GetText2 to GetText3.
                                                startName = _slopes(iSlope).panels(iPanel).LArmdict(nodeKey) & If(nodeSuffix = StringTable.GetText2(), StringTable.GetText3(), nodeSuffix)
                                            End If
                                            ' The end node repeats the position test with the same
                                            ' LeftCABody1P. Here the slope-end checks read
                                            ' panels.Count, unlike the insulator panels, which use
                                            ' nPanels.
                                            If .SubMembers(iSub).EndNode.Name = StringTable.GetText188() And ((_slopes(iSlope).panels(iPanel).LeftCABody1P = StringTable.GetText188() And (iPanel = 0 OrElse iPanel = 1 AndAlso DirectCast(_slopes(iSlope).panels(0), PanelsInfo).PanelType = StringTable.GetText246())) Or (_slopes(iSlope).panels(iPanel).LeftCABody1P = StringTable.GetText189() And (iPanel = _slopes(iSlope).panels.Count - 1 OrElse iPanel = _slopes(iSlope).panels.Count - 2 AndAlso DirectCast(_slopes(iSlope).panels(iPanel + 1), PanelsInfo).PanelType = StringTable.GetText246()))) Then
                                                endName = _slopes(iSlope).panels(iPanel).LArmdict(StringTable.GetText253()) & StringTable.GetText2()
                                            ' The end of GetText189 follows LeftCABody2P, just as
                                            ' the start does.
                                            ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText189() And ((_slopes(iSlope).panels(iPanel).LeftCABody2P = StringTable.GetText188() And (iPanel = 0 OrElse iPanel = 1 AndAlso DirectCast(_slopes(iSlope).panels(0), PanelsInfo).PanelType = StringTable.GetText246())) Or (_slopes(iSlope).panels(iPanel).LeftCABody2P = StringTable.GetText189() And (iPanel = _slopes(iSlope).panels.Count - 1 OrElse iPanel = _slopes(iSlope).panels.Count - 2 AndAlso DirectCast(_slopes(iSlope).panels(iPanel + 1), PanelsInfo).PanelType = StringTable.GetText246()))) Then
                                                endName = _slopes(iSlope).panels(iPanel).LArmdict(StringTable.GetText284()) & StringTable.GetText2()
                                            ' End GetText208 always resolves through the
                                            ' GetText276 key.
                                            ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText208() Then
                                                endName = _slopes(iSlope).panels(iPanel).LArmdict(StringTable.GetText276()) & StringTable.GetText2()
                                            ' Double-slope key GetText279 for GetText345 ends.
                                            ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText345() And _slopes(iSlope).panels(iPanel).LeftArm.WithDoubleSlope Then
                                                endName = _slopes(iSlope).panels(iPanel).LArmdict(StringTable.GetText279()) & StringTable.GetText2()
                                            ' Double-slope key GetText280 for GetText346 ends.
                                            ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText346() And _slopes(iSlope).panels(iPanel).LeftArm.WithDoubleSlope Then
                                                endName = _slopes(iSlope).panels(iPanel).LArmdict(StringTable.GetText280()) & StringTable.GetText2()
                                            Else
                                                ' Default split for the end name.
                                                SplitFirstToken(.SubMembers(iSub).EndNode.Name, nodeKey, nodeSuffix)
                                                ' Looked up in LArmdict. The suffix rule matches the
                                                ' start node's.
                                                endName = _slopes(iSlope).panels(iPanel).LArmdict(nodeKey) & If(nodeSuffix = StringTable.GetText2(), StringTable.GetText3(), nodeSuffix)
                                            End If
                                            ' As for the insulator panels, the override result
                                            ' replaces the name from the chain.
                                            startName = LookupOverrideValue(_slopes(iSlope).panels(iPanel).LeftArm, .SubMembers(iSub).StartNode.Name, startName)
                                            ' End override with the same LeftArm key.
                                            endName = LookupOverrideValue(_slopes(iSlope).panels(iPanel).LeftArm, .SubMembers(iSub).EndNode.Name, endName)
                                            ' The override results go to columns 5 and 6.
                                            buffer.GetCell(row, 5).Value = startName
                                            buffer.GetCell(row, 6).Value = endName
                                            ' Factors are rounded as in every other part.
                                            buffer.GetCell(row, 9).Value = Math.Round(.SubMembers(iSub).Rxfac, 10)
                                            buffer.GetCell(row, 10).Value = Math.Round(.SubMembers(iSub).Ryfac, 10)
                                            buffer.GetCell(row, 11).Value = Math.Round(.SubMembers(iSub).Rminfac, 10)
                                            ' Left and right cross-arms use the same formula
                                            ' pieces as body members.
                                            buffer.GetCell(row, 12).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText413()
                                            ' Class row for this left arm member.
                                            classRow = FindRowIndex(.MClass)
                                            ' Columns 7 and 8 use CachedText414 and CachedText415,
                                            ' the pieces the body rows use.
                                            buffer.GetCell(row, 7).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText414() & CStr(classRow)
                                            buffer.GetCell(row, 8).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText415() & CStr(classRow)
                                            ' Columns 13 to 23 use CachedText416 to CachedText426,
                                            ' again matching the body rows.
                                            buffer.GetCell(row, 13).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText416() & CStr(classRow)
                                            buffer.GetCell(row, 14).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText417() & CStr(classRow)
                                            buffer.GetCell(row, 15).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText418() & CStr(classRow)
                                            buffer.GetCell(row, 16).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText419() & CStr(classRow)
                                            buffer.GetCell(row, 17).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText420() & CStr(classRow)
                                            buffer.GetCell(row, 18).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText421() & CStr(classRow)
                                            buffer.GetCell(row, 19).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText422() & CStr(classRow)
                                            buffer.GetCell(row, 20).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText423() & CStr(classRow)
                                            buffer.GetCell(row, 21).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText424() & CStr(classRow)
                                            buffer.GetCell(row, 22).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText425() & CStr(classRow)
                                            ' The last body-style piece, CachedText426, closes the
                                            ' row.
                                            buffer.GetCell(row, 23).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText426() & CStr(classRow)
                                            ' Moves to the next shared sheet row.
                                            row += 1
                                        Next
                                    End With
                                End If
                            Next
                        End If

                        'Right cross arm
                        If _slopes(iSlope).panels(iPanel).WithRightCrossArm Then
                            ' If(..., False) turns a missing LeftArm into False, so the right arm
                            ' is written unless a left arm exists and has SameArm.
                            If Not If(_slopes(iSlope).panels(iPanel).LeftArm?.SameArm, False) Then
                                ' Right arm counters start fresh. The right arm numbers its groups
                                ' independently of the left arm, even when both hold the same
                                ' group formulas.
                                Dim partMemberCounts As New Dictionary(Of String, Integer)
                                Dim partGroupCounts As New Dictionary(Of String, Integer)
                                ' RightArm is read only when WithRightCrossArm is True and the
                                ' left arm does not stand for both sides.
                                For iMember = 0 To _slopes(iSlope).panels(iPanel).RightArm.Members.Count - 1
                                    ' Filters against RightArm's BasicNodes.
                                    If Not HasBoundaryNodeIn(_slopes(iSlope).panels(iPanel).RightArm.BasicNodes, _slopes(iSlope).panels(iPanel).RightArm.Members(iMember)) Then
                                        With _slopes(iSlope).panels(iPanel).RightArm.Members(iMember)
                                            ' The right arm has no symmetry rewrite of its own.
                                            ' Its members are written with whatever Symmetry they
                                            ' already hold.
                                            If ExportOptions.SkipExcludedClass And .MClass = StringTable.GetText363() Then Continue For
                                            For iSub As Integer = 0 To .Divisions - 1
                                                ' Undivided members use the usual per-group count
                                                ' within this arm.
                                                If .Divisions = 1 Then
                                                    If partGroupCounts.ContainsKey(.GroupNameFormula) Then
                                                        If .CreationType <> StringTable.CachedText377() Then
                                                            partGroupCounts(.GroupNameFormula) += 1
                                                        End If
                                                    Else
                                                        partGroupCounts(.GroupNameFormula) = 1
                                                    End If
                                                    ' Column 1 is written from the built text.
                                                    buffer.GetCell(row, 1).FormulaA1 = .MNameFormula & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText411() & CStr(partGroupCounts(.GroupNameFormula)) & StringTable.CachedText380())
                                                    .SubMembers(iSub).MNameFormula = .MNameFormula & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText411() & CStr(partGroupCounts(.GroupNameFormula)) & StringTable.CachedText380())
                                                    .SubMembers(iSub).Name = .Name & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText412() & CStr(partGroupCounts(.GroupNameFormula)))
                                                Else
                                                    ' Divided members use the per-name-formula count
                                                    ' within this arm.
                                                    If partMemberCounts.ContainsKey(.MNameFormula) Then
                                                        partMemberCounts(.MNameFormula) += 1
                                                    Else
                                                        partMemberCounts(.MNameFormula) = 1
                                                    End If
                                                    ' The number is always appended for divided members.
                                                    buffer.GetCell(row, 1).FormulaA1 = .MNameFormula & StringTable.CachedText411() & CStr(partMemberCounts(.MNameFormula)) & StringTable.CachedText380()
                                                    .SubMembers(iSub).MNameFormula = .MNameFormula & StringTable.CachedText411() & CStr(partMemberCounts(.MNameFormula)) & StringTable.CachedText380()
                                                    .SubMembers(iSub).Name = .Name & StringTable.CachedText412() & CStr(partMemberCounts(.MNameFormula))
                                                End If
                                                ' Group formula column.
                                                buffer.GetCell(row, 2).FormulaA1 = .GroupNameFormula
                                                buffer.GetCell(row, 3).Value = _slopes(iSlope).panels(iPanel).SectionNum
                                                ' Symmetry as stored, with no rewrite on this side.
                                                buffer.GetCell(row, 4).Value = .Symmetry
                                                ' For each end, the node symmetry is looked up in
                                                ' RightArm through the RArmdict key. Only the four
                                                ' names tested are renamed, and only when that
                                                ' symmetry contains GetText12. The split and lookup
                                                ' run for every end, even when the name is not one
                                                ' of the four. A FindNode result of Nothing would
                                                ' throw when Symmetry is read.
                                                Dim nodeName As String = .SubMembers(iSub).StartNode.Name
                                                ' This split serves only the symmetry lookup. The
                                                ' branch chain below splits again when a name
                                                ' reaches its default case.
                                                SplitFirstToken(nodeName, nodeKey, nodeSuffix)
                                                ' RArmdict maps the split key to a name that
                                                ' FindNode searches in RightArm, with the enum value
                                                ' 2 and False as its further arguments. The returned
                                                ' node's Symmetry drives the rename test.
                                                symmetry = _slopes(iSlope).panels(iPanel).RightArm.FindNode(_slopes(iSlope).panels(iPanel).RArmdict(nodeKey), CType(2, Pat_Enums.NodeNameEnum), False).Symmetry
                                                ' symmetry now holds the value just looked up for
                                                ' this end. Whatever the previous end or row left in
                                                ' the variable is overwritten.
                                                If (nodeName = StringTable.GetText188() Or nodeName = StringTable.GetText343() Or nodeName = StringTable.GetText189() Or nodeName = StringTable.GetText347()) And symmetry.Contains(StringTable.GetText12()) Then
                                                    ' The saved name is tested, so a GetText2 introduced
                                                    ' by no earlier step cannot trigger this Replace.
                                                    If InStr(nodeName, StringTable.GetText2()) > 0 Then
                                                        .SubMembers(iSub).StartNode.Name = .SubMembers(iSub).StartNode.Name.Replace(StringTable.GetText2(), StringTable.GetText12())
                                                    End If
                                                    ' The second swap works on the possibly already
                                                    ' renamed start name, as on the right insulator
                                                    ' panel.
                                                    If InStr(nodeName, StringTable.GetText13()) > 0 Then
                                                        .SubMembers(iSub).StartNode.Name = .SubMembers(iSub).StartNode.Name.Replace(StringTable.GetText13(), StringTable.GetText11())
                                                    End If
                                                End If
                                                ' Same lookup and rename for the end node. nodeKey
                                                ' and nodeSuffix are overwritten here.
                                                nodeName = .SubMembers(iSub).EndNode.Name
                                                ' Splits the end name, overwriting the start node's
                                                ' key and suffix.
                                                SplitFirstToken(nodeName, nodeKey, nodeSuffix)
                                                ' Looks up the end node's symmetry in RightArm
                                                ' through RArmdict.
                                                symmetry = _slopes(iSlope).panels(iPanel).RightArm.FindNode(_slopes(iSlope).panels(iPanel).RArmdict(nodeKey), CType(2, Pat_Enums.NodeNameEnum), False).Symmetry
                                                ' The same four names and the same GetText12 test
                                                ' decide the end rename.
                                                If (nodeName = StringTable.GetText188() Or nodeName = StringTable.GetText343() Or nodeName = StringTable.GetText189() Or nodeName = StringTable.GetText347()) And symmetry.Contains(StringTable.GetText12()) Then
                                                    ' End swap from GetText2 to GetText12.
                                                    If InStr(nodeName, StringTable.GetText2()) > 0 Then
                                                        .SubMembers(iSub).EndNode.Name = .SubMembers(iSub).EndNode.Name.Replace(StringTable.GetText2(), StringTable.GetText12())
                                                    End If
                                                    ' End swap from GetText13 to GetText11, applied
                                                    ' after the first.
                                                    If InStr(nodeName, StringTable.GetText13()) > 0 Then
                                                        .SubMembers(iSub).EndNode.Name = .SubMembers(iSub).EndNode.Name.Replace(StringTable.GetText13(), StringTable.GetText11())
                                                    End If
                                                End If
                                                ' Unlike the left arm, there is no GetText188 branch
                                                ' here. That name goes through the default split.
                                                If .SubMembers(iSub).StartNode.Name = StringTable.GetText189() Then
                                                    startName = _slopes(iSlope).panels(iPanel).RArmdict(StringTable.GetText284()) & StringTable.GetText2()
                                                ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText208() Then
                                                    ' GetText208 uses the GetText276 key with suffix
                                                    ' GetText2.
                                                    startName = _slopes(iSlope).panels(iPanel).RArmdict(StringTable.GetText276()) & StringTable.GetText2()
                                                ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText345() And _slopes(iSlope).panels(iPanel).RightArm.WithDoubleSlope Then
                                                    ' GetText345 uses key GetText279 only on a
                                                    ' double-slope right arm.
                                                    startName = _slopes(iSlope).panels(iPanel).RArmdict(StringTable.GetText279()) & StringTable.GetText2()
                                                ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText346() And _slopes(iSlope).panels(iPanel).RightArm.WithDoubleSlope Then
                                                    ' GetText346 uses key GetText280 on the same
                                                    ' condition.
                                                    startName = _slopes(iSlope).panels(iPanel).RArmdict(StringTable.GetText280()) & StringTable.GetText2()
                                                Else
                                                    ' Split of the start name after any rename, so a
                                                    ' renamed node is looked up by its new key and
                                                    ' suffix.
                                                    SplitFirstToken(.SubMembers(iSub).StartNode.Name, nodeKey, nodeSuffix)
                                                    ' Looked up in RArmdict with the usual
                                                    ' GetText2-to-GetText3 swap.
                                                    startName = _slopes(iSlope).panels(iPanel).RArmdict(nodeKey) & If(nodeSuffix = StringTable.GetText2(), StringTable.GetText3(), nodeSuffix)
                                                End If
                                                ' End chain: GetText189 first, with the GetText284
                                                ' key.
                                                If .SubMembers(iSub).EndNode.Name = StringTable.GetText189() Then
                                                    endName = _slopes(iSlope).panels(iPanel).RArmdict(StringTable.GetText284()) & StringTable.GetText2()
                                                ' End GetText208 with the GetText276 key.
                                                ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText208() Then
                                                    endName = _slopes(iSlope).panels(iPanel).RArmdict(StringTable.GetText276()) & StringTable.GetText2()
                                                ' Double-slope key GetText279 for the end.
                                                ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText345() And _slopes(iSlope).panels(iPanel).RightArm.WithDoubleSlope Then
                                                    endName = _slopes(iSlope).panels(iPanel).RArmdict(StringTable.GetText279()) & StringTable.GetText2()
                                                ' Double-slope key GetText280 for the end.
                                                ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText346() And _slopes(iSlope).panels(iPanel).RightArm.WithDoubleSlope Then
                                                    endName = _slopes(iSlope).panels(iPanel).RArmdict(StringTable.GetText280()) & StringTable.GetText2()
                                                Else
                                                    ' Default split for the end after its rename.
                                                    SplitFirstToken(.SubMembers(iSub).EndNode.Name, nodeKey, nodeSuffix)
                                                    ' Looked up in RArmdict.
                                                    endName = _slopes(iSlope).panels(iPanel).RArmdict(nodeKey) & If(nodeSuffix = StringTable.GetText2(), StringTable.GetText3(), nodeSuffix)
                                                End If
                                                ' The override result replaces the name from the
                                                ' chain.
                                                startName = LookupOverrideValue(_slopes(iSlope).panels(iPanel).RightArm, .SubMembers(iSub).StartNode.Name, startName)
                                                ' End override for the right arm.
                                                endName = LookupOverrideValue(_slopes(iSlope).panels(iPanel).RightArm, .SubMembers(iSub).EndNode.Name, endName)
                                                ' The override results are written.
                                                buffer.GetCell(row, 5).Value = startName
                                                buffer.GetCell(row, 6).Value = endName
                                                buffer.GetCell(row, 9).Value = Math.Round(.SubMembers(iSub).Rxfac, 10)
                                                buffer.GetCell(row, 10).Value = Math.Round(.SubMembers(iSub).Ryfac, 10)
                                                buffer.GetCell(row, 11).Value = Math.Round(.SubMembers(iSub).Rminfac, 10)
                                                ' Right arm rows use the same CachedText413 piece as
                                                ' the left arm and the body rows.
                                                buffer.GetCell(row, 12).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText413()
                                                ' Class row for this right arm member.
                                                classRow = FindRowIndex(.MClass)
                                                ' Body-style pieces from CachedText414 on.
                                                buffer.GetCell(row, 7).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText414() & CStr(classRow)
                                                buffer.GetCell(row, 8).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText415() & CStr(classRow)
                                                buffer.GetCell(row, 13).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText416() & CStr(classRow)
                                                buffer.GetCell(row, 14).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText417() & CStr(classRow)
                                                buffer.GetCell(row, 15).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText418() & CStr(classRow)
                                                buffer.GetCell(row, 16).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText419() & CStr(classRow)
                                                buffer.GetCell(row, 17).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText420() & CStr(classRow)
                                                buffer.GetCell(row, 18).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText421() & CStr(classRow)
                                                buffer.GetCell(row, 19).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText422() & CStr(classRow)
                                                buffer.GetCell(row, 20).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText423() & CStr(classRow)
                                                buffer.GetCell(row, 21).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText424() & CStr(classRow)
                                                buffer.GetCell(row, 22).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText425() & CStr(classRow)
                                                ' Last formula of a right arm row.
                                                buffer.GetCell(row, 23).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText426() & CStr(classRow)
                                                ' Next sheet row.
                                                row += 1
                                            Next
                                        End With
                                    End If
                                Next
                            End If
                        End If

                        'Back cross arm
                        If _slopes(iSlope).panels(iPanel).WithBackCrossArm Then
                            ' Back arm counters. Each part's number sequence starts again at 1.
                            Dim partMemberCounts As New Dictionary(Of String, Integer)
                            Dim partGroupCounts As New Dictionary(Of String, Integer)
                            ' BackArm is read only when WithBackCrossArm is True.
                            For iMember = 0 To _slopes(iSlope).panels(iPanel).BackArm.Members.Count - 1
                                ' Filters against BackArm's BasicNodes.
                                If Not HasBoundaryNodeIn(_slopes(iSlope).panels(iPanel).BackArm.BasicNodes, _slopes(iSlope).panels(iPanel).BackArm.Members(iMember)) Then
                                    ' SameArm rewrites inside this block stay on the back arm's
                                    ' members.
                                    With _slopes(iSlope).panels(iPanel).BackArm.Members(iMember)
                                        ' With SameArm, the back arm stands for both sides and the
                                        ' front arm is skipped below. A GetText35 member becomes
                                        ' GetText34 with factor 2. A GetText37 member uses the
                                        ' same mirror test as the left arm, applied to BackArm and
                                        ' FrontArm. It becomes CachedText443 with factor 3 and
                                        ' Symm CachedText427 when its surface lacks CachedText442
                                        ' and exactly one arm is mirrored; otherwise it becomes
                                        ' GetText36 with factor 1 and Symm GetText164. FrontArm is
                                        ' read in several of these cases, so it must exist.
                                        If _slopes(iSlope).panels(iPanel).BackArm.SameArm Then
                                            ' The back arm maps GetText35 rather than GetText36,
                                            ' the reverse of the left arm, which maps GetText36.
                                            If .Symmetry = StringTable.GetText35() Then
                                                .Symmetry = StringTable.GetText34()
                                                .Symm = StringTable.GetText164()
                                                .MultFactor = 2
                                            ' Unlike the left arm, Symm is set inside each branch
                                            ' and depends on the outcome. It becomes CachedText427
                                            ' only for the factor-3 result.
                                            ElseIf .Symmetry = StringTable.GetText37() Then
                                                ' Back mirrored: the surface test and the front
                                                ' arm's mirroring decide the outcome.
                                                If _slopes(iSlope).panels(iPanel).BackArm.IsMirrored Then
                                                    ' A surface without CachedText442 lets the front
                                                    ' arm's mirroring choose between factor 1 and factor
                                                    ' 3.
                                                    If InStr(.Surface, StringTable.CachedText442()) = 0 Then
                                                        ' Both arms mirrored and a surface without
                                                        ' CachedText442 give GetText36 with factor 1.
                                                        If _slopes(iSlope).panels(iPanel).FrontArm.IsMirrored Then
                                                            .Symmetry = StringTable.GetText36()
                                                            .MultFactor = 1
                                                            .Symm = StringTable.GetText164()
                                                        Else
                                                            ' Back mirrored and front not mirrored gives
                                                            ' CachedText443 with factor 3.
                                                            .Symmetry = StringTable.CachedText443()
                                                            .MultFactor = 3
                                                            .Symm = StringTable.CachedText427()
                                                        End If
                                                    Else
                                                        ' A surface with CachedText442 gives GetText36 with
                                                        ' factor 1, whatever the front arm.
                                                        .Symmetry = StringTable.GetText36()
                                                        .MultFactor = 1
                                                        .Symm = StringTable.GetText164()
                                                    End If
                                                ElseIf _slopes(iSlope).panels(iPanel).FrontArm.IsMirrored And InStr(.Surface, StringTable.CachedText442()) = 0 Then
                                                    ' Front mirrored alone, with a surface without
                                                    ' CachedText442, gives CachedText443 with factor 3.
                                                    .Symmetry = StringTable.CachedText443()
                                                    .MultFactor = 3
                                                    .Symm = StringTable.CachedText427()
                                                Else
                                                    ' No mirrored arm, or a surface with CachedText442,
                                                    ' gives GetText36 with factor 1.
                                                    .Symmetry = StringTable.GetText36()
                                                    .MultFactor = 1
                                                    .Symm = StringTable.GetText164()
                                                End If
                                            End If
                                        End If
                                        ' Comes after the rewrite, as for the other arms, so
                                        ' excluded members are still rewritten.
                                        If ExportOptions.SkipExcludedClass And .MClass = StringTable.GetText363() Then Continue For
                                        ' Sub-member loop for back arm members.
                                        For iSub As Integer = 0 To .Divisions - 1
                                            If .Divisions = 1 Then
                                                ' Per-group counting within the back arm.
                                                If partGroupCounts.ContainsKey(.GroupNameFormula) Then
                                                    If .CreationType <> StringTable.CachedText377() Then
                                                        partGroupCounts(.GroupNameFormula) += 1
                                                    End If
                                                Else
                                                    partGroupCounts(.GroupNameFormula) = 1
                                                End If
                                                ' Column 1 is built from the group count.
                                                buffer.GetCell(row, 1).FormulaA1 = .MNameFormula & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText411() & CStr(partGroupCounts(.GroupNameFormula)) & StringTable.CachedText380())
                                                .SubMembers(iSub).MNameFormula = .MNameFormula & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText411() & CStr(partGroupCounts(.GroupNameFormula)) & StringTable.CachedText380())
                                                .SubMembers(iSub).Name = .Name & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText412() & CStr(partGroupCounts(.GroupNameFormula)))
                                            Else
                                                ' Per-name-formula counting for divided back arm
                                                ' members.
                                                If partMemberCounts.ContainsKey(.MNameFormula) Then
                                                    partMemberCounts(.MNameFormula) += 1
                                                Else
                                                    partMemberCounts(.MNameFormula) = 1
                                                End If
                                                ' The number is always appended.
                                                buffer.GetCell(row, 1).FormulaA1 = .MNameFormula & StringTable.CachedText411() & CStr(partMemberCounts(.MNameFormula)) & StringTable.CachedText380()
                                                .SubMembers(iSub).MNameFormula = .MNameFormula & StringTable.CachedText411() & CStr(partMemberCounts(.MNameFormula)) & StringTable.CachedText380()
                                                .SubMembers(iSub).Name = .Name & StringTable.CachedText412() & CStr(partMemberCounts(.MNameFormula))
                                            End If
                                            ' Group formula column.
                                            buffer.GetCell(row, 2).FormulaA1 = .GroupNameFormula
                                            buffer.GetCell(row, 3).Value = _slopes(iSlope).panels(iPanel).SectionNum
                                            ' Rewritten or stored symmetry, as applicable.
                                            buffer.GetCell(row, 4).Value = .Symmetry
                                            Dim nodeName As String = .SubMembers(iSub).StartNode.Name
                                            ' Splits the raw start name for the symmetry lookup
                                            ' only.
                                            SplitFirstToken(nodeName, nodeKey, nodeSuffix)
                                            ' The lookup runs for every start node, including
                                            ' names that the rename test below will reject.
                                            symmetry = _slopes(iSlope).panels(iPanel).BackArm.FindNode(_slopes(iSlope).panels(iPanel).BArmdict(nodeKey), CType(2, Pat_Enums.NodeNameEnum), False).Symmetry
                                            ' Back arm renaming uses GetText13 as the side mark.
                                            ' Ends named GetText188, GetText202, GetText189 or
                                            ' GetText209 whose node symmetry in BackArm contains
                                            ' GetText13 get GetText2 changed to GetText13 and
                                            ' GetText12 changed to GetText11.
                                            If (nodeName = StringTable.GetText188() Or nodeName = StringTable.GetText202() Or nodeName = StringTable.GetText189() Or nodeName = StringTable.GetText209()) And symmetry.Contains(StringTable.GetText13()) Then
                                                ' Tests the name saved before any Replace, as on the
                                                ' other sides.
                                                If InStr(nodeName, StringTable.GetText2()) <> 0 Then
                                                    ' The back arm replaces GetText2 with GetText13,
                                                    ' where the right side uses GetText12.
                                                    .SubMembers(iSub).StartNode.Name = .SubMembers(iSub).StartNode.Name.Replace(StringTable.GetText2(), StringTable.GetText13())
                                                End If
                                                ' This test looks for GetText12 in the saved name,
                                                ' where the right side looks for GetText13. The
                                                ' replacement GetText11 is the same on both sides.
                                                If InStr(nodeName, StringTable.GetText12()) <> 0 Then
                                                    ' Applied to the name possibly changed just above.
                                                    .SubMembers(iSub).StartNode.Name = .SubMembers(iSub).StartNode.Name.Replace(StringTable.GetText12(), StringTable.GetText11())
                                                End If
                                            End If
                                            ' The end node is handled next with a fresh saved
                                            ' name.
                                            nodeName = .SubMembers(iSub).EndNode.Name
                                            ' Splits the end name for its symmetry lookup.
                                            SplitFirstToken(nodeName, nodeKey, nodeSuffix)
                                            ' End symmetry is looked up in BackArm through
                                            ' BArmdict.
                                            symmetry = _slopes(iSlope).panels(iPanel).BackArm.FindNode(_slopes(iSlope).panels(iPanel).BArmdict(nodeKey), CType(2, Pat_Enums.NodeNameEnum), False).Symmetry
                                            ' The same four names and the same GetText13 test
                                            ' apply to the end.
                                            If (nodeName = StringTable.GetText188() Or nodeName = StringTable.GetText202() Or nodeName = StringTable.GetText189() Or nodeName = StringTable.GetText209()) And symmetry.Contains(StringTable.GetText13()) Then
                                                If InStr(nodeName, StringTable.GetText2()) <> 0 Then
                                                    ' End swap from GetText2 to GetText13.
                                                    .SubMembers(iSub).EndNode.Name = .SubMembers(iSub).EndNode.Name.Replace(StringTable.GetText2(), StringTable.GetText13())
                                                End If
                                                If InStr(nodeName, StringTable.GetText12()) <> 0 Then
                                                    ' End swap from GetText12 to GetText11.
                                                    .SubMembers(iSub).EndNode.Name = .SubMembers(iSub).EndNode.Name.Replace(StringTable.GetText12(), StringTable.GetText11())
                                                End If
                                            End If
                                            ' The back arm chain has no GetText188 or GetText189
                                            ' branch. Both names go through the default split.
                                            If .SubMembers(iSub).StartNode.Name = StringTable.GetText208() Then
                                                ' GetText208 uses the GetText276 key with suffix
                                                ' GetText2.
                                                startName = _slopes(iSlope).panels(iPanel).BArmdict(StringTable.GetText276()) & StringTable.GetText2()
                                            ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText345() And _slopes(iSlope).panels(iPanel).BackArm.WithDoubleSlope Then
                                                ' GetText345 uses key GetText279 on a double-slope
                                                ' back arm.
                                                startName = _slopes(iSlope).panels(iPanel).BArmdict(StringTable.GetText279()) & StringTable.GetText2()
                                            ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText346() And _slopes(iSlope).panels(iPanel).BackArm.WithDoubleSlope Then
                                                ' GetText346 uses key GetText280 on a double-slope
                                                ' back arm.
                                                startName = _slopes(iSlope).panels(iPanel).BArmdict(StringTable.GetText280()) & StringTable.GetText2()
                                            Else
                                                ' Default split for every other name, including
                                                ' GetText188 and GetText189.
                                                SplitFirstToken(.SubMembers(iSub).StartNode.Name, nodeKey, nodeSuffix)
                                                ' Looked up in BArmdict with the usual suffix swap.
                                                startName = _slopes(iSlope).panels(iPanel).BArmdict(nodeKey) & If(nodeSuffix = StringTable.GetText2(), StringTable.GetText3(), nodeSuffix)
                                            End If
                                            If .SubMembers(iSub).EndNode.Name = StringTable.GetText208() Then
                                                ' End GetText208 with the GetText276 key.
                                                endName = _slopes(iSlope).panels(iPanel).BArmdict(StringTable.GetText276()) & StringTable.GetText2()
                                            ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText345() And _slopes(iSlope).panels(iPanel).BackArm.WithDoubleSlope Then
                                                ' End GetText345 on a double-slope arm.
                                                endName = _slopes(iSlope).panels(iPanel).BArmdict(StringTable.GetText279()) & StringTable.GetText2()
                                            ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText346() And _slopes(iSlope).panels(iPanel).BackArm.WithDoubleSlope Then
                                                ' End GetText346 on a double-slope arm.
                                                endName = _slopes(iSlope).panels(iPanel).BArmdict(StringTable.GetText280()) & StringTable.GetText2()
                                            Else
                                                ' Default split for the end.
                                                SplitFirstToken(.SubMembers(iSub).EndNode.Name, nodeKey, nodeSuffix)
                                                ' Looked up in BArmdict.
                                                endName = _slopes(iSlope).panels(iPanel).BArmdict(nodeKey) & If(nodeSuffix = StringTable.GetText2(), StringTable.GetText3(), nodeSuffix)
                                            End If
                                            ' Keyed by BackArm and the possibly renamed start
                                            ' name.
                                            startName = LookupOverrideValue(_slopes(iSlope).panels(iPanel).BackArm, .SubMembers(iSub).StartNode.Name, startName)
                                            ' End override for the back arm.
                                            endName = LookupOverrideValue(_slopes(iSlope).panels(iPanel).BackArm, .SubMembers(iSub).EndNode.Name, endName)
                                            ' Override results written.
                                            buffer.GetCell(row, 5).Value = startName
                                            buffer.GetCell(row, 6).Value = endName
                                            buffer.GetCell(row, 9).Value = Math.Round(.SubMembers(iSub).Rxfac, 10)
                                            buffer.GetCell(row, 10).Value = Math.Round(.SubMembers(iSub).Ryfac, 10)
                                            buffer.GetCell(row, 11).Value = Math.Round(.SubMembers(iSub).Rminfac, 10)
                                            ' Back and front cross-arms use the insulator formula
                                            ' pieces from CachedText428 on, not the ones used for
                                            ' the left and right arms.
                                            buffer.GetCell(row, 12).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText428()
                                            ' Class row for this back arm member.
                                            classRow = FindRowIndex(.MClass)
                                            ' Insulator-style pieces from CachedText429 on.
                                            buffer.GetCell(row, 7).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText429() & CStr(classRow)
                                            buffer.GetCell(row, 8).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText430() & CStr(classRow)
                                            buffer.GetCell(row, 13).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText431() & CStr(classRow)
                                            buffer.GetCell(row, 14).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText432() & CStr(classRow)
                                            buffer.GetCell(row, 15).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText433() & CStr(classRow)
                                            buffer.GetCell(row, 16).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText434() & CStr(classRow)
                                            buffer.GetCell(row, 17).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText435() & CStr(classRow)
                                            buffer.GetCell(row, 18).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText436() & CStr(classRow)
                                            buffer.GetCell(row, 19).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText437() & CStr(classRow)
                                            buffer.GetCell(row, 20).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText438() & CStr(classRow)
                                            buffer.GetCell(row, 21).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText439() & CStr(classRow)
                                            buffer.GetCell(row, 22).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText440() & CStr(classRow)
                                            ' Last formula of the back arm row.
                                            buffer.GetCell(row, 23).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText441() & CStr(classRow)
                                            ' Next sheet row.
                                            row += 1
                                        Next
                                    End With
                                End If
                            Next
                        End If

                        'Front cross arm
                        If _slopes(iSlope).panels(iPanel).WithFrontCrossArm Then
                            ' Skipped when the back arm has SameArm. OrElse keeps BackArm from
                            ' being read when there is no back cross-arm.
                            If Not _slopes(iSlope).panels(iPanel).WithBackCrossArm OrElse Not _slopes(iSlope).panels(iPanel).BackArm.SameArm Then
                                ' Front arm counters, fresh for this part.
                                Dim partMemberCounts As New Dictionary(Of String, Integer)
                                Dim partGroupCounts As New Dictionary(Of String, Integer)
                                ' FrontArm is read only when WithFrontCrossArm is True and the
                                ' back arm does not stand for both sides.
                                For iMember = 0 To _slopes(iSlope).panels(iPanel).FrontArm.Members.Count - 1
                                    ' Filters against FrontArm's BasicNodes.
                                    If Not HasBoundaryNodeIn(_slopes(iSlope).panels(iPanel).FrontArm.BasicNodes, _slopes(iSlope).panels(iPanel).FrontArm.Members(iMember)) Then
                                        With _slopes(iSlope).panels(iPanel).FrontArm.Members(iMember)
                                            ' Front arm members get no symmetry rewrite. With
                                            ' SameArm on the back arm this whole part is already
                                            ' skipped.
                                            If ExportOptions.SkipExcludedClass And .MClass = StringTable.GetText363() Then Continue For
                                            For iSub As Integer = 0 To .Divisions - 1
                                                ' Per-group counting within the front arm.
                                                If .Divisions = 1 Then
                                                    If partGroupCounts.ContainsKey(.GroupNameFormula) Then
                                                        If .CreationType <> StringTable.CachedText377() Then
                                                            partGroupCounts(.GroupNameFormula) += 1
                                                        End If
                                                    Else
                                                        partGroupCounts(.GroupNameFormula) = 1
                                                    End If
                                                    ' Column 1 from the group count.
                                                    buffer.GetCell(row, 1).FormulaA1 = .MNameFormula & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText411() & CStr(partGroupCounts(.GroupNameFormula)) & StringTable.CachedText380())
                                                    .SubMembers(iSub).MNameFormula = .MNameFormula & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText411() & CStr(partGroupCounts(.GroupNameFormula)) & StringTable.CachedText380())
                                                    .SubMembers(iSub).Name = .Name & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText412() & CStr(partGroupCounts(.GroupNameFormula)))
                                                Else
                                                    ' Per-name-formula counting for divided members.
                                                    If partMemberCounts.ContainsKey(.MNameFormula) Then
                                                        partMemberCounts(.MNameFormula) += 1
                                                    Else
                                                        partMemberCounts(.MNameFormula) = 1
                                                    End If
                                                    ' The number is always appended.
                                                    buffer.GetCell(row, 1).FormulaA1 = .MNameFormula & StringTable.CachedText411() & CStr(partMemberCounts(.MNameFormula)) & StringTable.CachedText380()
                                                    .SubMembers(iSub).MNameFormula = .MNameFormula & StringTable.CachedText411() & CStr(partMemberCounts(.MNameFormula)) & StringTable.CachedText380()
                                                    .SubMembers(iSub).Name = .Name & StringTable.CachedText412() & CStr(partMemberCounts(.MNameFormula))
                                                End If
                                                ' Group formula column.
                                                buffer.GetCell(row, 2).FormulaA1 = .GroupNameFormula
                                                buffer.GetCell(row, 3).Value = _slopes(iSlope).panels(iPanel).SectionNum
                                                ' Stored symmetry, written as it stands.
                                                buffer.GetCell(row, 4).Value = .Symmetry
                                                ' Same end-of-slope rule as the left arm, driven by
                                                ' FrontCABody1P and FrontCABody2P.
                                                If .SubMembers(iSub).StartNode.Name = StringTable.GetText188() And ((_slopes(iSlope).panels(iPanel).FrontCABody1P = StringTable.GetText188() And (iPanel = 0 OrElse iPanel = 1 AndAlso DirectCast(_slopes(iSlope).panels(0), PanelsInfo).PanelType = StringTable.GetText246())) Or (_slopes(iSlope).panels(iPanel).FrontCABody1P = StringTable.GetText189() And (iPanel = _slopes(iSlope).panels.Count - 1 OrElse iPanel = _slopes(iSlope).panels.Count - 2 AndAlso DirectCast(_slopes(iSlope).panels(iPanel + 1), PanelsInfo).PanelType = StringTable.GetText246()))) Then
                                                    ' FArmdict is keyed the same way as LArmdict, so
                                                    ' GetText253, GetText284 and GetText276 play the
                                                    ' same roles on the front arm.
                                                    startName = _slopes(iSlope).panels(iPanel).FArmdict(StringTable.GetText253()) & StringTable.GetText2()
                                                ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText189() And ((_slopes(iSlope).panels(iPanel).FrontCABody2P = StringTable.GetText188() And (iPanel = 0 OrElse iPanel = 1 AndAlso DirectCast(_slopes(iSlope).panels(0), PanelsInfo).PanelType = StringTable.GetText246())) Or (_slopes(iSlope).panels(iPanel).FrontCABody2P = StringTable.GetText189() And (iPanel = _slopes(iSlope).panels.Count - 1 OrElse iPanel = _slopes(iSlope).panels.Count - 2 AndAlso DirectCast(_slopes(iSlope).panels(iPanel + 1), PanelsInfo).PanelType = StringTable.GetText246()))) Then
                                                    ' GetText189 uses the GetText284 key only at a slope
                                                    ' end chosen by FrontCABody2P.
                                                    startName = _slopes(iSlope).panels(iPanel).FArmdict(StringTable.GetText284()) & StringTable.GetText2()
                                                ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText208() Then
                                                    ' GetText208 with the GetText276 key, regardless of
                                                    ' position.
                                                    startName = _slopes(iSlope).panels(iPanel).FArmdict(StringTable.GetText276()) & StringTable.GetText2()
                                                ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText345() And _slopes(iSlope).panels(iPanel).FrontArm.WithDoubleSlope Then
                                                    ' GetText345 with key GetText279 on a double-slope
                                                    ' front arm.
                                                    startName = _slopes(iSlope).panels(iPanel).FArmdict(StringTable.GetText279()) & StringTable.GetText2()
                                                ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText346() And _slopes(iSlope).panels(iPanel).FrontArm.WithDoubleSlope Then
                                                    ' GetText346 with key GetText280 on a double-slope
                                                    ' front arm.
                                                    startName = _slopes(iSlope).panels(iPanel).FArmdict(StringTable.GetText280()) & StringTable.GetText2()
                                                Else
                                                    ' Default split for all other names.
                                                    SplitFirstToken(.SubMembers(iSub).StartNode.Name, nodeKey, nodeSuffix)
                                                    ' Looked up in FArmdict with the usual suffix swap.
                                                    startName = _slopes(iSlope).panels(iPanel).FArmdict(nodeKey) & If(nodeSuffix = StringTable.GetText2(), StringTable.GetText3(), nodeSuffix)
                                                End If
                                                If .SubMembers(iSub).EndNode.Name = StringTable.GetText188() And ((_slopes(iSlope).panels(iPanel).FrontCABody1P = StringTable.GetText188() And (iPanel = 0 OrElse iPanel = 1 AndAlso DirectCast(_slopes(iSlope).panels(0), PanelsInfo).PanelType = StringTable.GetText246())) Or (_slopes(iSlope).panels(iPanel).FrontCABody1P = StringTable.GetText189() And (iPanel = _slopes(iSlope).panels.Count - 1 OrElse iPanel = _slopes(iSlope).panels.Count - 2 AndAlso DirectCast(_slopes(iSlope).panels(iPanel + 1), PanelsInfo).PanelType = StringTable.GetText246()))) Then
                                                    ' End GetText188 at a slope end chosen by
                                                    ' FrontCABody1P.
                                                    endName = _slopes(iSlope).panels(iPanel).FArmdict(StringTable.GetText253()) & StringTable.GetText2()
                                                ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText189() And ((_slopes(iSlope).panels(iPanel).FrontCABody2P = StringTable.GetText188() And (iPanel = 0 OrElse iPanel = 1 AndAlso DirectCast(_slopes(iSlope).panels(0), PanelsInfo).PanelType = StringTable.GetText246())) Or (_slopes(iSlope).panels(iPanel).FrontCABody2P = StringTable.GetText189() And (iPanel = _slopes(iSlope).panels.Count - 1 OrElse iPanel = _slopes(iSlope).panels.Count - 2 AndAlso DirectCast(_slopes(iSlope).panels(iPanel + 1), PanelsInfo).PanelType = StringTable.GetText246()))) Then
                                                    ' End GetText189 at a slope end chosen by
                                                    ' FrontCABody2P.
                                                    endName = _slopes(iSlope).panels(iPanel).FArmdict(StringTable.GetText284()) & StringTable.GetText2()
                                                ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText208() Then
                                                    ' End GetText208 with the GetText276 key.
                                                    endName = _slopes(iSlope).panels(iPanel).FArmdict(StringTable.GetText276()) & StringTable.GetText2()
                                                ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText345() And _slopes(iSlope).panels(iPanel).FrontArm.WithDoubleSlope Then
                                                    ' End GetText345 on a double-slope arm.
                                                    endName = _slopes(iSlope).panels(iPanel).FArmdict(StringTable.GetText279()) & StringTable.GetText2()
                                                ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText346() And _slopes(iSlope).panels(iPanel).FrontArm.WithDoubleSlope Then
                                                    ' End GetText346 on a double-slope arm.
                                                    endName = _slopes(iSlope).panels(iPanel).FArmdict(StringTable.GetText280()) & StringTable.GetText2()
                                                Else
                                                    ' Default split for the end.
                                                    SplitFirstToken(.SubMembers(iSub).EndNode.Name, nodeKey, nodeSuffix)
                                                    ' Looked up in FArmdict.
                                                    endName = _slopes(iSlope).panels(iPanel).FArmdict(nodeKey) & If(nodeSuffix = StringTable.GetText2(), StringTable.GetText3(), nodeSuffix)
                                                End If
                                                ' Keyed by FrontArm. Front arm names are not
                                                ' renamed, so they reach the override as stored.
                                                startName = LookupOverrideValue(_slopes(iSlope).panels(iPanel).FrontArm, .SubMembers(iSub).StartNode.Name, startName)
                                                ' End override for the front arm.
                                                endName = LookupOverrideValue(_slopes(iSlope).panels(iPanel).FrontArm, .SubMembers(iSub).EndNode.Name, endName)
                                                ' Override results written.
                                                buffer.GetCell(row, 5).Value = startName
                                                buffer.GetCell(row, 6).Value = endName
                                                buffer.GetCell(row, 9).Value = Math.Round(.SubMembers(iSub).Rxfac, 10)
                                                buffer.GetCell(row, 10).Value = Math.Round(.SubMembers(iSub).Ryfac, 10)
                                                buffer.GetCell(row, 11).Value = Math.Round(.SubMembers(iSub).Rminfac, 10)
                                                buffer.GetCell(row, 12).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText428()
                                                ' Class row for this front arm member.
                                                classRow = FindRowIndex(.MClass)
                                                ' Insulator-style pieces, like the back arm.
                                                buffer.GetCell(row, 7).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText429() & CStr(classRow)
                                                buffer.GetCell(row, 8).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText430() & CStr(classRow)
                                                buffer.GetCell(row, 13).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText431() & CStr(classRow)
                                                buffer.GetCell(row, 14).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText432() & CStr(classRow)
                                                buffer.GetCell(row, 15).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText433() & CStr(classRow)
                                                buffer.GetCell(row, 16).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText434() & CStr(classRow)
                                                buffer.GetCell(row, 17).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText435() & CStr(classRow)
                                                buffer.GetCell(row, 18).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText436() & CStr(classRow)
                                                buffer.GetCell(row, 19).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText437() & CStr(classRow)
                                                buffer.GetCell(row, 20).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText438() & CStr(classRow)
                                                buffer.GetCell(row, 21).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText439() & CStr(classRow)
                                                buffer.GetCell(row, 22).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText440() & CStr(classRow)
                                                ' Last formula of the front arm row.
                                                buffer.GetCell(row, 23).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText441() & CStr(classRow)
                                                ' Next sheet row.
                                                row += 1
                                            Next
                                        End With
                                    End If
                                Next
                            End If
                        End If

                        'Left insulator arm
                        If _slopes(iSlope).panels(iPanel).LeftIP_Arm IsNot Nothing Then
                            ' Left insulator arm counters, fresh for this part.
                            Dim partMemberCounts As New Dictionary(Of String, Integer)
                            Dim partGroupCounts As New Dictionary(Of String, Integer)
                            ' Walks LeftIP_Arm's members once its Nothing test has passed.
                            For iMember = 0 To _slopes(iSlope).panels(iPanel).LeftIP_Arm.Members.Count - 1
                                ' Filters against LeftIP_Arm's BasicNodes.
                                If Not HasBoundaryNodeIn(_slopes(iSlope).panels(iPanel).LeftIP_Arm.BasicNodes, _slopes(iSlope).panels(iPanel).LeftIP_Arm.Members(iMember)) Then
                                    With _slopes(iSlope).panels(iPanel).LeftIP_Arm.Members(iMember)
                                        ' With SameIP_Arm, GetText36 becomes GetText34 and
                                        ' GetText37 becomes GetText35. MultFactor is 2 whatever
                                        ' the original code was, and the right insulator arm is
                                        ' skipped below. This runs before the exclusion check.
                                        If _slopes(iSlope).panels(iPanel).LeftIP_Arm.SameIP_Arm Then
                                            ' The same mapping as the left insulator panel's
                                            ' SameIP rewrite, applied to insulator arm members.
                                            If .Symmetry = StringTable.GetText36() Then
                                                .Symmetry = StringTable.GetText34()
                                                .Symm = StringTable.GetText164()
                                            ElseIf .Symmetry = StringTable.GetText37() Then
                                                .Symmetry = StringTable.GetText35()
                                                .Symm = StringTable.CachedText427()
                                            End If
                                            ' Set for every member of this arm, including members
                                            ' whose code is neither GetText36 nor GetText37.
                                            .MultFactor = 2
                                        End If
                                        ' Continue For here skips to the next member, since the
                                        ' sub-member loop has not been entered yet.
                                        If ExportOptions.SkipExcludedClass And .MClass = StringTable.GetText363() Then Continue For
                                        For iSub As Integer = 0 To .Divisions - 1
                                            ' Per-group counting within this insulator arm.
                                            If .Divisions = 1 Then
                                                If partGroupCounts.ContainsKey(.GroupNameFormula) Then
                                                    If .CreationType <> StringTable.CachedText377() Then
                                                        partGroupCounts(.GroupNameFormula) += 1
                                                    End If
                                                Else
                                                    partGroupCounts(.GroupNameFormula) = 1
                                                End If
                                                ' Column 1 from the group count.
                                                buffer.GetCell(row, 1).FormulaA1 = .MNameFormula & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText411() & CStr(partGroupCounts(.GroupNameFormula)) & StringTable.CachedText380())
                                                .SubMembers(iSub).MNameFormula = .MNameFormula & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText411() & CStr(partGroupCounts(.GroupNameFormula)) & StringTable.CachedText380())
                                                .SubMembers(iSub).Name = .Name & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText412() & CStr(partGroupCounts(.GroupNameFormula)))
                                            Else
                                                ' Per-name-formula counting for divided members.
                                                If partMemberCounts.ContainsKey(.MNameFormula) Then
                                                    partMemberCounts(.MNameFormula) += 1
                                                Else
                                                    partMemberCounts(.MNameFormula) = 1
                                                End If
                                                ' The number is always appended.
                                                buffer.GetCell(row, 1).FormulaA1 = .MNameFormula & StringTable.CachedText411() & CStr(partMemberCounts(.MNameFormula)) & StringTable.CachedText380()
                                                .SubMembers(iSub).MNameFormula = .MNameFormula & StringTable.CachedText411() & CStr(partMemberCounts(.MNameFormula)) & StringTable.CachedText380()
                                                .SubMembers(iSub).Name = .Name & StringTable.CachedText412() & CStr(partMemberCounts(.MNameFormula))
                                            End If
                                            ' Group formula column.
                                            buffer.GetCell(row, 2).FormulaA1 = .GroupNameFormula
                                            buffer.GetCell(row, 3).Value = _slopes(iSlope).panels(iPanel).SectionNum
                                            ' Rewritten symmetry when SameIP_Arm applied.
                                            buffer.GetCell(row, 4).Value = .Symmetry
                                            ' Whenever an end is GetText188 or GetText189, the
                                            ' resolved name is also stored on LeftIP_Arm as Node1P
                                            ' or Node2P. The GetText208 branch stores nothing.
                                            If .SubMembers(iSub).StartNode.Name = StringTable.GetText188() Then
                                                ' When IPCA1P is GetText188 or GetText189, the
                                                ' suffix is element 0 of the LCAIPDict value itself;
                                                ' for a string value that is its first character, so
                                                ' AB1 becomes AB1A. When IPCA1P is GetText208, or
                                                ' GetText345 or GetText346 on a double-slope left
                                                ' arm, the suffix is GetText2. Otherwise it is
                                                ' GetText3.
                                                If _slopes(iSlope).panels(iPanel).LeftIP_Arm.IPCA1P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).LeftIP_Arm.IPCA1P = StringTable.GetText189() Then
                                                    ' The value is read twice from LCAIPDict: once as
                                                    ' the name and once to take its element 0 for the
                                                    ' suffix.
                                                    startName = _slopes(iSlope).panels(iPanel).LCAIPDict(StringTable.GetText253()) & CStr(_slopes(iSlope).panels(iPanel).LCAIPDict(StringTable.GetText253())(0))
                                                    ' Node1P is overwritten on every GetText188 end of
                                                    ' this arm, so after the loop it holds the name from
                                                    ' the last such row.
                                                    _slopes(iSlope).panels(iPanel).LeftIP_Arm.Node1P = startName
                                                ElseIf _slopes(iSlope).panels(iPanel).LeftIP_Arm.IPCA1P = StringTable.GetText208() Or (_slopes(iSlope).panels(iPanel).LeftArm.WithDoubleSlope AndAlso (_slopes(iSlope).panels(iPanel).LeftIP_Arm.IPCA1P = StringTable.GetText345() Or _slopes(iSlope).panels(iPanel).LeftIP_Arm.IPCA1P = StringTable.GetText346())) Then
                                                    ' GetText208 or double-slope placement gives suffix
                                                    ' GetText2.
                                                    startName = _slopes(iSlope).panels(iPanel).LCAIPDict(StringTable.GetText253()) & StringTable.GetText2()
                                                    _slopes(iSlope).panels(iPanel).LeftIP_Arm.Node1P = startName
                                                Else
                                                    ' Any other IPCA1P gives suffix GetText3.
                                                    startName = _slopes(iSlope).panels(iPanel).LCAIPDict(StringTable.GetText253()) & StringTable.GetText3()
                                                    _slopes(iSlope).panels(iPanel).LeftIP_Arm.Node1P = startName
                                                End If
                                            ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText189() Then
                                                ' GetText189 always uses the GetText284 key with
                                                ' suffix GetText2, without any IPCA test.
                                                startName = _slopes(iSlope).panels(iPanel).LCAIPDict(StringTable.GetText284()) & StringTable.GetText2()
                                                ' Node2P keeps the last resolved GetText189 name of
                                                ' this arm.
                                                _slopes(iSlope).panels(iPanel).LeftIP_Arm.Node2P = startName
                                            ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText208() Then
                                                ' Same three-way suffix choice for GetText208,
                                                ' driven by IPCA3P.
                                                If _slopes(iSlope).panels(iPanel).LeftIP_Arm.IPCA3P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).LeftIP_Arm.IPCA3P = StringTable.GetText189() Then
                                                    ' IPCA3P governs a GetText208 end the way IPCA1P
                                                    ' governs GetText188, with the GetText276 key in
                                                    ' place of GetText253.
                                                    startName = _slopes(iSlope).panels(iPanel).LCAIPDict(StringTable.GetText276()) & CStr(_slopes(iSlope).panels(iPanel).LCAIPDict(StringTable.GetText276())(0))
                                                ElseIf _slopes(iSlope).panels(iPanel).LeftIP_Arm.IPCA3P = StringTable.GetText208() Or (_slopes(iSlope).panels(iPanel).LeftArm.WithDoubleSlope AndAlso (_slopes(iSlope).panels(iPanel).LeftIP_Arm.IPCA3P = StringTable.GetText345() Or _slopes(iSlope).panels(iPanel).LeftIP_Arm.IPCA3P = StringTable.GetText346())) Then
                                                    ' GetText2 suffix for the double-slope or GetText208
                                                    ' placement.
                                                    startName = _slopes(iSlope).panels(iPanel).LCAIPDict(StringTable.GetText276()) & StringTable.GetText2()
                                                Else
                                                    ' Default GetText3 suffix.
                                                    startName = _slopes(iSlope).panels(iPanel).LCAIPDict(StringTable.GetText276()) & StringTable.GetText3()
                                                End If
                                            Else
                                                ' Default split for any other start name.
                                                SplitFirstToken(.SubMembers(iSub).StartNode.Name, nodeKey, nodeSuffix)
                                                ' Looked up in LCAIPDict with the usual suffix swap.
                                                startName = _slopes(iSlope).panels(iPanel).LCAIPDict(nodeKey) & If(nodeSuffix = StringTable.GetText2(), StringTable.GetText3(), nodeSuffix)
                                            End If
                                            ' Reached through the full path, but this is the same
                                            ' member as the With target.
                                            If _slopes(iSlope).panels(iPanel).LeftIP_Arm.Members(iMember).SubMembers(iSub).EndNode.Name = StringTable.GetText188() Then
                                                ' Same IPCA1P choice for a GetText188 end.
                                                If _slopes(iSlope).panels(iPanel).LeftIP_Arm.IPCA1P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).LeftIP_Arm.IPCA1P = StringTable.GetText189() Then
                                                    ' Element 0 suffix for the end.
                                                    endName = _slopes(iSlope).panels(iPanel).LCAIPDict(StringTable.GetText253()) & CStr(_slopes(iSlope).panels(iPanel).LCAIPDict(StringTable.GetText253())(0))
                                                    ' The end writes Node1P after the start, so an end
                                                    ' match overrides a start match in the same row.
                                                    _slopes(iSlope).panels(iPanel).LeftIP_Arm.Node1P = endName
                                                ElseIf _slopes(iSlope).panels(iPanel).LeftIP_Arm.IPCA1P = StringTable.GetText208() Or (_slopes(iSlope).panels(iPanel).LeftArm.WithDoubleSlope AndAlso (_slopes(iSlope).panels(iPanel).LeftIP_Arm.IPCA1P = StringTable.GetText345() Or _slopes(iSlope).panels(iPanel).LeftIP_Arm.IPCA1P = StringTable.GetText346())) Then
                                                    ' GetText2 suffix for the end.
                                                    endName = _slopes(iSlope).panels(iPanel).LCAIPDict(StringTable.GetText253()) & StringTable.GetText2()
                                                    _slopes(iSlope).panels(iPanel).LeftIP_Arm.Node1P = endName
                                                Else
                                                    ' GetText3 suffix for the end.
                                                    endName = _slopes(iSlope).panels(iPanel).LCAIPDict(StringTable.GetText253()) & StringTable.GetText3()
                                                    _slopes(iSlope).panels(iPanel).LeftIP_Arm.Node1P = endName
                                                End If
                                            ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText189() Then
                                                ' End GetText189 with the GetText284 key.
                                                endName = _slopes(iSlope).panels(iPanel).LCAIPDict(StringTable.GetText284()) & StringTable.GetText2()
                                                ' Node2P from the end.
                                                _slopes(iSlope).panels(iPanel).LeftIP_Arm.Node2P = endName
                                            ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText208() Then
                                                ' IPCA3P choice for a GetText208 end.
                                                If _slopes(iSlope).panels(iPanel).LeftIP_Arm.IPCA3P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).LeftIP_Arm.IPCA3P = StringTable.GetText189() Then
                                                    ' Element 0 suffix for the end of GetText208.
                                                    endName = _slopes(iSlope).panels(iPanel).LCAIPDict(StringTable.GetText276()) & CStr(_slopes(iSlope).panels(iPanel).LCAIPDict(StringTable.GetText276())(0))
                                                ElseIf _slopes(iSlope).panels(iPanel).LeftIP_Arm.IPCA3P = StringTable.GetText208() Or (_slopes(iSlope).panels(iPanel).LeftArm.WithDoubleSlope AndAlso (_slopes(iSlope).panels(iPanel).LeftIP_Arm.IPCA3P = StringTable.GetText345() Or _slopes(iSlope).panels(iPanel).LeftIP_Arm.IPCA3P = StringTable.GetText346())) Then
                                                    ' GetText2 suffix for the end.
                                                    endName = _slopes(iSlope).panels(iPanel).LCAIPDict(StringTable.GetText276()) & StringTable.GetText2()
                                                Else
                                                    ' GetText3 suffix for the end.
                                                    endName = _slopes(iSlope).panels(iPanel).LCAIPDict(StringTable.GetText276()) & StringTable.GetText3()
                                                End If
                                            Else
                                                ' Default split for the end.
                                                SplitFirstToken(.SubMembers(iSub).EndNode.Name, nodeKey, nodeSuffix)
                                                ' Looked up in LCAIPDict.
                                                endName = _slopes(iSlope).panels(iPanel).LCAIPDict(nodeKey) & If(nodeSuffix = StringTable.GetText2(), StringTable.GetText3(), nodeSuffix)
                                            End If
                                            ' The override result replaces the name from the
                                            ' chain.
                                            startName = LookupOverrideValue(_slopes(iSlope).panels(iPanel).LeftIP_Arm, .SubMembers(iSub).StartNode.Name, startName)
                                            ' End override for the left insulator arm.
                                            endName = LookupOverrideValue(_slopes(iSlope).panels(iPanel).LeftIP_Arm, .SubMembers(iSub).EndNode.Name, endName)
                                            ' Override results written.
                                            buffer.GetCell(row, 5).Value = startName
                                            buffer.GetCell(row, 6).Value = endName
                                            buffer.GetCell(row, 9).Value = Math.Round(.SubMembers(iSub).Rxfac, 10)
                                            buffer.GetCell(row, 10).Value = Math.Round(.SubMembers(iSub).Ryfac, 10)
                                            buffer.GetCell(row, 11).Value = Math.Round(.SubMembers(iSub).Rminfac, 10)
                                            buffer.GetCell(row, 12).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText428()
                                            ' Class row for this insulator arm member.
                                            classRow = FindRowIndex(.MClass)
                                            ' Insulator pieces from CachedText429 on.
                                            buffer.GetCell(row, 7).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText429() & CStr(classRow)
                                            buffer.GetCell(row, 8).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText430() & CStr(classRow)
                                            buffer.GetCell(row, 13).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText431() & CStr(classRow)
                                            buffer.GetCell(row, 14).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText432() & CStr(classRow)
                                            buffer.GetCell(row, 15).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText433() & CStr(classRow)
                                            buffer.GetCell(row, 16).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText434() & CStr(classRow)
                                            buffer.GetCell(row, 17).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText435() & CStr(classRow)
                                            buffer.GetCell(row, 18).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText436() & CStr(classRow)
                                            buffer.GetCell(row, 19).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText437() & CStr(classRow)
                                            buffer.GetCell(row, 20).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText438() & CStr(classRow)
                                            buffer.GetCell(row, 21).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText439() & CStr(classRow)
                                            buffer.GetCell(row, 22).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText440() & CStr(classRow)
                                            ' Last formula of the row.
                                            buffer.GetCell(row, 23).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText441() & CStr(classRow)
                                            ' Next sheet row.
                                            row += 1
                                        Next
                                    End With
                                End If
                            Next
                        End If

                        'Right insulator arm
                        If _slopes(iSlope).panels(iPanel).RightIP_Arm IsNot Nothing Then
                            ' Skipped when the left insulator arm has SameIP_Arm. OrElse keeps
                            ' LeftIP_Arm from being read when it is Nothing.
                            If _slopes(iSlope).panels(iPanel).LeftIP_Arm Is Nothing OrElse Not _slopes(iSlope).panels(iPanel).LeftIP_Arm.SameIP_Arm Then
                                ' Right insulator arm counters, fresh for this part.
                                Dim partMemberCounts As New Dictionary(Of String, Integer)
                                Dim partGroupCounts As New Dictionary(Of String, Integer)
                                ' Reached only when RightIP_Arm exists and the left arm does not
                                ' stand for both sides.
                                For iMember = 0 To _slopes(iSlope).panels(iPanel).RightIP_Arm.Members.Count - 1
                                    ' Filters against RightIP_Arm's BasicNodes.
                                    If Not HasBoundaryNodeIn(_slopes(iSlope).panels(iPanel).RightIP_Arm.BasicNodes, _slopes(iSlope).panels(iPanel).RightIP_Arm.Members(iMember)) Then
                                        With _slopes(iSlope).panels(iPanel).RightIP_Arm.Members(iMember)
                                            ' No symmetry rewrite on the right insulator arm.
                                            If ExportOptions.SkipExcludedClass And .MClass = StringTable.GetText363() Then Continue For
                                            For iSub As Integer = 0 To .Divisions - 1
                                                ' Per-group counting within this arm.
                                                If .Divisions = 1 Then
                                                    If partGroupCounts.ContainsKey(.GroupNameFormula) Then
                                                        If .CreationType <> StringTable.CachedText377() Then
                                                            partGroupCounts(.GroupNameFormula) += 1
                                                        End If
                                                    Else
                                                        partGroupCounts(.GroupNameFormula) = 1
                                                    End If
                                                    ' Column 1 from the group count.
                                                    buffer.GetCell(row, 1).FormulaA1 = .MNameFormula & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText411() & CStr(partGroupCounts(.GroupNameFormula)) & StringTable.CachedText380())
                                                    .SubMembers(iSub).MNameFormula = .MNameFormula & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText411() & CStr(partGroupCounts(.GroupNameFormula)) & StringTable.CachedText380())
                                                    .SubMembers(iSub).Name = .Name & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText412() & CStr(partGroupCounts(.GroupNameFormula)))
                                                Else
                                                    ' Per-name-formula counting for divided members.
                                                    If partMemberCounts.ContainsKey(.MNameFormula) Then
                                                        partMemberCounts(.MNameFormula) += 1
                                                    Else
                                                        partMemberCounts(.MNameFormula) = 1
                                                    End If
                                                    ' The number is always appended.
                                                    buffer.GetCell(row, 1).FormulaA1 = .MNameFormula & StringTable.CachedText411() & CStr(partMemberCounts(.MNameFormula)) & StringTable.CachedText380()
                                                    .SubMembers(iSub).MNameFormula = .MNameFormula & StringTable.CachedText411() & CStr(partMemberCounts(.MNameFormula)) & StringTable.CachedText380()
                                                    .SubMembers(iSub).Name = .Name & StringTable.CachedText412() & CStr(partMemberCounts(.MNameFormula))
                                                End If
                                                ' Group formula column.
                                                buffer.GetCell(row, 2).FormulaA1 = .GroupNameFormula
                                                buffer.GetCell(row, 3).Value = _slopes(iSlope).panels(iPanel).SectionNum
                                                ' Stored symmetry.
                                                buffer.GetCell(row, 4).Value = .Symmetry
                                                ' A missing LeftArm makes this condition Nothing,
                                                ' which If treats as False, so no renaming happens
                                                ' without a left arm. The node symmetry is looked up
                                                ' in LeftArm, not RightArm, through the RCAIPDict
                                                ' key.
                                                If _slopes(iSlope).panels(iPanel).LeftArm?.SameArm Then
                                                    ' Both ends are renamed before the branch chain
                                                    ' runs, so a renamed end can miss the fixed-name
                                                    ' branches and fall to the default split.
                                                    Dim nodeName As String = .SubMembers(iSub).StartNode.Name
                                                    ' Splits the start name for the symmetry lookup.
                                                    SplitFirstToken(nodeName, nodeKey, nodeSuffix)
                                                    ' The right-side dictionary supplies the name, but
                                                    ' the node is searched in LeftArm.
                                                    symmetry = _slopes(iSlope).panels(iPanel).LeftArm.FindNode(_slopes(iSlope).panels(iPanel).RCAIPDict(nodeKey), CType(2, Pat_Enums.NodeNameEnum), False).Symmetry
                                                    ' The rename applies to GetText188, GetText343,
                                                    ' GetText208 and GetText344 when the node symmetry
                                                    ' contains GetText12. It swaps GetText2 to
                                                    ' GetText12, then GetText13 to GetText11.
                                                    If (nodeName = StringTable.GetText188() Or nodeName = StringTable.GetText343() Or nodeName = StringTable.GetText208() Or nodeName = StringTable.GetText344()) And symmetry.Contains(StringTable.GetText12()) Then
                                                        ' Swap from GetText2 to GetText12 when the saved
                                                        ' name contains it.
                                                        If InStr(nodeName, StringTable.GetText2()) > 0 Then
                                                            .SubMembers(iSub).StartNode.Name = .SubMembers(iSub).StartNode.Name.Replace(StringTable.GetText2(), StringTable.GetText12())
                                                        End If
                                                        ' Swap from GetText13 to GetText11, applied after
                                                        ' the first.
                                                        If InStr(nodeName, StringTable.GetText13()) > 0 Then
                                                            .SubMembers(iSub).StartNode.Name = .SubMembers(iSub).StartNode.Name.Replace(StringTable.GetText13(), StringTable.GetText11())
                                                        End If
                                                    End If
                                                    ' The end name is saved before its own swaps.
                                                    nodeName = .SubMembers(iSub).EndNode.Name
                                                    ' Splits the end name, overwriting the start values.
                                                    SplitFirstToken(nodeName, nodeKey, nodeSuffix)
                                                    ' End symmetry is looked up in LeftArm through
                                                    ' RCAIPDict.
                                                    symmetry = _slopes(iSlope).panels(iPanel).LeftArm.FindNode(_slopes(iSlope).panels(iPanel).RCAIPDict(nodeKey), CType(2, Pat_Enums.NodeNameEnum), False).Symmetry
                                                    ' The same four names and the same GetText12 test.
                                                    If (nodeName = StringTable.GetText188() Or nodeName = StringTable.GetText343() Or nodeName = StringTable.GetText208() Or nodeName = StringTable.GetText344()) And symmetry.Contains(StringTable.GetText12()) Then
                                                        If InStr(nodeName, StringTable.GetText2()) > 0 Then
                                                            ' End swap from GetText2 to GetText12.
                                                            .SubMembers(iSub).EndNode.Name = .SubMembers(iSub).EndNode.Name.Replace(StringTable.GetText2(), StringTable.GetText12())
                                                        End If
                                                        If InStr(nodeName, StringTable.GetText13()) > 0 Then
                                                            ' End swap from GetText13 to GetText11.
                                                            .SubMembers(iSub).EndNode.Name = .SubMembers(iSub).EndNode.Name.Replace(StringTable.GetText13(), StringTable.GetText11())
                                                        End If
                                                    End If
                                                End If
                                                ' When IPCA1P is GetText188 or GetText189, the
                                                ' suffix comes from the symmetry of the panel node:
                                                ' GetText12 if it contains GetText12, else GetText2.
                                                ' Element 0 of the value is not used here, unlike on
                                                ' the left insulator arm.
                                                If .SubMembers(iSub).StartNode.Name = StringTable.GetText188() Then
                                                    If _slopes(iSlope).panels(iPanel).RightIP_Arm.IPCA1P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).RightIP_Arm.IPCA1P = StringTable.GetText189() Then
                                                        ' The panel's own FindNode is used here, with the
                                                        ' name that RCAIPDict gives for GetText253.
                                                        symmetry = _slopes(iSlope).panels(iPanel).FindNode(_slopes(iSlope).panels(iPanel).RCAIPDict(StringTable.GetText253()), CType(2, Pat_Enums.NodeNameEnum), False).Symmetry
                                                        ' A node symmetry containing GetText12 makes the
                                                        ' name end in GetText12. Otherwise it ends in
                                                        ' GetText2.
                                                        startName = _slopes(iSlope).panels(iPanel).RCAIPDict(StringTable.GetText253()) & If(symmetry.Contains(StringTable.GetText12()), StringTable.GetText12(), StringTable.GetText2())
                                                        ' Node1P keeps the last resolved GetText188 name of
                                                        ' this arm.
                                                        _slopes(iSlope).panels(iPanel).RightIP_Arm.Node1P = startName
                                                    ElseIf _slopes(iSlope).panels(iPanel).RightIP_Arm.IPCA1P = StringTable.GetText208() Or (_slopes(iSlope).panels(iPanel).RightArm.WithDoubleSlope And (_slopes(iSlope).panels(iPanel).RightIP_Arm.IPCA1P = StringTable.GetText345() Or _slopes(iSlope).panels(iPanel).RightIP_Arm.IPCA1P = StringTable.GetText346())) Then
                                                        ' GetText2 suffix for the GetText208 or double-slope
                                                        ' placement.
                                                        startName = _slopes(iSlope).panels(iPanel).RCAIPDict(StringTable.GetText253()) & StringTable.GetText2()
                                                        _slopes(iSlope).panels(iPanel).RightIP_Arm.Node1P = startName
                                                    Else
                                                        ' GetText3 suffix otherwise.
                                                        startName = _slopes(iSlope).panels(iPanel).RCAIPDict(StringTable.GetText253()) & StringTable.GetText3()
                                                        _slopes(iSlope).panels(iPanel).RightIP_Arm.Node1P = startName
                                                    End If
                                                ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText189() Then
                                                    ' GetText189 with the GetText284 key and suffix
                                                    ' GetText2.
                                                    startName = _slopes(iSlope).panels(iPanel).RCAIPDict(StringTable.GetText284()) & StringTable.GetText2()
                                                    ' Node2P from the start.
                                                    _slopes(iSlope).panels(iPanel).RightIP_Arm.Node2P = startName
                                                ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText208() Then
                                                    ' Same choice for GetText208, driven by IPCA3P.
                                                    If _slopes(iSlope).panels(iPanel).RightIP_Arm.IPCA3P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).RightIP_Arm.IPCA3P = StringTable.GetText189() Then
                                                        ' Panel-level lookup with the GetText276 key.
                                                        symmetry = _slopes(iSlope).panels(iPanel).FindNode(_slopes(iSlope).panels(iPanel).RCAIPDict(StringTable.GetText276()), CType(2, Pat_Enums.NodeNameEnum), False).Symmetry
                                                        ' A symmetry-driven suffix, as for GetText188.
                                                        startName = _slopes(iSlope).panels(iPanel).RCAIPDict(StringTable.GetText276()) & If(symmetry.Contains(StringTable.GetText12()), StringTable.GetText12(), StringTable.GetText2())
                                                    ElseIf _slopes(iSlope).panels(iPanel).RightIP_Arm.IPCA3P = StringTable.GetText208() Or (_slopes(iSlope).panels(iPanel).RightArm.WithDoubleSlope And (_slopes(iSlope).panels(iPanel).RightIP_Arm.IPCA3P = StringTable.GetText345() Or _slopes(iSlope).panels(iPanel).RightIP_Arm.IPCA3P = StringTable.GetText346())) Then
                                                        ' GetText2 suffix.
                                                        startName = _slopes(iSlope).panels(iPanel).RCAIPDict(StringTable.GetText276()) & StringTable.GetText2()
                                                    Else
                                                        ' GetText3 suffix.
                                                        startName = _slopes(iSlope).panels(iPanel).RCAIPDict(StringTable.GetText276()) & StringTable.GetText3()
                                                    End If
                                                Else
                                                    ' Default split, after any rename.
                                                    SplitFirstToken(.SubMembers(iSub).StartNode.Name, nodeKey, nodeSuffix)
                                                    ' Looked up in RCAIPDict.
                                                    startName = _slopes(iSlope).panels(iPanel).RCAIPDict(nodeKey) & If(nodeSuffix = StringTable.GetText2(), StringTable.GetText3(), nodeSuffix)
                                                End If
                                                If .SubMembers(iSub).EndNode.Name = StringTable.GetText188() Then
                                                    ' IPCA1P choice for a GetText188 end.
                                                    If _slopes(iSlope).panels(iPanel).RightIP_Arm.IPCA1P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).RightIP_Arm.IPCA1P = StringTable.GetText189() Then
                                                        ' Panel-level lookup for the end.
                                                        symmetry = _slopes(iSlope).panels(iPanel).FindNode(_slopes(iSlope).panels(iPanel).RCAIPDict(StringTable.GetText253()), CType(2, Pat_Enums.NodeNameEnum), False).Symmetry
                                                        ' A symmetry-driven suffix for the end.
                                                        endName = _slopes(iSlope).panels(iPanel).RCAIPDict(StringTable.GetText253()) & If(symmetry.Contains(StringTable.GetText12()), StringTable.GetText12(), StringTable.GetText2())
                                                        ' The end overwrites Node1P after the start.
                                                        _slopes(iSlope).panels(iPanel).RightIP_Arm.Node1P = endName
                                                    ElseIf _slopes(iSlope).panels(iPanel).RightIP_Arm.IPCA1P = StringTable.GetText208() Or (_slopes(iSlope).panels(iPanel).RightArm.WithDoubleSlope And (_slopes(iSlope).panels(iPanel).RightIP_Arm.IPCA1P = StringTable.GetText345() Or _slopes(iSlope).panels(iPanel).RightIP_Arm.IPCA1P = StringTable.GetText346())) Then
                                                        ' GetText2 suffix for the end.
                                                        endName = _slopes(iSlope).panels(iPanel).RCAIPDict(StringTable.GetText253()) & StringTable.GetText2()
                                                        _slopes(iSlope).panels(iPanel).RightIP_Arm.Node1P = endName
                                                    Else
                                                        ' GetText3 suffix for the end.
                                                        endName = _slopes(iSlope).panels(iPanel).RCAIPDict(StringTable.GetText253()) & StringTable.GetText3()
                                                        _slopes(iSlope).panels(iPanel).RightIP_Arm.Node1P = endName
                                                    End If
                                                ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText189() Then
                                                    ' End GetText189 with the GetText284 key.
                                                    endName = _slopes(iSlope).panels(iPanel).RCAIPDict(StringTable.GetText284()) & StringTable.GetText2()
                                                    ' Node2P from the end.
                                                    _slopes(iSlope).panels(iPanel).RightIP_Arm.Node2P = endName
                                                ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText208() Then
                                                    ' IPCA3P choice for a GetText208 end.
                                                    If _slopes(iSlope).panels(iPanel).RightIP_Arm.IPCA3P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).RightIP_Arm.IPCA3P = StringTable.GetText189() Then
                                                        ' Panel-level lookup with the GetText276 key.
                                                        symmetry = _slopes(iSlope).panels(iPanel).FindNode(_slopes(iSlope).panels(iPanel).RCAIPDict(StringTable.GetText276()), CType(2, Pat_Enums.NodeNameEnum), False).Symmetry
                                                        ' A symmetry-driven suffix for the end.
                                                        endName = _slopes(iSlope).panels(iPanel).RCAIPDict(StringTable.GetText276()) & If(symmetry.Contains(StringTable.GetText12()), StringTable.GetText12(), StringTable.GetText2())
                                                    ElseIf _slopes(iSlope).panels(iPanel).RightIP_Arm.IPCA3P = StringTable.GetText208() Or (_slopes(iSlope).panels(iPanel).RightArm.WithDoubleSlope And (_slopes(iSlope).panels(iPanel).RightIP_Arm.IPCA3P = StringTable.GetText345() Or _slopes(iSlope).panels(iPanel).RightIP_Arm.IPCA3P = StringTable.GetText346())) Then
                                                        ' GetText2 suffix for the end.
                                                        endName = _slopes(iSlope).panels(iPanel).RCAIPDict(StringTable.GetText276()) & StringTable.GetText2()
                                                    Else
                                                        ' GetText3 suffix for the end.
                                                        endName = _slopes(iSlope).panels(iPanel).RCAIPDict(StringTable.GetText276()) & StringTable.GetText3()
                                                    End If
                                                Else
                                                    ' Default split for the end.
                                                    SplitFirstToken(.SubMembers(iSub).EndNode.Name, nodeKey, nodeSuffix)
                                                    ' Looked up in RCAIPDict.
                                                    endName = _slopes(iSlope).panels(iPanel).RCAIPDict(nodeKey) & If(nodeSuffix = StringTable.GetText2(), StringTable.GetText3(), nodeSuffix)
                                                End If
                                                ' The override result replaces the name from the
                                                ' chain.
                                                startName = LookupOverrideValue(_slopes(iSlope).panels(iPanel).RightIP_Arm, .SubMembers(iSub).StartNode.Name, startName)
                                                ' End override for the right insulator arm.
                                                endName = LookupOverrideValue(_slopes(iSlope).panels(iPanel).RightIP_Arm, .SubMembers(iSub).EndNode.Name, endName)
                                                ' Override results written.
                                                buffer.GetCell(row, 5).Value = startName
                                                buffer.GetCell(row, 6).Value = endName
                                                buffer.GetCell(row, 9).Value = Math.Round(.SubMembers(iSub).Rxfac, 10)
                                                buffer.GetCell(row, 10).Value = Math.Round(.SubMembers(iSub).Ryfac, 10)
                                                buffer.GetCell(row, 11).Value = Math.Round(.SubMembers(iSub).Rminfac, 10)
                                                buffer.GetCell(row, 12).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText428()
                                                ' Class row for this member.
                                                classRow = FindRowIndex(.MClass)
                                                ' Insulator pieces from CachedText429 on.
                                                buffer.GetCell(row, 7).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText429() & CStr(classRow)
                                                buffer.GetCell(row, 8).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText430() & CStr(classRow)
                                                buffer.GetCell(row, 13).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText431() & CStr(classRow)
                                                buffer.GetCell(row, 14).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText432() & CStr(classRow)
                                                buffer.GetCell(row, 15).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText433() & CStr(classRow)
                                                buffer.GetCell(row, 16).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText434() & CStr(classRow)
                                                buffer.GetCell(row, 17).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText435() & CStr(classRow)
                                                buffer.GetCell(row, 18).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText436() & CStr(classRow)
                                                buffer.GetCell(row, 19).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText437() & CStr(classRow)
                                                buffer.GetCell(row, 20).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText438() & CStr(classRow)
                                                buffer.GetCell(row, 21).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText439() & CStr(classRow)
                                                buffer.GetCell(row, 22).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText440() & CStr(classRow)
                                                ' Last formula of the row.
                                                buffer.GetCell(row, 23).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText441() & CStr(classRow)
                                                ' Next sheet row.
                                                row += 1
                                            Next
                                        End With
                                    End If
                                Next
                            End If
                        End If

                        'Back insulator arm
                        If _slopes(iSlope).panels(iPanel).BackIP_Arm IsNot Nothing Then
                            ' Back insulator arm counters, fresh for this part.
                            Dim partMemberCounts As New Dictionary(Of String, Integer)
                            Dim partGroupCounts As New Dictionary(Of String, Integer)
                            ' Walks BackIP_Arm's members.
                            For iMember = 0 To _slopes(iSlope).panels(iPanel).BackIP_Arm.Members.Count - 1
                                ' Filters against BackIP_Arm's BasicNodes.
                                If Not HasBoundaryNodeIn(_slopes(iSlope).panels(iPanel).BackIP_Arm.BasicNodes, _slopes(iSlope).panels(iPanel).BackIP_Arm.Members(iMember)) Then
                                    With _slopes(iSlope).panels(iPanel).BackIP_Arm.Members(iMember)
                                        ' With SameIP_Arm, GetText37 becomes GetText36 with factor
                                        ' 1 and GetText35 becomes GetText34 with factor 2. Any
                                        ' other code keeps its factor. Symm is always set to
                                        ' GetText164, and the front insulator arm is skipped
                                        ' below.
                                        If _slopes(iSlope).panels(iPanel).BackIP_Arm.SameIP_Arm Then
                                            ' The back insulator arm maps the other way: GetText37
                                            ' to GetText36 and GetText35 to GetText34.
                                            If .Symmetry = StringTable.GetText37() Then
                                                .Symmetry = StringTable.GetText36()
                                                ' Factor 1 for the GetText36 result.
                                                .MultFactor = 1
                                            ElseIf .Symmetry = StringTable.GetText35() Then
                                                .Symmetry = StringTable.GetText34()
                                                ' Factor 2 for the GetText34 result.
                                                .MultFactor = 2
                                            End If
                                            ' Symm is set even for codes that neither branch
                                            ' changes, unlike MultFactor.
                                            .Symm = StringTable.GetText164()
                                        End If
                                        ' Runs after the rewrite, so excluded members are still
                                        ' rewritten.
                                        If ExportOptions.SkipExcludedClass And .MClass = StringTable.GetText363() Then Continue For
                                        For iSub As Integer = 0 To .Divisions - 1
                                            ' Per-group counting within this arm.
                                            If .Divisions = 1 Then
                                                If partGroupCounts.ContainsKey(.GroupNameFormula) Then
                                                    If .CreationType <> StringTable.CachedText377() Then
                                                        partGroupCounts(.GroupNameFormula) += 1
                                                    End If
                                                Else
                                                    partGroupCounts(.GroupNameFormula) = 1
                                                End If
                                                ' Column 1 from the group count.
                                                buffer.GetCell(row, 1).FormulaA1 = .MNameFormula & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText411() & CStr(partGroupCounts(.GroupNameFormula)) & StringTable.CachedText380())
                                                .SubMembers(iSub).MNameFormula = .MNameFormula & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText411() & CStr(partGroupCounts(.GroupNameFormula)) & StringTable.CachedText380())
                                                .SubMembers(iSub).Name = .Name & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText412() & CStr(partGroupCounts(.GroupNameFormula)))
                                            Else
                                                ' Per-name-formula counting for divided members.
                                                If partMemberCounts.ContainsKey(.MNameFormula) Then
                                                    partMemberCounts(.MNameFormula) += 1
                                                Else
                                                    partMemberCounts(.MNameFormula) = 1
                                                End If
                                                ' The number is always appended.
                                                buffer.GetCell(row, 1).FormulaA1 = .MNameFormula & StringTable.CachedText411() & CStr(partMemberCounts(.MNameFormula)) & StringTable.CachedText380()
                                                .SubMembers(iSub).MNameFormula = .MNameFormula & StringTable.CachedText411() & CStr(partMemberCounts(.MNameFormula)) & StringTable.CachedText380()
                                                .SubMembers(iSub).Name = .Name & StringTable.CachedText412() & CStr(partMemberCounts(.MNameFormula))
                                            End If
                                            ' Group formula column.
                                            buffer.GetCell(row, 2).FormulaA1 = .GroupNameFormula
                                            buffer.GetCell(row, 3).Value = _slopes(iSlope).panels(iPanel).SectionNum
                                            ' Rewritten symmetry when SameIP_Arm applied.
                                            buffer.GetCell(row, 4).Value = .Symmetry
                                            If .SubMembers(iSub).StartNode.Name = StringTable.GetText188() Then
                                                ' When IPCA1P is GetText188 or GetText189, the
                                                ' suffix is GetText13 if the panel node symmetry
                                                ' contains GetText13, else GetText2. The back side
                                                ' uses GetText13 where the right side uses
                                                ' GetText12.
                                                If _slopes(iSlope).panels(iPanel).BackIP_Arm.IPCA1P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).BackIP_Arm.IPCA1P = StringTable.GetText189() Then
                                                    ' The panel's own FindNode is used with the
                                                    ' BCAIPDict name for GetText253.
                                                    symmetry = _slopes(iSlope).panels(iPanel).FindNode(_slopes(iSlope).panels(iPanel).BCAIPDict(StringTable.GetText253()), CType(2, Pat_Enums.NodeNameEnum), False).Symmetry
                                                    ' Worked case: a node symmetry containing GetText13
                                                    ' gives a name ending in GetText13; any other gives
                                                    ' GetText2.
                                                    startName = _slopes(iSlope).panels(iPanel).BCAIPDict(StringTable.GetText253()) & If(symmetry.Contains(StringTable.GetText13()), StringTable.GetText13(), StringTable.GetText2())
                                                    ' The resolved name is stored on BackIP_Arm as
                                                    ' Node1P or Node2P. The GetText208 branch stores
                                                    ' nothing.
                                                    _slopes(iSlope).panels(iPanel).BackIP_Arm.Node1P = startName
                                                ElseIf _slopes(iSlope).panels(iPanel).BackIP_Arm.IPCA1P = StringTable.GetText208() Or (_slopes(iSlope).panels(iPanel).BackArm.WithDoubleSlope And (_slopes(iSlope).panels(iPanel).BackIP_Arm.IPCA1P = StringTable.GetText345() Or _slopes(iSlope).panels(iPanel).BackIP_Arm.IPCA1P = StringTable.GetText346())) Then
                                                    ' BackArm.WithDoubleSlope is read whenever this
                                                    ' ElseIf is tested, since Or and And evaluate every
                                                    ' operand.
                                                    startName = _slopes(iSlope).panels(iPanel).BCAIPDict(StringTable.GetText253()) & StringTable.GetText2()
                                                    ' Node1P from the GetText2 branch.
                                                    _slopes(iSlope).panels(iPanel).BackIP_Arm.Node1P = startName
                                                Else
                                                    ' GetText3 suffix otherwise.
                                                    startName = _slopes(iSlope).panels(iPanel).BCAIPDict(StringTable.GetText253()) & StringTable.GetText3()
                                                    ' Node1P from the GetText3 branch.
                                                    _slopes(iSlope).panels(iPanel).BackIP_Arm.Node1P = startName
                                                End If
                                            ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText189() Then
                                                ' GetText189 with the GetText284 key.
                                                startName = _slopes(iSlope).panels(iPanel).BCAIPDict(StringTable.GetText284()) & StringTable.GetText2()
                                                ' Node2P from the start.
                                                _slopes(iSlope).panels(iPanel).BackIP_Arm.Node2P = startName
                                            ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText208() Then
                                                ' IPCA3P choice for GetText208.
                                                If _slopes(iSlope).panels(iPanel).BackIP_Arm.IPCA3P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).BackIP_Arm.IPCA3P = StringTable.GetText189() Then
                                                    ' Panel-level lookup with the GetText276 key.
                                                    symmetry = _slopes(iSlope).panels(iPanel).FindNode(_slopes(iSlope).panels(iPanel).BCAIPDict(StringTable.GetText276()), CType(2, Pat_Enums.NodeNameEnum), False).Symmetry
                                                    ' A GetText13-driven suffix.
                                                    startName = _slopes(iSlope).panels(iPanel).BCAIPDict(StringTable.GetText276()) & If(symmetry.Contains(StringTable.GetText13()), StringTable.GetText13(), StringTable.GetText2())
                                                ElseIf _slopes(iSlope).panels(iPanel).BackIP_Arm.IPCA3P = StringTable.GetText208() Or (_slopes(iSlope).panels(iPanel).BackArm.WithDoubleSlope And (_slopes(iSlope).panels(iPanel).BackIP_Arm.IPCA3P = StringTable.GetText345() Or _slopes(iSlope).panels(iPanel).BackIP_Arm.IPCA3P = StringTable.GetText346())) Then
                                                    ' GetText2 suffix.
                                                    startName = _slopes(iSlope).panels(iPanel).BCAIPDict(StringTable.GetText276()) & StringTable.GetText2()
                                                Else
                                                    ' GetText3 suffix.
                                                    startName = _slopes(iSlope).panels(iPanel).BCAIPDict(StringTable.GetText276()) & StringTable.GetText3()
                                                End If
                                            Else
                                                ' Default split.
                                                SplitFirstToken(.SubMembers(iSub).StartNode.Name, nodeKey, nodeSuffix)
                                                ' Looked up in BCAIPDict.
                                                startName = _slopes(iSlope).panels(iPanel).BCAIPDict(nodeKey) & If(nodeSuffix = StringTable.GetText2(), StringTable.GetText3(), nodeSuffix)
                                            End If
                                            If .SubMembers(iSub).EndNode.Name = StringTable.GetText188() Then
                                                ' IPCA1P choice for a GetText188 end.
                                                If _slopes(iSlope).panels(iPanel).BackIP_Arm.IPCA1P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).BackIP_Arm.IPCA1P = StringTable.GetText189() Then
                                                    ' Panel-level lookup for the end.
                                                    symmetry = _slopes(iSlope).panels(iPanel).FindNode(_slopes(iSlope).panels(iPanel).BCAIPDict(StringTable.GetText253()), CType(2, Pat_Enums.NodeNameEnum), False).Symmetry
                                                    ' A GetText13-driven suffix for the end.
                                                    endName = _slopes(iSlope).panels(iPanel).BCAIPDict(StringTable.GetText253()) & If(symmetry.Contains(StringTable.GetText13()), StringTable.GetText13(), StringTable.GetText2())
                                                    ' The end overwrites Node1P after the start.
                                                    _slopes(iSlope).panels(iPanel).BackIP_Arm.Node1P = endName
                                                ElseIf _slopes(iSlope).panels(iPanel).BackIP_Arm.IPCA1P = StringTable.GetText208() Or (_slopes(iSlope).panels(iPanel).BackArm.WithDoubleSlope And (_slopes(iSlope).panels(iPanel).BackIP_Arm.IPCA1P = StringTable.GetText345() Or _slopes(iSlope).panels(iPanel).BackIP_Arm.IPCA1P = StringTable.GetText346())) Then
                                                    ' GetText2 suffix for the end.
                                                    endName = _slopes(iSlope).panels(iPanel).BCAIPDict(StringTable.GetText253()) & StringTable.GetText2()
                                                    _slopes(iSlope).panels(iPanel).BackIP_Arm.Node1P = endName
                                                Else
                                                    ' GetText3 suffix for the end.
                                                    endName = _slopes(iSlope).panels(iPanel).BCAIPDict(StringTable.GetText253()) & StringTable.GetText3()
                                                    _slopes(iSlope).panels(iPanel).BackIP_Arm.Node1P = endName
                                                End If
                                            ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText189() Then
                                                ' End GetText189 with the GetText284 key.
                                                endName = _slopes(iSlope).panels(iPanel).BCAIPDict(StringTable.GetText284()) & StringTable.GetText2()
                                                ' Node2P from the end.
                                                _slopes(iSlope).panels(iPanel).BackIP_Arm.Node2P = endName
                                            ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText208() Then
                                                ' IPCA3P choice for a GetText208 end.
                                                If _slopes(iSlope).panels(iPanel).BackIP_Arm.IPCA3P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).BackIP_Arm.IPCA3P = StringTable.GetText189() Then
                                                    ' Panel-level lookup with the GetText276 key.
                                                    symmetry = _slopes(iSlope).panels(iPanel).FindNode(_slopes(iSlope).panels(iPanel).BCAIPDict(StringTable.GetText276()), CType(2, Pat_Enums.NodeNameEnum), False).Symmetry
                                                    ' A GetText13-driven suffix.
                                                    endName = _slopes(iSlope).panels(iPanel).BCAIPDict(StringTable.GetText276()) & If(symmetry.Contains(StringTable.GetText13()), StringTable.GetText13(), StringTable.GetText2())
                                                ElseIf _slopes(iSlope).panels(iPanel).BackIP_Arm.IPCA3P = StringTable.GetText208() Or (_slopes(iSlope).panels(iPanel).BackArm.WithDoubleSlope And (_slopes(iSlope).panels(iPanel).BackIP_Arm.IPCA3P = StringTable.GetText345() Or _slopes(iSlope).panels(iPanel).BackIP_Arm.IPCA3P = StringTable.GetText346())) Then
                                                    ' GetText2 suffix.
                                                    endName = _slopes(iSlope).panels(iPanel).BCAIPDict(StringTable.GetText276()) & StringTable.GetText2()
                                                Else
                                                    ' GetText3 suffix.
                                                    endName = _slopes(iSlope).panels(iPanel).BCAIPDict(StringTable.GetText276()) & StringTable.GetText3()
                                                End If
                                            Else
                                                ' Default split for the end.
                                                SplitFirstToken(.SubMembers(iSub).EndNode.Name, nodeKey, nodeSuffix)
                                                ' Looked up in BCAIPDict.
                                                endName = _slopes(iSlope).panels(iPanel).BCAIPDict(nodeKey) & If(nodeSuffix = StringTable.GetText2(), StringTable.GetText3(), nodeSuffix)
                                            End If
                                            ' The override result replaces the name from the
                                            ' chain.
                                            startName = LookupOverrideValue(_slopes(iSlope).panels(iPanel).BackIP_Arm, .SubMembers(iSub).StartNode.Name, startName)
                                            ' End override for the back insulator arm.
                                            endName = LookupOverrideValue(_slopes(iSlope).panels(iPanel).BackIP_Arm, .SubMembers(iSub).EndNode.Name, endName)
                                            ' Override results written.
                                            buffer.GetCell(row, 5).Value = startName
                                            buffer.GetCell(row, 6).Value = endName
                                            buffer.GetCell(row, 9).Value = Math.Round(.SubMembers(iSub).Rxfac, 10)
                                            buffer.GetCell(row, 10).Value = Math.Round(.SubMembers(iSub).Ryfac, 10)
                                            buffer.GetCell(row, 11).Value = Math.Round(.SubMembers(iSub).Rminfac, 10)
                                            buffer.GetCell(row, 12).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText428()
                                            ' Class row for this member.
                                            classRow = FindRowIndex(.MClass)
                                            ' Insulator pieces from CachedText429 on.
                                            buffer.GetCell(row, 7).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText429() & CStr(classRow)
                                            buffer.GetCell(row, 8).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText430() & CStr(classRow)
                                            buffer.GetCell(row, 13).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText431() & CStr(classRow)
                                            buffer.GetCell(row, 14).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText432() & CStr(classRow)
                                            buffer.GetCell(row, 15).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText433() & CStr(classRow)
                                            buffer.GetCell(row, 16).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText434() & CStr(classRow)
                                            buffer.GetCell(row, 17).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText435() & CStr(classRow)
                                            buffer.GetCell(row, 18).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText436() & CStr(classRow)
                                            buffer.GetCell(row, 19).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText437() & CStr(classRow)
                                            buffer.GetCell(row, 20).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText438() & CStr(classRow)
                                            buffer.GetCell(row, 21).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText439() & CStr(classRow)
                                            buffer.GetCell(row, 22).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText440() & CStr(classRow)
                                            ' Last formula of the row.
                                            buffer.GetCell(row, 23).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText441() & CStr(classRow)
                                            ' Next sheet row.
                                            row += 1
                                        Next
                                    End With
                                End If
                            Next
                        End If

                        'Front insulator arm
                        If _slopes(iSlope).panels(iPanel).FrontIP_Arm IsNot Nothing Then
                            ' If(..., False) turns a missing BackIP_Arm into False, so the front
                            ' insulator arm is written unless the back one has SameIP_Arm.
                            If Not If(_slopes(iSlope).panels(iPanel).BackIP_Arm?.SameIP_Arm, False) Then
                            ' Front insulator arm counters, fresh for this part.
                            Dim partMemberCounts As New Dictionary(Of String, Integer)
                            Dim partGroupCounts As New Dictionary(Of String, Integer)
                            ' Walks FrontIP_Arm's members.
                            For iMember = 0 To _slopes(iSlope).panels(iPanel).FrontIP_Arm.Members.Count - 1
                                ' Filters against FrontIP_Arm's BasicNodes.
                                If Not HasBoundaryNodeIn(_slopes(iSlope).panels(iPanel).FrontIP_Arm.BasicNodes, _slopes(iSlope).panels(iPanel).FrontIP_Arm.Members(iMember)) Then
                                    With _slopes(iSlope).panels(iPanel).FrontIP_Arm.Members(iMember)
                                        ' No symmetry rewrite on the front insulator arm.
                                        If ExportOptions.SkipExcludedClass And .MClass = StringTable.GetText363() Then Continue For
                                        For iSub As Integer = 0 To .Divisions - 1
                                            ' Per-group counting within this arm.
                                            If .Divisions = 1 Then
                                                If partGroupCounts.ContainsKey(.GroupNameFormula) Then
                                                    If .CreationType <> StringTable.CachedText377() Then
                                                        partGroupCounts(.GroupNameFormula) += 1
                                                    End If
                                                Else
                                                    partGroupCounts(.GroupNameFormula) = 1
                                                End If
                                                ' Column 1 from the group count.
                                                buffer.GetCell(row, 1).FormulaA1 = .MNameFormula & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText411() & CStr(partGroupCounts(.GroupNameFormula)) & StringTable.CachedText380())
                                                .SubMembers(iSub).MNameFormula = .MNameFormula & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText411() & CStr(partGroupCounts(.GroupNameFormula)) & StringTable.CachedText380())
                                                .SubMembers(iSub).Name = .Name & If(partGroupCounts(.GroupNameFormula) = 1, StringTable.GetText0(), StringTable.CachedText412() & CStr(partGroupCounts(.GroupNameFormula)))
                                            Else
                                                ' Per-name-formula counting for divided members.
                                                If partMemberCounts.ContainsKey(.MNameFormula) Then
                                                    partMemberCounts(.MNameFormula) += 1
                                                Else
                                                    partMemberCounts(.MNameFormula) = 1
                                                End If
                                                ' The number is always appended.
                                                buffer.GetCell(row, 1).FormulaA1 = .MNameFormula & StringTable.CachedText411() & CStr(partMemberCounts(.MNameFormula)) & StringTable.CachedText380()
                                                .SubMembers(iSub).MNameFormula = .MNameFormula & StringTable.CachedText411() & CStr(partMemberCounts(.MNameFormula)) & StringTable.CachedText380()
                                                .SubMembers(iSub).Name = .Name & StringTable.CachedText412() & CStr(partMemberCounts(.MNameFormula))
                                            End If
                                            ' Group formula column.
                                            buffer.GetCell(row, 2).FormulaA1 = .GroupNameFormula
                                            buffer.GetCell(row, 3).Value = _slopes(iSlope).panels(iPanel).SectionNum
                                            ' Stored symmetry.
                                            buffer.GetCell(row, 4).Value = .Symmetry
                                            ' Renaming happens only when the back arm has SameArm,
                                            ' and it uses no symmetry lookup. An end named
                                            ' GetText188 whose IPCA1P is neither GetText188 nor
                                            ' GetText189, or an end named GetText208 whose IPCA3P
                                            ' is neither, gets GetText2 changed to GetText13. An
                                            ' end named GetText202 or GetText348 under the same
                                            ' IPCA tests gets GetText12 changed to GetText11. A
                                            ' missing BackArm makes the condition False.
                                            If _slopes(iSlope).panels(iPanel).BackArm?.SameArm Then
                                                ' The saved start name is tested by both rename
                                                ' conditions below.
                                                Dim nodeName As String = .SubMembers(iSub).StartNode.Name
                                                ' No InStr check here. String.Replace returns the
                                                ' text unchanged when there is nothing to replace,
                                                ' so a name without GetText2 passes through as it
                                                ' is.
                                                If (nodeName = StringTable.GetText188() AndAlso Not (_slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA1P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA1P = StringTable.GetText189())) Or (nodeName = StringTable.GetText208() AndAlso Not (_slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA3P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA3P = StringTable.GetText189())) Then
                                                    ' GetText2 becomes GetText13 in the start name.
                                                    .SubMembers(iSub).StartNode.Name = .SubMembers(iSub).StartNode.Name.Replace(StringTable.GetText2(), StringTable.GetText13())
                                                End If
                                                ' This test reads the saved name, so it depends only
                                                ' on the original start name.
                                                If (nodeName = StringTable.GetText202() AndAlso Not (_slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA1P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA1P = StringTable.GetText189())) Or (nodeName = StringTable.GetText348() AndAlso Not (_slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA3P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA3P = StringTable.GetText189())) Then
                                                    ' GetText12 becomes GetText11 in the start name.
                                                    .SubMembers(iSub).StartNode.Name = .SubMembers(iSub).StartNode.Name.Replace(StringTable.GetText12(), StringTable.GetText11())
                                                End If
                                                ' The end name is saved before its renames.
                                                nodeName = .SubMembers(iSub).EndNode.Name
                                                ' End rename from GetText2 to GetText13 under the
                                                ' same IPCA tests.
                                                If (nodeName = StringTable.GetText188() AndAlso Not (_slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA1P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA1P = StringTable.GetText189())) Or (nodeName = StringTable.GetText208() AndAlso Not (_slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA3P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA3P = StringTable.GetText189())) Then
                                                    ' GetText2 becomes GetText13 in the end name.
                                                    .SubMembers(iSub).EndNode.Name = .SubMembers(iSub).EndNode.Name.Replace(StringTable.GetText2(), StringTable.GetText13())
                                                End If
                                                ' End rename from GetText12 to GetText11 for
                                                ' GetText202 or GetText348.
                                                If (nodeName = StringTable.GetText202() AndAlso Not (_slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA1P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA1P = StringTable.GetText189())) Or (nodeName = StringTable.GetText348() AndAlso Not (_slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA3P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA3P = StringTable.GetText189())) Then
                                                    ' GetText12 becomes GetText11 in the end name.
                                                    .SubMembers(iSub).EndNode.Name = .SubMembers(iSub).EndNode.Name.Replace(StringTable.GetText12(), StringTable.GetText11())
                                                End If
                                            End If
                                            ' Suffix choice matches the left insulator arm:
                                            ' element 0 of the value for GetText188 or GetText189,
                                            ' GetText2 for GetText208 or a double-slope front arm,
                                            ' otherwise GetText3. And evaluates both operands, so
                                            ' FrontArm must exist whenever IPCA1P is not
                                            ' GetText208.
                                            If .SubMembers(iSub).StartNode.Name = StringTable.GetText188() Then
                                                ' Element 0 suffix when IPCA1P is GetText188 or
                                                ' GetText189.
                                                If _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA1P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA1P = StringTable.GetText189() Then
                                                    ' The FCAIPDict value is read twice, once for the
                                                    ' name and once for its element 0.
                                                    startName = _slopes(iSlope).panels(iPanel).FCAIPDict(StringTable.GetText253()) & CStr(_slopes(iSlope).panels(iPanel).FCAIPDict(StringTable.GetText253())(0))
                                                    ' Node1P keeps the last resolved GetText188 name.
                                                    _slopes(iSlope).panels(iPanel).FrontIP_Arm.Node1P = startName
                                                ElseIf _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA1P = StringTable.GetText208() Or (_slopes(iSlope).panels(iPanel).FrontArm.WithDoubleSlope And (_slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA1P = StringTable.GetText345() Or _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA1P = StringTable.GetText346())) Then
                                                    ' GetText2 suffix.
                                                    startName = _slopes(iSlope).panels(iPanel).FCAIPDict(StringTable.GetText253()) & StringTable.GetText2()
                                                    _slopes(iSlope).panels(iPanel).FrontIP_Arm.Node1P = startName
                                                Else
                                                    ' GetText3 suffix.
                                                    startName = _slopes(iSlope).panels(iPanel).FCAIPDict(StringTable.GetText253()) & StringTable.GetText3()
                                                    _slopes(iSlope).panels(iPanel).FrontIP_Arm.Node1P = startName
                                                End If
                                            ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText189() Then
                                                ' GetText189 with the GetText284 key.
                                                startName = _slopes(iSlope).panels(iPanel).FCAIPDict(StringTable.GetText284()) & StringTable.GetText2()
                                                ' Node2P from the start.
                                                _slopes(iSlope).panels(iPanel).FrontIP_Arm.Node2P = startName
                                            ElseIf .SubMembers(iSub).StartNode.Name = StringTable.GetText208() Then
                                                ' IPCA3P choice for GetText208.
                                                If _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA3P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA3P = StringTable.GetText189() Then
                                                    ' Element 0 suffix.
                                                    startName = _slopes(iSlope).panels(iPanel).FCAIPDict(StringTable.GetText276()) & CStr(_slopes(iSlope).panels(iPanel).FCAIPDict(StringTable.GetText276())(0))
                                                ElseIf _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA3P = StringTable.GetText208() Or (_slopes(iSlope).panels(iPanel).FrontArm.WithDoubleSlope And (_slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA3P = StringTable.GetText345() Or _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA3P = StringTable.GetText346())) Then
                                                    ' GetText2 suffix.
                                                    startName = _slopes(iSlope).panels(iPanel).FCAIPDict(StringTable.GetText276()) & StringTable.GetText2()
                                                Else
                                                    ' GetText3 suffix.
                                                    startName = _slopes(iSlope).panels(iPanel).FCAIPDict(StringTable.GetText276()) & StringTable.GetText3()
                                                End If
                                            Else
                                                ' Default split after any rename.
                                                SplitFirstToken(.SubMembers(iSub).StartNode.Name, nodeKey, nodeSuffix)
                                                ' Looked up in FCAIPDict.
                                                startName = _slopes(iSlope).panels(iPanel).FCAIPDict(nodeKey) & If(nodeSuffix = StringTable.GetText2(), StringTable.GetText3(), nodeSuffix)
                                            End If
                                            If .SubMembers(iSub).EndNode.Name = StringTable.GetText188() Then
                                                ' IPCA1P choice for a GetText188 end.
                                                If _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA1P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA1P = StringTable.GetText189() Then
                                                    ' Element 0 suffix for the end.
                                                    endName = _slopes(iSlope).panels(iPanel).FCAIPDict(StringTable.GetText253()) & CStr(_slopes(iSlope).panels(iPanel).FCAIPDict(StringTable.GetText253())(0))
                                                    ' The end overwrites Node1P after the start.
                                                    _slopes(iSlope).panels(iPanel).FrontIP_Arm.Node1P = endName
                                                ElseIf _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA1P = StringTable.GetText208() Or (_slopes(iSlope).panels(iPanel).FrontArm.WithDoubleSlope And (_slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA1P = StringTable.GetText345() Or _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA1P = StringTable.GetText346())) Then
                                                    ' GetText2 suffix for the end.
                                                    endName = _slopes(iSlope).panels(iPanel).FCAIPDict(StringTable.GetText253()) & StringTable.GetText2()
                                                    _slopes(iSlope).panels(iPanel).FrontIP_Arm.Node1P = endName
                                                Else
                                                    ' GetText3 suffix for the end.
                                                    endName = _slopes(iSlope).panels(iPanel).FCAIPDict(StringTable.GetText253()) & StringTable.GetText3()
                                                    _slopes(iSlope).panels(iPanel).FrontIP_Arm.Node1P = endName
                                                End If
                                            ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText189() Then
                                                ' End GetText189 with the GetText284 key.
                                                endName = _slopes(iSlope).panels(iPanel).FCAIPDict(StringTable.GetText284()) & StringTable.GetText2()
                                                ' Node2P from the end.
                                                _slopes(iSlope).panels(iPanel).FrontIP_Arm.Node2P = endName
                                            ElseIf .SubMembers(iSub).EndNode.Name = StringTable.GetText208() Then
                                                ' IPCA3P choice for a GetText208 end.
                                                If _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA3P = StringTable.GetText188() Or _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA3P = StringTable.GetText189() Then
                                                    ' Element 0 suffix for the end.
                                                    endName = _slopes(iSlope).panels(iPanel).FCAIPDict(StringTable.GetText276()) & CStr(_slopes(iSlope).panels(iPanel).FCAIPDict(StringTable.GetText276())(0))
                                                ElseIf _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA3P = StringTable.GetText208() Or (_slopes(iSlope).panels(iPanel).FrontArm.WithDoubleSlope And (_slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA3P = StringTable.GetText345() Or _slopes(iSlope).panels(iPanel).FrontIP_Arm.IPCA3P = StringTable.GetText346())) Then
                                                    ' GetText2 suffix for the end.
                                                    endName = _slopes(iSlope).panels(iPanel).FCAIPDict(StringTable.GetText276()) & StringTable.GetText2()
                                                Else
                                                    ' GetText3 suffix for the end.
                                                    endName = _slopes(iSlope).panels(iPanel).FCAIPDict(StringTable.GetText276()) & StringTable.GetText3()
                                                End If
                                            Else
                                                ' Default split for the end.
                                                SplitFirstToken(.SubMembers(iSub).EndNode.Name, nodeKey, nodeSuffix)
                                                ' Looked up in FCAIPDict.
                                                endName = _slopes(iSlope).panels(iPanel).FCAIPDict(nodeKey) & If(nodeSuffix = StringTable.GetText2(), StringTable.GetText3(), nodeSuffix)
                                            End If
                                            ' The override result replaces the name from the
                                            ' chain.
                                            startName = LookupOverrideValue(_slopes(iSlope).panels(iPanel).FrontIP_Arm, .SubMembers(iSub).StartNode.Name, startName)
                                            ' End override for the front insulator arm.
                                            endName = LookupOverrideValue(_slopes(iSlope).panels(iPanel).FrontIP_Arm, .SubMembers(iSub).EndNode.Name, endName)
                                            ' Override results written.
                                            buffer.GetCell(row, 5).Value = startName
                                            buffer.GetCell(row, 6).Value = endName
                                            buffer.GetCell(row, 9).Value = Math.Round(.SubMembers(iSub).Rxfac, 10)
                                            buffer.GetCell(row, 10).Value = Math.Round(.SubMembers(iSub).Ryfac, 10)
                                            buffer.GetCell(row, 11).Value = Math.Round(.SubMembers(iSub).Rminfac, 10)
                                            buffer.GetCell(row, 12).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText428()
                                            ' Class row for this member.
                                            classRow = FindRowIndex(.MClass)
                                            ' Insulator pieces from CachedText429 on.
                                            buffer.GetCell(row, 7).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText429() & CStr(classRow)
                                            buffer.GetCell(row, 8).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText430() & CStr(classRow)
                                            buffer.GetCell(row, 13).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText431() & CStr(classRow)
                                            buffer.GetCell(row, 14).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText432() & CStr(classRow)
                                            buffer.GetCell(row, 15).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText433() & CStr(classRow)
                                            buffer.GetCell(row, 16).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText434() & CStr(classRow)
                                            buffer.GetCell(row, 17).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText435() & CStr(classRow)
                                            buffer.GetCell(row, 18).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText436() & CStr(classRow)
                                            buffer.GetCell(row, 19).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText437() & CStr(classRow)
                                            buffer.GetCell(row, 20).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText438() & CStr(classRow)
                                            buffer.GetCell(row, 21).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText439() & CStr(classRow)
                                            buffer.GetCell(row, 22).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText440() & CStr(classRow)
                                            ' Last formula of the row.
                                            buffer.GetCell(row, 23).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText441() & CStr(classRow)
                                            ' Next sheet row.
                                            row += 1
                                        Next
                                    End With
                                End If
                            Next
                            End If
                        End If

                        'Remember extension panels for later slopes
                        If iSlope >= SlopeCount AndAlso DirectCast(_slopes(iSlope).panels(iPanel), PanelsInfo).PanelType = StringTable.GetText319() Then
                            ' This tests the current panel's type, while the template search at
                            ' the top of the loop tests panels(0). A slope whose first panel has a
                            ' different type can still store panels here but never searches for a
                            ' template.
                            If ExportOptions.ExtensionPanels.ContainsKey(_slopes(iSlope).slopeName) Then
                                ' The panel is added after its names are written, so it is never
                                ' its own template, and a later equal panel copies the names just
                                ' assigned to it. A panel that used a template is stored as well,
                                ' so equal panels accumulate in the list.
                                ExportOptions.ExtensionPanels(_slopes(iSlope).slopeName).Add(_slopes(iSlope).panels(iPanel))
                            Else
                                ' The first panel stored under a slope name creates a one-element
                                ' list. Slopes that share a slope name share this list.
                                ExportOptions.ExtensionPanels(_slopes(iSlope).slopeName) = New List(Of Panel) From {_slopes(iSlope).panels(iPanel)}
                            End If
                        End If
                    Next
                Next
                ' Counts are read from the buffer before Flush.
                rowCount = buffer.RowCount
                ' Count of cells holding content in the buffer.
                nonBlankCount = buffer.NonBlankCellCount
                ' Count of cells holding formulas in the buffer.
                formulaCount = buffer.FormulaCellCount
                ' The 28 and the starting row 1 match the buffer created at the top.
                LogTimedSummary(_wireSheet.Name, StringTable.GetText325(), watch, rowCount, 28, nonBlankCount, formulaCount, 1, True)
                ' The buffer is flushed once. Angle assignment, the panel sheet fill and the
                ' optional TOW step run only after it, in that order.
                RunLoggedStep(_wireSheet.Name, rowCount, 28, nonBlankCount, formulaCount, 1, AddressOf buffer.Flush)
                ' AssignAngleMembers is passed as a delegate. The AngleEntries list it uses was
                ' filled during the loops and refers to rows that are now on the sheet.
                RunTimedStep(StringTable.CachedText444(), AddressOf angleAssigner.AssignAngleMembers)
                ' Columns 5 and 6 are the start and end node columns.
                RunTimedStep(StringTable.CachedText445(), Sub() _PostProcessClearanceDefinitions(_wireSheet, New Integer() {5, 6}))
                ' IsOptiTower is read only here, after all rows are written. When it is False the
                ' method ends after the clearance step.
                If IsOptiTower Then
                    ' AddAngleMembersForTOW receives the wire sheet itself. The buffer has already
                    ' been flushed by this point.
                    RunTimedStep(StringTable.CachedText446(), Sub() PLSData.AddAngleMembersForTOW(_wireSheet))
                End If
            Catch ex As Exception
                ' Logs the slope and panel indices reached, then Throw rethrows the same exception
                ' with its original stack trace.
                LoggerHelper.CreateLogger(StringTable.GetText52()).Debug(StringTable.CachedText447(), iSlope, iPanel)
                ' If the failure came after the loops, for example during the flush, the logged
                ' iSlope equals _slopes.Count, because a finished For loop leaves its counter one
                ' past the end value.
                Throw
            End Try
        End Sub

    End Class
End Namespace
