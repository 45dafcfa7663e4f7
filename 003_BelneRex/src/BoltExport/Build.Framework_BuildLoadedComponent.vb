' Copies selected offset and display inputs from one member to another, recording each change in a
' MemberChangeSet before the target is altered. For the four offset ends, the requested fields are
' first narrowed by RuleCatalog.MemberInput.ResolveOffsetFields. The four display flags are gated
' by the original fields value instead. An input is copied only when it differs between source and
' target, so unchanged inputs leave no entry in the change set.
Namespace BoltExport
Friend NotInheritable Class MemberOffsetCopier

    ''' <summary>
    ''' The private constructor keeps this holder of shared methods from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Copies the selected offset and display inputs of one member to another member,
    ''' recording every change in the change set before it is applied.
    ''' </summary>
    ''' <param name="PB1">PatBaseMember for which to copy from</param>
    ''' <param name="PB2">PatBaseMember for which to copy to</param>
    ''' <param name="fields">Indicates which inputs to take from</param>
    ''' <param name="updateHandler">Records the changes made to PB2</param>
    Friend Shared Sub CopyOffsets(ByVal PB1 As AlreTor.Pat_IFC_Member, ByVal PB2 As AlreTor.Pat_IFC_Member,
                                  fields As BelneRex.MirilioMemberInputFields, updateHandler As RuleCatalog.MemberChangeSet
                                  )

        ' A missing argument, or copying a member onto itself, makes the call a silent no-op with
        ' nothing recorded.
        If PB1 Is Nothing OrElse PB2 Is Nothing OrElse updateHandler Is Nothing _
        OrElse Object.ReferenceEquals(PB1, PB2) Then Exit Sub

        ' The offset selection comes from both the requested fields and the offset fields the
        ' change set reports for the source, so an offset end can be skipped even when fields asks
        ' for it.
        Dim filteredFields As BelneRex.IFCMemberOffsetInputFields = RuleCatalog.MemberInput.ResolveOffsetFields(fields, updateHandler.GetOffsetFields(PB1))

        ' Thickness offset UI values
        If (filteredFields And BelneRex.IFCMemberOffsetInputFields.ThicknessStart) <> 0 AndAlso
            ValueComparer.IsDifferent(PB2.IsAutoStartThicknessOffsetEnabled, PB2.UI_StartThicknessOffset, PB1.IsAutoStartThicknessOffsetEnabled, PB1.UI_StartThicknessOffset) Then
            ' RecordChange runs before any assignment, so the change set sees the target's values
            ' as they were; every block below keeps the same order.
            updateHandler.RecordChange(PB2, BelneRex.MirilioMemberInputFields.ThicknessOffsets, BelneRex.IFCMemberOffsetInputFields.ThicknessStart)
            PB2.IsAutoStartThicknessOffsetEnabled = PB1.IsAutoStartThicknessOffsetEnabled
            ' When the source uses the automatic offset, only the enabled flag is copied and the
            ' target keeps its own manual value; the manual value is copied only when automatic
            ' mode is off, and the same holds for the three ends below.
            If PB1.IsAutoStartThicknessOffsetEnabled = False Then PB2.UI_StartThicknessOffset = PB1.UI_StartThicknessOffset
        End If
        If (filteredFields And BelneRex.IFCMemberOffsetInputFields.ThicknessEnd) <> 0 AndAlso
            ValueComparer.IsDifferent(PB2.IsAutoEndThicknessOffsetEnabled, PB2.UI_EndThicknessOffset, PB1.IsAutoEndThicknessOffsetEnabled, PB1.UI_EndThicknessOffset) Then
            updateHandler.RecordChange(PB2, BelneRex.MirilioMemberInputFields.ThicknessOffsets, BelneRex.IFCMemberOffsetInputFields.ThicknessEnd)
            PB2.IsAutoEndThicknessOffsetEnabled = PB1.IsAutoEndThicknessOffsetEnabled
            If PB1.IsAutoEndThicknessOffsetEnabled = False Then PB2.UI_EndThicknessOffset = PB1.UI_EndThicknessOffset
        End If

        ' Axis offset UI values
        If (filteredFields And BelneRex.IFCMemberOffsetInputFields.AxisStart) <> 0 AndAlso
            ValueComparer.IsDifferent(PB2.IsAutoAxisStartOffsetEnabled, PB2.UI_AxisStartOffset, PB1.IsAutoAxisStartOffsetEnabled, PB1.UI_AxisStartOffset) Then
            updateHandler.RecordChange(PB2, BelneRex.MirilioMemberInputFields.AxisOffsets, BelneRex.IFCMemberOffsetInputFields.AxisStart)
            PB2.IsAutoAxisStartOffsetEnabled = PB1.IsAutoAxisStartOffsetEnabled
            If PB1.IsAutoAxisStartOffsetEnabled = False Then PB2.UI_AxisStartOffset = PB1.UI_AxisStartOffset
        End If
        If (filteredFields And BelneRex.IFCMemberOffsetInputFields.AxisEnd) <> 0 AndAlso
            ValueComparer.IsDifferent(PB2.IsAutoAxisEndOffsetEnabled, PB2.UI_AxisEndOffset, PB1.IsAutoAxisEndOffsetEnabled, PB1.UI_AxisEndOffset) Then
            updateHandler.RecordChange(PB2, BelneRex.MirilioMemberInputFields.AxisOffsets, BelneRex.IFCMemberOffsetInputFields.AxisEnd)
            PB2.IsAutoAxisEndOffsetEnabled = PB1.IsAutoAxisEndOffsetEnabled
            If PB1.IsAutoAxisEndOffsetEnabled = False Then PB2.UI_AxisEndOffset = PB1.UI_AxisEndOffset
        End If

        ' The display flags test the unfiltered fields argument and pass Nothing as the offset
        ' selection when recording, since they are not offset ends.
        If (fields And BelneRex.MirilioMemberInputFields.BackmarkEnabled) <> 0 AndAlso PB2.IsBackmarkEnabled <> PB1.IsBackmarkEnabled Then
            updateHandler.RecordChange(PB2, BelneRex.MirilioMemberInputFields.BackmarkEnabled, Nothing)
            PB2.IsBackmarkEnabled = PB1.IsBackmarkEnabled
        End If

        If (fields And BelneRex.MirilioMemberInputFields.FlangeABSwapped) <> 0 AndAlso PB2.IsFlangeABSwapped <> PB1.IsFlangeABSwapped Then
            updateHandler.RecordChange(PB2, BelneRex.MirilioMemberInputFields.FlangeABSwapped, Nothing)
            PB2.IsFlangeABSwapped = PB1.IsFlangeABSwapped
        End If

        If (fields And BelneRex.MirilioMemberInputFields.HorizontalFlangeDown) <> 0 AndAlso PB2.IsHorizontalFlangeDown <> PB1.IsHorizontalFlangeDown Then
            updateHandler.RecordChange(PB2, BelneRex.MirilioMemberInputFields.HorizontalFlangeDown, Nothing)
            ' The target is marked user-defined whenever this copy happens, whatever the source's
            ' own user-defined flag says.
            PB2.IsHorizontalFlangeDownUserDefined = True
            PB2.IsHorizontalFlangeDown = PB1.IsHorizontalFlangeDown
        End If

        If (fields And BelneRex.MirilioMemberInputFields.HiddenInViewer) <> 0 AndAlso PB2.IsHiddenInViewer <> PB1.IsHiddenInViewer Then
            updateHandler.RecordChange(PB2, BelneRex.MirilioMemberInputFields.HiddenInViewer, Nothing)
            PB2.IsHiddenInViewer = PB1.IsHiddenInViewer
        End If
    End Sub

End Class

End Namespace
