' Runs an estimate and an overlay build, compares their signature sets, and packages status,
' timings and mismatches into a VerificationOutcome. An estimate failure is only recorded and
' leads to NotCompared. An overlay failure triggers rollbackOverlay and then propagates. When a
' result is returned, the overlay's snapshot becomes the outcome's FullSnapshot.
Imports AlreTor

Namespace RuleCatalog
Friend NotInheritable Class VerificationRunner

    Friend Shared Function Run(ByVal calculateIFC As Func(Of MemberTopology.MemberSignatureSet), ByVal buildOverlay As Func(Of MemberTopology.MemberSignatureSet), ByVal rollbackOverlay As Action, ByVal verificationRequestGeneration As Integer, ByVal verificationTargetGeneration As Integer, Optional ByVal getCurrentGeneration As Func(Of Integer) = Nothing) As VerificationOutcome

        If calculateIFC Is Nothing Then
            Throw New ArgumentNullException(NameOf(calculateIFC))
        End If

        If buildOverlay Is Nothing Then
            Throw New ArgumentNullException(NameOf(buildOverlay))
        End If

        If rollbackOverlay Is Nothing Then
            Throw New ArgumentNullException(NameOf(rollbackOverlay))
        End If

        Dim _baselineSnapshot As MemberTopology.MemberSignatureSet = Nothing
        Dim _calculatedSnapshot As MemberTopology.MemberSignatureSet = Nothing
        Dim _estimateFailureMessage As String = String.Empty
        Dim _estimateTimer As Stopwatch = Stopwatch.StartNew()

        Try
            _baselineSnapshot = calculateIFC()

            If _baselineSnapshot Is Nothing Then
                Throw New InvalidOperationException("推定値の計算結果が Nothing です。")
            End If

            ' Comparing the baseline with itself happens inside the Try, so any exception it
            ' raises is recorded as an estimate failure.
            _baselineSnapshot.DifferingNodeIds(_baselineSnapshot)

        Catch ex As Exception
            _baselineSnapshot = Nothing
            _estimateFailureMessage = ex.Message
        Finally
            ' Stopping the timer in Finally records the elapsed time whether or not the estimate
            ' failed.
            _estimateTimer.Stop()
        End Try

        _calculatedSnapshot = Nothing
        Dim _overlayTimer As Stopwatch = Stopwatch.StartNew()

        Try
            _calculatedSnapshot = buildOverlay()

            If _calculatedSnapshot Is Nothing Then
                Throw New InvalidOperationException("実値の計算結果が Nothing です。")
            End If

        Catch ex As Exception
            ' Rollback happens only when the overlay build fails. If rollback also throws, both
            ' exceptions are wrapped together; otherwise the original exception is rethrown
            ' unchanged.
            Try
                rollbackOverlay()
            Catch rollbackEx As Exception
                Throw New AggregateException(
                    "実値の計算中に例外が発生し、その後のロールバック処理も失敗しました。",
                    ex,
                    rollbackEx)
            End Try

            Throw
        Finally
            _overlayTimer.Stop()
        End Try

        Dim _mismatchNodeIDs As IReadOnlyList(Of String) = (New List(Of String)()).AsReadOnly()
        Dim _mismatchDetails As IReadOnlyList(Of MemberTopology.MemberDifference) = (New List(Of MemberTopology.MemberDifference)()).AsReadOnly()
        Dim _status As BelneRex.IFCApplyVerificationStatus = BelneRex.IFCApplyVerificationStatus.NotCompared
        ' The message starts from the estimate's error text, so a NotCompared outcome explains
        ' why. A successful comparison with no mismatches keeps an empty message.
        Dim _failureMessage As String = _estimateFailureMessage

        If _baselineSnapshot IsNot Nothing Then

            Try
                _mismatchNodeIDs = _baselineSnapshot.DifferingNodeIds(_calculatedSnapshot)
                _status = If(_mismatchNodeIDs.Count = 0,
            BelneRex.IFCApplyVerificationStatus.Verified,
            BelneRex.IFCApplyVerificationStatus.Mismatch)

                If _mismatchNodeIDs.Count > 0 Then

                    _failureMessage = $"{_mismatchNodeIDs.Count}件の不一致がありました。"
                    ' Per-member details are produced only when mismatches exist, with 12 passed
                    ' as the second argument to DescribeChanges.
                    _mismatchDetails = _baselineSnapshot.DescribeChanges(_calculatedSnapshot, 12)

                End If

            Catch ex As Exception

                ' A comparison error is reported as Mismatch carrying its message, not as
                ' NotCompared.
                _failureMessage = ex.Message
                _status = BelneRex.IFCApplyVerificationStatus.Mismatch

            End Try

        End If

        ' Uses the live generation when a getter is supplied, and the requested generation
        ' otherwise.
        Dim _directCheckMemberCount As Integer = If(getCurrentGeneration Is Nothing,
            verificationRequestGeneration, getCurrentGeneration())

        Dim _verification As VerificationResult =
            New VerificationResult(_status,
        New Long?(_estimateTimer.ElapsedMilliseconds),
        New Long?(_overlayTimer.ElapsedMilliseconds),
        _directCheckMemberCount,
        verificationTargetGeneration,
        _failureMessage)

        Return New VerificationOutcome(_verification, _mismatchNodeIDs, _calculatedSnapshot, _mismatchDetails)

    End Function

End Class

End Namespace
