' Imports one separator-delimited member record: it resolves the record's end nodes, displays the
' member, and moves the member-number and group counters past the record's values so later members
' do not reuse them.
Imports System.IO
Imports App.Text
Imports AlreTor

Namespace PatGen

Partial Public Class MainPWindow
    Inherits Fluent.RibbonWindow


    Public Sub AddMembersFromString(ByVal textline As String) ' Old way of importing elements
        ' Fields 2 and 3 hold the start and end node names, looked up by default name.
        StartN = CADPanel.FindNode(Split(textline, StringTable.GetFieldSeparator())(2), Pat_Enums.NodeNameEnum.DefaultName, False)
        EndN = CADPanel.FindNode(Split(textline, StringTable.GetFieldSeparator())(3), Pat_Enums.NodeNameEnum.DefaultName, False)

        ' Only the paired member type reads a second node pair, from fields 11 and 12.
        If Split(textline, StringTable.GetFieldSeparator())(1) = StringTable.GetPairedMemberType() Then
            StartN2 = CADPanel.FindNode(Split(textline, StringTable.GetFieldSeparator())(11), Pat_Enums.NodeNameEnum.DefaultName, False)
            EndN2 = CADPanel.FindNode(Split(textline, StringTable.GetFieldSeparator())(12), Pat_Enums.NodeNameEnum.DefaultName, False)
        End If

        ' If the member cannot be displayed, the import stops with an InvalidDataException.
        If DisplayMembers(textline, Split(textline, StringTable.GetFieldSeparator())(0), False, Nothing) = False Then Throw New InvalidDataException(StringTable.GetString601())

        ' Field 0 may list several numbers. For example, 3 and 7 with MemberPrefix 5 raise it to
        ' 8.
        For Each tempS In Split(Split(textline, StringTable.GetFieldSeparator())(0), StringTable.GetListSeparator())
            If MemberPrefix <= CDbl(tempS) Then MemberPrefix = CDbl(tempS) + 1
        Next
        ' A group value of 4 in field 9 raises MemGroup to 5 when MemGroup is 4 or less.
        If MemGroup <= CInt(Split(textline, StringTable.GetFieldSeparator())(9)) Then MemGroup = CInt(Split(textline, StringTable.GetFieldSeparator())(9)) + 1
    End Sub

End Class

End Namespace
