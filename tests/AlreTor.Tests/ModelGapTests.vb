' Rules written for the other parts' calls: the tension test of a clearance (010's installation
' sheet) and the names of a member's mirrored copies (PatGen's symmetry partners).
Public Class ModelGapTests

    <Fact>
    Public Sub Clearance_HasTensionOnlyWhenATensionStringHasLength()
        Dim clearance As New Pat_Arm.Clearance(1, "TN01")
        Assert.False(clearance.HasTension)
        clearance.TensionBackInsulator.AddlInsulatorLinks = 0.2D
        Assert.True(clearance.HasTension)
        clearance.TensionBackInsulator = Nothing
        clearance.TensionFrontInsulator = Nothing
        Assert.False(clearance.HasTension)
    End Sub

    <Fact>
    Public Sub Member_MirroredCopyNamesLeadBackToTheOriginal()
        Dim original As New Pat_Member With {.MemberNum = "12"}
        Assert.Null(original.MemberNumOnOtherSide)
        For Each c In {-1, 1, 2}
            Dim copy As New Pat_Member With {.MemberNum = original.PG_NumP1x(0, 0, c), .IsSymmetrySide = True}
            Assert.NotEqual("12", copy.MemberNum)
            Assert.Equal("12", copy.MemberNumOnOtherSide)
        Next
        Assert.Null(original.PG_NumP1x(0, 0, 0))
    End Sub
End Class
