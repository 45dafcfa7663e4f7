' Turns IFC members into key/member pairs sorted by an integer key. It keeps one member per key,
' drops null members and non-positive keys, and requires each kept member to carry design group
' data.
Imports System.Collections.Generic
Imports System.Linq
Imports AlreTor

Namespace BoltExport
    Friend NotInheritable Class DesignGroupSorter

        Friend Shared Function SortByKey(members As IEnumerable(Of Pat_IFC_Member), keySelector As Func(Of Pat_IFC_Member, Integer)) As List(Of KeyValuePair(Of Integer, Pat_IFC_Member))
            If keySelector Is Nothing Then Throw New ArgumentNullException(Resources2.ResourceStrings.aMi())
            ' A null selector throws first, but a null member sequence simply yields an empty
            ' list.
            If members Is Nothing Then Return New List(Of KeyValuePair(Of Integer, Pat_IFC_Member))()
            ' For example, keys 3, 0, 1, 3 yield pairs for keys 1 then 3. For the duplicate key 3,
            ' the first member in input order is kept.
            Dim pairs = members.Where(Function(member) member IsNot Nothing).[Select](Function(member) New KeyValuePair(Of Integer, Pat_IFC_Member)(keySelector(member), member)).Where(Function(pair) pair.Key > 0).GroupBy(Function(pair) pair.Key).[Select](Function(grp) grp.First()).OrderBy(Function(pair) pair.Key).ToList()
            For Each pair In pairs
                ' Only kept members are checked, so a discarded duplicate without design group
                ' data is not reported.
                If pair.Value.DesignGroupData Is Nothing Then Throw New InvalidOperationException(String.Format(Resources2.ResourceStrings.aMJ(), pair.Value.Name, pair.Key))
            Next
            Return pairs
        End Function
    End Class
End Namespace
