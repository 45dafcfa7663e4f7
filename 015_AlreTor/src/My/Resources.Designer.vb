' Designer of My/Resources.resx: a strongly typed accessor for each resource.
Namespace My.Resources
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager
        Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("AlreTor.My.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property
        Friend ReadOnly Property EP_01_MissingVariable As String
            Get
                Return ResourceManager.GetString("EP_01_MissingVariable")
            End Get
        End Property
        Friend ReadOnly Property EP_02_ListCannotBeConverted As String
            Get
                Return ResourceManager.GetString("EP_02_ListCannotBeConverted")
            End Get
        End Property
        Friend ReadOnly Property EP_03_MovingSegments As String
            Get
                Return ResourceManager.GetString("EP_03_MovingSegments")
            End Get
        End Property
        Friend ReadOnly Property EP_04_TargetSegments As String
            Get
                Return ResourceManager.GetString("EP_04_TargetSegments")
            End Get
        End Property
        Friend ReadOnly Property EP_05_ListIsEmpty As String
            Get
                Return ResourceManager.GetString("EP_05_ListIsEmpty")
            End Get
        End Property
        Friend ReadOnly Property EP_06_ListContainsInvalidItems As String
            Get
                Return ResourceManager.GetString("EP_06_ListContainsInvalidItems")
            End Get
        End Property
        Friend ReadOnly Property EP_14_IFCMemberSegmentInvalidPoints As String
            Get
                Return ResourceManager.GetString("EP_14_IFCMemberSegmentInvalidPoints")
            End Get
        End Property
        Friend ReadOnly Property EP_15_IFCMemberSegmentInvalidFlanges As String
            Get
                Return ResourceManager.GetString("EP_15_IFCMemberSegmentInvalidFlanges")
            End Get
        End Property
        Friend ReadOnly Property EP_16_IFCMemberSegmentInvalidFlangeCoordinates As String
            Get
                Return ResourceManager.GetString("EP_16_IFCMemberSegmentInvalidFlangeCoordinates")
            End Get
        End Property
        Friend ReadOnly Property EP_17_IFCMemberSegmentInvalidFlangeVectors As String
            Get
                Return ResourceManager.GetString("EP_17_IFCMemberSegmentInvalidFlangeVectors")
            End Get
        End Property
        Friend ReadOnly Property EP_18_IFCMemberSegmentInvalidFlangeDirection As String
            Get
                Return ResourceManager.GetString("EP_18_IFCMemberSegmentInvalidFlangeDirection")
            End Get
        End Property
        Friend ReadOnly Property EP_19_IFCMemberSegmentNotParallelFlanges As String
            Get
                Return ResourceManager.GetString("EP_19_IFCMemberSegmentNotParallelFlanges")
            End Get
        End Property
        Friend ReadOnly Property EP_20_IFCMemberSegmentUnsymmetricFlanges As String
            Get
                Return ResourceManager.GetString("EP_20_IFCMemberSegmentUnsymmetricFlanges")
            End Get
        End Property
        Friend ReadOnly Property EP_21_IFCMemberSegmentNotParallelogramFlanges As String
            Get
                Return ResourceManager.GetString("EP_21_IFCMemberSegmentNotParallelogramFlanges")
            End Get
        End Property
        Friend ReadOnly Property EP_22_IFCMemberSegmentFlangeRF1U1 As String
            Get
                Return ResourceManager.GetString("EP_22_IFCMemberSegmentFlangeRF1U1")
            End Get
        End Property
        Friend ReadOnly Property EP_23_IFCMemberSegmentFlangeRF1U2 As String
            Get
                Return ResourceManager.GetString("EP_23_IFCMemberSegmentFlangeRF1U2")
            End Get
        End Property
        Friend ReadOnly Property EP_24_IFCMemberSegmentFlangeIsNotPaellelograme As String
            Get
                Return ResourceManager.GetString("EP_24_IFCMemberSegmentFlangeIsNotPaellelograme")
            End Get
        End Property
        Friend ReadOnly Property EP_39_ProjectionNormalVectorInvalid As String
            Get
                Return ResourceManager.GetString("EP_39_ProjectionNormalVectorInvalid")
            End Get
        End Property
        Friend ReadOnly Property EP_40_NoPrismFromTargetSegments As String
            Get
                Return ResourceManager.GetString("EP_40_NoPrismFromTargetSegments")
            End Get
        End Property
        Friend ReadOnly Property EP_41_FlangeDirectionVectorInvalid As String
            Get
                Return ResourceManager.GetString("EP_41_FlangeDirectionVectorInvalid")
            End Get
        End Property
        Friend ReadOnly Property EP_42_NoCriticalPositionFound As String
            Get
                Return ResourceManager.GetString("EP_42_NoCriticalPositionFound")
            End Get
        End Property
        Friend ReadOnly Property EP_43_CriticalPositionVerificationFailed As String
            Get
                Return ResourceManager.GetString("EP_43_CriticalPositionVerificationFailed")
            End Get
        End Property
        Friend ReadOnly Property EP_45_FlangePairHasNoNonParallelVectors As String
            Get
                Return ResourceManager.GetString("EP_45_FlangePairHasNoNonParallelVectors")
            End Get
        End Property
        Friend ReadOnly Property EP_50_FrameBoundsCalculationFailed As String
            Get
                Return ResourceManager.GetString("EP_50_FrameBoundsCalculationFailed")
            End Get
        End Property
        Friend ReadOnly Property EP_59_FlangeClearaneGapInvalid As String
            Get
                Return ResourceManager.GetString("EP_59_FlangeClearaneGapInvalid")
            End Get
        End Property
        Friend ReadOnly Property EP_60_FlangeToleranceInvalid As String
            Get
                Return ResourceManager.GetString("EP_60_FlangeToleranceInvalid")
            End Get
        End Property
        Friend ReadOnly Property EP_61_CalculationInvalid As String
            Get
                Return ResourceManager.GetString("EP_61_CalculationInvalid")
            End Get
        End Property
        Friend ReadOnly Property GU_IFCMemberDetails As String
            Get
                Return ResourceManager.GetString("GU_IFCMemberDetails")
            End Get
        End Property
        Friend ReadOnly Property GU_NoMemberDetails As String
            Get
                Return ResourceManager.GetString("GU_NoMemberDetails")
            End Get
        End Property
    End Module
End Namespace
