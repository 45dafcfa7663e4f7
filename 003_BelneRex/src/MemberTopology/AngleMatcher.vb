' Resolves an angle record for a member and spreads it across the member's design group.
' ApplyAngleSection finds the angle from the member's current section text. It then passes a
' one-entry group-to-angle map to ApplyDesignGroupProfiles, which sets each group's profile and
' rewrites the section text of every member in that group. FormatKey and SameAngle supply the key
' and equality rules that AngleLookup depends on.
Imports AlreTor

Namespace MemberTopology
Friend NotInheritable Class AngleMatcher
    Private Sub New()
    End Sub

    Public Shared Function CreateLookup(angles As IEnumerable(Of AnglesDB)) As AngleLookup
        Return New AngleLookup(angles)
    End Function

    ''' <summary>
    ''' Builds a fresh lookup on every call, so repeated searches over one list are cheaper with one
    ''' CreateLookup and several Find calls.
    ''' </summary>
    Public Shared Function FindAngle(angles As IEnumerable(Of AnglesDB), angleSize As String, angleType As String) As AnglesDB
        Return AngleMatcher.CreateLookup(angles).Find(angleSize, angleType)
    End Function

    Public Shared Function ApplyAngleSection(member As Pat_IFC_Member, members As IEnumerable(Of Pat_IFC_Member), angles As IEnumerable(Of AnglesDB), Optional angleType As String = Nothing) As Boolean
        If member?.DesignGroupData Is Nothing Then
            Return False
        End If

        Dim angle As AnglesDB = AngleMatcher.FindAngle(angles, member.UI_AngleSection, angleType)
        If angle Is Nothing Then
            Return False
        End If

        ' Every member in the members list that shares this design group gets the new size, not
        ' only the member passed in.
        Return AngleMatcher.ApplyDesignGroupProfiles(New Dictionary(Of DesignGroup, AnglesDB) From {
            {member.DesignGroupData, angle}},
            members)
    End Function

    Public Shared Function ApplyDesignGroupProfiles(profiles As IDictionary(Of DesignGroup, AnglesDB), members As IEnumerable(Of Pat_IFC_Member)) As Boolean
        If profiles Is Nothing OrElse profiles.Count = 0 Then
            Return False
        End If

        Dim changed As Boolean = False

        For Each pair In profiles
            If pair.Key Is Nothing OrElse pair.Value Is Nothing Then
                Continue For
            End If

            ' Counts as a change when the instance differs, even if the new record has the same
            ' contents as the old one.
            If Not ReferenceEquals(pair.Key.TGProfile, pair.Value) Then
                changed = True
            End If

            pair.Key.TGProfile = pair.Value
        Next

        For Each member In If(members, Enumerable.Empty(Of Pat_IFC_Member)())
            If member?.DesignGroupData Is Nothing Then
                Continue For
            End If

            Dim profile As AnglesDB = Nothing
            ' Members whose group is not a key in profiles, or maps to Nothing, are left
            ' untouched.
            If profiles.TryGetValue(member.DesignGroupData, profile) AndAlso profile IsNot Nothing Then
                ' The comparison is ordinal and case-sensitive, unlike the lookup, so replacing
                ' "l50" with "L50" still reports a change.
                If Not String.Equals(If(member.UI_AngleSection, Resources2.ResourceStrings.c()), If(profile.AngleSize, Resources2.ResourceStrings.c()), StringComparison.Ordinal) Then
                    changed = True
                End If

                member.UI_AngleSection = profile.AngleSize
            End If
        Next

        Return changed
    End Function

    Friend Shared Function FormatKey(angleSize As String, angleType As String) As String
        ' Trims both parts before formatting, so " L50 " and "L50" give the same key; letter case
        ' is handled by the dictionaries' ignore-case comparer.
        Return String.Format(Resources2.ResourceStrings.rL(), If(angleSize, Resources2.ResourceStrings.c()).Trim(), ChrW(0), If(angleType, Resources2.ResourceStrings.c()).Trim())
    End Function

    Friend Shared Function SameAngle(first As AnglesDB, second As AnglesDB) As Boolean
        ' Returns False if either record is Nothing, even when both are Nothing, so such records
        ' are never treated as the same angle.
        Return first IsNot Nothing AndAlso
               second IsNot Nothing AndAlso
               String.Equals(If(first.AngleSize, Resources2.ResourceStrings.c()), If(second.AngleSize, Resources2.ResourceStrings.c()), StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(If(first.AngleType, Resources2.ResourceStrings.c()), If(second.AngleType, Resources2.ResourceStrings.c()), StringComparison.OrdinalIgnoreCase)
    End Function
End Class
End Namespace
