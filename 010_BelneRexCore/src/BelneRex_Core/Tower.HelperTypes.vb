' Small helper classes nested in Tower, most of which hold state in public fields so that one
' method can be passed as a predicate or action to searches over nodes, panels, arms, contexts and
' sheet rows. The caller sets the fields first and then uses the method as a delegate. The copy
' constructors copy only the fields they name, so any other field of the copy starts as Nothing or
' zero. MemberRowWriter splits its output: WriteMemberRow puts values straight into sheet buffers
' and queues formulas and member numbers, and a later Flush writes the queued items to
' ReportSheet3.
Imports AlreTor
Imports BelneRex_Core.Tower
Imports Serilog
Imports ClosedXML.Excel
Imports DecimalPoints
Imports System.Runtime.CompilerServices

Namespace BelneRex_Core
Partial Public Class Tower

    Partial Friend NotInheritable Class CaBodyNameMatcher
        ''' <summary>
        ''' The panel whose front body names the two matchers compare against; it must be set before
        ''' either matcher runs.
        ''' </summary>
        Public Frame As Panel

        Friend Function MatchesFrontBody1(p As Pat_Node) As Boolean
            Return p.Name = Frame.FrontCABody1P
        End Function

        Friend Function MatchesFrontBody2(p As Pat_Node) As Boolean
            Return p.Name = Frame.FrontCABody2P
        End Function
    End Class

    Friend NotInheritable Class ContextMatchFilter
        Public Context As ContextItem
        Public ContextPredicate As Func(Of ContextItem, Boolean)

        ''' <summary>
        ''' Copies only Context, so ContextPredicate on the new instance starts as Nothing.
        ''' </summary>
        Public Sub New(p As ContextMatchFilter)
            If p IsNot Nothing Then
                Context = p.Context
            End If
        End Sub

        ''' <summary>
        ''' Compares by reference, so an item matches only when its RepresentativeContext is this
        ''' very object, not just an equal one.
        ''' </summary>
        Friend Function MatchesContext(p As ContextItem) As Boolean
            Return p.RepresentativeContext Is Context
        End Function
    End Class

    Friend NotInheritable Class CountLimitFilter
        Public Limits As Dictionary(Of String, Integer)
        Public LimitPredicate As Func(Of Object, Boolean)

        Public Sub New(p As CountLimitFilter)
            If p IsNot Nothing Then
                Limits = p.Limits
            End If
        End Sub

        ''' <summary>
        ''' True when the key from CStr(p) has no count in ExportOptions.OI yet, or its count is
        ''' strictly below its limit. For example, a count of 3 against a limit of 3 gives False,
        ''' and a count of 2 gives True. Limits must hold every key that OI holds, or the dictionary
        ''' lookup throws.
        ''' </summary>
        Friend Function WithinLimit(p As Object) As Boolean
            Return Not ExportOptions.OI.ContainsKey(CStr(p)) OrElse ExportOptions.OI(CStr(p)) < Limits(CStr(p))
        End Function
    End Class

    Friend NotInheritable Class OutputSheets
        Public First As SheetBuffer
        Public Second As SheetBuffer

        Public Sub New(p As OutputSheets)
            If p IsNot Nothing Then
                First = p.First
                Second = p.Second
            End If
        End Sub

        ''' <summary>
        ''' First must be set because it is flushed without a check; Second is optional.
        ''' </summary>
        Friend Sub CloseAll()
            First.Flush()
            If Second IsNot Nothing Then
                Second.Flush()
            End If
        End Sub
    End Class

    Friend NotInheritable Class AngleMemberAssigner
        Public AngleEntries As List(Of Tuple(Of Integer, ExternalApp.ExtensionData))
        Public Owner As Tower

        Public Sub New(p As AngleMemberAssigner)
            If p IsNot Nothing Then
                AngleEntries = p.AngleEntries
            End If
        End Sub

        ''' <summary>
        ''' Owner must be set before this runs, and the copy constructor does not copy it. Each
        ''' entry's Item1 selects what ReadAngleMembers reads from the owner's wire sheet. The read
        ''' happens even when Item2 is Nothing, and its result is then dropped.
        ''' </summary>
        Friend Sub AssignAngleMembers()
            For Each entry As Tuple(Of Integer, ExternalApp.ExtensionData) In AngleEntries
                Dim members As ExternalApp.AngleMembers = Tower.ReadAngleMembers(Owner._wireSheet, entry.Item1)
                If entry.Item2 IsNot Nothing Then
                    entry.Item2.AngleMembersList.Add(members)
                End If
            Next
        End Sub
    End Class

    Friend NotInheritable Class ConvertedNodeNameFilter
        Public NodeName As String
        Public NodePredicate As Func(Of Pat_Node, Boolean)

        Public Sub New(p As ConvertedNodeNameFilter)
            If p IsNot Nothing Then
                NodeName = p.NodeName
            End If
        End Sub

        Friend Function MatchesNodeName(p As Pat_Node) As Boolean
            ' Strips the alias suffix from the node name before a case-sensitive ordinal
            ' comparison, so a base name matches its suffixed variants. A Nothing node never
            ' matches.
            Return p IsNot Nothing AndAlso String.Equals(AliasResolver.StripSuffix(p.Name), NodeName, StringComparison.Ordinal)
        End Function
    End Class

    Friend NotInheritable Class ArmHeightFilter
        Public ExcludedArm As Pat_Arm
        Public MaxHeight As Decimal

        Friend Function IsBelowHeight(p As Pat_Arm) As Boolean
            ' Skips the excluded arm by reference and any arm with fewer than three basic nodes,
            ' then tests the third node's z strictly against MaxHeight. For example, with
            ' MaxHeight 30, a z of 29.5 passes and a z of 30 fails.
            Return p IsNot Nothing AndAlso Not Object.ReferenceEquals(p, ExcludedArm) AndAlso p.BasicNodes IsNot Nothing AndAlso p.BasicNodes.Count >= 3 AndAlso p.BasicNodes(2).z < MaxHeight
        End Function
    End Class

    Friend NotInheritable Class PanelSearchContext
        Public SpanPanel As Panel
        Public MaxNode As Pat_Node
        Public Label As String

        Friend Function IsSpanMatch(p As Panel) As Boolean
            ' AndAlso short-circuits, so the height check and the PanelSegment lookup run only for
            ' panels that pass the eligibility test. The higher of the first two basic nodes must
            ' not be above MaxNode, and the segment for Label at offset 0 must exist.
            Return Tower.IsEligibleOtherPanel(p, SpanPanel) AndAlso Math.Max(p.BasicNodes(0).z, p.BasicNodes(1).z) <= MaxNode.z AndAlso Tower.PanelSegment(p, Label, 0D) IsNot Nothing
        End Function
    End Class

    Friend NotInheritable Class MemberRowWriter
        Public MainRange As SheetBuffer
        Public RowIndex As Integer
        Public FormulaList As List(Of Tuple(Of Integer, Integer, String))
        Public ValueRange As SheetBuffer
        Public ValueList As List(Of Tuple(Of Integer, String))
        Public Host As Tower

        Public Sub New(p As MemberRowWriter)
            If p IsNot Nothing Then
                MainRange = p.MainRange
                RowIndex = p.RowIndex
                FormulaList = p.FormulaList
                ValueRange = p.ValueRange
                ValueList = p.ValueList
            End If
        End Sub

        ''' <summary>
        ''' Writes one member per call at RowIndex. Column 1 is the serial number RowIndex - 1, so
        ''' row 5 gets 4. Columns 2 and 3 hold the labels, and columns 4 and 5 get queued formulas.
        ''' Column 6 takes the value in column 4 of the main sheet row found for the member class.
        ''' Columns 8 to 19 hold the coordinates and geometry.
        ''' </summary>
        Friend Sub WriteMemberRow(member As Pat_Member, firstLabel As String, secondLabel As String, groupKey As String, firstRow As Integer, lastRow As Integer)
            Dim classRow As Integer = Host.FindRowIndex(member.MClass)
            MainRange.SetValue(RowIndex, 1, RowIndex - 1)
            MainRange.SetValue(RowIndex, 2, firstLabel)
            MainRange.SetValue(RowIndex, 3, secondLabel)
            FormulaList.Add(Tuple.Create(Of Integer, Integer, String)(RowIndex, 4, member.MNameFormula))
            FormulaList.Add(Tuple.Create(Of Integer, Integer, String)(RowIndex, 5, member.GroupNameFormula))
            ValueRange.SetValue(RowIndex, 6, Host.MainSheet.Cell(classRow, 4).Value)
            ' The multiplier is doubled when Symm equals this string-table text, so a MultFactor
            ' of 3 is written as 6; otherwise it is written unchanged.
            ValueRange.SetValue(RowIndex, 7, member.MultFactor * If(member.Symm = Resources.StringTable.GetText164(), 2, 1))
            ValueRange.SetValue(RowIndex, 8, member.StartNode.x)
            ValueRange.SetValue(RowIndex, 9, member.StartNode.y)
            ValueRange.SetValue(RowIndex, 10, member.StartNode.z)
            ValueRange.SetValue(RowIndex, 11, member.EndNode.x)
            ValueRange.SetValue(RowIndex, 12, member.EndNode.y)
            ValueRange.SetValue(RowIndex, 13, member.EndNode.z)
            ValueRange.SetValue(RowIndex, 14, member.AngleWithHorz)
            ValueRange.SetValue(RowIndex, 15, member.LenXY)
            ValueRange.SetValue(RowIndex, 16, member.LenXZ)
            ValueRange.SetValue(RowIndex, 17, member.LenYZ)
            ValueRange.SetValue(RowIndex, 18, member.Length3D)
            ValueRange.SetValue(RowIndex, 19, member.Surface)
            ValueList.Add(Tuple.Create(Of Integer, String)(RowIndex, member.MemberNum))
            ' Each part of the connection text gets a queued group-name formula in its own column
            ' from 20 onward, so three parts fill columns 20, 21 and 22.
            If member.MainMemConnect <> Resources.StringTable.GetText0() Then
                Dim parts As String() = Split(member.MainMemConnect, Resources.StringTable.GetText1())
                For i As Integer = 0 To UBound(parts)
                    FormulaList.Add(Tuple.Create(Of Integer, Integer, String)(RowIndex, 20 + i, Host.LookupGroupName(parts(i), firstRow, lastRow, groupKey)))
                Next
            End If
            ' Moves the row on so the next call writes below this one.
            RowIndex += 1
        End Sub

        ''' <summary>
        ''' Flushes both buffers, then writes the queued member numbers to column 52 and the queued
        ''' formulas onto ReportSheet3. The queues are cleared at the end so a later Flush does not
        ''' write them again.
        ''' </summary>
        Friend Sub Flush()
            ValueRange.Flush()
            MainRange.Flush()
            Dim valueEntry As Tuple(Of Integer, String)
            For Each valueEntry In ValueList
                Host.ReportSheet3.Cell(valueEntry.Item1, 52).Value = valueEntry.Item2
            Next
            For Each formulaEntry As Tuple(Of Integer, Integer, String) In FormulaList
                Host.ReportSheet3.Cell(formulaEntry.Item1, formulaEntry.Item2).FormulaA1 = formulaEntry.Item3
            Next
            ValueList.Clear()
            FormulaList.Clear()
        End Sub
    End Class

    Friend NotInheritable Class PanelCursor
        Public ReferencePanel As Panel

        Public Sub New(p As PanelCursor)
            If p IsNot Nothing Then
                ReferencePanel = p.ReferencePanel
            End If
        End Sub

        Friend Function MatchesPanelId(p As Panel) As Boolean
            ' ReferencePanel must be set; both matchers compare PanelID the same way.
            Return p.PanelID = ReferencePanel.PanelID
        End Function

        Friend Function MatchesSamePanelId(p As Panel) As Boolean
            Return p.PanelID = ReferencePanel.PanelID
        End Function
    End Class

    Friend NotInheritable Class GhostNameScope
        Public GhostName As String

        Friend Function IsMatchingGhost(p As Pat_Node) As Boolean
            ' Matches only ghost nodes, and compares their names after the alias suffix is
            ' stripped.
            Return p IsNot Nothing AndAlso p.IsGhost AndAlso AliasResolver.StripSuffix(p.Name) = GhostName
        End Function
    End Class

    Friend NotInheritable Class ExactNodeNameFilter
        Public TargetName As String

        Friend Function MatchesName(p As Pat_Node) As Boolean
            ' Unlike ConvertedNodeNameFilter, keeps any suffix, so only an exact ordinal name
            ' match counts.
            Return p IsNot Nothing AndAlso String.Equals(p.Name, TargetName, StringComparison.Ordinal)
        End Function
    End Class

    Friend NotInheritable Class MirrorNodeFilter
        Public OriginalName As String

        Friend Function MatchesOriginalName(p As Pat_Node) As Boolean
            ' Compares NameOriginal rather than Name, so a node is found by the name it started
            ' with.
            Return p IsNot Nothing AndAlso String.Equals(p.NameOriginal, OriginalName, StringComparison.Ordinal)
        End Function
    End Class

    ''' <summary>
    ''' Enum to indicate the type of dimension to be calculated.
    ''' BackToBack: Distance between back-to-back legs of two angles.
    ''' CenterToCenter: Perpendicular distance between line cg1-cg3 and the center line.
    ''' </summary>
    ''' <remarks>
    ''' Used to calculate the CenterCenterDist or Gage at which two angles are to be connected on a gusset plate or to each other as in batten mems.
    ''' For back-to-back, the returned value is a positive value that is the distance between 
    ''' 2 angle back-to-backs. Same as 'Gage' of Line1 and Line2 of analysis. For the connecting bolts
    ''' the gage is calculated from centerline of angle1 to centerline of angle2.
    ''' For Center-to-center, the returned value is positive if the connection point p1 is on the positive side 
    ''' of the center-line that passes through node2. The value is negative if p1 is on the other side of the center line.
    ''' </remarks>
    Private Enum DimensionType

        BackToBack = 0      ' valid input

        CenterToCenter = 1  ' valid input

        ' The tower sheet's dimension setting (cell M4) that ReadSettingsFromSheet keeps in _dimensionType.
        Relative = 2

        ''' <summary>
        ''' The values 0 to 3 are set explicitly, so stored or compared integers keep their meaning
        ''' even if the members are reordered.
        ''' </summary>
        Absolute = 3

    End Enum

End Class

End Namespace
