Imports AlreTor
Imports MemberTopology
Imports RuleCatalog
Imports Resources2

Namespace BelneRex
Partial Public Class IFCViewerWindow

    ''' <summary>
    ''' Written for this build: the validation report (IFCViewerWindow.5.xaml.vb) calls its lambdas through
    ''' DelegateCache.SharedInstance and LengthMatcher, which no file defines. Each member does what its name
    ''' and its one caller say; the length rule is the one OffsetSolver applies to mirrored members.
    ''' </summary>
    Partial Friend NotInheritable Class DelegateCache
        Public Shared ReadOnly SharedInstance As New DelegateCache()

        Friend Function IsNonNull(m As Pat_IFC_Member) As Boolean
            Return m IsNot Nothing
        End Function

        Friend Function IsBackmarkOn(m As Pat_IFC_Member) As Boolean
            Return m.IsBackmarkEnabled
        End Function

        Friend Function HasTgProfile(m As Pat_IFC_Member) As Boolean
            Return m?.DesignGroupData?.TGProfile IsNot Nothing
        End Function

        Friend Function TgProfile(m As Pat_IFC_Member) As AnglesDB
            Return m.DesignGroupData.TGProfile
        End Function

        ''' <summary>Members of one angle type and size share a group.</summary>
        Friend Function AngleDescription(m As Pat_IFC_Member) As String
            Return TgProfile(m).AngleType & " " & TgProfile(m).AngleSize
        End Function

        Friend Function GroupKeyName(g As IGrouping(Of String, Pat_IFC_Member)) As String
            Return g.Key
        End Function

        ''' <summary>A member with a flange symmetry side is a mirrored copy of another.</summary>
        Friend Function IsNotSymmetrySide(m As Pat_IFC_Member) As Boolean
            Return String.IsNullOrWhiteSpace(CStr(If(m.FlangeSymmetrySide, ResourceStrings.c())))
        End Function

        Friend Function NameForOrder(m As Pat_IFC_Member) As String
            Return m.Name
        End Function

        Friend Function NameForFilter(m As Pat_IFC_Member) As String
            Return If(String.IsNullOrWhiteSpace(m.Name), m.MemberNum, m.Name)
        End Function

        Friend Function HasText(s As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(s)
        End Function

        Friend Function HasTextValue(s As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(s)
        End Function

        ''' <summary>With the non-redundant option off only the members marked diagonal or redundant are compared.</summary>
        Friend Function IsDesignated(m As Pat_IFC_Member) As Boolean
            Return m IsNot Nothing AndAlso m.IsDiagonalOrRedundantMember()
        End Function

        Friend Function FirstMemberBaseName(l As List(Of Pat_IFC_Member)) As String
            Return OffsetSolver.NormalizeFamilyKey(l.First().Name)
        End Function

        Friend Function FirstMemberDirection(l As List(Of Pat_IFC_Member)) As String
            Return If(DirectCast(l.First(), Pat_Member).MemDirection, ResourceStrings.c())
        End Function

        Friend Function MeasureEndpoint(m As Pat_IFC_Member) As NamedLength(Of Pat_IFC_Member, Decimal)
            Return New NamedLength(Of Pat_IFC_Member, Decimal)(m, m.GetEndpointLengthMillimeters())
        End Function

        Friend Function HasPositiveLength(x As NamedLength(Of Pat_IFC_Member, Decimal)) As Boolean
            Return x.Length > 0D
        End Function

        Friend Function MemberNumber(x As NamedLength(Of Pat_IFC_Member, Decimal)) As String
            Return x.Member.MemberNum
        End Function

        Friend Function DescribeLength(x As NamedLength(Of Pat_IFC_Member, Decimal)) As String
            Return x.ToString()
        End Function

        Friend Function CorrectionWarningText(m As Pat_IFC_Member) As String
            Return m.EqualLengthCorrectionWarning
        End Function

        Friend Function IsNotDefaultText(s As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(s)
        End Function
    End Class

    ''' <summary>Holds the first measured length of a symmetry group; the others must match it.</summary>
    Friend NotInheritable Class LengthMatcher
        Public TargetLength As Decimal

        Public Sub New(source As LengthMatcher)
            If source IsNot Nothing Then TargetLength = source.TargetLength
        End Sub

        Friend Function HasApproxLength(x As NamedLength(Of Pat_IFC_Member, Decimal)) As Boolean
            Return Pat_Math.EqualApprox(TargetLength, x.Length, 0.00002D)
        End Function
    End Class

End Class
End Namespace
