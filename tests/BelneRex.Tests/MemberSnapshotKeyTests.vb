' The key names MemberSnapshot writes for each IFC path entry (AppendTopologyAndDesignVariationGroups). A snapshot
' of a live member can't be made here, so the keys are formatted as that method formats them.
Public Class MemberSnapshotKeyTests
    <Fact>
    Public Sub PathEntryKeysTakeTheEntryNameAndStayUnique()
        ' The caller passes the path entry's name only; the segment index is the value written after the key.
        Dim entry = String.Format(Global.My.Resources.Bb_PropertyIFCPathIndexSuffix, 0)
        Dim keys = {Global.My.Resources.Bb_PropertyNestedSuffixSegmentIndex, Global.My.Resources.Bb_PropertyNestedSuffixReversed,
                    Global.My.Resources.Bb_PropertyNestedSuffixStartP, Global.My.Resources.Bb_PropertyNestedSuffixEndP}.
            Select(Function(format) String.Format(format, entry)).ToList()
        Assert.All(keys, Sub(key) Assert.StartsWith(entry, key))
        Assert.Equal(keys.Count, keys.Distinct(StringComparer.Ordinal).Count())
    End Sub
End Class
